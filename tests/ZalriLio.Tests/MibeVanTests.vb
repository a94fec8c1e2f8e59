Imports System.Xml.Linq

''' <summary>
''' Starts the MibeVan stand-in (stubs/MibeVan) on 127.0.0.1 and points the program's plain HTTP
''' addresses at it; the secure addresses go to a port where nothing listens.
''' </summary>
Public Class ServicioMibeVan
    Implements IDisposable
    Public Const Puerto As Integer = 18470
    Public Const PuertoCerrado As Integer = 18479
    Private ReadOnly oServidor As Process

    Public Sub New()
        Configurar("MibeVan.UrlHttp", $"http://127.0.0.1:{Puerto}/", "MibeVan.UrlNEHttp", $"http://127.0.0.1:{Puerto}/api/",
                   "MibeVan.Url", $"http://127.0.0.1:{PuertoCerrado}/", "MibeVan.UrlNE", $"http://127.0.0.1:{PuertoCerrado}/api/")
        Dim oInfo As New ProcessStartInfo("mono", """" & Path.Combine(Carpeta, "MibeVanStub.exe") & """ " & Puerto)
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        oServidor = Process.Start(oInfo)
        oServidor.StandardOutput.ReadLine()
    End Sub

    ''' <summary>Sets appSettings keys in ZalriLio.exe.config beside the tests, keeping what else it holds.</summary>
    Private Shared Sub Configurar(ParamArray sClaves() As String)
        Dim sArch As String = Path.Combine(Carpeta, "ZalriLio.exe.config")
        Dim oDoc As XDocument = If(File.Exists(sArch), XDocument.Load(sArch), New XDocument(New XElement("configuration")))
        Dim oApp As XElement = oDoc.Root.Element("appSettings")
        If oApp Is Nothing Then
            oApp = New XElement("appSettings")
            oDoc.Root.Add(oApp)
        End If
        For i As Integer = 0 To sClaves.Length - 1 Step 2
            Dim sClave As String = sClaves(i)
            oApp.Elements("add").Where(Function(e) e.Attribute("key")?.Value = sClave).Remove()
            oApp.Add(New XElement("add", New XAttribute("key", sClave), New XAttribute("value", sClaves(i + 1))))
        Next
        oDoc.Save(sArch & ".tmp")
        If File.Exists(sArch) Then File.Replace(sArch & ".tmp", sArch, Nothing) Else File.Move(sArch & ".tmp", sArch)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oServidor.Kill()
        oServidor.WaitForExit()
        oServidor.Dispose()
    End Sub
End Class

Public Class MibeVanTests
    Implements IClassFixture(Of ServicioMibeVan)

    Private Shared Function Solicitud(sOperacion As String, ParamArray sAce() As String) As String
        Return NuevoIni({"[ACE]", "Operacion=" & sOperacion}.Concat(sAce).Concat(
            {"[DatosRegistro]", "RegistradoA=Ñandú Técnica", "RFC=NTE010101AB1"}).ToArray())
    End Function

    <Fact>
    Public Sub ValidarEscribeElRechazoDelDispositivo()
        Dim sIni As String = NuevoIni("[ACE]", "Operacion=MIBEVAN_Validar", "HTTPS=HTTP",
                                      "[MIBEVAN]", "AppId=ACE", "Version=4.0", "DeviceId=EQ-7", "TaxId=NTE010101AB1")
        Ejecutar(sIni)
        Assert.Equal("403", Leer(sIni, "MIBEVAN_Datos", "Code"))
        Assert.Equal("Dispositivo no autorizado: EQ-7 (ACE 4.0)", Leer(sIni, "MIBEVAN_Datos", "Response"))
        Assert.Equal("Empresa no autorizada: NTE010101AB1", Leer(sIni, "MIBEVAN_Datos", "EM_Response"))
        Assert.Equal("", Leer(sIni, "ACE", "ERR"))
    End Sub

    <Fact>
    Public Sub ValidaUsaHttpSoloConHTTPSIgualAHttp()
        Dim sHttp As String = NuevoIni("[ACE]", "Operacion=MIBEVAN_Valida", "HTTPS=HTTP")
        Dim sHttps As String = NuevoIni("[ACE]", "Operacion=MIBEVAN_Valida", "HTTPS=http")
        Ejecutar(sHttp)
        Ejecutar(sHttps)
        Assert.Equal("999", Leer(sHttp, "MIBEVAN_Datos", "Code"))
        Assert.Contains("AuthDevices/Valida: el servicio no autoriza", Leer(sHttp, "MIBEVAN_Datos", "Response"))
        Assert.Equal("99", Leer(sHttps, "MIBEVAN_Datos", "Code"))
        Assert.StartsWith("Error al validar los datos en el servidor ServiNube, HTTPS, error: ", Leer(sHttps, "MIBEVAN_Datos", "Response"))
        Assert.Equal("E", Leer(sHttps, "ACE", "Proceso"))
    End Sub

    <Fact>
    Public Sub SolicitaEsRechazada()
        Dim sIni As String = Solicitud("MIBEVAN_Solicita", "HTTPS=HTTP", "AppId=ACE", "AppVersion=4.0", "DeviceKeyS=EQ-7", "TipoSolicitud=MON")
        Ejecutar(sIni)
        Assert.Equal("403", Leer(sIni, "MIBEVAN_Datos", "Code"))
        Assert.Equal("Solicitud MON de Ñandú Técnica (NTE010101AB1) rechazada para el equipo EQ-7", Leer(sIni, "MIBEVAN_Datos", "Response"))
        Assert.Equal("-", Leer(sIni, "MIBEVAN_Datos", "User"))
    End Sub

    <Fact>
    Public Sub SolicitaRevisaLosDatosAntesDeLlamarYReportaElServidorCaido()
        ' The secure address has no server: a call would end in a connection error, not "Datos inválidos".
        Dim sSinApp As String = Solicitud("MIBEVAN_Solicita", "AppId=", "AppVersion=4.0", "DeviceKeyS=EQ-7")
        Dim sVersion As String = Solicitud("MIBEVAN_VerificaSolicitud", "AppId=ACE", "AppVersion=0.9", "DeviceKeyS=EQ-7")
        Dim sCaido As String = Solicitud("MIBEVAN_VerificaSolicitud", "AppId=ACE", "AppVersion=4.0", "DeviceKeyS=EQ-7")
        For Each sIni As String In {sSinApp, sVersion, sCaido}
            Ejecutar(sIni)
            Assert.Equal("99", Leer(sIni, "MIBEVAN_Datos", "Code"))
            Assert.Equal(Leer(sIni, "ACE", "ERR"), Leer(sIni, "MIBEVAN_Datos", "Response"))
        Next
        Assert.Equal("ServiNube - Datos inválidos", Leer(sSinApp, "MIBEVAN_Datos", "Response"))
        Assert.Equal("ServiNube - Datos inválidos", Leer(sVersion, "MIBEVAN_Datos", "Response"))
        Assert.StartsWith("Error al validar los datos en el servidor ServiNube, proceso: Cargando datos para la solicitud https, error: ",
                          Leer(sCaido, "MIBEVAN_Datos", "Response"))
    End Sub
End Class
