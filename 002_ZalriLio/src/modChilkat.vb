' Prepares and checks the CSD certificate and private key with Chilkat, and signs the cadena text
' with that key. pfCFD_ArchivoCer and pfCFD_ArchivoKey turn the .cer and the encrypted .key named
' in the ini Certificado section into PEM files beside the program. The key path runs through
' pfCFD_ArchivoKey_Chilkat and then pfCFD_Verif_CSD_Chilkat, which compares RSA moduli. The seal
' routines reload the encrypted key themselves and write a base64 signature of the .cad file.
' Progress and errors go to the ini file through pfwIni_Guardar, and problems are reported to
' callers through True and sError.
Option Explicit On
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports ACE_web
Imports EVVOLIO

Module modChilkat
    ''' <summary>
    ''' Records the machine's bitness choice under ACE/CFDIx64. With cWin64 set it only probes the
    ''' registry for the x64 Visual C++ 2010 redistributable key. On a 64-bit OS without cWin64 it
    ''' hands over to the x64 executable if that file exists. Otherwise it records Win32.
    ''' </summary>
    Public Function pfrACE_VerifEXE(ByVal cNetVer As Double, ByVal cWin64 As Boolean) As Boolean
        '-----------------------------------------------------------------------------------
        If cWin64 Then
            ' Win64 is written before the probe, so the ini shows the choice even when the probe
            ' throws.
            pfwIni_Guardar(sArchivoIni, "ACE", "CFDIx64", "Win64", False)
            Try
                Dim Llave = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\VisualStudio\10.0\VC\VCRedist\x64", False)
                If Llave Is Nothing Then
                    ' Wow6432Node is tried as a second place. If neither key exists, Llave stays
                    ' Nothing and GetValue throws, so the exception message is what ends up in
                    ' CFDIx64r.
                    Llave = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\VisualStudio\10.0\VC\VCRedist\x64", False)
                End If
                Dim Valor As Object = Llave.GetValue("Installed")
            Catch ex As Exception
                pfwIni_Guardar(sArchivoIni, "ACE", "CFDIx64r", ex.Message, False)
            End Try
            '------------------------------------------
        ElseIf Environment.Is64BitOperatingSystem And cWin64 = False Then
            pfwIni_Guardar(sArchivoIni, "ACE", "CFDIx64", "Ex", False)
            ' The target is the parent of gsPathApp plus \CFDIx64\ZalriLio.exe, a folder beside
            ' the application's own.
            Dim sPath As String = My.Computer.FileSystem.GetParentPath(gsPathApp)
            sPath &= "\CFDIx64\"
            Dim sFile As String = "ZalriLio.exe"
            sPath &= sFile
            If File.Exists(sPath) Then
                ' After the x64 executable is started, End terminates this process at once. If the
                ' file is missing, execution falls through with only Ex recorded.
                pfw_Proceso(sPath, "", "", "", False, False, False, False)
                End
            End If
        Else
            pfwIni_Guardar(sArchivoIni, "ACE", "CFDIx64", "Win32", False)
        End If
    End Function
    '
    Public Function pfCFD_Verif_CSD_Chilkat(ByVal sArchivoCer As String,
                              ByVal sArchivoKey_PEM As String,
                              ByRef sError As String) As Boolean
        '
        '-----------------------------------------------------------------------------------
        Dim cert As New Chilkat.Cert
        ' Checks that the certificate and the PEM key belong together by exporting each one's
        ' public part as XML and comparing the Modulus text. A mismatch sets sError but returns
        ' False. True comes only from an exception, so callers must test both, as pfCFD_ArchivoKey
        ' does.
        Dim prvKey As New Chilkat.PrivateKey
        Dim xml As Chilkat.Xml = New Chilkat.Xml
        '
        Try
            '
            Dim sPathArchivoCer_Xml As String = gsPathApp & "cer.xml"
            ' Both temporary files live in gsPathApp. They are deleted before use and again after
            ' reading, so XML left by an aborted run cannot supply an old modulus.
            Dim sPathArchivoKey_Xml As String = gsPathApp & "key.xml"
            '
            If File.Exists(sPathArchivoCer_Xml) Then File.Delete(sPathArchivoCer_Xml)
            If File.Exists(sPathArchivoKey_Xml) Then File.Delete(sPathArchivoKey_Xml)
            '
            '-----------------------------------------------------------------------------------
            If (cert.LoadFromFile(sArchivoCer) <> True) Then
                Throw New Exception(cert.LastErrorText)
            End If
            If (cert.ExportPublicKey().SaveXmlFile(sPathArchivoCer_Xml) <> True) Then
                Throw New Exception(cert.LastErrorText)
            End If
            '
            If (xml.LoadXmlFile(sPathArchivoCer_Xml) <> True) Then
                Throw New Exception(xml.LastErrorText)
            End If

            ' Modulus is the base64 RSA modulus. Both halves of one key pair share it, so plain
            ' string equality decides the match.
            Dim sModulusCer As String = xml.GetRoot().GetChildContent("Modulus")
            '
            File.Delete(sPathArchivoCer_Xml)
            '-----------------------------------------------------------------------------------
            '
            '-----------------------------------------------------------------------------------
            If (prvKey.LoadPemFile(sArchivoKey_PEM) <> True) Then
                Throw New Exception(prvKey.LastErrorText)
            End If
            If (prvKey.SaveXmlFile(sPathArchivoKey_Xml) <> True) Then
                Throw New Exception(prvKey.LastErrorText)
            End If
            '
            If (xml.LoadXmlFile(sPathArchivoKey_Xml) <> True) Then
                Throw New Exception(xml.LastErrorText)
            End If

            ' The same Xml object is reloaded, so its root now refers to the private key's XML.
            Dim sModulusKey As String = xml.GetRoot().GetChildContent("Modulus")
            '
            File.Delete(sPathArchivoKey_Xml)
            '-----------------------------------------------------------------------------------
            '
            If sModulusCer = sModulusKey Then
                pfwIni_Guardar(sArchivoIni, "Certificado", "ClavePrivada", "Existe correspondencia entre el Certificado y la Clave Privada", False)
            Else
                pfwIni_Guardar(sArchivoIni, "Certificado", "ClavePrivada", "NO existe correspondencia entre el Certificado y la Clave Privada", False)
                sError = "La llave publica no parece pertenecer al CSD actual" & vbCrLf & _
                         "NO existe correspondencia entre el Certificado y la Clave Privada"

            End If

        Catch ex As Exception
            ' sError is appended to rather than replaced. Temporary files may remain on this path;
            ' the next call deletes them at its start.
            sError = sError & ", " & ex.ToString
            Return True
        Finally
            ' Finally runs on every path, including the Return in Catch, so all three Chilkat
            ' objects are disposed.
            If Not cert Is Nothing Then cert.Dispose()
            If Not prvKey Is Nothing Then prvKey.Dispose()
            If Not xml Is Nothing Then xml.Dispose()
        End Try
    End Function
    '
    Public Function pfCFD_ArchivoKey_Chilkat(ByVal sArchivoKey As String,
                                             ByVal sPassW As String,
                                             ByVal sArchivoKey_PEM As String,
                                             ByRef sError As String) As Boolean
        '
        Dim prvKey As New Chilkat.PrivateKey
        '
        If prvKey.LoadPkcs8EncryptedFile(sArchivoKey, sPassW) = False Then
            ' Decrypts the PKCS#8 .key with the password and writes it as a PKCS#8 PEM at
            ' sArchivoKey_PEM. It returns True on failure and the default False on success. A load
            ' failure is reported as a wrong password unless Chilkat's LastErrorXml has an Error
            ' element, whose text then replaces the message.
            sError = "No ha sido posible verificar el archivo de la llave del CSD. Error : Contraseña Incorrecta"

            pfwIni_Guardar(sArchivoIni, "Certificado", "Contrasenya", "Contraseña Incorrecta", False)
            '
            '
            Dim xml_chilkat As Chilkat.Xml = New Chilkat.Xml
            Dim sNomArchivoXML As String = gsPathApp & sNomArchivo & ".xml"
            ' The path built above is replaced by the error XML text itself, which LoadXml parses
            ' as a string, not as a file.
            sNomArchivoXML = prvKey.LastErrorXml
            Dim lDoc_cargado As Boolean = xml_chilkat.LoadXml(sNomArchivoXML)
            '
            If lDoc_cargado Then
                Dim sError_web = xml_chilkat.GetRoot().GetChildContent("Error")
                If sError_web <> "" Then sError = "No ha sido posible verificar el archivo de la llave del CSD. Error : " & sError_web
                '
            End If
            '
            Return True
        End If
        '
        '
        If prvKey.GetXml = Nothing Then
            ' Comparing a String with = Nothing is also true for an empty string, so a loaded key
            ' that yields no XML is treated like a wrong password.
            sError = "No ha sido posible verificar el archivo de la llave del CSD. Error : Contraseña Incorrecta"
            pfwIni_Guardar(sArchivoIni, "Certificado", "Contrasenya", "Contraseña Incorrecta", False)
            '
            Return True
            '
        Else
            ' The PEM is written with no password, which lets pfCFD_Verif_CSD_Chilkat read it with
            ' LoadPemFile. The save result is not checked.
            prvKey.SavePkcs8PemFile(sArchivoKey_PEM)
            '
        End If
    End Function
    '
    Public Sub pfCFD_ArchivoCer_Chilkat(ByVal sArchivoCer As String, _
                                        ByVal sArchivoCer_PEM As String)
        '
        Dim cert = New Chilkat.Cert
        ' Writes the certificate as PEM and, only for cancellation operations, collapses blank
        ' lines in that PEM. Chilkat failures are thrown with LastErrorText for pfCFD_ArchivoCer
        ' to turn into sError.
        If (cert.LoadFromFile(sArchivoCer) <> True) Then
            Throw New Exception(cert.LastErrorText)
        End If
        If (cert.ExportCertPemFile(sArchivoCer_PEM) <> True) Then
            Throw New Exception(cert.LastErrorText)
        End If
        '
        Dim StringContenidoCer As String = File.ReadAllText(sArchivoCer_PEM)
        ' An unset Operacion reads as an empty string, which matches none of the listed names, so
        ' the PEM is left as exported.
        Dim sTipoOperacion As String = pfwIni_Leer(sArchivoIni, "ACE", "Operacion", "")
        '
        Dim sTiposOperaciones =
            {"XML_Cancelar",
            "Cancelar",
            "CancelarCFDI33",
            "CancelarConsultarEstado",
            "CancelarConsultarAutorizacionesPendientes",
            "AutorizarCancelacion",
            "CancelarConsultarDocumentosRelacionados"}
        '
        If sTiposOperaciones.Contains(sTipoOperacion) Then
            '
            If InStr(StringContenidoCer, vbCrLf & vbCrLf, CompareMethod.Text) > 0 Then
                File.Delete(sArchivoCer_PEM)
                ' Count -1 replaces every non-overlapping pair in one pass. A run of three CRLFs
                ' becomes two, so a longer run still leaves one blank line.
                StringContenidoCer = Replace(StringContenidoCer, vbCrLf & vbCrLf, vbCrLf, 1, -1, CompareMethod.Text)
                File.WriteAllText(sArchivoCer_PEM, StringContenidoCer)
            End If
            '
        End If
    End Sub
    '
    ''' <summary>The certificate as PEM (sArchivoCer_PEM), as modAdvans asks for it. True on failure.</summary>
    Public Function pfCFD_ArchivoCer(ByRef sError As String, ByVal sArchivoCer As String, ByVal sArchivoCer_PEM As String, ByVal boPEM As Boolean) As Boolean
        ' Only ex.Message is kept here, whereas pfCFD_Verif_CSD_Chilkat appends the whole
        ' ex.ToString.
        Try
            pfCFD_ArchivoCer_Chilkat(sArchivoCer, sArchivoCer_PEM)
        Catch ex As Exception
            sError = "No ha sido posible verificar el archivo del CSD: " & ex.Message
            Return True
        End Try
    End Function
    '
    ''' <summary>
    ''' The Certificado section's key (Ruta, Llave, Password) as PEM beside the program, checked
    ''' against the section's certificate; on a wrong password or a key of another CSD no PEM stays.
    ''' True on failure.
    ''' </summary>
    Public Function pfCFD_ArchivoKey(ByRef sError As String) As Boolean
        Dim sRuta As String = pfwIni_Leer(sArchivoIni, "Certificado", "Ruta", "")
        Dim sNomKey As String = pfwIni_Leer(sArchivoIni, "Certificado", "Llave", "")
        Dim sPassW As String = pfwIni_Leer(sArchivoIni, "Certificado", "Password", "")
        ' The key path is Ruta joined directly to Llave, so Ruta must end with a separator. The
        ' PEM keeps the key's extension: for example, Llave csd.key gives csd.key.pem in
        ' gsPathApp.
        Dim sArchivoKey_PEM As String = gsPathApp & sNomKey & ".pem"
        ' Mid drops the first and last character of the stored password, so "abc" stored with its
        ' quotes passes abc. A value shorter than two characters makes Mid throw.
        If pfCFD_ArchivoKey_Chilkat(sRuta & sNomKey, Mid(sPassW, 2, sPassW.Length - 2), sArchivoKey_PEM, sError) Then Return True
        ' sError is cleared because pfCFD_Verif_CSD_Chilkat appends to it and signals a mismatch
        ' only through it.
        sError = ""
        ' A mismatch returns False with sError set. The OrElse test is what makes a key of another
        ' CSD count as a failure and its PEM be deleted.
        If pfCFD_Verif_CSD_Chilkat(sRuta & pfwIni_Leer(sArchivoIni, "Certificado", "Certificado", ""), sArchivoKey_PEM, sError) OrElse sError <> "" Then
            If File.Exists(sArchivoKey_PEM) Then File.Delete(sArchivoKey_PEM)
            Return True
        End If
    End Function
    '
    Public Sub pfCFD_SelloSHA1_Chilkat(ByVal sArchivoKey_PEM As String, ByRef sSello As String)
        '
        Dim sNomArchivoKey As String = pfwIni_Leer(sArchivoIni, "Certificado", "Llave", "")
        ' Signs the .cad text with SHA-1, returns the base64 seal in sSello and writes it to the
        ' .sha1 file. The key is reloaded from the encrypted .key with the ini password, not from
        ' the PEM.
        Dim sPathArchivoKey As String = pfwIni_Leer(sArchivoIni, "Certificado", "Ruta", "") & sNomArchivoKey
        sArchivoKey_PEM = gsPathApp & sNomArchivoKey & ".pem"
        Dim sPassW As String = pfwIni_Leer(sArchivoIni, "Certificado", "Password", "")
        sPassW = Mid(sPassW, 2, sPassW.Length - 2)
        '
        Dim prvKey As New Chilkat.PrivateKey
        ' A wrong password or a missing key file throws LastErrorText to the caller; nothing is
        ' caught here.
        If (prvKey.LoadPkcs8EncryptedFile(sPathArchivoKey, sPassW) <> True) Then
            Throw New Exception(prvKey.LastErrorText)
        End If
        '
        Dim prv As String = prvKey.GetXml()
        '
        Dim rsa As New Chilkat.Rsa
        rsa.ImportPrivateKey(prv)
        ' LittleEndian False gives the standard big-endian signature byte order. Charset makes the
        ' signed bytes the UTF-8 encoding of the cadena.
        rsa.LittleEndian = False
        rsa.Charset = "UTF-8"
        rsa.EncodingMode = "base64"
        rsa.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
        'estas dos lineas se usan para calcular el sello con la misma cadena unica
        Dim sDocACalcularSello_sha1 As String = File.ReadAllText(gsPathApp & sNomArchivo & ".cad")
        ' Both seal routines sign the same .cad file, so the .sha1 and .sha2 seals cover one
        ' cadena.
        sSello = rsa.SignStringENC(sDocACalcularSello_sha1, "sha1")
        '
        File.WriteAllText(gsPathApp & sNomArchivo & ".sha1", sSello)

    End Sub
    '
    Public Sub pfCFD_SelloSHA2_Chilkat(ByVal sArchivoKey_PEM As String, ByRef sSello As String)
        '
        Dim sNomArchivoKey As String = pfwIni_Leer(sArchivoIni, "Certificado", "Llave", "")
        ' Follows the same steps as the SHA-1 routine but hashes with SHA-256 and writes the .sha2
        ' file. Here UnlockComponent is called before the key is imported.
        Dim sPathArchivoKey As String = pfwIni_Leer(sArchivoIni, "Certificado", "Ruta", "") & sNomArchivoKey
        sArchivoKey_PEM = gsPathApp & sNomArchivoKey & ".pem"
        Dim sPassW As String = pfwIni_Leer(sArchivoIni, "Certificado", "Password", "")
        sPassW = Mid(sPassW, 2, sPassW.Length - 2)
        '
        Dim prvKey As New Chilkat.PrivateKey
        If (prvKey.LoadPkcs8EncryptedFile(sPathArchivoKey, sPassW) <> True) Then
            Throw New Exception(prvKey.LastErrorText)
        End If
        '
        Dim prv As String = prvKey.GetXml()
        '
        Dim rsa As New Chilkat.Rsa
        rsa.UnlockComponent("YOUR_CHILKAT_UNLOCK_CODE")
        rsa.ImportPrivateKey(prv)
        rsa.LittleEndian = False
        rsa.Charset = "UTF-8"
        rsa.EncodingMode = "base64"
        'estas dos lineas se usan para calcular el sello con la misma cadena unica
        Dim sDocACalcularSello_sha2 As String = File.ReadAllText(gsPathApp & sNomArchivo & ".cad")
        ' Chilkat's SHA-256 hash name is used; the result is base64 over the UTF-8 bytes of the
        ' cadena.
        sSello = rsa.SignStringENC(sDocACalcularSello_sha2, "SHA-256")
        '
        File.WriteAllText(gsPathApp & sNomArchivo & ".sha2", sSello)

    End Sub

End Module
