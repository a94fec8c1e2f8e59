' Records installation markers in ACExpress.ini files, then starts the CFDI stamping program
' through modCFD.pfCFD_Crea and ends the process once that call returns or fails. Main writes the
' same Net400 entry to the Windows-directory file, to a relative path and, only if it already
' exists, to the copy under the user profile. A separate helper starts an authenticated background
' download whose progress and result are printed to the console by the handlers below.
Option Strict Off

Imports System
Imports System.ComponentModel
Imports System.Net

Class clsCFD
    ''' <summary>
    ''' Multiplied by 100 and formatted as "000" to build the section name: 4.0 gives 400, so
    ''' entries go under "Net400".
    ''' </summary>
    Private Const cNetVer As Double = 4.0#

    Private Const cWin64 As Boolean = True
    '*****************************************************************************************************
    <STAThread>
    Public Shared Sub Main()
        Dim sArch As String = System.Environment.GetEnvironmentVariable("WinDir") & "\ACExpress.ini"

        pfwIni_Guardar(sArch, "Net" & Format(cNetVer * 100, "000"), "Inst", "EX", False)
        ' Date and time are joined by '+' here; a later write to the same file and key uses '-'.
        pfwIni_Guardar(sArch, "CFDI", "w64", String.Format("{0:yyyyMMdd+HHmmss}", Now), False)
        ' Relative path, so it resolves against the current working directory rather than WinDir.
        pfwIni_Guardar("ACExpress.ini", "Net" & Format(cNetVer * 100, "000"), "Inst", "EX", False)

        Dim sArch2 As String = My.Computer.FileSystem.CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Windows\ACExpress.ini")

        ' The profile copy is only updated, never created here.
        If My.Computer.FileSystem.FileExists(sArch2) Then
            pfwIni_Guardar(sArch2, "Net" & Format(cNetVer * 100, "000"), "Inst", "EX", False)
        End If

        ' Same file and w64 key as the '+' write above, now with '-' between date and time, made
        ' after the other files are written.
        pfwIni_Guardar(sArch, "CFDI", "w64", String.Format("{0:yyyyMMdd-HHmmss}", Now), False)

        ' After this block, End stops the process at once, so nothing else runs, including pending
        ' asynchronous downloads.
        Try
            modCFD.pfCFD_Crea(cNetVer, cWin64)
        Catch ex As Exception
            MsgBox("Error al cargar el programa de timbrado de CFDI v 4.0x64" &
                   $"Error: {ex.Message}", MsgBoxStyle.Information, "CFDI v 4.0")

        End Try
        End
    End Sub

    ''' <summary>
    ''' Returns as soon as the download starts; the attached handlers report progress and outcome.
    ''' Any existing local file is deleted first so the download writes a fresh copy.
    ''' </summary>
    Public Shared Sub DownLoadFileInBackground2(ByVal address As String, sArchivo_Local As String, sUsuario As String, sContrasenya As String)
        Dim Descarga As New WebClient()

        AddHandler Descarga.DownloadFileCompleted, AddressOf DownloadFileCallback2
        AddHandler Descarga.DownloadProgressChanged, AddressOf DownloadProgressCallback

        Dim uri As New System.Uri(address)

        If My.Computer.FileSystem.FileExists(sArchivo_Local) Then
            My.Computer.FileSystem.DeleteFile(sArchivo_Local)
        End If

        Descarga.Credentials = New System.Net.NetworkCredential(sUsuario, sContrasenya)

        Descarga.DownloadFileAsync(uri, sArchivo_Local)
    End Sub

    Private Shared Sub UploadProgressCallback(ByVal sender As Object, ByVal e As UploadProgressChangedEventArgs)
        Console.WriteLine("{0}    uploaded {1} of {2} bytes. {3} % complete...",
                        CStr(e.UserState),
                       e.BytesSent,
                       e.TotalBytesToSend,
                       e.ProgressPercentage)
    End Sub

    ''' <summary>
    ''' TotalBytesToReceive is -1 when the server sends no content length.
    ''' </summary>
    Private Shared Sub DownloadProgressCallback(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        Console.WriteLine("{0}    downloaded {1} of {2} bytes. {3} % complete...",
                        CStr(e.UserState),
                       e.BytesReceived,
                       e.TotalBytesToReceive,
                       e.ProgressPercentage)
    End Sub

    ' The DownloadFileCompleted event handler.
    Private Shared Sub DownloadFileCallback2(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs)
        ' Cancellation is checked before Error so a cancelled download is reported as cancelled
        ' rather than as a failure.
        If e.Cancelled Then
            Console.WriteLine("descarga cancelada")
        ElseIf e.Error IsNot Nothing Then
            Console.WriteLine("Error en la descarga: {0}", e.Error.Message)
        Else
            Console.WriteLine("descarga completa")
        End If
    End Sub
End Class
