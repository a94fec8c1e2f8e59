''' <summary>
''' Runs ZalriLio.exe as the host does: a job ini written by hand, the program started on it, the
''' outcome read back from the same ini.
''' </summary>
Public Module Programa
    Public ReadOnly Property Carpeta As String
        Get
            Return Path.GetDirectoryName(GetType(Programa).Assembly.Location)
        End Get
    End Property

    ''' <summary>A new folder holding job.ini with the given lines.</summary>
    Public Function NuevoIni(ParamArray sLineas() As String) As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "zalrilio-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim sIni As String = Path.Combine(sDir, "job.ini")
        File.WriteAllText(sIni, String.Join(vbCrLf, sLineas) & vbCrLf)
        Return sIni
    End Function

    ''' <summary>Starts ZalriLio.exe on sIni under Mono and waits for it to end.</summary>
    Public Function Ejecutar(ByVal sIni As String) As Integer
        Dim oInfo As New ProcessStartInfo("mono", """" & Path.Combine(Carpeta, "ZalriLio.exe") & """ """ & sIni & """")
        oInfo.UseShellExecute = False
        oInfo.WorkingDirectory = Path.GetDirectoryName(sIni)
        oInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        oInfo.EnvironmentVariables("WinDir") = Path.GetDirectoryName(sIni)
        Using oProceso As Process = Process.Start(oInfo)
            If Not oProceso.WaitForExit(120000) Then oProceso.Kill()
            Return oProceso.ExitCode
        End Using
    End Function

    Public Function Leer(ByVal sIni As String, ByVal sGrupo As String, ByVal sClave As String) As String
        Return ZalriLio.telviRex_Comun.pfwIni_Leer(sIni, sGrupo, sClave, "")
    End Function
End Module
