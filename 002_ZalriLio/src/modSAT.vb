' Asks a SAT web service for the status of a CFDI, using the issuer RFC, receiver RFC, total and
' UUID read from the "Datos" section of the INI file. The reply fields and progress text are
' written back to that INI. pfwsSAT_ConsultaCFDI sets process-wide TLS and certificate-validation
' settings, reports progress through pfaProceso when boMostrarProceso is set, calls the service,
' and stores the result. customCertValidation is the certificate callback it installs.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports ZalriLio.wsSAT_CFDI
Module modSAT
    ''' <summary>
    ''' Returns True on failure (an unrecognised operation or any exception) and False on success,
    ''' with sError holding the message. iCont is passed by value, so changing it here never affects
    ''' the caller.
    ''' </summary>
    Public Function pfwsSAT_ConsultaCFDI(sOperacion As String, iCont As Short, iMax As Short, dPMax As Double, ByRef sError As String) As Boolean
        sError = "Error al consultar el CFDI SAT"
        Dim sEmisor_RFC As String, sReceptor_RFC As String, sTotal As String, sUUID As String
        sEmisor_RFC = pfwIni_Leer(sArchivoIni, "Datos", "EM_RFC", "")
        sReceptor_RFC = pfwIni_Leer(sArchivoIni, "Datos", "CL_RFC", "")
        sTotal = pfwIni_Leer(sArchivoIni, "Datos", "Total", "")
        sUUID = pfwIni_Leer(sArchivoIni, "Datos", "UUID", "")
        Try
            ' Adds TLS 1.2 to the process-wide protocols when it is not already among the enabled
            ' flags. Otherwise the setting is left unchanged.
            If (ServicePointManager.SecurityProtocol And SecurityProtocolType.Tls12) = 0 Then
                ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
            End If
            ' The callback replaces any earlier one and applies to every later HTTPS request in
            ' the process, not only this call.
            ServicePointManager.ServerCertificateValidationCallback =
                                                      New System.Net.Security.RemoteCertificateValidationCallback(AddressOf customCertValidation)

            pfwIni_Guardar(sArchivoIni, "ConsultaCFDI", "Proceso", "Creando WS SAT Consulta CFDI - Obtener Token", False)
            Dim wsConsultaCFDI As New ConsultaCFDIService
            Dim wsAcuse As wsSAT_CFDI.Acuse
            pfwIni_Guardar(sArchivoIni, "ConsultaCFDI", "Proceso", "Creando WS SAT Consulta CFDI - Cargar Certificado", False)
            If boMostrarProceso Then
                ' The progress is dTPorc plus a rounded share of dPMax. For example, iCont 10,
                ' iMax 100 and dPMax 50 give CInt(5.0) = 5 added to dTPorc. With iMax 0 the
                ' division gives a non-finite value, CInt throws, and the Catch returns True.
                pfaProceso("Consulta de CFDI ante el SAT - generando operación " & sOperacion & " SAT", CDbl(dTPorc + CInt(iCont / iMax * dPMax)))
            End If
            pfwIni_Guardar(sArchivoIni, "ConsultaCFDI", "Proceso", "Procesando datos " & sOperacion, False)
            If boMostrarProceso Then
                pfaProceso("Consulta de CFDI ante el SAT - Procesando datos " & sOperacion & " SAT", CDbl(dTPorc + CInt(iCont / iMax * dPMax)))
            End If
            Select Case sOperacion
                Case "CFDI_Estado"
                    ' INI values are inserted into the query string exactly as read. An empty
                    ' entry yields an empty parameter such as "rr=".
                    Dim sPeticion As String = String.Format("?re={0}&rr={1}&tt={2}&id={3}", sEmisor_RFC, sReceptor_RFC, sTotal, sUUID)
                    pfwIni_Guardar(sArchivoIni, "ConsultaCFDI", "Proceso", "Enviando datos " & sOperacion, False)
                    If boMostrarProceso Then
                        pfaProceso("Consulta de CFDI ante el SAT - Enviando datos " & sOperacion & " SAT", CDbl(dTPorc + CInt(iCont / iMax * dPMax)))
                    End If
                    wsAcuse = wsConsultaCFDI.Consulta(sPeticion)
                    ' This moves only the local counter, so later progress reports in this call
                    ' show 21 more units.
                    iCont = iCont + 21
                    ' The message is replaced here so that a failure while saving the reply
                    ' appends to this text rather than the generic one.
                    sError = "Consulta SAT, operación: " & sOperacion
                    pfwIni_Guardar(sArchivoIni, "ConsultaCFDI", "Proceso", "Guardando datos " & sOperacion, False)
                    If boMostrarProceso Then
                        pfaProceso("Consulta de CFDI ante el SAT - Guardando datos de la operación " & sOperacion & " SAT", CDbl(dTPorc + CInt(iCont / iMax * dPMax)))
                    End If
                    ' If the service returned Nothing, reading its fields throws and the Catch
                    ' reports failure.
                    pfwIni_Guardar(sArchivoIni, "ConsultaCFDI", "Estado", wsAcuse.Estado, False)
                    pfwIni_Guardar(sArchivoIni, "ConsultaCFDI", "CodigoEstatus", wsAcuse.CodigoEstatus, False)
                    pfwIni_Guardar(sArchivoIni, "ConsultaCFDI", "EsCancelable", wsAcuse.EsCancelable, False)
                    pfwIni_Guardar(sArchivoIni, "ConsultaCFDI", "EstatusCancelacion", wsAcuse.EstatusCancelacion, False)
                Case Else
                    sError = "No se reconoce el formato " & sOperacion
                    Return True
            End Select

            ' These "T" markers are written only after a recognised operation has stored its
            ' reply.
            pfwIni_Guardar(sArchivoIni, "ConsultaCFDI", "Proceso", "T", False)
            pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "T", False)
        Catch ex As Exception
            sError += vbCrLf & ex.Message
            Return True
        End Try
        Return False
    End Function
    Private Function customCertValidation(sender As Object,
                                          cert As X509Certificate,
                                          chain As X509Chain,
                                          errors As SslPolicyErrors) As Boolean
        ' Accepts the server certificate only when the platform reported no SSL policy errors.
        Return errors = SslPolicyErrors.None
    End Function
End Module
