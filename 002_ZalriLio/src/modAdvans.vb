Imports ZalriLio.ws40Advans
Imports ZalriLio.ws40AdvansCancelarCFDI
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates


''' <summary>
''' Sends CFDI documents to a remote stamping web service and records every result through
''' pfwIni_Guardar, so the ini file sArchivoIni carries both the inputs and the outputs between this
''' module and its caller. Each public entry point starts with subAdvansCargaInicial, which reads
''' the API key, RFC and client certificate and may widen the process-wide TLS settings. The entry
''' point then builds a SOAP client, or calls CFDIv40_Cancelar, and picks its work from the
''' sOperacion string. pfwsAdvans and pfwsAdvans40 share one stamp, cancel and query flow, while the
''' two CancelaCFDI functions cover the newer cancellation operations. A True result means failure,
''' with sError naming the step that failed, and progress goes to pfaProceso from the running iCont
''' counter.
''' </summary>
Module modAdvans

    ''' <summary>
    ''' Returns True on failure and False on success. sError is reset before each risky step, so an
    ''' exception caught later is appended to the step that was running. iCont is passed ByVal, so
    ''' the +21 after each service call and the increments made by subAdvansCargaInicial only move
    ''' this call's progress value, never the caller's counter. sArchivoXML is the input for Factura
    ''' and the output for Consulta. sDatos_CFDI is only recorded under ACE/CFDI_Generado after a
    ''' code 200 stamp.
    ''' </summary>
    Public Function pfwsAdvans40(ByVal sOperacion As String, ByVal sArchivoXML As String, ByVal iCont As Short, ByVal iMax As Short, ByVal dPMax As Double, ByVal sDatos_CFDI As String, ByRef sError As String) As Boolean
        sError = "Error al crear el timbrado Advans"
        ' The cancel wording is chosen up front so that a failure inside subAdvansCargaInicial is
        ' still reported with the right operation.
        If sOperacion = "Cancelar" Then sError = "Error al generar la cancelación del timbrado Advans"

        Dim sRFC As String = ""
        Dim API_KEY As String = ""
        Dim sArchivoCer As String = ""
        Dim cFolio_Fiscal As String = ""
        Dim sCons As String = ""
        ' ClieCer starts as an empty certificate and is replaced ByRef by the file loaded inside
        ' subAdvansCargaInicial.
        Dim ClieCer As X509Certificate = New X509Certificate

        ' Any setup failure jumps straight to ERR_Proceso before a client is created, with no web
        ' request made. Setup fails on an empty API key, a certificate file that is not found, or
        ' an exception while loading it or changing protocols.
        If subAdvansCargaInicial(sArchivoCer, API_KEY, sRFC, ClieCer, sOperacion, "Advans33", "CFDI", iCont, iMax, dPMax, sError) Then GoTo ERR_Proceso

        Try
            pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Creando WS Advans33 - Obtener Token")
            ' A fresh client is built on each call, and the client certificate and the RFC as user
            ' agent are attached before any request, so every operation below sends them.
            Dim objWS_Advans As advanswsdl = New advanswsdl()

            pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Creando WS Advans33 - Cargar Certificado")
            objWS_Advans.ClientCertificates.Add(ClieCer)
            objWS_Advans.UserAgent = sRFC

            ' Progress is dTPorc plus the share iCont/iMax of dPMax, and CInt rounds .5 to the
            ' even number. With dTPorc 0, iMax 100 and dPMax 50, the iCont of 25 left by setup
            ' gives 12.5, shown as 12. After the +21 that follows the service call, 46 gives 23.
            If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - generando operación " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))
            Select Case sOperacion
                Case "Factura"
                    pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Procesando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Procesando datos " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

                    Dim sFecha As String
                    Dim dFechaServ As Date

                    ' The server time saved by an earlier run under CFDI/Fecha_Advans is reused
                    ' when still usable, so consultar_hora is not called on every stamp. An empty
                    ' value leaves dFechaServ as Nothing, which for a Date is its minimum value.
                    sFecha = pfwIni_Leer(sArchivoIni, "CFDI", "Fecha_Advans")
                    dFechaServ = Nothing
                    If sFecha <> "" Then dFechaServ = CVFechaT(sFecha)

                    sFecha = pfwIni_Leer(sArchivoIni, "EMISOR", "FechaT")
                    ' The cached time is dropped when the invoice date from EMISOR/FechaT is later
                    ' than it, or when DateDiff counts two or more day boundaries between them. A
                    ' cache of day 10 at 12:00 and an invoice of day 9 at 08:00 give 1 and the
                    ' cache is kept, so none of the range checks below run. An invoice of day 10
                    ' at 13:00 forces a fresh query.
                    If dFechaServ > Nothing Then
                        Dim dFechaCFDI As Date
                        dFechaCFDI = CVFechaT(sFecha)
                        If dFechaCFDI > dFechaServ Then
                            dFechaServ = Nothing
                        Else
                            If DateDiff("d", dFechaCFDI, dFechaServ) >= 2 Then
                                dFechaServ = Nothing
                            End If
                        End If
                    End If

                    ' A fresh server time is fetched only when the cache was empty or dropped and
                    ' FechaT is present. With an empty FechaT the stamp goes ahead with no date
                    ' check at all.
                    If dFechaServ = Nothing And sFecha <> "" Then
                        Dim dFechaCFDI As Date
                        dFechaCFDI = CVFechaT(sFecha)

                        Dim objRespServTim As RespuestaConsultaHora
                        ' consultar_hora takes no API key. Its Hora value is turned into text and
                        ' parsed by CVFechaT.
                        objRespServTim = objWS_Advans.consultar_hora()
                        dFechaServ = CVFechaT(objRespServTim.Hora.ToString)
                        ' The raw server text is saved so that the next stamp can reuse it through
                        ' the cache test above.
                        pfwIni_Guardar(sArchivoIni, "CFDI", "Fecha_Advans", objRespServTim.Hora.ToString)

                        ' The invoice may not be later than the server time, and the comparison
                        ' uses the full date and time values.
                        If dFechaCFDI > dFechaServ Then
                            sError = "Fecha y hora de generación fuera de rango. La fecha de la factura no puede ser mayor a la fecha del servidor del PAC: " & pffFecha(dFechaServ, "FSLHC")
                            GoTo ERR_Proceso
                        End If

                        ' DateDiff with "d" counts calendar-day boundaries, not elapsed hours. An
                        ' invoice at day 1 23:00 against a server time of day 4 00:10 gives 3 and
                        ' is rejected, though only about 49 hours passed. Day 1 00:10 against day
                        ' 3 23:50 gives 2 and passes.
                        If DateDiff("d", dFechaCFDI, dFechaServ) >= 3 Then
                            sError = "Fecha y hora de generación fuera de rango. La fecha de la factura no puede ser menor a 72 horas contra fecha del servidor del PAC: " & pffFecha(dFechaServ, "FSLHC")
                            GoTo ERR_Proceso
                        End If
                    End If

                    sError = "Timbrado Advans, operación: " & sOperacion & ". Cargando XML."
                    ' The XML is only checked for existence, and its text is sent as read, with no
                    ' parsing.
                    If Not My.Computer.FileSystem.FileExists(sArchivoXML) Then
                        sError = "No se pueden localizar el archivo XML en: " & sArchivoXML
                        GoTo ERR_Proceso
                    End If

                    pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Enviando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Enviando datos " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

                    ' The whole file goes out as one string with API_KEY. The response carries a
                    ' Code plus either the stamp in Timbre or a Message.
                    Dim sArchivoTXT As String = System.IO.File.ReadAllText(sArchivoXML)
                    sError = "Timbrado Advans, operación: " & sOperacion & ". Enviado XML al Servidor Remoto para el timbrado."
                    Dim objRespTim As RespuestaTimbre = objWS_Advans.timbrar(API_KEY, sArchivoTXT)
                    ' This +21 stands for the remote call's share of the progress bar and only
                    ' advances this call's value.
                    iCont += 21

                    sError = "Timbrado Advans, operación: " & sOperacion & ". Generando Timbre."
                    pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Guardando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

                    ' Four outcomes are told apart. 200 takes the returned stamp. 307 reuses the
                    ' stamp an earlier 200 left under CFDI/Msj. 300 records the client URL under
                    ' CFDI/Sitio and fails. Any other code fails with its code and message
                    ' appended to sError. sFecha is reused from here on to hold the stamp text.
                    If objRespTim.Code = "200" Then 'IDENTIFICADOR GENERICO
                        sFecha = objRespTim.Timbre
                    ElseIf objRespTim.Code = "307" Then
                        sFecha = pfwIni_Leer(sArchivoIni, "CFDI", "Msj")
                    ElseIf objRespTim.Code = "300" Then
                        pfwIni_Guardar(sArchivoIni, "CFDI", "Sitio", objWS_Advans.Url)
                        sError = sError & vbNewLine & "Error # " & objRespTim.Code & "; " & objRespTim.Message
                        GoTo ERR_Proceso
                    Else
                        sError = sError & vbNewLine & "Error # " & objRespTim.Code & "; " & objRespTim.Message
                        GoTo ERR_Proceso
                    End If

                    ' The stamp text is written in gsPathApp as sNomArchivo plus .CFDI. For a 307
                    ' it is the Msj text, which was saved after CS_QuitarSaltos, so it can differ
                    ' from the raw Timbre that a 200 writes.
                    sArchivoTXT = gsPathApp & sNomArchivo & ".CFDI"
                    System.IO.File.WriteAllText(sArchivoTXT, sFecha)

                    sFecha = CS_QuitarSaltos(sFecha)
                    ' Msj and CFDI_Generado change only for a new stamp, so a 307 leaves them as
                    ' the earlier 200 set them. Codigo and the T marker under CFDI/Proceso are
                    ' written for both 200 and 307.
                    If objRespTim.Code = 200 Then
                        pfwIni_Guardar(sArchivoIni, "CFDI", "Msj", sFecha)
                        pfwIni_Guardar(sArchivoIni, "ACE", "CFDI_Generado", sDatos_CFDI)
                    End If

                    pfwIni_Guardar(sArchivoIni, "CFDI", "Codigo", objRespTim.Code)
                    pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "T")


                Case "Cancelar"
                    Dim sFecha As String
                    sFecha = pfwIni_Leer(sArchivoIni, "EMISOR", "FechaT")

                    ' The UUID to cancel comes from Cancelacion/UUID and is not checked for
                    ' emptiness in this branch.
                    Dim sCanUUID As String = pfwIni_Leer(sArchivoIni, "Cancelacion", "UUID")
                    Dim sAltN As String = pfwIni_Leer(sArchivoIni, "Certificado", "Certificado")
                    ' PEM copies of the certificate and key are expected in gsPathApp under the
                    ' names kept in Certificado/Certificado and Certificado/Llave, each with .pem
                    ' added. A stored name of emisor.cer gives emisor.cer.pem.
                    Dim sAlt As String = gsPathApp & sAltN & ".pem"

                    ' When the PEM is missing, pfCFD_ArchivoCer is asked to produce it. A True
                    ' result from it ends this call as a failure, keeping whatever sError it left.
                    If Not File.Exists(sAlt) Then If pfCFD_ArchivoCer(sError, sArchivoCer, sAlt, True) Then Return True

                    ' The second existence test covers the case where pfCFD_ArchivoCer returned
                    ' False but no file appeared.
                    If Not My.Computer.FileSystem.FileExists(sAlt) Then
                        sError = "No ha sido posible verificar el archivo del CSD, paso # 2"

                        If My.Computer.FileSystem.FileExists(sAlt) Then My.Computer.FileSystem.DeleteFile(sAlt)

                        Return True
                    End If

                    sAltN = pfwIni_Leer(sArchivoIni, "Certificado", "Llave")
                    Dim sAltP As String = gsPathApp & sAltN & ".pem"
                    ' The key PEM follows the same pattern through pfCFD_ArchivoKey, which is
                    ' given only sError.
                    If Not File.Exists(sAltP) Then If pfCFD_ArchivoKey(sError) Then Return True

                    ' A key PEM still missing after that attempt is recorded as a wrong password
                    ' under Certificado/Contrasenya. Both PEM files are then deleted, so the next
                    ' attempt rebuilds them from the start.
                    If Not My.Computer.FileSystem.FileExists(sAltP) Then
                        sError = "No ha sido posible verificar el archivo de la llave del CSD"

                        pfwIni_Guardar(sArchivoIni, "Certificado", "Contrasenya", "Contraseña Incorrecta")

                        If My.Computer.FileSystem.FileExists(sAlt) Then My.Computer.FileSystem.DeleteFile(sAlt)
                        If My.Computer.FileSystem.FileExists(sAltP) Then My.Computer.FileSystem.DeleteFile(sAltP)

                        Return True
                    End If

                    Dim binAlt As Byte() = System.IO.File.ReadAllBytes(sAlt)
                    Dim binAltP As Byte() = System.IO.File.ReadAllBytes(sAltP)

                    Dim sCertificado As String
                    ' The service receives the PEM texts, not the byte arrays.
                    sCertificado = System.IO.File.ReadAllText(sAlt)

                    Dim sLlave As String
                    sLlave = System.IO.File.ReadAllText(sAltP)

                    ' The arguments go in this order: API key, emitter RFC, UUID, the fixed values
                    ' "03" and an empty string, then the key and certificate PEM texts.
                    Dim objResp As RespuestaCancelacion = objWS_Advans.cancelar(API_KEY, sRFC, sCanUUID, "03", "", sLlave, sCertificado)
                    iCont += 21

                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

                    ' Acuse, code and message are saved before the code is judged, so the caller
                    ' can read them even when the cancellation fails.
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Acuse", objResp.Acuse)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "CodEstado", objResp.Code)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Mensaje", objResp.Message)

                    ' Both 200 and 201 count as success, and only then are the CFolio_ keys and
                    ' ACE/Proceso T written. Any other code returns True at once, so ERR_Proceso
                    ' adds no Err details.
                    If objResp.Code = 200 Or objResp.Code = 201 Then
                        pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_UUID", sCanUUID)
                        pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_Estado", objResp.Code)
                        pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_Msj", objResp.Acuse)

                        pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "T")
                    Else
                        sError = sError & ", " & objResp.Message
                        Return True
                    End If

                Case "Consulta"
                    ' Consulta writes the fetched XML to sArchivoXML, so a file already at that
                    ' path is refused rather than overwritten.
                    If My.Computer.FileSystem.FileExists(sArchivoXML) Then
                        sError = "El archivo XML ya existe, favor de verificar..."
                        GoTo ERR_Proceso
                    End If

                    cFolio_Fiscal = pfwIni_Leer(sArchivoIni, "CFDI", "UUID")
                    If cFolio_Fiscal = "" Then
                        sError = "Folio fiscal en blanco, favor de verificar.."
                        GoTo ERR_Proceso
                    End If

                    ' The UUID from CFDI/UUID is the only lookup value sent besides API_KEY.
                    Dim objResp As RespuestaConsulta = objWS_Advans.consultar_cfdi(API_KEY, cFolio_Fiscal)
                    iCont += 21

                    If boMostrarProceso Then pfaProceso("Cargando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

                    ' Only code 206 is accepted as a found document. Its Acuse holds the XML text
                    ' that is saved to disk and to CFDI/Msj.
                    If objResp.Code = 206 Then
                        sCons = objResp.Acuse
                    Else
                        sError = "Error # " & objResp.Code & "; " & objResp.Message
                        GoTo ERR_Proceso
                    End If

                    System.IO.File.WriteAllText(sArchivoXML, sCons)

                    pfwIni_Guardar(sArchivoIni, "CFDI", "Codigo", objResp.Code)
                    pfwIni_Guardar(sArchivoIni, "CFDI", "Msj", sCons)
                    pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "T")
                ' An unknown sOperacion fails only after setup has run, including any protocol
                ' changes setup applied.
                Case Else
                    sError = "No se reconoce el formato " & sOperacion
                    GoTo ERR_Proceso
            End Select


        Catch ex As Exception
            ' Adding vbNewLine and ex.Message puts the exception text under the last step
            ' description, so the message shows where the run stopped.
            sError = sError & vbNewLine + ex.Message
            GoTo ERR_Proceso
        End Try

        ' Reaching this line means the chosen branch ended without a GoTo or an early Return.
        Return False
ERR_Proceso:
        ' Err.Number and Err.Description are appended only when the Err object reports a nonzero
        ' number, and True is returned either way.
        If Err.Number <> 0 Then sError = sError & ", Error # " & CStr(Err.Number) & "; " & Err.Description
        Return True
    End Function
    ''' <summary>
    ''' Cancels or queries a CFDI through CFDIv40_Cancelar.Cancelacion.Cancelar instead of a client
    ''' built here, after checking the motive and the related folio. It uses the same
    ''' True-on-failure rule as pfwsAdvans40. Status goes to both Cancelacion/Proceso and
    ''' ACE/ProcesoAct, and ProcesoAct is overwritten at each step, so after a failure it names the
    ''' last step that began.
    ''' </summary>
    Public Function pfwsAdvansCancelaCFDIv40(ByVal sOperacion As String, ByVal sArchivoXML As String, ByVal iCont As Short, ByVal iMax As Short, ByVal dPMax As Double, ByVal sDatos_CFDI As String, ByRef sError As String) As Boolean
        sError = "Error al crear el cancelar CFDI v 40 - Advans"

        Dim sRFC As String = ""
        Dim API_KEY As String = ""
        Dim sArchivoCer As String = ""
        Dim ClieCer As X509Certificate = New X509Certificate

        ' Setup runs with group AdvansCancelaCFDI and handler Cancelacion, so its PAC_Timbrado,
        ' Proceso and SecurityProtocol keys land in that group.
        If subAdvansCargaInicial(sArchivoCer, API_KEY, sRFC, ClieCer, sOperacion, "AdvansCancelaCFDI", "Cancelacion", iCont, iMax, dPMax, sError) Then GoTo ERR_Proceso
        pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", $"ACE_CFDIv - {sOperacion} v40 3c")

        Try
            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Creando WS Advans Cancela CFDI - Obtener Token")
            pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", "Creando WS Advans Cancela CFDI - Obtener Token")

            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Creando WS Advans Cancela CFDI - Cargar Certificado")
            pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", "Creando WS Advans Cancela CFDI - Cargar Certificado")

            If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - generando operación " & sOperacion & " Advans", dTPorc + CInt(iCont / iMax * dPMax))

            ' The UUID is read before the operation test, so the status query gets it too.
            Dim sCanUUID As String = pfwIni_Leer(sArchivoIni, "Cancelacion", "UUID")

            Dim sCertificado = ""
            Dim sLlave = ""

            ' CancelarConsultarEstado skips loading key material, so sCertificado and sLlave stay
            ' empty strings for it.
            If sOperacion <> "CancelarConsultarEstado" Then

                sError = "Timbrado Advans, operación: " & sOperacion & ". Validando Certificados"
                pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", "Creando WS Advans Cancela CFDI - Validando Certificados")
                ' Every other operation needs a UUID, except
                ' CancelarConsultarAutorizacionesPendientes.
                If sCanUUID = "" And sOperacion <> "CancelarConsultarAutorizacionesPendientes" Then
                    sError = "No se ha asignado ningún CFDI para el proceso"
                    Return True
                End If

                pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", "Creando WS Advans Cancela CFDI - Validando Certificados (Cer PEM)")

                Dim sAltN As String = pfwIni_Leer(sArchivoIni, "Certificado", "Certificado")
                Dim sAlt As String = gsPathApp & sAltN & ".pem"


                ' The PEM is created on demand and checked twice, as in pfwsAdvans40's Cancelar
                ' branch.
                If Not File.Exists(sAlt) Then If pfCFD_ArchivoCer(sError, sArchivoCer, sAlt, True) Then Return True

                If Not My.Computer.FileSystem.FileExists(sAlt) Then
                    sError = "No ha sido posible verificar el archivo del CSD, paso # 2"

                    If My.Computer.FileSystem.FileExists(sAlt) Then My.Computer.FileSystem.DeleteFile(sAlt)

                    Return True
                End If

                pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", "Creando WS Advans Cancela CFDI - Validando Certificados (Key PEM)")

                sError = "Timbrado Advans, operación: " & sOperacion & ". Validando Llaves"
                sAltN = pfwIni_Leer(sArchivoIni, "Certificado", "Llave")
                Dim sAltP As String = gsPathApp & sAltN & ".pem"
                If Not File.Exists(sAltP) Then If pfCFD_ArchivoKey(sError) Then Return True

                ' A key PEM still missing marks the password as wrong and deletes both PEM files,
                ' so they are rebuilt on the next run.
                If Not My.Computer.FileSystem.FileExists(sAltP) Then
                    sError = "No ha sido posible verificar el archivo de la llave del CSD"

                    pfwIni_Guardar(sArchivoIni, "Certificado", "Contrasenya", "Contraseña Incorrecta")

                    If My.Computer.FileSystem.FileExists(sAlt) Then My.Computer.FileSystem.DeleteFile(sAlt)
                    If My.Computer.FileSystem.FileExists(sAltP) Then My.Computer.FileSystem.DeleteFile(sAltP)

                    Return True
                End If

                sError = "Timbrado Advans, operación: " & sOperacion & ". Cargando Certificado y LLaves"
                Dim binAlt As Byte() = System.IO.File.ReadAllBytes(sAlt)
                Dim binAltP As Byte() = System.IO.File.ReadAllBytes(sAltP)

                sCertificado = System.IO.File.ReadAllText(sAlt)

                sLlave = System.IO.File.ReadAllText(sAltP)


            End If

            pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", "Creando WS Advans Cancela CFDI - Procesando datos")

            sError = "Timbrado Advans, operación: " & sOperacion & ". Procesando datos " & sOperacion
            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Procesando datos " & sOperacion)
            If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Procesando datos " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

            ' Total is read with "0" as the last argument and passed on as text.
            Dim sTotal = pfwIni_Leer(sArchivoIni, "Cancelacion", "Total", "0")
            Dim sMotivo = pfwIni_Leer(sArchivoIni, "Cancelacion", "MotivoCancealcion")

            ' Only motives 01 to 04 are accepted. An empty or other value fails before any request
            ' is made.
            If sMotivo = "" Or (sMotivo <> "01" And sMotivo <> "02" And sMotivo <> "03" And sMotivo <> "04") Then
                sError = "No ha sido posible verificar el motivo de la cancelación"
                Return True
            End If

            Dim sFolioSust = pfwIni_Leer(sArchivoIni, "Cancelacion", "CfdiRelacionado")
            ' A lone hyphen in CfdiRelacionado is treated as no related folio.
            If sFolioSust = "-" Then sFolioSust = ""

            ' Motive 01 requires a related folio, while the other accepted motives may go without
            ' one.
            If sMotivo = "01" And sFolioSust = "" Then
                sError = "No ha sido posible verificar el CFDI relacionado con el motivo de cancelación 01 - Comprobantes emitidos con errores con relación."
                Return True
            End If

            ' sSimularError becomes "ws" when CFDI/33alt is "alt" or "ws", or when ACE/WS33 is
            ' "Si". Otherwise it keeps the 33alt value as read and is passed on unchanged.
            Dim sSimularError = pfwIni_Leer(sArchivoIni, "CFDI", "33alt")
            If sSimularError = "alt" Or sSimularError = "ws" Then
                sSimularError = "ws"
            ElseIf pfwIni_Leer(sArchivoIni, "ACE", "WS33") = "Si" Then
                sSimularError = "ws"
            End If

            ' Hyphens are removed from the receiver RFC, so ABC-010101-XY1 is sent as
            ' ABC010101XY1.
            Dim sCteReceptor = pfwIni_Leer(sArchivoIni, "Cancelacion", "RfcReceptor").Replace("-", "")

            pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", "Creando WS Advans Cancela CFDI - Procesando solicitud")

            ' Everything goes out in one call, including the possibly empty PEM texts. sOperacion
            ' itself is not passed, so the operation name only decides which checks ran above.
            Dim objCanCFDI_40 = CFDIv40_Cancelar.Cancelacion.Cancelar(API_KEY, sRFC, sCteReceptor, sCanUUID, sCertificado, sLlave, sTotal, sMotivo, sFolioSust, sSimularError)

            pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", "Creando WS Advans Cancela CFDI - cargando validación")
            ' Code, message, acuseSAT and detail are saved before the code is judged, so they are
            ' kept even on failure.
            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Codigo", objCanCFDI_40.code)
            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Msj", objCanCFDI_40.message)
            pfwIni_Guardar(sArchivoIni, "Cancelacion", "ID", objCanCFDI_40.acuseSAT)
            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Detalle", objCanCFDI_40.detail)

            ' Only code -100 is treated as a failure here. Any other code ends with Proceso set to
            ' T and a False result.
            If objCanCFDI_40.code = -100 Then
                sError = $"Código: {objCanCFDI_40.code}, {objCanCFDI_40.message}"
                Return True
            End If

            pfwIni_Guardar(sArchivoIni, "ACE", "ProcesoAct", "Creando WS Advans Cancela CFDI - terminando")
            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "T")
            pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "T")


        Catch ex As Exception
            ' During CancelarCFDI33, an exception whose message equals this exact text is turned
            ' into a recorded code 101 with empty ID and detail and reported as success. Any other
            ' exception, or the same text under another operation, fails normally.
            If sOperacion = "CancelarCFDI33" And ex.Message = "El UUID ya cuenta con una solicitud de cancelación" Then
                pfwIni_Guardar(sArchivoIni, "Cancelacion", "Codigo", "101")
                pfwIni_Guardar(sArchivoIni, "Cancelacion", "Msj", "El UUID ya cuenta con una solicitud de cancelación")
                pfwIni_Guardar(sArchivoIni, "Cancelacion", "ID", "")
                pfwIni_Guardar(sArchivoIni, "Cancelacion", "Detalle", "")
                pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "T")
                pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "T")

                Return False
            End If

            sError = sError & vbNewLine + ex.Message
            GoTo ERR_Proceso
        End Try

        Return False
ERR_Proceso:
        If Err.Number <> 0 Then sError = sError & ", Error # " & CStr(Err.Number) & "; " & Err.Description
        Return True
    End Function

    ''' <summary>
    ''' Runs one of five cancellation-related operations on an advanscfdicancelacion client, sending
    ''' the certificate and key as PEM text inside request objects. Each branch records Codigo and
    ''' Msj plus its own result keys under Cancelacion. The shared T markers are written after the
    ''' Select only when a branch completes, and True again means failure.
    ''' </summary>
    Public Function pfwsAdvans33CancelaCFDI(ByVal sOperacion As String, ByVal sArchivoXML As String, ByVal iCont As Short, ByVal iMax As Short, ByVal dPMax As Double, ByVal sDatos_CFDI As String, ByRef sError As String) As Boolean
        sError = "Error al crear el cancelar CFDI Advans"

        Dim sRFC As String = ""
        Dim API_KEY As String = ""
        Dim sArchivoCer As String = ""
        Dim ClieCer As X509Certificate = New X509Certificate

        ' Setup uses the same group and handler as the v40 cancellation, so both share their ini
        ' keys.
        If subAdvansCargaInicial(sArchivoCer, API_KEY, sRFC, ClieCer, sOperacion, "AdvansCancelaCFDI", "Cancelacion", iCont, iMax, dPMax, sError) Then GoTo ERR_Proceso

        Try
            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Creando WS Advans Cancela CFDI - Obtener Token")
            Dim objWS_AdvansCancelaCFDI As advanscfdicancelacion = New advanscfdicancelacion()

            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Creando WS Advans Cancela CFDI - Cargar Certificado")
            ' The client certificate and the RFC as user agent go on the client before the first
            ' request.
            objWS_AdvansCancelaCFDI.ClientCertificates.Add(ClieCer)
            objWS_AdvansCancelaCFDI.UserAgent = sRFC

            If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - generando operación " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))

            ' sUUID is sent as Uuid for cancel, authorize and related-document calls, and as Id
            ' for the status query.
            Dim sUUID As String = pfwIni_Leer(sArchivoIni, "Cancelacion", "UUID")

            ' These stay empty for CancelarConsultarEstado, which sends no key material.
            Dim binKey As Byte() = Nothing
            Dim binCer As Byte() = Nothing
            Dim sCer = ""
            Dim sKey = ""

            If sOperacion <> "CancelarConsultarEstado" Then

                sError = "Timbrado Advans33, operación: " & sOperacion & ". Validando certificados"
                ' A UUID is required for every operation except the pending-authorizations query.
                If sUUID = "" And sOperacion <> "CancelarConsultarAutorizacionesPendientes" Then
                    sError = "No se ha asignado ningún CFDI para el proceso"
                    Return True
                End If

                Dim sCertificado = pfwIni_Leer(sArchivoIni, "Certificado", "Certificado")
                Dim sArchivoCERPEM = gsPathApp & sCertificado & ".pem"
                ' The certificate PEM is created on demand by pfCFD_ArchivoCer and checked again
                ' after, as in the other cancel paths.
                If Not File.Exists(sArchivoCERPEM) Then If pfCFD_ArchivoCer(sError, sArchivoCer, sArchivoCERPEM, True) Then Return True

                If Not My.Computer.FileSystem.FileExists(sArchivoCERPEM) Then
                    sError = "No ha sido posible verificar el archivo del CSD, paso # 2"

                    If My.Computer.FileSystem.FileExists(sArchivoCERPEM) Then My.Computer.FileSystem.DeleteFile(sArchivoCERPEM)

                    Return True
                End If

                sError = "Timbrado Advans33, operación: " & sOperacion & ". Validando Llaves"
                sCertificado = pfwIni_Leer(sArchivoIni, "Certificado", "Llave")
                Dim sArchivoKEYPEM = gsPathApp & sCertificado & ".pem"
                If Not File.Exists(sArchivoKEYPEM) Then If pfCFD_ArchivoKey(sError) Then Return True

                ' A key PEM still missing marks the password as wrong and deletes both PEM files
                ' so they are rebuilt.
                If Not My.Computer.FileSystem.FileExists(sArchivoKEYPEM) Then
                    sError = "No ha sido posible verificar el archivo de la llave del CSD"

                    pfwIni_Guardar(sArchivoIni, "Certificado", "Contrasenya", "Contraseña Incorrecta")

                    If My.Computer.FileSystem.FileExists(sArchivoCERPEM) Then My.Computer.FileSystem.DeleteFile(sArchivoCERPEM)
                    If My.Computer.FileSystem.FileExists(sArchivoKEYPEM) Then My.Computer.FileSystem.DeleteFile(sArchivoKEYPEM)
                    Return True
                End If

                sError = "Timbrado Advans33, operación: " & sOperacion & ". Cargando LLaves y Certficiados"
                binCer = System.IO.File.ReadAllBytes(sArchivoCERPEM)
                binKey = System.IO.File.ReadAllBytes(sArchivoKEYPEM)

                ' Only the PEM texts reach the request objects below.
                sCer = System.IO.File.ReadAllText(sArchivoCERPEM)
                sKey = System.IO.File.ReadAllText(sArchivoKEYPEM)
            End If

            sError = "Timbrado Advans33, operación: " & sOperacion & ". Procesando datos " & sOperacion
            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Procesando datos " & sOperacion)
            If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Procesando datos " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))

            Select Case sOperacion
                Case "CancelarCFDI33"
                    Dim objCancelar As CancelarRequest = New CancelarRequest
                    objCancelar.PrivateKeyPem = sKey
                    objCancelar.PublicKeyPem = sCer
                    objCancelar.Uuid = sUUID
                    ' RfcReceptor is sent as read, without the hyphen removal the v40 path
                    ' applies, and Total is sent with no default.
                    objCancelar.RfcReceptor = pfwIni_Leer(sArchivoIni, "Cancelacion", "RfcReceptor")
                    objCancelar.Total = pfwIni_Leer(sArchivoIni, "Cancelacion", "Total")

                    sError = "Timbrado Advans33, operación: " & sOperacion & ". Enviando datos " & sOperacion
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Enviando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Enviando datos " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))
                    Dim objRespCan As CancelarResponse = objWS_AdvansCancelaCFDI.Cancelar(objCancelar)
                    ' This +21 is the remote call's share of the progress value, local to this
                    ' call.
                    iCont += 21

                    sError = "Timbrado Advans, operación: " & sOperacion & ". Generando Timbre."
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Guardando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))

                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Codigo", objRespCan.Code)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Msj", objRespCan.Message)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "ID", objRespCan.Id)
                    ' A null Detail is saved as an empty string, so the key is always written.
                    If objRespCan.Detail Is Nothing Then
                        pfwIni_Guardar(sArchivoIni, "Cancelacion", "Detalle", "")
                    Else
                        pfwIni_Guardar(sArchivoIni, "Cancelacion", "Detalle", objRespCan.Detail)
                    End If

                Case "CancelarConsultarEstado"
                    Dim objCancelar As ConsultarEstadoRequest = New ConsultarEstadoRequest()
                    ' The status query sends only the stored UUID as Id.
                    objCancelar.Id = sUUID

                    sError = "Timbrado Advans33, operación: " & sOperacion & ". Enviando datos " & sOperacion
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Enviando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Enviando datos " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))
                    Dim objRespCan As ConsultarEstadoResponse = objWS_AdvansCancelaCFDI.ConsultarEstado(objCancelar)
                    iCont += 21

                    sError = "Timbrado Advans, operación: " & sOperacion & ". Generando Timbre."
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Guardando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))

                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Codigo", objRespCan.Code)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Msj", objRespCan.Message)
                    ' Only AcuseSAT is checked for null, while Detail is saved as returned.
                    If objRespCan.AcuseSAT Is Nothing Then
                        pfwIni_Guardar(sArchivoIni, "Cancelacion", "AcuseSAT", "")
                    Else
                        pfwIni_Guardar(sArchivoIni, "Cancelacion", "AcuseSAT", objRespCan.AcuseSAT)
                    End If
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Detalle", objRespCan.Detail)
                Case "CancelarConsultarAutorizacionesPendientes"
                    Dim objCancelar As SimpleKeysRequest = New SimpleKeysRequest
                    objCancelar.PrivateKeyPem = sKey
                    objCancelar.PublicKeyPem = sCer

                    sError = "Timbrado Advans33, operación: " & sOperacion & ". Enviando datos " & sOperacion
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Enviando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Enviando datos " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))
                    Dim objRespCan As ConsultarAutorizacionesPendientesResponse = objWS_AdvansCancelaCFDI.ConsultarAutorizacionesPendientes(objCancelar)
                    iCont += 21

                    sError = "Timbrado Advans, operación: " & sOperacion & ". Generando Timbre."
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Guardando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))

                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Codigo", objRespCan.Code)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Msj", objRespCan.Message)
                    ' The whole folio list is saved under one key as returned.
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "ListaFolios", objRespCan.ListaFolios)
                Case "AutorizarCancelacion"
                    Dim objCancelar As AutorizarCancelacionRequest = New AutorizarCancelacionRequest
                    objCancelar.PrivateKeyPem = sKey
                    objCancelar.PublicKeyPem = sCer
                    objCancelar.Uuid = sUUID
                    ' Respuesta is forwarded from the ini file with no validation here.
                    objCancelar.Respuesta = pfwIni_Leer(sArchivoIni, "Cancelacion", "Respuesta") 'Aceptacion'Rechazo

                    sError = "Timbrado Advans33, operación: " & sOperacion & ". Enviando datos " & sOperacion
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Enviando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Enviando datos " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))
                    Dim objRespCan As SimpleResponse = objWS_AdvansCancelaCFDI.AutorizarCancelacion(objCancelar)
                    iCont += 21

                    sError = "Timbrado Advans, operación: " & sOperacion & ". Generando Timbre."
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Guardando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))

                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Codigo", objRespCan.Code)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Msj", objRespCan.Message)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Detalle", objRespCan.Detail)
                Case "CancelarConsultarDocumentosRelacionados"
                    Dim objCancelar As ConsultarDocumentosRelacionadosRequest = New ConsultarDocumentosRelacionadosRequest
                    objCancelar.PrivateKeyPem = sKey
                    objCancelar.PublicKeyPem = sCer
                    objCancelar.Uuid = sUUID

                    sError = "Timbrado Advans33, operación: " & sOperacion & ". Enviando datos " & sOperacion
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Enviando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Enviando datos " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))
                    Dim objRespCan As ConsultarDocumentosRelacionadosResponse = objWS_AdvansCancelaCFDI.ConsultarDocumentosRelacionados(objCancelar)
                    iCont += 21

                    sError = "Timbrado Advans, operación: " & sOperacion & ". Generando Timbre."
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "Guardando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans33", dTPorc + CInt((iCont / iMax) * dPMax))

                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Codigo", objRespCan.Code)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Msj", objRespCan.Message)
                    ' Parent and child UUIDs are saved under separate keys as returned.
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "UuidPadre", objRespCan.UuidPadre)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "UuidHijo", objRespCan.UuidHijo)

                ' An unknown operation gets here only after the UUID and PEM checks above, since
                ' those run for anything other than CancelarConsultarEstado.
                Case Else
                    sError = "No se reconoce el formato " & sOperacion
                    GoTo ERR_Proceso
            End Select

            ' Every failing path skips these T markers, so they signal that a branch completed.
            pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "T")
            pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "T")

        Catch ex As Exception
            ' This matches the v40 function: the exact pending-request message during
            ' CancelarCFDI33 is saved as code 101 and returns success.
            If sOperacion = "CancelarCFDI33" And ex.Message = "El UUID ya cuenta con una solicitud de cancelación" Then
                pfwIni_Guardar(sArchivoIni, "Cancelacion", "Codigo", "101")
                pfwIni_Guardar(sArchivoIni, "Cancelacion", "Msj", "El UUID ya cuenta con una solicitud de cancelación")
                pfwIni_Guardar(sArchivoIni, "Cancelacion", "ID", "")
                pfwIni_Guardar(sArchivoIni, "Cancelacion", "Detalle", "")
                pfwIni_Guardar(sArchivoIni, "Cancelacion", "Proceso", "T")
                pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "T")

                Return False
            End If

            sError = sError & vbNewLine + ex.Message
            GoTo ERR_Proceso
        End Try

        Return False
ERR_Proceso:
        If Err.Number <> 0 Then sError = sError & ", Error # " & CStr(Err.Number) & "; " & Err.Description
        Return True
    End Function

    ''' <summary>
    ''' Follows the same stamp, cancel and query flow as pfwsAdvans40, using ws40Advans.advanswsdl
    ''' by its full name. The client is created after a "Verificando Protocolos" status. An
    ''' unrecognized stamp code replaces sError instead of appending to it.
    ''' </summary>
    Public Function pfwsAdvans(ByVal sOperacion As String, ByVal sArchivoXML As String, ByVal iCont As Short, ByVal iMax As Short, ByVal dPMax As Double, ByVal sDatos_CFDI As String, ByRef sError As String) As Boolean
        sError = "Error al crear el timbrado Advans"

        Dim sRFC As String = ""
        Dim API_KEY As String = ""
        Dim sArchivoCer As String = ""
        Dim cFolio_Fiscal As String = ""
        Dim sCons As String = ""
        Dim ClieCer As X509Certificate = New X509Certificate

        If subAdvansCargaInicial(sArchivoCer, API_KEY, sRFC, ClieCer, sOperacion, "Advans", "CFDI", iCont, iMax, dPMax, sError) Then GoTo ERR_Proceso

        Try
            pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Verificando Protocolos")
            If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Validando operación " & sOperacion & " (Verificando Protocolos) Advans", dTPorc + CInt((iCont / iMax) * dPMax))

            ' The certificate and RFC go on the client before any request, as in pfwsAdvans40.
            Dim objWS_Advans As ws40Advans.advanswsdl = New ws40Advans.advanswsdl()
            objWS_Advans.ClientCertificates.Add(ClieCer)
            objWS_Advans.UserAgent = sRFC

            Select Case sOperacion
                Case "Factura"
                    pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Procesando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Procesando datos " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

                    Dim sFecha As String
                    Dim dFechaServ As Date

                    ' The cached server time is reused under the same rules as in pfwsAdvans40.
                    sFecha = pfwIni_Leer(sArchivoIni, "CFDI", "Fecha_Advans")
                    dFechaServ = Nothing
                    If sFecha <> "" Then dFechaServ = CVFechaT(sFecha)

                    sFecha = pfwIni_Leer(sArchivoIni, "EMISOR", "FechaT")
                    ' A cached time earlier than the invoice, or two or more day boundaries after
                    ' it, is dropped and fetched again.
                    If dFechaServ > Nothing Then
                        Dim dFechaCFDI As Date
                        dFechaCFDI = CVFechaT(sFecha)
                        If dFechaCFDI > dFechaServ Then
                            dFechaServ = Nothing
                        Else
                            If DateDiff("d", dFechaCFDI, dFechaServ) >= 2 Then
                                dFechaServ = Nothing
                            End If
                        End If
                    End If

                    ' With no usable cache, a fresh time is fetched and saved under
                    ' CFDI/Fecha_Advans, but only when FechaT is present.
                    If dFechaServ = Nothing And sFecha <> "" Then
                        Dim dFechaCFDI As Date
                        dFechaCFDI = CVFechaT(sFecha)

                        Dim objRespServTim As RespuestaConsultaHora
                        objRespServTim = objWS_Advans.consultar_hora()
                        dFechaServ = CVFechaT(objRespServTim.Hora.ToString)
                        pfwIni_Guardar(sArchivoIni, "CFDI", "Fecha_Advans", objRespServTim.Hora.ToString)

                        If dFechaCFDI > dFechaServ Then
                            sError = "Fecha y hora de generación fuera de rango. La fecha de la factura no puede ser mayor a la fecha del servidor del PAC: " & pffFecha(dFechaServ, "FSLHC")
                            GoTo ERR_Proceso
                        End If

                        ' DateDiff counts day boundaries, so three boundaries reject the invoice
                        ' even when fewer than 72 hours passed.
                        If DateDiff("d", dFechaCFDI, dFechaServ) >= 3 Then
                            sError = "Fecha y hora de generación fuera de rango. La fecha de la factura no puede ser menor a 72 horas contra fecha del servidor del PAC: " & pffFecha(dFechaServ, "FSLHC")
                            GoTo ERR_Proceso
                        End If
                    End If

                    If Not My.Computer.FileSystem.FileExists(sArchivoXML) Then
                        sError = "No se pueden localizar el archivo XML en: " & sArchivoXML
                        GoTo ERR_Proceso
                    End If

                    pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Enviando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Enviando datos " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

                    Dim sArchivoTXT As String = System.IO.File.ReadAllText(sArchivoXML)
                    ' The file text and API_KEY are the whole request, and the +21 below is local
                    ' to this call.
                    Dim objRespTim As RespuestaTimbre = objWS_Advans.timbrar(API_KEY, sArchivoTXT)
                    iCont += 21

                    pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Guardando datos " & sOperacion)
                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

                    ' 200 uses the new stamp, 307 reuses CFDI/Msj, 300 saves the URL and fails,
                    ' and any other code fails with only its own code and message.
                    If objRespTim.Code = "200" Then 'IDENTIFICADOR GENERICO
                        sFecha = objRespTim.Timbre
                    ElseIf objRespTim.Code = "307" Then
                        sFecha = pfwIni_Leer(sArchivoIni, "CFDI", "Msj")
                    ElseIf objRespTim.Code = "300" Then
                        pfwIni_Guardar(sArchivoIni, "CFDI", "Sitio", objWS_Advans.Url)
                        sError = sError & vbNewLine & "Error # " & objRespTim.Code & "; " & objRespTim.Message
                        GoTo ERR_Proceso
                    Else
                        sError = "Error # " & objRespTim.Code & "; " & objRespTim.Message
                        GoTo ERR_Proceso
                    End If

                    ' The stamp is written to gsPathApp as sNomArchivo plus .CFDI, and a 307
                    ' writes the earlier Msj text.
                    sArchivoTXT = gsPathApp & sNomArchivo & ".CFDI"
                    System.IO.File.WriteAllText(sArchivoTXT, sFecha)

                    sFecha = CS_QuitarSaltos(sFecha)
                    ' Msj and CFDI_Generado change only on a new 200 stamp.
                    If objRespTim.Code = 200 Then
                        pfwIni_Guardar(sArchivoIni, "CFDI", "Msj", sFecha)
                        pfwIni_Guardar(sArchivoIni, "ACE", "CFDI_Generado", sDatos_CFDI)
                    End If

                    pfwIni_Guardar(sArchivoIni, "CFDI", "Codigo", objRespTim.Code)
                    pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "T")

                Case "Cancelar"
                    Dim sFecha As String
                    sFecha = pfwIni_Leer(sArchivoIni, "EMISOR", "FechaT")

                    Dim sCanUUID As String = pfwIni_Leer(sArchivoIni, "Cancelacion", "UUID")

                    Dim sAltN As String = pfwIni_Leer(sArchivoIni, "Certificado", "Certificado")
                    Dim sAlt As String = gsPathApp & sAltN & ".pem"

                    ' The certificate PEM is created on demand and checked twice, and a True from
                    ' pfCFD_ArchivoCer ends the call.
                    If Not File.Exists(sAlt) Then If pfCFD_ArchivoCer(sError, sArchivoCer, sAlt, True) Then Return True

                    If Not My.Computer.FileSystem.FileExists(sAlt) Then
                        sError = "No ha sido posible verificar el archivo del CSD, paso # 2"

                        If My.Computer.FileSystem.FileExists(sAlt) Then My.Computer.FileSystem.DeleteFile(sAlt)

                        Return True
                    End If

                    sAltN = pfwIni_Leer(sArchivoIni, "Certificado", "Llave")
                    Dim sAltP As String = gsPathApp & sAltN & ".pem"
                    If Not File.Exists(sAltP) Then If pfCFD_ArchivoKey(sError) Then Return True

                    ' A missing key PEM marks the password as wrong and deletes both PEM files.
                    If Not My.Computer.FileSystem.FileExists(sAltP) Then
                        sError = "No ha sido posible verificar el archivo de la llave del CSD"

                        pfwIni_Guardar(sArchivoIni, "Certificado", "Contrasenya", "Contraseña Incorrecta")

                        If My.Computer.FileSystem.FileExists(sAlt) Then My.Computer.FileSystem.DeleteFile(sAlt)
                        If My.Computer.FileSystem.FileExists(sAltP) Then My.Computer.FileSystem.DeleteFile(sAltP)

                        Return True
                    End If

                    Dim binAlt As Byte() = System.IO.File.ReadAllBytes(sAlt)
                    Dim binAltP As Byte() = System.IO.File.ReadAllBytes(sAltP)

                    Dim sCertificado As String
                    sCertificado = System.IO.File.ReadAllText(sAlt)

                    Dim sLlave As String
                    sLlave = System.IO.File.ReadAllText(sAltP)

                    ' The same fixed "03" and empty arguments are sent as in pfwsAdvans40.
                    Dim objResp As RespuestaCancelacion = objWS_Advans.cancelar(API_KEY, sRFC, sCanUUID, "03", "", sLlave, sCertificado)
                    iCont += 21

                    If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Acuse", objResp.Acuse)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "CodEstado", objResp.Code)
                    pfwIni_Guardar(sArchivoIni, "Cancelacion", "Mensaje", objResp.Message)

                    ' Codes 200 and 201 are success, and any other code returns True with the
                    ' message appended.
                    If objResp.Code = 200 Or objResp.Code = 201 Then
                        pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_UUID", sCanUUID)
                        pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_Estado", objResp.Code)
                        pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_Msj", objResp.Acuse)

                        pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "T")
                    Else
                        sError = sError & ", " & objResp.Message
                        Return True
                    End If

                Case "Consulta"
                    ' An existing XML file is refused so it is not overwritten.
                    If My.Computer.FileSystem.FileExists(sArchivoXML) Then
                        sError = "El archivo XML ya existe, favor de verificar..."
                        GoTo ERR_Proceso
                    End If

                    cFolio_Fiscal = pfwIni_Leer(sArchivoIni, "CFDI", "UUID")
                    If cFolio_Fiscal = "" Then
                        sError = "Folio fiscal en blanco, favor de verificar.."
                        GoTo ERR_Proceso
                    End If

                    Dim objResp As RespuestaConsulta = objWS_Advans.consultar_cfdi(API_KEY, cFolio_Fiscal)
                    iCont += 21

                    If boMostrarProceso Then pfaProceso("Cargando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))

                    ' Only 206 yields the XML, which is taken from Acuse.
                    If objResp.Code = 206 Then
                        sCons = objResp.Acuse
                    Else
                        sError = "Error # " & objResp.Code & "; " & objResp.Message
                        GoTo ERR_Proceso
                    End If

                    System.IO.File.WriteAllText(sArchivoXML, sCons)

                    pfwIni_Guardar(sArchivoIni, "CFDI", "Codigo", objResp.Code)
                    pfwIni_Guardar(sArchivoIni, "CFDI", "Msj", sCons)
                    pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "T")
                Case Else
                    sError = "No se reconoce el formato " & sOperacion
                    GoTo ERR_Proceso
            End Select


        Catch ex As Exception
            sError = sError & vbNewLine + ex.Message
            GoTo ERR_Proceso
        End Try

        Return False
ERR_Proceso:
        If Err.Number <> 0 Then sError = sError & ", Error # " & CStr(Err.Number) & "; " & Err.Description
        Return True
    End Function

    ''' <summary>
    ''' Shared setup for every entry point. It loads the RFC, API key and client certificate and can
    ''' widen the process-wide TLS protocol set. Its ByRef outputs are sArchivoCer, API_KEY, sRFC,
    ''' ClieCer and iCont. sGrupo picks the ini section for its status keys, and sManejador is
    ''' written to ACE/Avance. It returns True on failure with sError set, and False on success
    ''' after adding 25 to iCont in steps of 5, 5 and 15.
    ''' </summary>
    Private Function subAdvansCargaInicial(ByRef sArchivoCer As String, ByRef API_KEY As String, ByRef sRFC As String, ByRef ClieCer As X509Certificate, ByVal sOperacion As String, ByVal sGrupo As String, ByVal sManejador As String, ByRef iCont As Short, ByVal iMax As Short, ByVal dPMax As Double, ByRef sError As String)
        Try
            iCont += 5
            pfwIni_Guardar(sArchivoIni, "ACE", "Avance", sManejador, True)

            If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Creando variables Advans", dTPorc + CInt((iCont / iMax) * dPMax))
            sRFC = pfwIni_Leer(sArchivoIni, "EMISOR", "rfc")
            API_KEY = pfwIni_Leer(sArchivoIni, "CFDI", "API_KEY")
            ' An empty API key stops the run before any file or network access.
            If API_KEY = "" Then
                sError = "No se pueden localizar el usuario para la creación del CFDI para Advans"
                Return True
            End If
            ' The key is saved with a "Advans||" prefix under the caller's group.
            pfwIni_Guardar(sArchivoIni, sGrupo, "PAC_Timbrado", "Advans||" & API_KEY)

            Dim sPath As String = pfwIni_Leer(sArchivoIni, "Certificado", "Ruta")
            Dim sNomAlt As String = pfwIni_Leer(sArchivoIni, "Certificado", "Certificado")

            ' Ruta and the file name are joined with no separator, so C:\CSD\ plus emisor.cer
            ' gives C:\CSD\emisor.cer, while a Ruta without a trailing backslash yields a path
            ' that is not found.
            sArchivoCer = sPath & sNomAlt
            If Not My.Computer.FileSystem.FileExists(sArchivoCer) Then
                sError = "No se puede localizar el archivo del certificado en: " & sArchivoCer
                Return True
            End If

            iCont += 5
            pfwIni_Guardar(sArchivoIni, sGrupo, "Proceso", "Creando WS Advans")
            If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Creando WS Advans", dTPorc + CInt((iCont / iMax) * dPMax))

            sError = sError & ". Abriendo archivo del certficado"
            pfwIni_Guardar(sArchivoIni, sGrupo, "Proceso", "Creando WS " & sManejador & " - Certificado")
            ' CreateFromCertFile throws on an unreadable file, and the Catch below turns that into
            ' a True result.
            ClieCer = X509Certificate.CreateFromCertFile(sArchivoCer)

            sError = "Timbrado Advans, operación: " & sOperacion & ". Verificando Protocolo de Seguridad"
            pfwIni_Guardar(sArchivoIni, sGrupo, "Proceso", "Verificando Protocolos SSL3-TLS")
            If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Validando operación " & sOperacion & " (Verificando Protocolos SSL3-TLS) Advans", dTPorc + CInt((iCont / iMax) * dPMax))

            ' Any value but "SinSP" enters this block. Only "Si" changes settings; other values
            ' just record the protocols in use.
            Dim sSecurityProtocolMod As String = pfwIni_Leer(sArchivoIni, "CFDI", "SecurityProtocolMod", sNomAlt)
            If sSecurityProtocolMod <> "SinSP" Then
                'Cambio en protocolo de seguridad

                sError = "Timbrado Advans, operación: " & sOperacion & ". Verificando Protocolo de Seguridad (2)"

                ' sNomAlt is reused as scratch text from here on, since sArchivoCer already holds
                ' the full certificate path.
                sNomAlt = ""
                Dim currentProtocol As SecurityProtocolType = ServicePointManager.SecurityProtocol

                ' Each enabled flag adds its name and a comma, so Tls plus Tls12 gives "TLS,
                ' TLS12, ".
                If (currentProtocol And SecurityProtocolType.Ssl3) <> 0 Then
                    sNomAlt = sNomAlt & "SSL3, "
                End If
                If (currentProtocol And SecurityProtocolType.Tls) <> 0 Then
                    sNomAlt = sNomAlt & "TLS, "
                End If
                If (currentProtocol And SecurityProtocolType.Tls11) <> 0 Then
                    sNomAlt = sNomAlt & "TLS11, "
                End If
                If (currentProtocol And SecurityProtocolType.Tls12) <> 0 Then
                    sNomAlt = sNomAlt & "TLS12, "
                End If
                If sNomAlt.Length > 0 Then
                    ' Mid is 1-based, so keeping Length minus 2 characters drops the final comma
                    ' and space, turning "TLS, TLS12, " into "TLS, TLS12".
                    sNomAlt = Mid(sNomAlt, 1, sNomAlt.Length - 2)
                End If

                ' The protocols in force before any change are saved under SecurityProtocol.
                pfwIni_Guardar(sArchivoIni, sGrupo, "SecurityProtocol", sNomAlt)
                ' CFDI/SSL3 names the protocols to force, and "-" is passed as the last argument
                ' and tested below as the no-list case.
                sNomAlt = pfwIni_Leer(sArchivoIni, "CFDI", "SSL3", "-")

                ' Forcing from the list needs both SecurityProtocolMod "Si" and an SSL3 value
                ' other than "-".
                If sSecurityProtocolMod = "Si" And sNomAlt <> "-" Then
                    pfwIni_Guardar(sArchivoIni, sGrupo, "Proceso", "Aplicando Protocolos SSL3-TLS12")
                    'En caso de que la seguridad SSL3-TLS12 se presente error, forzar el protocolo desde el inicio del timbre
                    'Cambio en protocolo de seguridad CFDI Timbrado
                    For iProtocolo As Integer = 1 To 4
                        ' Choose maps 1 to 4 onto the four names in the same order as the Case
                        ' numbers below.
                        Dim sb As String = Choose(iProtocolo, "SSL3", "TLS", "TLS11", "TLS12")
                        ' InStr matches substrings with no regard to case, so "TLS" is also found
                        ' inside "TLS11" and "TLS12". An SSL3 value of "tls12" therefore enables
                        ' both Tls and Tls12 and leaves Tls11 as it was.
                        If InStr(sNomAlt, sb, CompareMethod.Text) > 0 Then
                            sError = "Error al modificar el protocolo de seguridad de .Net (" & sb & ")"

                            currentProtocol = ServicePointManager.SecurityProtocol
                            Select Case iProtocolo
                                Case 1
                                    ' Each flag is ORed into ServicePointManager.SecurityProtocol
                                    ' only when absent, so enabled protocols are never removed.
                                    ' This setting is process-wide and applies to every later
                                    ' connection.
                                    If (currentProtocol And SecurityProtocolType.Ssl3) <> SecurityProtocolType.Ssl3 Then ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Ssl3
                                Case 2
                                    If (currentProtocol And SecurityProtocolType.Tls) <> SecurityProtocolType.Tls Then ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls
                                Case 3
                                    If (currentProtocol And SecurityProtocolType.Tls11) <> SecurityProtocolType.Tls11 Then ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls11
                                Case 4
                                    If (currentProtocol And SecurityProtocolType.Tls12) <> SecurityProtocolType.Tls12 Then ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
                            End Select

                        End If
                    Next iProtocolo
                    ' "Recargar" marks that the protocol set may have changed, so it is recorded
                    ' again below.
                    sNomAlt = "Recargar"

                    pfwIni_Guardar(sArchivoIni, sGrupo, "Proceso", "Aplicando Protocolos SSL3-TLS (2)")
                    ' The validation callback is process-wide too, and customCertValidation
                    ' accepts a server certificate only when SslPolicyErrors is None.
                    ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf customCertValidation)
                Else

                    ' With no forced list, Tls and Tls12 are added when Tls12 is not already on
                    ' and SecurityProtocolMod is "Si". In every other case the protocols are left
                    ' alone.
                    If (currentProtocol And SecurityProtocolType.Tls12) <> SecurityProtocolType.Tls12 Then
                        pfwIni_Guardar(sArchivoIni, sGrupo, "Proceso", "Aplicando Protocolos TLS")
                        If sSecurityProtocolMod = "Si" Then
                            sError = "Error al modificar el protocolo de seguridad de .Net"
                            ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls12
                            sNomAlt = "Recargar"
                        End If
                    End If
                End If

                ' With "Si" the callback is set again here, which also covers the branch above
                ' that did not set it.
                If sSecurityProtocolMod = "Si" Then
                    pfwIni_Guardar(sArchivoIni, sGrupo, "Proceso", "Aplicando Protocolos SSL3-TLS (2)")
                    ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf customCertValidation)
                End If

                ' After a change, the current set is saved under SecurityProtocol2 in the same
                ' comma format, next to the earlier SecurityProtocol value.
                If sNomAlt = "Recargar" Then
                    currentProtocol = ServicePointManager.SecurityProtocol

                    sNomAlt = ""
                    If (currentProtocol And SecurityProtocolType.Ssl3) <> 0 Then
                        sNomAlt = sNomAlt & "SSL3, "
                    End If
                    If (currentProtocol And SecurityProtocolType.Tls) <> 0 Then
                        sNomAlt = sNomAlt & "TLS, "
                    End If
                    If (currentProtocol And SecurityProtocolType.Tls11) <> 0 Then
                        sNomAlt = sNomAlt & "TLS11, "
                    End If
                    If (currentProtocol And SecurityProtocolType.Tls12) <> 0 Then
                        sNomAlt = sNomAlt & "TLS12, "
                    End If
                    If sNomAlt.Length > 0 Then
                        sNomAlt = Mid(sNomAlt, 1, sNomAlt.Length - 2)
                    End If

                    pfwIni_Guardar(sArchivoIni, sGrupo, "SecurityProtocol2", sNomAlt)

                    ' sError is reset because the protocol step ended without an exception.
                    sError = "Error al crear el timbrado Advans"
                End If
            End If
            pfwIni_Guardar(sArchivoIni, sGrupo, "Proceso", "Proceso inicial carga Advans terminado")

            ' This text stays in sError on success, so if a caller's first request throws before
            ' the caller sets its own text, the exception is appended to it.
            sError = "Timbrado Advans, operación: " & sOperacion & ". Abriendo servicio WS Advans"
        Catch ex As Exception
            ' Exceptions from loading the certificate or changing protocols return True, with the
            ' exception text under the step that was running.
            sError = sError & vbNewLine + ex.Message
            Return True
        End Try

        ' The last 15 progress units are added only on success, bringing the total to 25.
        iCont += 15
        If boMostrarProceso Then pfaProceso("Generando Timbre Fiscal Digital del SAT - Validando operación " & sOperacion & " Advans", dTPorc + CInt((iCont / iMax) * dPMax))
        Return False
    End Function

    ''' <summary>
    ''' Checks the stored API key by sending a plain text through timbrar and saving the verdict
    ''' under ACE/US_Verif. It uses On Error instead of Try, so any runtime error jumps to
    ''' ERR_Proceso and is shown in a message box, not returned.
    ''' </summary>
    Public Sub pfwsAdvans_Usuario()
        On Error GoTo ERR_Proceso

        Dim sError As String

        sError = "Error al crear el timbrado Advans"

        If boMostrarProceso Then pfaProceso("Verifcando datos del usuaro", 10)
        Dim API_KEY As String = pfwIni_Leer(sArchivoIni, "CFDI", "API_KEY")
        If API_KEY = "" Then
            sError = "No se pueden localizar el usuario para la verificación"
            GoTo ERR_Proceso
        End If

        If boMostrarProceso Then pfaProceso(25)
        ' No client certificate is attached here; only the RFC is set as user agent.
        Dim objWS_Advans As ws40Advans.advanswsdl = New ws40Advans.advanswsdl()
        Dim sRFC As String = pfwIni_Leer(sArchivoIni, "EMISOR", "rfc")
        objWS_Advans.UserAgent = sRFC

        If boMostrarProceso Then pfaProceso(50)

        Dim sArchivoTXT As String = "Prueba de API Key"
        ' The text sent is not a CFDI, so the verdict depends only on the response code.
        Dim objRespTim As RespuestaTimbre = objWS_Advans.timbrar(API_KEY, sArchivoTXT)

        If boMostrarProceso Then pfaProceso("Guardando información del usuario", 90)
        ' Code 300 saves the service message as the verdict. Every other code saves "Usuario
        ' válido".
        If objRespTim.Code = 300 Then
            pfwIni_Guardar(sArchivoIni, "ACE", "US_Verif", objRespTim.Message.ToString)
        Else
            pfwIni_Guardar(sArchivoIni, "ACE", "US_Verif", "Usuario válido")
        End If

        pfwIni_Guardar(sArchivoIni, "ACE", "PROCESO", "T")
        If boMostrarProceso Then pfaProceso(100)
        ' Exit Sub keeps the success path away from the handler and its message box.
        Exit Sub

ERR_Proceso:
        ' Err details are added only when the Err object reports a nonzero number, so a failure
        ' from an empty API key shows just the text set above.
        If Err.Number <> 0 Then sError = sError & ", Error # " & CStr(Err.Number) & "; " & Err.Description
        MsgBox(sError, MsgBoxStyle.Critical, "Verificación de usuario")
    End Sub

    ''' <summary>
    ''' Asks for the server time with a bare client, with no certificate, user agent or API key. It
    ''' saves the time both as an OLE Automation date number under ACE/FechaServ and as the raw text
    ''' under ACE/FechaServT.
    ''' </summary>
    Public Function pfwsAdvansHora(ByVal sError As String) As Boolean
        Try
            Dim objWS_Advans As advanswsdl = New advanswsdl()
            Dim objRespServTim As RespuestaConsultaHora
            objRespServTim = objWS_Advans.consultar_hora()
            Dim d_Fecha_Serv As Date = CVFechaT(objRespServTim.Hora.ToString)
            ' ToOADate gives a day count with the time of day as the fraction, so noon adds .5 to
            ' the day number. CStr formats it in the current culture, so the decimal separator can
            ' be a comma.
            pfwIni_Guardar(sArchivoIni, "ACE", "FechaServ", CStr(d_Fecha_Serv.ToOADate))
            pfwIni_Guardar(sArchivoIni, "ACE", "FechaServT", objRespServTim.Hora.ToString)
        Catch ex As Exception
            sError = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' subAdvansCargaInicial installs this callback. It accepts a server certificate only when the
    ''' framework reports no SSL policy errors, so a name mismatch or an untrusted chain still fails
    ''' the connection.
    ''' </summary>
    Private Function customCertValidation(ByVal sender As Object, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal errors As System.Net.Security.SslPolicyErrors) As Boolean
        Return errors = System.Net.Security.SslPolicyErrors.None
    End Function

End Module
