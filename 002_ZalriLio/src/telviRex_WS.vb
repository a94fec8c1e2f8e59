' Connects an INI file to the ServiNube web service. Each public function reads request fields
' from sections of sArchivoIni and calls the matching MibeVan.Devices method, then writes the
' reply or an error message back into the MIBEVAN_Datos section. The ACE section's HTTPS key
' chooses between each HTTPS call and its Http counterpart. Each function returns True on failure
' and False on success, and every True return first stores Code 99 with the message under Response
' and Error. pfMIBEVAN also reports progress through pfaProceso and, for some exceptions, runs
' JSON, HTTPS and HTTP probes that add detail to the error text.
Imports System.IO
Imports System.Timers
Imports Newtonsoft.Json.Linq

''' <summary>
''' Exchanges requests with the ServiNube web service. Inputs are read from INI sections, and
''' replies are written to the MIBEVAN_Datos section of sArchivoIni.
''' </summary>
Module telviRex_WS
    Private Const grupo As String = "MIBEVAN" ' Grupo para generar los mensajes
    Private Const respuesta As String = "MIBEVAN_Datos" 'Grupo para guardar los datos de la respuesta

    ''' <summary>
    ''' Envia la solicitud de uso por medio del web service 2
    ''' </summary>
    ''' <param name="sOperacion">Operación a realizar</param>
    ''' <param name="sError">Texto con el error</param>
    ''' <returns>Boleano, TRUE: hubo error, FALSE: se realizó correctamente la operación</returns>
    Public Function pfMIBEVAN2(ByVal sOperacion As String, ByRef sError As String) As Boolean
        ' Dispatches on sOperacion to a single web-service call and stores its reply. An operation
        ' name that matches no Case makes no call, writes nothing to the INI and returns False.
        Dim sHtml As String
        Dim bHttps As Boolean

        ' Only the exact value "HTTP" selects the plain HTTP calls. A missing, empty or any other
        ' value uses HTTPS. The same rule is repeated in pfMIBEVAN and pfACE_WSs.
        bHttps = (pfwIni_Leer(sArchivoIni, "ACE", "HTTPS", "") <> "HTTP")

        Try
            Select Case sOperacion
                Case "MIBEVAN_Valida"
                    If bHttps Then sHtml = MibeVan.Devices.Valida() Else sHtml = MibeVan.Devices.ValidaHttp()
                    ' For the three validation operations, Code is written as 999 and DeviceKey as
                    ' "na" whatever the service returns. The service's actual answer is only
                    ' available as raw text under Response.
                    pfwIni_Guardar(sArchivoIni, respuesta, "Code", "999", False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "Response", sHtml, False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "DeviceKey", "na", False)

                Case "MIBEVAN_ValidaNE"
                    If bHttps Then sHtml = MibeVan.Devices.ValidaNE() Else sHtml = MibeVan.Devices.ValidaNE_Http()
                    pfwIni_Guardar(sArchivoIni, respuesta, "Code", "999", False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "Response", sHtml, False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "DeviceKey", "na", False)

                Case "MIBEVAN_Clie"
                    If bHttps Then sHtml = MibeVan.Devices.Clie() Else sHtml = MibeVan.Devices.ClieHttp()
                    pfwIni_Guardar(sArchivoIni, respuesta, "Code", "999", False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "Response", sHtml, False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "DeviceKey", "na", False)

                ' These four names share one branch, and sOperacion itself is passed to
                ' ACE_Manage, so the service receives the operation name as given.
                Case "MIBEVAN_Clientes", "MIBEVAN_Distribuidores", "MIBEVAN_Auth_Devices", "MIBEVAN_Auth_Companies"
                    Dim Request As New MibeVan.DalmeRia
                    Dim Response As MibeVan.AlreLor

                    ' The request payload is the byte content of this fixed path. If the file
                    ' cannot be read, ReadAllBytes throws and the Catch block records Code 99.
                    Request.Datos = File.ReadAllBytes("R:\Temp\nuevo1.txt")
                    If bHttps Then Response = MibeVan.Devices.ACE_Manage(Request, sOperacion) Else Response = MibeVan.Devices.ACE_ManageHttp(Request, sOperacion)
                    ' This branch writes ACE_Code and ACE_Response instead of Code and Response,
                    ' so Code and Response keep whatever an earlier call left there.
                    pfwIni_Guardar(sArchivoIni, respuesta, "ACE_Code", Response.Code, False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "ACE_Response", Response.Response, False)
            End Select

        Catch ex As Exception
            ' The message names the protocol that was chosen, so the INI shows whether HTTPS or
            ' HTTP failed.
            sError = $"Error al validar los datos en el servidor ServiNube, {If(bHttps, "HTTPS", "HTTP")}, error: {ex.Message}"
            ' The check compares the whole exception message text exactly, so it only fires when
            ' the runtime reports that Spanish wording. pfMIBEVAN also checks the English wording,
            ' and pfACE_WSs also accepts the form ending in a period.
            If ex.Message = "Se han producido uno o varios errores" Then
                sError &= ", es posible que el servidor no se encuentre disponible en este momento"
            End If
            ' Code 99 is the error marker that callers can read back from MIBEVAN_Datos. The
            ' returned True carries the same meaning.
            pfwIni_Guardar(sArchivoIni, respuesta, "Code", "99", False)
            pfwIni_Guardar(sArchivoIni, respuesta, "Response", sError, False)
            pfwIni_Guardar(sArchivoIni, respuesta, "Error", sError, False)
            Return True
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Envia el correo o la solicitud de uso por medio de un web service
    ''' </summary>
    ''' <param name="sOperacion">Operación a realizar, MIBEVAN_Enviar ó MIBEVAN_Solicitud</param>
    ''' <param name="sError">Texto con el error</param>
    ''' <returns>Boleano, TRUE: hubo error, FALSE: se realizó correctamente la operación</returns>
    Public Function pfMIBEVAN(ByVal sOperacion As String, ByRef sError As String) As Boolean
        ' Builds one request object from the MIBEVAN section, then validates, sends mail, or sends
        ' a usage request depending on sOperacion. It stores the reply fields in MIBEVAN_Datos
        ' after the Try block.
        Dim sHtml As String
        Dim sProceso As String
        Dim sDetalle As String
        Dim bHttps As Boolean
        ' Devices is created before the Try so that the Catch block can still pass it to the JSON
        ' probe. RespuestaWS starts as a new object, so the writes after the Try have an object to
        ' read even when no Case matched. In that case it writes the object's default values.
        Dim Devices As New MibeVan.DevicesViewModel
        Dim RespuestaWS As New MibeVan.RespuestaDevices

        ' sDetalle is the same for every progress call. sProceso changes at each step and is also
        ' placed in the error text, which shows the last step reached before an exception.
        sDetalle = "Enviando correo electrónico por medio de servinube.example"
        sProceso = "Cargando datos para el correo."
        ' MIBEVAN_Validar runs without the progress window. Every other operation shows it,
        ' starting at 0%.
        If sOperacion <> "MIBEVAN_Validar" Then pfaProceso(sDetalle, sProceso, 0, True)

        bHttps = (pfwIni_Leer(sArchivoIni, "ACE", "HTTPS", "") <> "HTTP")

        Try
            ' All request fields come from the MIBEVAN section. Receiver, Subject and Nomina also
            ' pass through CS_PonerAcentos to restore accented letters.
            Devices.Solicitante = pfwIni_Leer(sArchivoIni, grupo, "Solicitante", "")
            Devices.AppId = pfwIni_Leer(sArchivoIni, grupo, "AppId", "")
            Devices.Version = pfwIni_Leer(sArchivoIni, grupo, "Version", "")
            Devices.DeviceId = pfwIni_Leer(sArchivoIni, grupo, "DeviceId", "")
            Devices.DeviceAuth = pfwIni_Leer(sArchivoIni, grupo, "DeviceAuth", "")
            Devices.DeviceKey = pfwIni_Leer(sArchivoIni, grupo, "DeviceKey", "")
            Devices.DeviceKeyS = pfwIni_Leer(sArchivoIni, grupo, "DeviceKeyS", "")
            Devices.DeviceKeySAnt = pfwIni_Leer(sArchivoIni, grupo, "DeviceKeySAnt", "")
            Devices.CompanyId = pfwIni_Leer(sArchivoIni, grupo, "CompanyId", "")
            Devices.TaxId = pfwIni_Leer(sArchivoIni, grupo, "TaxId", "")
            Devices.TaxKey = pfwIni_Leer(sArchivoIni, grupo, "TaxKey", "")
            Devices.CompanyKey = pfwIni_Leer(sArchivoIni, grupo, "CompanyKey", "")
            Devices.CompanyAuth = pfwIni_Leer(sArchivoIni, grupo, "CompanyAuth", "")
            Devices.Sender = pfwIni_Leer(sArchivoIni, grupo, "Sender", "")
            Devices.Receiver = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, grupo, "Receiver", ""))
            Devices.ReceiverId = pfwIni_Leer(sArchivoIni, grupo, "ReceiverId", "")
            Devices.Subject = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, grupo, "Subject", ""))
            Devices.Nomina = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, grupo, "Nomina", ""))

            Select Case sOperacion
                ' The six keys written here are written again after the Try block from the same
                ' RespuestaWS.
                Case "MIBEVAN_Validar"
                    If bHttps Then
                        sProceso = "Cargando datos para el correo. WS Validar https."
                        RespuestaWS = MibeVan.Devices.Validar(Devices)
                    Else
                        sProceso = "Cargando datos para el correo. WS Validar http."
                        RespuestaWS = MibeVan.Devices.ValidarHttp(Devices)
                    End If
                    sProceso = "Guardando la respuesta. WS Validar."
                    pfwIni_Guardar(sArchivoIni, respuesta, "Code", RespuestaWS.Code, False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "Response", RespuestaWS.Response, False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "DeviceKey", RespuestaWS.DeviceKey, False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "EM_Code", RespuestaWS.EM_Code, False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "EM_Response", RespuestaWS.EM_Response, False)
                    pfwIni_Guardar(sArchivoIni, respuesta, "EM_CompanyId", RespuestaWS.EM_CompanyId, False)

                Case "MIBEVAN_Enviar"
                    Dim Adjuntos As New MibeVan.DatosConAdjuntos
                    Dim sData As String

                    ' Mensaje is read only for this operation. The other operations send no
                    ' message body field.
                    Devices.Mensaje = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, grupo, "Mensaje", ""))

                    sProceso = $"Enviando correo de: {Devices.Sender} a: {Devices.ReceiverId}"
                    ' Progress moves from 0 to 30 once the sender and recipient are known, before
                    ' any attachment is read.
                    pfaProceso(sDetalle, sProceso, 30, True)

                    ' An attachment is optional. An empty key or a path that does not exist sends
                    ' Nothing for that slot without raising an error.
                    sData = pfwIni_Leer(sArchivoIni, grupo, "Data1", "")
                    If Not String.IsNullOrEmpty(sData) AndAlso File.Exists(sData) Then
                        Adjuntos.Data1 = File.ReadAllBytes(sData)
                    Else
                        Adjuntos.Data1 = Nothing
                    End If

                    sData = pfwIni_Leer(sArchivoIni, grupo, "Data2", "")
                    If Not String.IsNullOrEmpty(sData) AndAlso File.Exists(sData) Then
                        Adjuntos.Data2 = File.ReadAllBytes(sData)
                    Else
                        Adjuntos.Data2 = Nothing
                    End If

                    If bHttps Then
                        sProceso = sProceso & " https"
                        RespuestaWS = MibeVan.Devices.Enviar(Devices, Adjuntos)
                    Else
                        sProceso = sProceso & " http"
                        RespuestaWS = MibeVan.Devices.EnviarHttp(Devices, Adjuntos)
                    End If

                    ' EN_Code 201 or 202 counts as delivered and gives the sender/recipient text.
                    ' Any other code, for example 500, gives "Correo enviado, código: 500."
                    sProceso = If(RespuestaWS.EN_Code = 201 Or RespuestaWS.EN_Code = 202, $"Correo enviado de: {Devices.Sender} a: {Devices.ReceiverId}", $"Correo enviado, código: {RespuestaWS.EN_Code}.")
                    pfaProceso(sDetalle, sProceso, 100, True)

                Case "MIBEVAN_Solicitud"
                    sProceso = "Cargando datos para el correo. WS Solicitud."
                    ' Starts from the DatosSolicitud data and then replaces the application and
                    ' device fields with the ones read from MIBEVAN.
                    Dim Devices_Auth As MibeVan.DatosAutorizacion = pfMIBEVAN_ActualizaDatos()
                    Dim Adjuntos As New MibeVan.DatosConAdjuntos
                    Dim sData As String

                    Devices_Auth.AppId = Devices.AppId
                    Devices_Auth.Version = Devices.Version
                    Devices_Auth.DeviceId = Devices.DeviceId
                    Devices_Auth.DeviceAuth = Devices.DeviceAuth
                    Devices_Auth.DeviceKey = Devices.DeviceKey
                    ' TipoRegistro and TipoSolicitud are read from MIBEVAN, not from
                    ' DatosSolicitud.
                    Devices_Auth.TipoRegistro = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, grupo, "TipoRegistro", ""))
                    Devices_Auth.TipoSolicitud = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, grupo, "TipoSolicitud", ""))

                    ' The comparison runs after CS_PonerAcentos. A stored value whose accented
                    ' letter arrived in the two-character form still matches "Autorización".
                    If Devices_Auth.TipoSolicitud = "Autorización" Then
                        sProceso = "Cargando datos para el correo. WS Autorización."
                        sProceso = $"Enviando autorización de uso al correo a: {Devices_Auth.Correo}"
                    Else
                        sProceso = "Enviando solicitud de uso a: soporte@servinube.example"
                    End If
                    pfaProceso(sDetalle, sProceso, 30, True)

                    sData = pfwIni_Leer(sArchivoIni, grupo, "Data1", "")
                    If Not String.IsNullOrEmpty(sData) AndAlso File.Exists(sData) Then
                        Adjuntos.Data1 = File.ReadAllBytes(sData)
                        ' Data1Txt and Data2Txt are only set when the matching file exists.
                        ' Otherwise they keep whatever pfMIBEVAN_ActualizaDatos left.
                        Devices_Auth.Data1Txt = pfwPath_Extencion(sData)
                    Else
                        Adjuntos.Data1 = Nothing
                    End If

                    sData = pfwIni_Leer(sArchivoIni, grupo, "Data2", "")
                    If Not String.IsNullOrEmpty(sData) AndAlso File.Exists(sData) Then
                        Adjuntos.Data2 = File.ReadAllBytes(sData)
                        Devices_Auth.Data2Txt = pfwPath_Extencion(sData)
                    Else
                        Adjuntos.Data2 = Nothing
                    End If

                    If bHttps Then
                        sProceso = sProceso & " https"
                        ' The request object sent here is Devices_Auth, not Devices, so Sender,
                        ' Receiver and Subject read above do not go into this call.
                        RespuestaWS = MibeVan.Devices.EnvioSolicitud(Devices_Auth, Adjuntos)
                    Else
                        sProceso = sProceso & " http"
                        RespuestaWS = MibeVan.Devices.EnvioSolicitudHttp(Devices_Auth, Adjuntos)
                    End If

                    ' The same 201/202 rule as in the Enviar case, but the success text names
                    ' neither sender nor recipient.
                    sProceso = If(RespuestaWS.EN_Code = 201 Or RespuestaWS.EN_Code = 202, "Correo enviado", $"Correo enviado, código: {RespuestaWS.EN_Code}.")
                    pfaProceso(sDetalle, sProceso, 100, True)
            End Select

        Catch ex As Exception
            ' The message records the step that failed through sProceso, for example "Enviando
            ' correo de: A a: B https".
            sError = $"Error al validar los datos en el servidor ServiNube, proceso: {sProceso} error: {ex.Message}"

            If ex.Message = "Se han producido uno o varios errores" Then
                sError &= ", es posible que el servidor no se encuentre disponible en este momento"
            End If
            ' Only the first level of InnerException is appended. Deeper nested exceptions are not
            ' added.
            If ex.InnerException IsNot Nothing Then
                sError &= ", " & ex.InnerException.Message
            End If
            ' The three probes run only for the English aggregate wording or a Newtonsoft.Json
            ' message. Each probe has its own Try, so one failing probe does not stop the others.
            ' For example, a JSON probe that returns text, an HTTPS probe that throws and an HTTP
            ' probe that returns an empty string append ", La prueba de Json fue Correcta., La
            ' prueba de HTTPS falló., La prueba de HTTP fue NULA."
            If ex.Message.Contains("One or more errors occurred") Or ex.Message.Contains("Newtonsoft.Json") Then
                Try
                    ' If ProbarJson throws, the ", La prueba de Json" label is never appended, and
                    ' only " falló." follows the earlier text.
                    Dim Resp As String = MibeVan.PruebaJson.ProbarJson(Devices)
                    sError &= ", La prueba de Json"
                    If String.IsNullOrEmpty(Resp) Then
                        sError &= " fue NULA."
                    Else
                        sError &= " fue Correcta."
                    End If
                Catch e As Exception
                    sError &= " falló."
                End Try

                Try
                    sError &= ", La prueba de HTTPS"
                    ' The HTTPS and HTTP probes append their label before the call, so their label
                    ' is present even when the call throws.
                    If String.IsNullOrEmpty(MibeVan.PruebaHttp.ProbarHttps(Devices.AppId, "Hola")) Then
                        sError &= " fue NULA."
                    Else
                        sError &= " fue Correcta."
                    End If
                Catch e As Exception
                    sError &= " falló."
                End Try

                Try
                    sError &= ", La prueba de HTTP"
                    If String.IsNullOrEmpty(MibeVan.PruebaHttp.ProbarHttp(Devices.AppId, "Hola")) Then
                        sError &= " fue NULA."
                    Else
                        sError &= " fue Correcta."
                    End If
                Catch e As Exception
                    sError &= " falló."
                End Try
            End If

            ' Every failure writes Code 99 and puts the full message in both Response and Error,
            ' the same way pfMIBEVAN2 and pfACE_WSs do.
            pfwIni_Guardar(sArchivoIni, respuesta, "Code", "99", False)
            pfwIni_Guardar(sArchivoIni, respuesta, "Response", sError, False)
            pfwIni_Guardar(sArchivoIni, respuesta, "Error", sError, False)
            Return True
        End Try

        ' On success, every operation except MIBEVAN_Validar shows 100% again with the
        ' sender/recipient text, including MIBEVAN_Solicitud.
        If sOperacion <> "MIBEVAN_Validar" Then
            sProceso = If(RespuestaWS.EN_Code = 201 Or RespuestaWS.EN_Code = 202, $"Correo enviado de: {Devices.Sender} a: {Devices.ReceiverId}", $"Correo enviado, código: {RespuestaWS.EN_Code}.")
            pfaProceso(sDetalle, sProceso, 100, True)
        End If

        ' These keys are written only after a successful call, because the Catch block has already
        ' returned True.
        pfwIni_Guardar(sArchivoIni, respuesta, "Code", RespuestaWS.Code, False)
        pfwIni_Guardar(sArchivoIni, respuesta, "Response", RespuestaWS.Response, False)
        pfwIni_Guardar(sArchivoIni, respuesta, "DeviceKey", RespuestaWS.DeviceKey, False)
        pfwIni_Guardar(sArchivoIni, respuesta, "EM_Code", RespuestaWS.EM_Code, False)
        pfwIni_Guardar(sArchivoIni, respuesta, "EM_Response", RespuestaWS.EM_Response, False)
        pfwIni_Guardar(sArchivoIni, respuesta, "EM_CompanyId", RespuestaWS.EM_CompanyId, False)
        ' EN_Code and EN_Response are stored only for the sending operations. Thread.Sleep then
        ' blocks the calling thread for 2000 ms before False is returned.
        If sOperacion <> "MIBEVAN_Validar" Then
            pfwIni_Guardar(sArchivoIni, respuesta, "EN_Code", RespuestaWS.EN_Code, False)
            pfwIni_Guardar(sArchivoIni, respuesta, "EN_Response", RespuestaWS.EN_Response, False)
            System.Threading.Thread.Sleep(2000)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends a usage-authorization request ("MIBEVAN_Solicita") or checks an earlier one
    ''' ("MIBEVAN_VerificaSolicitud"). It returns True on error, with the message in sError and in
    ''' Code=99, Response and Error of the MIBEVAN_Datos section. enProceso is always left False.
    ''' </summary>
    Public Function pfACE_WSs(ByVal sOperacion As String, ByRef sError As String, ByRef enProceso As Boolean) As Boolean
        ' Reads the request from the ACE and DatosRegistro sections, rejects incomplete data
        ' before any network call, then either submits a new request with attachments or checks an
        ' existing one.
        enProceso = False
        Dim sProceso As String = "Cargando datos para la solicitud"
        Dim xnom As String = "ACE"
        Dim sDetalle As String = pfwIni_Leer(sArchivoIni, xnom, "INI", "")
        Dim bHttps As Boolean = (pfwIni_Leer(sArchivoIni, "ACE", "HTTPS", "") <> "HTTP")
        Dim t_timer As New Timers.Timer(800)
        Dim t_Solicitud As New MibeVan.DatosSolicitud
        Dim t_Respuesta As New MibeVan.RespuestaDevices


        AddHandler t_timer.Elapsed, New ElapsedEventHandler(AddressOf TimerElapsed)

        Try
            t_Solicitud.AppId = pfwIni_Leer(sArchivoIni, xnom, "AppId", "")
            ' Double.Parse throws on an empty or non-numeric AppVersion, and the Catch block turns
            ' that into Code 99. Parsing follows the current culture, so the decimal separator
            ' depends on system settings.
            t_Solicitud.Version = Double.Parse(pfwIni_Leer(sArchivoIni, xnom, "AppVersion", ""))
            ' The ACE keys DeviceKey, DeviceKeyS and DeviceKeySAnt fill the request fields
            ' DeviceId, DeviceIdS and DeviceIdSAnt.
            t_Solicitud.DeviceId = pfwIni_Leer(sArchivoIni, xnom, "DeviceKey", "")
            t_Solicitud.DeviceIdS = pfwIni_Leer(sArchivoIni, xnom, "DeviceKeyS", "")
            t_Solicitud.DeviceIdSAnt = pfwIni_Leer(sArchivoIni, xnom, "DeviceKeySAnt", "")
            t_Solicitud.TipoSolicitud = pfwIni_Leer(sArchivoIni, xnom, "TipoSolicitud", "")
            t_Solicitud.Solicitud = pfwIni_Leer(sArchivoIni, xnom, "Solicitud", "")
            t_Solicitud.Mensaje = pfwIni_Leer(sArchivoIni, xnom, "Mensaje", "")
            t_Solicitud.DatoSolicitud = "DSA-2023"
            t_Solicitud.Equipo = pfwIni_Leer(sArchivoIni, xnom, "Equipo", "")
            ' From here on, xnom is DatosRegistro. Every later read, including those inside the
            ' Select Case branches, uses that section and not ACE.
            xnom = "DatosRegistro"
            t_Solicitud.RegistradoA = pfwIni_Leer(sArchivoIni, xnom, "RegistradoA", "")

            ' Any one condition rejects the request. For example, AppVersion "0.9" fails even when
            ' AppId, DeviceKeyS and RegistradoA are all present. Nothing is sent in that case, and
            ' the function returns True.
            If String.IsNullOrEmpty(t_Solicitud.AppId) Or
                            String.IsNullOrEmpty(t_Solicitud.DeviceIdS) Or
                            String.IsNullOrEmpty(t_Solicitud.RegistradoA) Or
                            t_Solicitud.Version < 1.0 Then
                sError = "ServiNube - Datos inválidos"
                pfwIni_Guardar(sArchivoIni, respuesta, "Code", "99", False)
                pfwIni_Guardar(sArchivoIni, respuesta, "Response", sError, False)
                pfwIni_Guardar(sArchivoIni, respuesta, "Error", sError, False)
                Return True
            End If

            ' All four attachment slots start as Nothing. MIBEVAN_VerificaSolicitud sends them
            ' unchanged, so a verification carries no files.
            Dim t_Adjuntos As New MibeVan.DatosConAdjuntos
            t_Adjuntos.Data1 = Nothing
            t_Adjuntos.Data2 = Nothing
            t_Adjuntos.Data3 = Nothing
            t_Adjuntos.Data4 = Nothing

            Select Case sOperacion
                Case "MIBEVAN_Solicita"
                    ' Rfc, RegimenFiscal and Cp on the main request are read only for a new
                    ' request. A verification sends them unset.
                    t_Solicitud.Rfc = pfwIni_Leer(sArchivoIni, xnom, "RFC", "")
                    t_Solicitud.RegimenFiscal = pfwIni_Leer(sArchivoIni, xnom, "RegimenFiscal", "")
                    t_Solicitud.Cp = pfwIni_Leer(sArchivoIni, xnom, "CP", "")

                    Dim t_InfoAdd As New MibeVan.DatosSolicitaInfoAdd
                    t_InfoAdd.Calle = pfwIni_Leer(sArchivoIni, xnom, "Calle", "")
                    t_InfoAdd.NoExt = pfwIni_Leer(sArchivoIni, xnom, "NoExt", "")
                    t_InfoAdd.NoInt = pfwIni_Leer(sArchivoIni, xnom, "NoInt", "")
                    t_InfoAdd.Colonia = pfwIni_Leer(sArchivoIni, xnom, "Colonia", "")
                    t_InfoAdd.Municipio = pfwIni_Leer(sArchivoIni, xnom, "Municipio", "")
                    t_InfoAdd.Ciudad = pfwIni_Leer(sArchivoIni, xnom, "Ciudad", "")
                    t_InfoAdd.Estado = pfwIni_Leer(sArchivoIni, xnom, "Estado", "")
                    t_InfoAdd.Cp = pfwIni_Leer(sArchivoIni, xnom, "Cp", "")
                    t_InfoAdd.Telefono = pfwIni_Leer(sArchivoIni, xnom, "Telefono", "")
                    t_InfoAdd.Correo = pfwIni_Leer(sArchivoIni, xnom, "Correo", "")

                    ' Correo falls back to the EMail key when empty. If both are empty, Correo
                    ' stays empty and the request is still sent.
                    If String.IsNullOrEmpty(t_InfoAdd.Correo) Then
                        t_InfoAdd.Correo = pfwIni_Leer(sArchivoIni, xnom, "EMail", "")
                    End If
                    t_InfoAdd.Giro = pfwIni_Leer(sArchivoIni, xnom, "Giro", "")
                    t_InfoAdd.Responsable = pfwIni_Leer(sArchivoIni, xnom, "Responsable", "")
                    t_Solicitud.datosSolicitaInfoAdd = t_InfoAdd

                    Dim t_FactA As New MibeVan.DatosSolicitaFacturarA
                    t_FactA.RegistradoA = pfwIni_Leer(sArchivoIni, xnom, "FAT_RegistradoA", "")
                    t_FactA.Rfc = pfwIni_Leer(sArchivoIni, xnom, "FAT_RFC", "")
                    t_FactA.RegimenFiscal = pfwIni_Leer(sArchivoIni, xnom, "FAT_RegimenFiscal", "")
                    t_FactA.Cp = pfwIni_Leer(sArchivoIni, xnom, "FAT_CP", "")
                    t_FactA.Correo = pfwIni_Leer(sArchivoIni, xnom, "FAT_Correo", "")
                    t_Solicitud.datosSolicitaFacturarA = t_FactA

                    Dim t_Pagos As New MibeVan.DatosSolicitaPago

                    t_Pagos.Distribuidor = pfwIni_Leer(sArchivoIni, xnom, "Distribuidor", "")
                    t_Pagos.FormaPago = pfwIni_Leer(sArchivoIni, xnom, "FormaPago", "")
                    t_Pagos.FechaFact = pfwIni_Leer(sArchivoIni, xnom, "FechaFact", "")
                    t_Pagos.NumeroFact = pfwIni_Leer(sArchivoIni, xnom, "NumeroFact", "")

                    Dim sdata As String = pfwIni_Leer(sArchivoIni, xnom, "ImpFact", "")
                    ' An empty ImpFact becomes 0. A non-numeric value makes CDbl throw, which ends
                    ' in Code 99.
                    If String.IsNullOrEmpty(sdata) Then sdata = "0"
                    t_Pagos.ImpFact = CDbl(sdata)

                    sdata = pfwIni_Leer(sArchivoIni, xnom, "ArchivoDeposito", "")
                    ' Path.GetExtension keeps the leading dot, so "C:\pagos\deposito.pdf" gives
                    ' TipoImagen ".pdf" and its bytes go to Data1. A missing file leaves both the
                    ' type and the slot unset.
                    If Not String.IsNullOrEmpty(sdata) AndAlso File.Exists(sdata) Then
                        t_Pagos.TipoImagen = Path.GetExtension(sdata)
                        t_Adjuntos.Data1 = File.ReadAllBytes(sdata)
                        sdata = ""
                    End If
                    sdata = pfwIni_Leer(sArchivoIni, xnom, "ArchivoDeposito2", "")
                    If Not String.IsNullOrEmpty(sdata) AndAlso File.Exists(sdata) Then
                        t_Pagos.TipoImagen2 = Path.GetExtension(sdata)
                        t_Adjuntos.Data2 = File.ReadAllBytes(sdata)
                        sdata = ""
                    End If
                    sdata = pfwIni_Leer(sArchivoIni, xnom, "ArchivoDeposito3", "")
                    If Not String.IsNullOrEmpty(sdata) AndAlso File.Exists(sdata) Then
                        t_Pagos.TipoImagen3 = Path.GetExtension(sdata)
                        t_Adjuntos.Data3 = File.ReadAllBytes(sdata)
                        sdata = ""
                    End If

                    sdata = pfwIni_Leer(sArchivoIni, xnom, "ArchivoDeposito3", "")
                    If Not String.IsNullOrEmpty(sdata) AndAlso File.Exists(sdata) Then
                        t_Pagos.TipoImagen3 = Path.GetExtension(sdata)
                        t_Adjuntos.Data3 = File.ReadAllBytes(sdata)
                        sdata = ""
                    End If

                    ' The constancia file fills the fourth slot and TipoImagen4, independently of
                    ' the three deposit files.
                    sdata = pfwIni_Leer(sArchivoIni, xnom, "ArchivoConstancia", "")
                    If Not String.IsNullOrEmpty(sdata) AndAlso File.Exists(sdata) Then
                        t_Pagos.TipoImagen4 = Path.GetExtension(sdata)
                        t_Adjuntos.Data4 = File.ReadAllBytes(sdata)
                        sdata = ""
                    End If
                    t_Solicitud.datosSolicitaPago = t_Pagos

                    If bHttps Then
                        sProceso = sProceso & " https"
                        ' The last argument is False for a new request and True for the
                        ' verification call below. That flag is the only difference between the
                        ' two uses of Solicita.
                        t_Respuesta = MibeVan.Devices.Solicita(t_Solicitud, t_Adjuntos, False)
                    Else
                        sProceso = sProceso & " http"
                        t_Respuesta = MibeVan.Devices.SolicitaHttp(t_Solicitud, t_Adjuntos, False)
                    End If

                ' A verification sends only the fields filled before the Select Case plus
                ' RegistradoA, with no tax, address, billing or payment data.
                Case "MIBEVAN_VerificaSolicitud"
                    If bHttps Then
                        sProceso = sProceso & " https"
                        t_Respuesta = MibeVan.Devices.Solicita(t_Solicitud, t_Adjuntos, True)
                    Else
                        sProceso = sProceso & " http"
                        t_Respuesta = MibeVan.Devices.SolicitaHttp(t_Solicitud, t_Adjuntos, True)
                    End If
            End Select
        Catch ex As Exception
            sError = $"Error al validar los datos en el servidor ServiNube, proceso: {sProceso}, error: {ex.Message}"
            ' Both the Spanish wording without a final period and the one with it add the hint
            ' that the server may be unavailable.
            If ex.Message = "Se han producido uno o varios errores" Or ex.Message = "Se han producido uno o varios errores." Then
                sError &= ", es posible que el servidor no se encuentre disponible en este momento"
            End If

            pfwIni_Guardar(sArchivoIni, respuesta, "Code", "99", False)
            pfwIni_Guardar(sArchivoIni, respuesta, "Response", sError, False)
            pfwIni_Guardar(sArchivoIni, respuesta, "Error", sError, False)
            Return True
        End Try

        ' When sOperacion matches no Case, t_Respuesta is still the new empty object, and its
        ' default values are written here.
        pfwIni_Guardar(sArchivoIni, respuesta, "Code", t_Respuesta.Code, False)
        pfwIni_Guardar(sArchivoIni, respuesta, "Response", t_Respuesta.Response, False)
        ' The reply's DeviceKey is stored under the key "User", not "DeviceKey" as in pfMIBEVAN.
        pfwIni_Guardar(sArchivoIni, respuesta, "User", t_Respuesta.DeviceKey, False)

        pfwIni_Guardar(sArchivoIni, respuesta, "EM_Response", t_Respuesta.EM_Response, False)
        pfwIni_Guardar(sArchivoIni, respuesta, "EN_Response", t_Respuesta.EN_Response, False)

        ' Code 101 stores CompanyId as SolicitudA. Otherwise EN_Code is stored only when Code is
        ' at least 300 and EN_Code is below 400. For example, Code 302 with EN_Code 201 writes
        ' EN_Code, while Code 200 writes neither key.
        If t_Respuesta.Code = 101 Then
            pfwIni_Guardar(sArchivoIni, respuesta, "SolicitudA", t_Respuesta.CompanyId, False)
        ElseIf t_Respuesta.Code >= 300 And t_Respuesta.EN_Code < 400 Then
            pfwIni_Guardar(sArchivoIni, respuesta, "EN_Code", t_Respuesta.EN_Code, False)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Handler attached to the Elapsed event of the timer in pfACE_WSs. It prints the event's
    ''' SignalTime to the console using the default DateTime-to-string conversion.
    ''' </summary>
    Public Sub TimerElapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        Dim timer1 As DateTime = e.SignalTime
        Console.WriteLine("TIME: " & timer1)
    End Sub

    Private Function pfMIBEVAN_AutorizaHtml() As String
        Dim sAut As String
        Return sAut
    End Function

    Private Function pfMIBEVAN_ActualizaDatos() As MibeVan.DatosAutorizacion
        Dim sGrupo As String = "DatosSolicitud"
        ' Missing keys come back as empty strings, and each value passes through CS_PonerAcentos
        ' before being stored on the request.
        Dim Solicitud As New MibeVan.DatosAutorizacion

        ' AppId and Version come from the MIBEVAN section through grupo, while every other field
        ' comes from DatosSolicitud. The caller overwrites both with the same MIBEVAN values
        ' anyway.
        Solicitud.AppId = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, grupo, "AppId", ""))
        Solicitud.Version = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, grupo, "Version", ""))
        Solicitud.Programa = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Programa", ""))
        Solicitud.TipoTxt = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Tipo", ""))
        Solicitud.Nombre = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Nombre", ""))
        Solicitud.Rfc = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "RFC", ""))
        Solicitud.RegimenFiscal = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "RegimenFiscal", ""))
        Solicitud.Calle = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Calle", ""))
        Solicitud.NoExt = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "NoExt", ""))
        Solicitud.NoInt = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "NoInt", ""))
        Solicitud.Colonia = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Colonia", ""))
        Solicitud.Municipio = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Municipio", ""))
        Solicitud.Ciudad = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Ciudad", ""))
        Solicitud.Estado = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Estado", ""))
        Solicitud.Cp = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CP", ""))
        Solicitud.Telefono = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Telefono", ""))
        Solicitud.Correo = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Correo", ""))
        Solicitud.Giro = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Giro", ""))
        Solicitud.Contacto = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "Contacto", ""))
        Solicitud.FoliosNombre = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "FoliosNombre", ""))
        Solicitud.FoliosRfc = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "FoliosRfc", ""))
        Solicitud.FoliosFolios = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "FoliosFolios", ""))
        Solicitud.CompraDistribuidor = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CompraDistribuidor", ""))
        Solicitud.CompraFormaPago = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CompraFormaPago", ""))
        Solicitud.CompraFecha = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CompraFecha", ""))
        Solicitud.CompraFactura = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CompraFactura", ""))
        Solicitud.CompraReferencia = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CompraReferencia", ""))
        Solicitud.CompraImporte = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CompraImporte", ""))
        Solicitud.CompraFoliosAdd = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CompraFoliosAdd", ""))
        Solicitud.CompraImporteFolios = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CompraImporteFolios", ""))
        Solicitud.CodigoSolicitud = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CodigoSolicitud", ""))
        Solicitud.CodigoAutirizacion = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "CodigoAutirizacion", ""))
        Solicitud.ApiKey = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "ApiKey", ""))
        Solicitud.FacturarANombre = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "FacturarANombre", ""))
        Solicitud.FacturarARfc = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "FacturarARfc", ""))
        Solicitud.FacturarARegimenFiscal = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "FacturarARegimenFiscal", ""))
        Solicitud.FacturarACp = CS_PonerAcentos(pfwIni_Leer(sArchivoIni, sGrupo, "FacturarACp", ""))

        Return Solicitud
    End Function

    ''' <summary>
    ''' Turns a short authorization code into display text, for example "SERV" into "Servidor" and
    ''' "RED" into "Terminal de Red". Any value not listed, such as "X", is returned unchanged.
    ''' </summary>
    Private Function pfACE_TipoAutoStr(ByVal sTipoSolicitud As String) As String
        Select Case sTipoSolicitud
            Case "MON", "MONOUSUARIO"
                pfACE_TipoAutoStr = "Monousuario"
            Case "SERV", "SERVIDOR"
                pfACE_TipoAutoStr = "Servidor"
            Case "RED"
                pfACE_TipoAutoStr = "Terminal de Red"
            Case "Folios"
                pfACE_TipoAutoStr = "Folios de Facturas para generar CFDI"
            Case Else
                pfACE_TipoAutoStr = sTipoSolicitud
        End Select
    End Function

    ''' <summary>
    ''' Each Replace works on the result of the previous one, so the order of the steps is the order
    ''' of substitution. vbTextCompare makes each match ignore letter case. The function leaves
    ''' other text as it is, so an input with nothing to replace comes back unchanged.
    ''' </summary>
    Public Function CS_PonerAcentos(ByVal sTxt As String) As String
        CS_PonerAcentos = Replace(sTxt, "Ã" & ChrW(&H81), "Á", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ã¡", "á", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ã‰", "É", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ã©", "é", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ã" & ChrW(&H8D), "Í", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ã" & ChrW(&H201C), "Ó", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ã³", "ó", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ãš", "Ú", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ãº", "ú", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ã‘", "Ñ", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ã±", "ñ", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ãœ", "Ü", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ã¼", "ü", , , vbTextCompare)
        CS_PonerAcentos = Replace(CS_PonerAcentos, "Ã" & ChrW(&HAD), "í", , , vbTextCompare)
    End Function
End Module
