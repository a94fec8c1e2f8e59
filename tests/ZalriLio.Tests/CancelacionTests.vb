Imports ZalriLio

''' <summary>Cancel, recover and query a CFDI stamped by the PAC stand-in (modAdvans, modSAT, modChilkat).</summary>
<Collection("PAC")>
Public Class CancelacionTests
    Private ReadOnly oPAC As PacServidor
    Private Shared ReadOnly oEmisor As New CSD("EKU9003173C9"), oReceptor As New CSD("XIA190128J61")

    Public Sub New(ByVal oPAC As PacServidor)
        Me.oPAC = oPAC
    End Sub

    ''' <summary>Runs a job with the CSD's Certificado section and the API key; sClaves are "Seccion/Clave=Valor".</summary>
    Private Function Trabajo(ByVal sOperacion As String, ByVal oCSD As CSD, ParamArray sClaves() As String) As String
        Dim sIni As String = NuevoIni("[ACE]", "Operacion=" & sOperacion, "NomArchivo=CFDI_" & Guid.NewGuid().ToString("N"), "[CFDI]", "API_KEY=" & PacServidor.ApiKey,
                                      "[EMISOR]", "rfc=" & oEmisor.Rfc, "[Certificado]", "Ruta=" & oCSD.Carpeta & "/", "Certificado=" & oCSD.Cer,
                                      "Llave=" & oCSD.Key, "Password=#" & oCSD.Password & "#")
        For Each sClave As String In sClaves
            Dim i As Integer = sClave.IndexOf("="c), j As Integer = sClave.IndexOf("/"c)
            telviRex_Comun.pfwIni_Guardar(sIni, sClave.Substring(0, j), sClave.Substring(j + 1, i - j - 1), sClave.Substring(i + 1))
        Next
        Ejecutar(sIni)
        Return sIni
    End Function

    Private Function Estado(ByVal sUUID As String, ByVal sReceptor As String, ByVal sTotal As String) As String
        Dim sIni As String = Trabajo("CFDI_Estado", oEmisor, "Datos/EM_RFC=" & oEmisor.Rfc, "Datos/CL_RFC=" & sReceptor, "Datos/Total=" & sTotal, "Datos/UUID=" & sUUID)
        Assert.Equal("T", Leer(sIni, "ACE", "Proceso"))
        Return Leer(sIni, "ConsultaCFDI", "Estado")
    End Function

    <Fact>
    Public Sub CancelarAnulaElCFDIYSuEstadoAnteElSATCambia()
        Dim sUUID As String = oPAC.Timbrar(oEmisor.CFDI("XAXX010101000", "580.00"))
        Assert.Equal("Vigente", Estado(sUUID, "XAXX010101000", "580.00"))
        Dim sIni As String = Trabajo("Cancelar", oEmisor, "Cancelacion/UUID=" & sUUID, "CFDI/SecurityProtocolMod=Si")
        Assert.Equal("", Leer(sIni, "ACE", "ERR"))
        Assert.Equal("T", Leer(sIni, "ACE", "Proceso"))
        Assert.DoesNotContain("SSL3", Leer(sIni, "Advans33", "SecurityProtocol2"))
        Assert.Equal("201", Leer(sIni, "Cancelacion", "CodEstado"))
        Assert.Contains("<UUID>" & sUUID & "</UUID>", Leer(sIni, "Cancelacion", "Acuse"))
        Assert.Equal("Cancelado", Estado(sUUID, "XAXX010101000", "580.00"))
        Assert.Equal("No Encontrado", Estado(sUUID, "XAXX010101000", "581.00"))
    End Sub

    <Fact>
    Public Sub ConsultaRecuperaElXMLTimbrado()
        Dim sUUID As String = oPAC.Timbrar(oEmisor.CFDI("XAXX010101000", "100.00"))
        Dim sIni As String = Trabajo("Consulta", oEmisor, "CFDI/UUID=" & sUUID)
        Assert.Equal("206", Leer(sIni, "CFDI", "Codigo"))
        Assert.Equal(File.ReadAllText(Path.Combine(oPAC.Carpeta, sUUID & ".xml")),
                     File.ReadAllText(Path.Combine(Programa.Carpeta, Leer(sIni, "ACE", "NomArchivo") & ".xml")))
    End Sub

    <Fact>
    Public Sub CancelacionConAceptacionDelReceptor()
        Dim sUUID As String = oPAC.Timbrar(oEmisor.CFDI(oReceptor.Rfc, "5000.00"))
        Dim sCancela As String() = {"Cancelacion/UUID=" & sUUID, "Cancelacion/RfcReceptor=" & oReceptor.Rfc, "Cancelacion/Total=5000.00", "Cancelacion/MotivoCancealcion=02"}
        Dim sIni As String = Trabajo("CancelarCFDI33", oEmisor, sCancela)
        Assert.Equal("201", Leer(sIni, "Cancelacion", "Codigo"))
        Assert.Equal("En proceso", Leer(sIni, "Cancelacion", "Detalle"))
        sIni = Trabajo("CancelarConsultarEstado", oEmisor, sCancela)
        Assert.Equal("Vigente", Leer(sIni, "Cancelacion", "Msj"))
        Assert.Equal("En proceso", Leer(sIni, "Cancelacion", "Detalle"))
        sIni = Trabajo("CancelarConsultarAutorizacionesPendientes", oReceptor, "Cancelacion/MotivoCancealcion=02")
        Assert.Equal("T", Leer(sIni, "ACE", "Proceso"))
        Assert.Contains(sUUID, Leer(sIni, "Cancelacion", "Detalle"))
        sIni = Trabajo("AutorizarCancelacion", oReceptor, "Cancelacion/UUID=" & sUUID, "Cancelacion/Respuesta=Aceptacion")
        Assert.Equal("200", Leer(sIni, "Cancelacion", "Codigo"))
        Assert.Equal("Cancelado con aceptación", Leer(sIni, "Cancelacion", "Detalle"))
        Assert.Equal("Cancelado", Leer(Trabajo("CancelarConsultarEstado", oEmisor, sCancela), "Cancelacion", "Msj"))
        Assert.Equal("101", Leer(Trabajo("CancelarCFDI33", oEmisor, sCancela), "Cancelacion", "Codigo")) ' a second request
    End Sub

    <Fact>
    Public Sub DocumentosRelacionados()
        Dim sUUID As String = oPAC.Timbrar(oEmisor.CFDI(oReceptor.Rfc, "300.00"))
        Dim sHijo As String = oPAC.Timbrar(oEmisor.CFDI(oReceptor.Rfc, "300.00", sUUID))
        Dim sIni As String = Trabajo("CancelarConsultarDocumentosRelacionados", oEmisor, "Cancelacion/UUID=" & sUUID)
        Assert.Equal("200", Leer(sIni, "Cancelacion", "Codigo"))
        Assert.Equal(sHijo, Leer(sIni, "Cancelacion", "UuidPadre"))
        Assert.Equal(sUUID, Leer(Trabajo("CancelarConsultarDocumentosRelacionados", oReceptor, "Cancelacion/UUID=" & sHijo), "Cancelacion", "UuidHijo"))
    End Sub

    <Fact>
    Public Sub Motivo01SinCFDIRelacionadoSeRechazaSinLlamarAlPAC()
        Dim sUUID As String = oPAC.Timbrar(oEmisor.CFDI("XAXX010101000", "200.00"))
        Dim sIni As String = Trabajo("CancelarCFDI33", oEmisor, "Cancelacion/UUID=" & sUUID, "Cancelacion/MotivoCancealcion=01", "Cancelacion/CfdiRelacionado=-")
        Assert.Equal("E", Leer(sIni, "ACE", "Proceso"))
        Assert.Contains("motivo de cancelación 01", Leer(sIni, "ACE", "ERR"))
        Assert.False(File.Exists(Path.Combine(oPAC.Carpeta, sUUID & ".estado")))
    End Sub

    <Fact>
    Public Sub UUIDVacioODesconocidoSeRechaza()
        Dim sIni As String = Trabajo("CancelarCFDI33", oEmisor, "Cancelacion/MotivoCancealcion=02")
        Assert.Equal("No se ha asignado ningún CFDI para el proceso", Leer(sIni, "ACE", "ERR"))
        sIni = Trabajo("Cancelar", oEmisor, "Cancelacion/UUID=" & Guid.NewGuid().ToString().ToUpper())
        Assert.Equal("E", Leer(sIni, "ACE", "Proceso"))
        Assert.Contains("UUID no encontrado", Leer(sIni, "ACE", "ERR"))
    End Sub

    <Fact>
    Public Sub ContrasenyaIncorrectaDeLaLlave()
        Dim oCSD As New CSD(oEmisor.Rfc)
        Dim sUUID As String = oPAC.Timbrar(oEmisor.CFDI("XAXX010101000", "90.00"))
        Dim sIni As String = Trabajo("Cancelar", oCSD, "Certificado/Password=#equivocada#", "Cancelacion/UUID=" & sUUID)
        Assert.Equal("Contraseña Incorrecta", Leer(sIni, "Certificado", "Contrasenya"))
        Assert.StartsWith("No ha sido posible verificar el archivo de la llave del CSD. Error : ", Leer(sIni, "ACE", "ERR"))
        Assert.False(File.Exists(Path.Combine(Programa.Carpeta, oCSD.Key & ".pem")))
    End Sub

    <Fact>
    Public Sub LlaveDeOtroCSDNoCorrespondeYLaPropiaSi()
        Dim oCSD As New CSD(oEmisor.Rfc), oOtro As New CSD(oEmisor.Rfc)
        File.Copy(Path.Combine(oOtro.Carpeta, oOtro.Key), Path.Combine(oCSD.Carpeta, "ajena" & oOtro.Key))
        Dim sUUID As String = oPAC.Timbrar(oEmisor.CFDI("XAXX010101000", "70.00"))
        Dim sIni As String = Trabajo("Cancelar", oCSD, "Certificado/Llave=ajena" & oOtro.Key, "Cancelacion/UUID=" & sUUID)
        Assert.Equal("NO existe correspondencia entre el Certificado y la Clave Privada", Leer(sIni, "Certificado", "ClavePrivada"))
        Assert.Contains("La llave publica no parece pertenecer al CSD actual", Leer(sIni, "ACE", "ERR"))
        Assert.False(File.Exists(Path.Combine(oPAC.Carpeta, sUUID & ".estado")))
        sIni = Trabajo("Cancelar", oCSD, "Cancelacion/UUID=" & sUUID)
        Assert.Equal("Existe correspondencia entre el Certificado y la Clave Privada", Leer(sIni, "Certificado", "ClavePrivada"))
        Assert.Equal("201", Leer(sIni, "Cancelacion", "CodEstado"))
    End Sub
End Class
