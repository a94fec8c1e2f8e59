' Sends CFDI documents to a PAC web service for stamping or cancellation, and checks the stored
' PAC user credentials. The stamping routines read their settings from the INI file named by
' sArchivoIni and check that the certificate and key files exist. They then adjust process-wide
' TLS settings, authenticate to get a token, and call Timbrar or Cancelacion_1 with that token.
' Results, progress labels and status flags are written back to the same INI file. The two
' stamping functions are line-for-line alike except for the proxy namespace (ws33Forcogsa for CFDI
' 3.3, wsForcogsa for 3.2). Both return True on failure, with the reason in sError.
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Xml

Module modForcogsa

   ''' <summary>
   ''' Función para el timbrado de documentos con el PAC Forcogsa para CFDI 3.3
   ''' </summary>
   ''' <param name="sOperacion">Operación del documento: Factura|Cancelar</param>
   ''' <param name="sArchivoXML">Ruta y nombre del archivo XML para el proceso</param>
   ''' <param name="iCont">Contador de proceso acumulativo (uso para presentar estado de avance)</param>
   ''' <param name="iMax">Porcentaje máximo proceso (uso para presentar estatus de avance)</param>
   ''' <param name="dPMax">Porcentaje máximo asignado al proceso (uso para presentar estatus de avance</param>
   ''' <param name="sError">[out] Texto del error del proceso</param>
   ''' <returns>True: si ocurrió un error en el proceso</returns>
   Public Function pfwsForcogsa33(sOperacion As String, ByVal sArchivoXML As String, ByVal iCont As Short, ByVal iMax As Short, ByVal dPMax As Double, ByRef sError As String) As Boolean
      ' Progress is drawn as dTPorc + CInt(iCont / iMax * dPMax). For example, with iCont 0, iMax
      ' 100 and dPMax 20, the first +5 step shows dTPorc + 1. iCont is ByVal, so the +5, +5, +15
      ' and +21 increments stay local to this call.
      Dim X509 As X509Certificate
      Dim sRutaCertificado As String
      Dim sCertificadoPublico As String
      Dim sArchCertificado As String
      Dim sArchLLave As String
      Dim sPassCertificado As String
      Dim sUsuario As String
      Dim sPass As String

      Dim wsf As ws33Forcogsa.WSForcogsaService
      Dim sCadenaXML As String
      Dim ar As ws33Forcogsa.wsTimbradoResponse
      Dim wsa As ws33Forcogsa.wsCancelacionResponse
      Dim binCertificado As Byte()
      Dim binLLave As Byte()

      ' sError is rewritten before each risky step, so an exception message appended in the Catch
      ' is prefixed with the step that was reached.
      sError = "Error al crear el timbrado Forcogsa"
      If sOperacion = "Cancelar" Then
         sError = "Error al generar la cancelación del timbrado Forcogsa"
      End If
      iCont = iCont + 5
      ' Records which stamping routine is running under ACE/Avance; the 3.2 routine does not write
      ' this key.
      pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "Forcogsa33", True)

      If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Creando variables Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))

      ' The EMISOR/rfc value is used later as the HTTP UserAgent and as the first argument of
      ' Cancelacion_1.
      sCertificadoPublico = pfwIni_Leer(sArchivoIni, "EMISOR", "rfc", "")
      sUsuario = pfwIni_Leer(sArchivoIni, "CFDI", "Usuario", "")
      sPass = pfwIni_Leer(sArchivoIni, "CFDI", "Contrasena", "")
      ' Both user and password must be non-empty. This exit returns True directly, without going
      ' through Salir.
      If sUsuario = "" Or sPass = "" Then
         sError = "No se pueden localizar el usuario para la creación del CFDI de Forcogsa"
         Return True
      End If
      ' Stores the provider name, user and password joined by "||" under CFDI/PAC_Timbrado.
      pfwIni_Guardar(sArchivoIni, "CFDI", "PAC_Timbrado", "Forcogsa" & "||" & sUsuario & "||" & sPass, False)

      sRutaCertificado = pfwIni_Leer(sArchivoIni, "Certificado", "Ruta", "")
      sArchCertificado = pfwIni_Leer(sArchivoIni, "Certificado", "Certificado", "")
      ' The certificate and key names are plain concatenations with the Ruta value, so Ruta must
      ' already end with a path separator.
      sArchCertificado = sRutaCertificado & sArchCertificado
      If Not My.Computer.FileSystem.FileExists(sArchCertificado) Then
         sError = "No se puede localizar el archivo del certificado en: " & sArchCertificado
         ' GoTo Salir marks the call as failed; Salir adds Err details only when Err.Number is
         ' nonzero.
         GoTo Salir
      End If

      sArchLLave = pfwIni_Leer(sArchivoIni, "Certificado", "Llave", "")
      sArchLLave = sRutaCertificado & sArchLLave

      sPassCertificado = pfwIni_Leer(sArchivoIni, "Certificado", "Password", "")
      ' Drops the first and last character of the stored password. For example, a stored "[abc]"
      ' becomes "abc", so the INI value is expected to be wrapped in one delimiter character at
      ' each end.
      sPassCertificado = Mid(sPassCertificado, 2, sPassCertificado.Length - 2)

      If Not My.Computer.FileSystem.FileExists(sArchLLave) Then
         sError = "No se puede localizar el archivo de la llave privada en: " & sArchLLave
         GoTo Salir
      End If

      iCont = iCont + 5
      pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Creando WS33 Forcogsa", False)

      If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Creando WS Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))

      Try
         sError = sError & ". Abriendo archivo del certficado"
         ' The certificate is loaded before the service object is created, and is attached as a
         ' client certificate on the SOAP proxy.
         X509 = X509Certificate.CreateFromCertFile(sArchCertificado)

         sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Abriendo servicio WS Forcogsa"
         iCont = iCont + 15
         If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Validando operación " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))

         wsf = New ws33Forcogsa.WSForcogsaService()
         wsf.ClientCertificates.Add(X509)
         wsf.UserAgent = sCertificadoPublico

         pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Verificando Protocolos", False)
         If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Validando operación " & sOperacion & " (Verificando Protocolos) Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))
         Dim sProtocolos As String
         Dim sRutaProtocolos As SecurityProtocolType
         ' Takes a snapshot of the process-wide SecurityProtocol flags, only to build a readable
         ' list for the INI file.
         sRutaProtocolos = ServicePointManager.SecurityProtocol
         sProtocolos = ""
         pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Verificando Protocolos SSL3-TLS", False)
         If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Validando operación " & sOperacion & " (Verificando Protocolos SSL3-TLS) Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))
         If (sRutaProtocolos And SecurityProtocolType.Ssl3) <> 0 Then sProtocolos = sProtocolos & "SSL3, "
         If (sRutaProtocolos And SecurityProtocolType.Tls) <> 0 Then sProtocolos = sProtocolos & "TLS, "
         If sProtocolos.Length > 0 Then
            ' Trims the trailing ", ". For example, "SSL3, TLS, " (11 chars) becomes "SSL3, TLS".
            ' An empty list stays empty.
            sProtocolos = Mid(sProtocolos, 1, sProtocolos.Length - 2)
         End If
         pfwIni_Guardar(sArchivoIni, "CFDI", "SecurityProtocol", sProtocolos, False)

         ' The opt-in is consulted only when SSL3 is not enabled. The default for the INI read is
         ' the protocol list just built, so only an explicit "Si" under SecurityProtocolMod turns
         ' it on.
         If (sRutaProtocolos And SecurityProtocolType.Ssl3) <> SecurityProtocolType.Ssl3 Then
            pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Aplicando Protocolos SSL3-TLS", False)
            sProtocolos = pfwIni_Leer(sArchivoIni, "CFDI", "SecurityProtocolMod", sProtocolos)
            If sProtocolos = "Si" Then
               sError = "Error al modificar el protocolo de seguridad de .Net"
               ' Adds TLS 1.0, 1.1 and 1.2 to whatever is already enabled. ServicePointManager is
               ' global, so this affects every later HTTPS call in the process.
               ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
               sError = "Error al crear el timbrado Advans"
            End If
         End If

         ' Read again, outside the SSL3 test. The default passed here is sProtocolos, which may
         ' already hold "Si" from the read above.
         If pfwIni_Leer(sArchivoIni, "CFDI", "SecurityProtocolMod", sProtocolos) = "Si" Then
            pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Aplicando Protocolos SSL3-TLS (2)", False)
            ' Installs customCertValidation for the whole process, replacing any callback set
            ' earlier. The callback accepts a server certificate only when there are no SSL policy
            ' errors.
            ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf customCertValidation)
         End If

         sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Autentificación de usuario"
         ' Every operation needs the token returned here. A missing token is treated as bad
         ' credentials and returns True without reaching Salir.
         Dim oAuth As ws33Forcogsa.wsAutenticarResponse = wsf.Autenticar(sUsuario, sPass)
         If oAuth.token Is Nothing Then
            sError = sError & ", Usuario o contraseña incorrectos"
            Return True
         End If

         If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - generando operación " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))

         ' The operation is checked only after authentication, so an unknown sOperacion still
         ' contacts the service before failing in Case Else.
         Select Case sOperacion
            Case "Factura"
               pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Procesando datos " & sOperacion, False)
               If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Procesando datos " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))

               sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Cargando XML."

               ' Or does not short-circuit, but FileExists("") is False anyway, so an empty path
               ' falls into the same branch.
               If sArchivoXML = "" Or Not My.Computer.FileSystem.FileExists(sArchivoXML) Then
                  sError = sError & " No se pueden localizar el archivo XML"
                  GoTo Salir
               Else
                  pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Enviando datos " & sOperacion, False)
                  If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Enviando datos " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))
                  ' The file is parsed and re-serialized, so malformed XML throws here and is
                  ' reported by the Catch.
                  sCadenaXML = pfws_CargarXML(sArchivoXML)

                  sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Enviado XML al Servidor Remoto para el timbrado."
                  ar = wsf.Timbrar(sCadenaXML, oAuth.token)
                  iCont = iCont + 21

                  sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Generando Timbre."
                  pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Guardando datos " & sOperacion, False)
                  If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))
                  ' sArchCertificado is reused as the output path gsPathApp & sNomArchivo &
                  ' ".cfdi". From here on in this branch it no longer names the certificate.
                  sArchCertificado = gsPathApp & sNomArchivo & ".cfdi"
                  ' A stamped document is expected in ar.cfdi. When it is null or only whitespace,
                  ' the service message is appended to sError and the call fails.
                  If Not IsNothing(ar.cfdi) AndAlso ar.cfdi.Trim.Length > 0 Then
                     ' The input file is deleted first because File.Copy below does not overwrite.
                     ' After the copy, sArchivoXML holds the stamped CFDI, and a .cfdi copy
                     ' remains in the application path.
                     File.Delete(sArchivoXML)
                     Dim swArchXML As XmlTextWriter
                     Dim doCFDI As New XmlDocument
                     doCFDI.LoadXml(ar.cfdi)
                     ' XmlTextWriter creates or overwrites the .cfdi file and writes it as UTF-8.
                     ' It must be closed before File.Copy reads it.
                     swArchXML = New XmlTextWriter(sArchCertificado, Text.Encoding.UTF8)
                     doCFDI.Save(swArchXML)
                     swArchXML.Close()
                     swArchXML = Nothing
                     File.Copy(sArchCertificado, sArchivoXML)

                     pfwIni_Guardar(sArchivoIni, "CFDI", "Codigo", ar.codigo.ToString, False)
                     pfwIni_Guardar(sArchivoIni, "CFDI", "Msj", ar.mensaje, False)
                     ' "T" under CFDI/Proceso marks the stamping as finished.
                     pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "T", False)
                  Else
                     sError = sError & vbCrLf & ", " & ar.mensaje
                     GoTo Salir
                  End If
               End If
            Case "Cancelar"
               sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Cargando datos adicionales."
               Dim dFecha_T As String
               dFecha_T = pfwIni_Leer(sArchivoIni, "EMISOR", "FechaT", "")
               ' Cancelacion_1 takes an array of UUIDs, but only the single UUID stored under
               ' Cancelacion/UUID is sent.
               Dim aUIUD() As String = {pfwIni_Leer(sArchivoIni, "Cancelacion", "UUID", "")}

               sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Cargando datos del certificado y llave privada."
               ' The certificate and key are sent as raw file bytes, together with the
               ' delimiter-stripped password and the RFC, so the service signs the cancellation
               ' request.
               binCertificado = System.IO.File.ReadAllBytes(sArchCertificado)
               binLLave = System.IO.File.ReadAllBytes(sArchLLave)

               sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Envío de información al PAC."
               wsa = wsf.Cancelacion_1(sCertificadoPublico, dFecha_T, aUIUD, binCertificado, binLLave, sPassCertificado, oAuth.token)
               iCont = iCont + 21

               sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Cargando datos de la cancelación."
               If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))
               ' Acuse, status code and message are saved before the folios are checked, so they
               ' are in the INI file even when the call is then reported as failed.
               pfwIni_Guardar(sArchivoIni, "Cancelacion", "Acuse", wsa.acuse, False)
               pfwIni_Guardar(sArchivoIni, "Cancelacion", "CodEstado", wsa.codEstatus, False)
               pfwIni_Guardar(sArchivoIni, "Cancelacion", "Mensaje", wsa.mensaje, False)
               If Not (wsa.folios Is Nothing) AndAlso wsa.folios.Length > 0 Then
                  ' Only the first folio is read, matching the single UUID that was sent.
                  Dim afolio As ws33Forcogsa.folio = wsa.folios(0)
                  pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_UUID", afolio.uuid, False)
                  pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_Estado", afolio.estatusUUID, False)
                  pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_Msj", afolio.mensaje, False)
                  ' Cancellation completion is flagged under ACE/Proceso, while stamping uses
                  ' CFDI/Proceso.
                  pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "T", False)
               Else
                  sError = sError & ", " & wsa.mensaje
                  Return True
               End If
            Case Else
               sError = sError & ", No se reconoce el formato " & sOperacion
               Return True
         End Select

      Catch ex As Exception
         ' Every exception inside the Try ends here, with its message appended to the step label
         ' in sError.
         sError = sError & ", " & ex.Message
         Return True
      End Try
      ' This is the only success exit. Salir is reached only through GoTo, and assigning the
      ' function name sets the result to True.
      Return False
Salir:
      If Err.Number <> 0 Then sError = sError & ", Error # " & CStr(Err.Number) & "; " & Err.Description
      pfwsForcogsa33 = True
   End Function

   ''' <summary>
   ''' Función para el timbrado de documentos con el PAC Forcogsa para CFDI 3.2
   ''' </summary>
   ''' <param name="sOperacion">Operación del documento: Factura|Cancelar</param>
   ''' <param name="sArchivoXML">Ruta y nombre del archivo XML para el proceso</param>
   ''' <param name="iCont">Contador de proceso acumulativo (uso para presentar estado de avance)</param>
   ''' <param name="iMax">Porcentaje máximo proceso (uso para presentar estatus de avance)</param>
   ''' <param name="dPMax">Porcentaje máximo asignado al proceso (uso para presentar estatus de avance</param>
   ''' <param name="sError">[out] Texto del error del proceso</param>
   ''' <returns>True: si ocurrió un error en el proceso</returns>
   Public Function pfwsForcogsa(sOperacion As String, ByVal sArchivoXML As String, ByVal iCont As Short, ByVal iMax As Short, ByVal dPMax As Double, ByRef sError As String) As Boolean
      ' Performs the same sequence as pfwsForcogsa33, but against the wsForcogsa proxy types. The
      ' INI keys and progress steps are the same, except that ACE/Avance is not written.
      Dim X509 As X509Certificate
      Dim sRutaCertificado As String
      Dim sCertificadoPublico As String
      Dim sArchCertificado As String
      Dim sArchLLave As String
      Dim sPassCertificado As String
      Dim sUsuario As String
      Dim sPass As String

      Dim wsf As wsForcogsa.WSForcogsaService
      Dim sCadenaXML As String
      Dim ar As wsForcogsa.wsTimbradoResponse
      Dim wsa As wsForcogsa.wsCancelacionResponse
      Dim binCertificado As Byte()
      Dim binLLave As Byte()

      sError = "Error al crear el timbrado Forcogsa"
      If sOperacion = "Cancelar" Then
         sError = "Error al generar la cancelación del timbrado Forcogsa"
      End If
      ' These increments follow the same progress formula as the 3.3 routine and do not reach the
      ' caller.
      iCont = iCont + 5

      If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Creando variables Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))

      sCertificadoPublico = pfwIni_Leer(sArchivoIni, "EMISOR", "rfc", "")
      sUsuario = pfwIni_Leer(sArchivoIni, "CFDI", "Usuario", "")
      sPass = pfwIni_Leer(sArchivoIni, "CFDI", "Contrasena", "")
      If sUsuario = "" Or sPass = "" Then
         sError = "No se pueden localizar el usuario para la creación del CFDI de Forcogsa"
         Return True
      End If
      ' Also rewrites CFDI/PAC_Timbrado, so the last routine run sets that value.
      pfwIni_Guardar(sArchivoIni, "CFDI", "PAC_Timbrado", "Forcogsa" & "||" & sUsuario & "||" & sPass, False)

      sRutaCertificado = pfwIni_Leer(sArchivoIni, "Certificado", "Ruta", "")
      sArchCertificado = pfwIni_Leer(sArchivoIni, "Certificado", "Certificado", "")
      sArchCertificado = sRutaCertificado & sArchCertificado
      If Not My.Computer.FileSystem.FileExists(sArchCertificado) Then
         sError = "No se puede localizar el archivo del certificado en: " & sArchCertificado
         GoTo Salir
      End If

      sArchLLave = pfwIni_Leer(sArchivoIni, "Certificado", "Llave", "")
      sArchLLave = sRutaCertificado & sArchLLave

      sPassCertificado = pfwIni_Leer(sArchivoIni, "Certificado", "Password", "")
      ' Strips one character from each end of the password, as in the 3.3 routine.
      sPassCertificado = Mid(sPassCertificado, 2, sPassCertificado.Length - 2)

      If Not My.Computer.FileSystem.FileExists(sArchLLave) Then
         sError = "No se puede localizar el archivo de la llave privada en: " & sArchLLave
         GoTo Salir
      End If

      iCont = iCont + 5
      pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Creando WS33 Forcogsa", False)

      If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Creando WS Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))

      Try
         sError = sError & ". Abriendo archivo del certficado"
         X509 = X509Certificate.CreateFromCertFile(sArchCertificado)

         sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Abriendo servicio WS Forcogsa"
         iCont = iCont + 15
         If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Validando operación " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))

         wsf = New wsForcogsa.WSForcogsaService()
         wsf.ClientCertificates.Add(X509)
         wsf.UserAgent = sCertificadoPublico

         pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Verificando Protocolos", False)
         If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Validando operación " & sOperacion & " (Verificando Protocolos) Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))
         Dim sProtocolos As String
         Dim sRutaProtocolos As SecurityProtocolType
         sRutaProtocolos = ServicePointManager.SecurityProtocol
         sProtocolos = ""
         pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Verificando Protocolos SSL3-TLS", False)
         If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Validando operación " & sOperacion & " (Verificando Protocolos SSL3-TLS) Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))
         If (sRutaProtocolos And SecurityProtocolType.Ssl3) <> 0 Then sProtocolos = sProtocolos & "SSL3, "
         If (sRutaProtocolos And SecurityProtocolType.Tls) <> 0 Then sProtocolos = sProtocolos & "TLS, "
         If sProtocolos.Length > 0 Then
            sProtocolos = Mid(sProtocolos, 1, sProtocolos.Length - 2)
         End If
         pfwIni_Guardar(sArchivoIni, "CFDI", "SecurityProtocol", sProtocolos, False)

         If (sRutaProtocolos And SecurityProtocolType.Ssl3) <> SecurityProtocolType.Ssl3 Then
            pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Aplicando Protocolos SSL3-TLS", False)
            sProtocolos = pfwIni_Leer(sArchivoIni, "CFDI", "SecurityProtocolMod", sProtocolos)
            If sProtocolos = "Si" Then
               sError = "Error al modificar el protocolo de seguridad de .Net"
               ' Changes global .NET TLS settings, so it also affects the 3.3 proxy and any other
               ' HTTPS traffic in the process.
               ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
               sError = "Error al crear el timbrado Advans"
            End If
         End If

         If pfwIni_Leer(sArchivoIni, "CFDI", "SecurityProtocolMod", sProtocolos) = "Si" Then
            pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Aplicando Protocolos SSL3-TLS (2)", False)
            ' Replaces the process-wide server certificate callback on every call where the opt-in
            ' is "Si".
            ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf customCertValidation)
         End If

         sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Autentificación de usuario"
         ' The token from this proxy is passed to Timbrar and Cancelacion_1 below.
         Dim oAuth As wsForcogsa.wsAutenticarResponse = wsf.Autenticar(sUsuario, sPass)
         If oAuth.token Is Nothing Then
            sError = sError & ", Usuario o contraseña incorrectos"
            Return True
         End If

         If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - generando operación " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))

         Select Case sOperacion
            Case "Factura"
               pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Procesando datos " & sOperacion, False)
               If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Procesando datos " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))

               sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Cargando XML."

               If sArchivoXML = "" Or Not My.Computer.FileSystem.FileExists(sArchivoXML) Then
                  sError = sError & " No se pueden localizar el archivo XML"
                  GoTo Salir
               Else
                  pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Enviando datos " & sOperacion, False)
                  If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Enviando datos " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))
                  sCadenaXML = pfws_CargarXML(sArchivoXML)

                  ' sError is not updated before this call, so a service failure here is reported
                  ' under the "Cargando XML." label.
                  ar = wsf.Timbrar(sCadenaXML, oAuth.token)
                  iCont = iCont + 21

                  sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Generando Timbre."
                  pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "Guardando datos " & sOperacion, False)
                  If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))
                  ' Reuses sArchCertificado as the .cfdi output path in this branch only; the
                  ' Cancelar branch still reads the certificate path.
                  sArchCertificado = gsPathApp & sNomArchivo & ".cfdi"
                  If Not IsNothing(ar.cfdi) AndAlso ar.cfdi.Trim.Length > 0 Then
                     ' The delete, then write, then copy order is needed so File.Copy can recreate
                     ' sArchivoXML with the stamped content.
                     File.Delete(sArchivoXML)
                     Dim swArchXML As XmlTextWriter
                     Dim doCFDI As New XmlDocument
                     doCFDI.LoadXml(ar.cfdi)
                     swArchXML = New XmlTextWriter(sArchCertificado, Text.Encoding.UTF8)
                     doCFDI.Save(swArchXML)
                     swArchXML.Close()
                     swArchXML = Nothing
                     File.Copy(sArchCertificado, sArchivoXML)

                     pfwIni_Guardar(sArchivoIni, "CFDI", "Codigo", ar.codigo.ToString, False)
                     pfwIni_Guardar(sArchivoIni, "CFDI", "Msj", ar.mensaje, False)
                     pfwIni_Guardar(sArchivoIni, "CFDI", "Proceso", "T", False)
                  Else
                     sError = sError & vbCrLf & ", " & ar.mensaje
                     GoTo Salir
                  End If
               End If
            Case "Cancelar"
               sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Cargando datos adicionales."
               Dim dFecha_T As String
               dFecha_T = pfwIni_Leer(sArchivoIni, "EMISOR", "FechaT", "")
               ' Builds a one-element UUID array from the Cancelacion section.
               Dim aUIUD() As String = {pfwIni_Leer(sArchivoIni, "Cancelacion", "UUID", "")}

               sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Cargando datos del certificado y llave privada."
               binCertificado = System.IO.File.ReadAllBytes(sArchCertificado)
               binLLave = System.IO.File.ReadAllBytes(sArchLLave)

               sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Envío de información al PAC."
               ' Sends the raw certificate and key bytes, the password and the token in one call.
               wsa = wsf.Cancelacion_1(sCertificadoPublico, dFecha_T, aUIUD, binCertificado, binLLave, sPassCertificado, oAuth.token)
               iCont = iCont + 21

               sError = "Timbrado Forcogsa, operación: " & sOperacion & ". Cargando datos de la cancelación."
               If boMostrarProceso Then Call pfaProceso("Generando Timbre Fiscal Digital del SAT - Guardando datos de la operación " & sOperacion & " Forcogsa", dTPorc + CInt(iCont / iMax * dPMax))
               pfwIni_Guardar(sArchivoIni, "Cancelacion", "Acuse", wsa.acuse, False)
               pfwIni_Guardar(sArchivoIni, "Cancelacion", "CodEstado", wsa.codEstatus, False)
               pfwIni_Guardar(sArchivoIni, "Cancelacion", "Mensaje", wsa.mensaje, False)
               ' Success requires at least one returned folio. An empty or null list fails with
               ' the service message, after acuse and status are already saved.
               If Not (wsa.folios Is Nothing) AndAlso wsa.folios.Length > 0 Then
                  Dim afolio As wsForcogsa.folio = wsa.folios(0)
                  pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_UUID", afolio.uuid, False)
                  pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_Estado", afolio.estatusUUID, False)
                  pfwIni_Guardar(sArchivoIni, "Cancelacion", "CFolio_Msj", afolio.mensaje, False)
                  pfwIni_Guardar(sArchivoIni, "ACE", "Proceso", "T", False)
               Else
                  sError = sError & ", " & wsa.mensaje
                  Return True
               End If
            Case Else
               sError = sError & ", No se reconoce el formato " & sOperacion
               Return True
         End Select

      Catch ex As Exception
         sError = sError & ", " & ex.Message
         Return True
      End Try
      ' Returns False only when the selected operation finished without an error branch.
      Return False
Salir:
      If Err.Number <> 0 Then sError = sError & ", Error # " & CStr(Err.Number) & "; " & Err.Description
      ' Reached only via GoTo Salir, so every GoTo exit reports failure.
      pfwsForcogsa = True
   End Function

   ''' <summary>
   ''' Procedimiento para verificar los datos del usuario
   ''' </summary>
   Public Sub pfwsForcogsa_Usuario()
      ' Any runtime error, including a failed web call, jumps to Salir and ends in a message box
      ' instead of propagating.
      On Error GoTo Salir
      Dim sError As String

      ' Default text shown if an error occurs before a more specific message is set.
      sError = "Error al crear el timbrado Advans"
      If boMostrarProceso Then Call pfaProceso("Verifcando datos del usuaro", 10)

      Dim sCertificadoPublico As String
      Dim sUsuario As String
      Dim sPass As String
      sCertificadoPublico = pfwIni_Leer(sArchivoIni, "EMISOR", "rfc", "")
      sUsuario = pfwIni_Leer(sArchivoIni, "CFDI", "Usuario", "")
      sPass = pfwIni_Leer(sArchivoIni, "CFDI", "Contrasena", "")
      If sUsuario = "" Or sPass = "" Then
         sError = "No se pueden localizar el usuario para la verificación"
         ' With Err.Number still 0, Salir shows only the missing-user text.
         GoTo Salir
      End If

      If boMostrarProceso Then Call pfaProceso(20)
      ' This check uses the 3.2 proxy with no client certificate and no TLS changes. It relies on
      ' whatever ServicePointManager settings a previous stamping call left.
      Dim wsf As wsForcogsa.WSForcogsaService = New wsForcogsa.WSForcogsaService()
      If boMostrarProceso Then Call pfaProceso(50)
      wsf.UserAgent = sCertificadoPublico
      Dim oA As wsForcogsa.wsAutenticarResponse = wsf.Autenticar(sUsuario, sPass)
      If boMostrarProceso Then Call pfaProceso("Guardando información del usuario", 90)

      If oA.token Is Nothing Then
         ' The service message is stored when no token comes back; otherwise a fixed valid-user
         ' text is stored.
         pfwIni_Guardar(sArchivoIni, "ACE", "US_Verif", oA.mensaje.ToString, False)
      Else
         pfwIni_Guardar(sArchivoIni, "ACE", "US_Verif", "Usuario válido", False)
      End If

      ' PROCESO "T" marks the verification as finished whatever the outcome. It is skipped only
      ' when an error jumps to Salir.
      pfwIni_Guardar(sArchivoIni, "ACE", "PROCESO", "T", False)
      If boMostrarProceso Then Call pfaProceso(100)

      Exit Sub
Salir:
      If Err.Number <> 0 Then sError = sError & ", Error # " & CStr(Err.Number) & "; " & Err.Description
      ' Errors are shown to the user here rather than returned, since this Sub has no result.
      MsgBox(sError, MsgBoxStyle.Critical, "Verificación de usuario")
   End Sub

   ''' <summary>
   ''' Cargar dento de una cadena el archivo XML a enviar
   ''' </summary>
   Private Function pfws_CargarXML(ByVal sArchivoXML As String) As String
      ' Loads the file with XmlDocument, which rejects malformed XML, then writes the whole
      ' document tree into a StringWriter so the service receives it as one string.
      Dim doXML As XmlDocument
      Dim swXML As StringWriter
      Dim xtXML As XmlTextWriter

      doXML = New XmlDocument
      doXML.Load(sArchivoXML)

      swXML = New StringWriter
      xtXML = New XmlTextWriter(swXML)
      doXML.WriteTo(xtXML)

      Return swXML.ToString
   End Function

   ''' <summary>
   ''' Used as the process-wide ServerCertificateValidationCallback. It returns True only when
   ''' SslPolicyErrors is None, so the chain, name and availability checks must all pass.
   ''' </summary>
   Private Function customCertValidation(ByVal sender As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal errors As System.Net.Security.SslPolicyErrors) As Boolean
      Return errors = System.Net.Security.SslPolicyErrors.None
   End Function
End Module
