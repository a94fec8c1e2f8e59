''' <summary>
''' Starts the MibeVan stand-in (stubs/MibeVan) on 127.0.0.1:18470, where the program's app.config
''' points its addresses: plain HTTP reaches it, HTTPS finds no TLS there and fails.
''' </summary>
Public Class ServicioMibeVan
    Implements IDisposable
    Public Const Puerto As Integer = 18470
    Private ReadOnly oServidor As Process

    Public Sub New()
        Dim oInfo As New ProcessStartInfo("mono", """" & Path.Combine(Carpeta, "MibeVanStub.exe") & """ " & Puerto)
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardOutput = True
        oServidor = Process.Start(oInfo)
        oServidor.StandardOutput.ReadLine()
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
