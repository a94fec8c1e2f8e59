' Shared helpers for a desktop program that handles CFDI XML files. They cover ini-file storage
' (long values are split over numbered keys), OS and disk queries, text, number and date
' conversions, launching external programs, FTP download with a progress form, a support mail
' sender, XML repair, path helpers, and Spanish wording of dates, amounts and states.
' pfwIni_GuardarGrupo writes the numbered parts that pfwIni_LeerGrupo joins back, so both must
' agree on the "_n" key suffix and the 100-part limit. pfw_FTP_Descarga asks
' pfw_FTP_ArchivoTamanyo for the size before opening the transfer. When a file holds two
' complement nodes, pfXML_UTF8 calls pfCFD_VerifComplemento before making its own backup. The
' public field gsTexto carries a progress state text that the download and mail routines read and
' write.
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

Module telviRex_Comun

    ''' <summary>
    ''' Shared status text. The download loop stops when it finds "Progreso-Cancelar" here, and the
    ''' download and mail routines leave "Progreso||Cancelar" or "Progreso||Descargar" in it when
    ''' they finish.
    ''' </summary>
    Public gsTexto As String
    'Archivos de inicio
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (<MarshalAs(UnmanagedType.LPTStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' The W entry point copies at most nSize-1 characters plus a terminator into the caller's
    ''' preallocated string. It returns the count copied, which pfwIni_Leer uses to cut the buffer.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''Carga de páginas web y Ejecutables
    Private Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As String) As Long
    'ARCHIVOS DE INICIO
    Public Class ComboList
        ''' <summary>
        ''' Pairs an integer key with display text. A list of these becomes a ComboBox DataSource in
        ''' pfc_CB_Numeros and pfrEMS_Ejercicios, which point DisplayMember and ValueMember at its
        ''' two properties.
        ''' </summary>
        Private mID As Integer
        Private mName As String

        Public Sub New(ByVal id As Integer, ByVal name As String)
            mID = id
            mName = name
        End Sub

        Public Property ID() As Integer
            Get
                Return mID
            End Get
            Set(ByVal Value As Integer)
                mID = Value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return mName
            End Get
            Set(ByVal Value As String)
                mName = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Same pair as ComboList, but with a text key, for lists whose values are codes rather than
    ''' numbers.
    ''' </summary>
    Public Class ComboListStr
        Private mID As String
        Private mName As String

        Public Sub New(ByVal id As String, ByVal name As String)
            mID = id
            mName = name
        End Sub

        Public Property ID() As String
            Get
                Return mID
            End Get
            Set(ByVal Value As String)
                mID = Value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return mName
            End Get
            Set(ByVal Value As String)
                mName = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' pfw_HDD_Num uses only the serial number output, but the name buffers still have to be
    ''' allocated with the sizes that are passed.
    ''' </summary>
    Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As System.Text.StringBuilder, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As System.Text.StringBuilder, ByVal nFileSystemNameSize As Integer) As Integer
    Private Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Long
    Private Declare Function GetDiskFreeSpace Lib "Kernel32" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Long, ByRef lpBytesPerSector As Long, ByRef lpNumberOfFreeClusters As Long, ByRef lpTotalNumberOfClusters As Long) As Long
    Private Declare Function GetDriveType Lib "Kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Long

    ''' <summary>
    ''' The buffer holds 1024 characters, so a stored value is cut to 1023 and longer values go
    ''' through pfwIni_GuardarGrupo and pfwIni_LeerGrupo. A missing key yields sDefaultValue,
    ''' because the API copies the default into the buffer. A zero count, from an empty value or an
    ''' empty default, gives "".
    ''' </summary>
    Public Function pfwIni_Leer(ByVal sNomArchInicio As String, ByVal sGrupo As String, ByVal sCampo As String, Optional ByVal sDefaultValue As String = "") As String
        Dim sResultado As String
        Dim iLargo As Integer
        Dim sBuffer As String = Space(1024)
        iLargo = GetPrivateProfileString(sGrupo, sCampo, sDefaultValue, sBuffer, sBuffer.Length, sNomArchInicio)
        If iLargo > 0 Then
            ' Substring with the returned count drops the terminator and the trailing padding
            ' spaces of the buffer.
            sResultado = sBuffer.Substring(0, iLargo)
        Else
            sResultado = ""
        End If
        Return sResultado
    End Function
    ''' <summary>
    ''' Without boVeifDatos the result is always False, so False does not signal failure. With it,
    ''' True means the value read back through pfwIni_Leer equals sValor, which cannot hold for
    ''' values over 1023 characters because the read is cut there.
    ''' </summary>
    Public Function pfwIni_Guardar(ByVal sNomArchInicio As String, ByVal sProfGrupo As String, ByVal sProfKey As String, ByVal sValor As String, Optional ByVal boVeifDatos As Boolean = False) As Boolean
        WritePrivateProfileString(sProfGrupo, sProfKey, sValor, sNomArchInicio)
        If boVeifDatos Then
            Return pfwIni_Leer(sNomArchInicio, sProfGrupo, sProfKey, "") = sValor
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Stores sValor in pieces of iBufferPP characters: the first under sProfKey, then sProfKey_1,
    ''' sProfKey_2 and so on. For "ABCDEFG" with iBufferPP 3 it writes "ABC", "DEF" and "G" under
    ''' the key, _1 and _2. It returns True only when boVeifDatos is set and pfwIni_LeerGrupo
    ''' rebuilds exactly sValor; otherwise it returns False.
    ''' </summary>
    Public Function pfwIni_GuardarGrupo(ByVal sNomArchInicio As String, ByVal sProfGrupo As String, ByVal sProfKey As String, ByVal sValor As String, ByVal iBufferPP As Integer, Optional ByVal boVeifDatos As Boolean = True) As Boolean
        Dim sParte As String, sClave As String, sLeido As String
        Dim lPos As Long = 1
        Dim lNum As Long = 0
        Do While lPos <= sValor.Length
            ' Mid is 1-based, so lPos starts at 1; the last piece is shorter when the length is
            ' not a multiple of iBufferPP.
            sParte = Mid(sValor, CInt(lPos), iBufferPP)
            If lNum = 0 Then
                sClave = sProfKey
            Else
                ' Format(lNum, "0") gives plain digits, so the keys run sProfKey_1, sProfKey_2 up
                ' to sProfKey_100.
                sClave = sProfKey & "_" & Format(lNum, "0")
            End If
            WritePrivateProfileString(sProfGrupo, sClave, sParte, sNomArchInicio)
            sLeido = pfwIni_Leer(sNomArchInicio, sProfGrupo, sClave, "")
            ' The position advances by what was read back, not by iBufferPP, so the next piece
            ' starts right after the text the file actually kept.
            lPos = lPos + sLeido.Length
            lNum = lNum + 1
            ' The cap also ends the loop when a piece reads back empty and lPos stops moving. At
            ' most 101 keys are written: the base plus _1 to _100.
            If lNum > 100 Then Exit Do
        Loop
        ' An empty sValor skips the loop, so the base key is written empty and the clean-up below
        ' starts at _1.
        If lNum = 0 Then
            WritePrivateProfileString(sProfGrupo, sProfKey, "", sNomArchInicio)
            lNum = 1
        End If
        ' Parts left by an earlier, longer value are removed so the reader stops at this value.
        Do While lNum <= 100 AndAlso pfwIni_Leer(sNomArchInicio, sProfGrupo, sProfKey & "_" & Format(lNum, "0"), "") <> ""
            ' Passing Nothing as the value makes the API delete the key rather than write an empty
            ' string.
            WritePrivateProfileString(sProfGrupo, sProfKey & "_" & Format(lNum, "0"), Nothing, sNomArchInicio)
            lNum = lNum + 1
        Loop
        If boVeifDatos Then
            ' Verification goes through the same joining reader that callers use, so it also
            ' catches leftover or missing parts.
            sLeido = pfwIni_LeerGrupo(sNomArchInicio, sProfGrupo, sProfKey, "")
            Return sLeido = sValor
        Else
            Return False
        End If
    End Function
    Public Function pfwIni_LeerGrupo(ByVal sNomArchInicio As String, ByVal sGrupo As String, ByVal sCampo As String, Optional ByVal sDefaultValue As String = "") As String
        ' The base key is read first. If it is missing, the default stands in for it and the
        ' numbered parts are still appended.
        Dim sResultado As String = pfwIni_Leer(sNomArchInicio, sGrupo, sCampo, sDefaultValue)
        Dim sParte As String
        ' Reads _0 to _100 after the base key. An empty _0 is skipped because the writer starts at
        ' _1, and the first empty part after it ends the join.
        For iNum As Integer = 0 To 100
            sParte = pfwIni_Leer(sNomArchInicio, sGrupo, sCampo & "_" & Format(iNum, "0"), "")
            If sParte = "" Then
                If iNum > 0 Then Exit For
            Else
                ' With parts "ABC", "DEF" and "G" under the key, _1 and _2, the loop finds _3
                ' empty, stops, and returns "ABCDEFG".
                sResultado = sResultado & sParte
            End If
        Next
        Return sResultado
    End Function
    ''' <summary>
    ''' True for major version 6 and any version above it.
    ''' </summary>
    Public Function pfw_Vista() As Boolean
        Return Environment.OSVersion.Version.Major >= 6
    End Function
    ''' <summary>
    ''' The exact complement of pfw_Vista: any major version below 6.
    ''' </summary>
    Public Function pfw_VersionWXP() As Boolean
        Return Environment.OSVersion.Version.Major < 6
    End Function
    ''' <summary>
    ''' And evaluates both sides; only version 4.0 gives True.
    ''' </summary>
    Public Function pfw_VersionW95() As Boolean
        Return Environment.OSVersion.Version.Major = 4 And Environment.OSVersion.Version.Minor = 0
    End Function
    ''' <summary>
    ''' Maps the platform and version numbers to a display name; for example, NT 6.1 gives "Windows
    ''' 7". An NT major 5 or 6 with an unlisted minor leaves "", because those inner Selects have no
    ''' Case Else. Other NT majors give "Unknown".
    ''' </summary>
    Public Function pfw_VersionWin() As String
        Dim sVersion As String = ""
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32S
                sVersion = "Windows 3.1"
            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor
                    Case 0
                        sVersion = "Windows 95"
                    Case 10
                        sVersion = "Windows 98"
                    Case 90
                        sVersion = "Windows ME"
                    Case Else
                        sVersion = "Unknown"
                End Select
            Case PlatformID.Win32NT
                Select Case Environment.OSVersion.Version.Major
                    Case 3
                        sVersion = "Windows NT 3.51"
                    Case 4
                        sVersion = "Windows NT 4.0"
                    Case 5
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                sVersion = "Windows 2000"
                            Case 1
                                sVersion = "Windows XP"
                            Case 2
                                sVersion = "Windows 2003"
                        End Select
                    Case 6
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                sVersion = "Windows Vista"
                            Case 1
                                sVersion = "Windows 7"
                            Case 2
                                sVersion = "Windows 8"
                        End Select
                    Case Else
                        sVersion = "Unknown"
                End Select
            Case PlatformID.WinCE
                sVersion = "Windows CE"
            Case PlatformID.Unix
                sVersion = "Unix"
            Case PlatformID.MacOSX
                sVersion = "MacOS"
            Case PlatformID.Xbox
                sVersion = "Xbox"
        End Select
        Return sVersion
    End Function
    ''' <summary>
    ''' Returns the full product name reported by My.Computer.Info, unlike the fixed table in
    ''' pfw_VersionWin.
    ''' </summary>
    Public Function pfw_VersionWindows() As String
        Return My.Computer.Info.OSFullName
    End Function
    ''' <summary>
    ''' Keeps the system directory up to and including its first backslash, so "C:\Windows\system32"
    ''' gives "C:\".
    ''' </summary>
    Public Function pfw_HDD_Local() As String
        Dim sDirSistema As String = Environment.SystemDirectory
        Dim iPos As Integer = InStr(sDirSistema, "\", CompareMethod.Text)
        Return Mid(sDirSistema, 1, iPos)
    End Function

    ''' <summary>
    ''' Returns the volume serial number of sUnidad, a root path such as "C:\". The serial arrives
    ''' as a signed Integer and is widened to Long, so a serial with its top bit set comes back
    ''' negative. If the call fails, the serial stays 0.
    ''' </summary>
    Public Function pfw_HDD_Num(ByVal sUnidad As String) As Long
        'HDD
        Dim oVol As System.Text.StringBuilder
        Dim iVolLen As Integer, iVolSerNum As Integer, iVolMaxCompLen As Integer, iVolFlags As Integer
        Dim lRet As Long
        ' The buffer size is 255 on versions before 6 and 1024 from 6 on; IIf evaluates both
        ' values before choosing.
        iVolLen = CInt(IIf(pfw_VersionWXP, 255, 1024))
        oVol = New Text.StringBuilder(iVolLen)
        Dim iSisArchLen As Integer = iVolLen
        Dim oSisArch As New Text.StringBuilder(iSisArchLen)
        lRet = GetVolumeInformation(sUnidad, oVol, iVolLen, iVolSerNum, iVolMaxCompLen, iVolFlags, oSisArch, iSisArchLen)
        pfw_HDD_Num = iVolSerNum
    End Function
    'COMBOS

    'CADENAS

    Public Function CS_CuentaCar(ByVal sTxt As String, ByVal ch As Char) As Integer
        ' Counts the characters equal to ch: "a,b,c" with "," gives 2.
        CS_CuentaCar = sTxt.Count(Function(c As Char) c = ch)
    End Function
    ''' <summary>The text on one line: line breaks (CR, LF) removed, so it fits in one ini value.</summary>
    Public Function CS_QuitarSaltos(ByVal sTexto As String) As String
        Return sTexto.Replace(vbCr, "").Replace(vbLf, "")
    End Function
    ''' <summary>
    ''' Keeps only the ASCII digits 0 to 9, in order: "(55) 12-34" gives "551234", and text without
    ''' digits gives "".
    ''' </summary>
    Public Function CS_SoloNumeros(ByVal sTexto As String) As String
        Dim sCar As Char
        Dim sSoloValidos As String = "0123456789"
        CS_SoloNumeros = ""
        For i As Integer = 1 To sTexto.Length
            sCar = Mid(sTexto, i, 1)
            If sSoloValidos.IndexOf(sCar) >= 0 Then
                CS_SoloNumeros = CS_SoloNumeros & Mid(sTexto, i, 1)
            End If
        Next
    End Function
    Public Function CS_Numerico(ByVal sTexto As String, ByRef boTieneOp As Boolean, ByRef boChrNoValidos As Boolean) As String
        Dim sCar As Char
        Dim sSoloValidos As String = "0123456789.%"
        Dim sSoloOpe As String = "+-()*/^"
        Dim boPunto As Boolean, boPorc As Boolean
        CS_Numerico = ""
        boPunto = False
        boPorc = False
        boTieneOp = False
        boChrNoValidos = False
        For i As Integer = 1 To sTexto.Length
            sCar = Mid(sTexto, i, 1)
            If sSoloValidos.IndexOf(sCar) >= 0 Then
                CS_Numerico = CS_Numerico & Mid(sTexto, i, 1)
                If sCar = "." Then
                    If boPunto Then
                        boTieneOp = True
                    End If
                    boPunto = True
                ElseIf sCar = "%" Then
                    If boPorc Then
                        boTieneOp = True
                    End If
                    boPorc = True
                End If
            ElseIf sSoloOpe.IndexOf(sCar) >= 0 Then
                boTieneOp = True
            Else
                boChrNoValidos = True
            End If
        Next

    End Function
    ''Verificación de Certificado
    ''--Leer Tipos de Certificados

    Public Function GetFileEncoding(ByVal filePath As String) As System.Text.Encoding
        ' The reader is opened with byte-order-mark detection, so a file without a mark reports
        ' the reader's default encoding instead of a detected one.
        Using rdr As IO.StreamReader = New IO.StreamReader(filePath, True)
            ' Leer la codificacion de bits del árchivo.
            rdr.Read()
            ' CurrentEncoding reflects the detection only after the first Read, which is why one
            ' character is read beforehand.
            Return rdr.CurrentEncoding
        End Using
    End Function
    ''' <summary>
    ''' Parses fixed-position text "Mmm dd hh:mm:ss yyyy GMT". The fields are the month abbreviation
    ''' (Spanish or English) at 1-3, day at 5-6, hour at 8-9, minutes at 11-12, seconds at 14-15,
    ''' year at 17-20 and zone at 22-24. A one-digit day padded with a space still converts, because
    ''' CInt ignores the leading space.
    ''' </summary>
    Public Function CVFecha_Certificado(ByVal sFecha_Certificado As String) As Date
        Dim s3Mes As String
        Dim iMes As Integer, iDia As Integer, iHh As Integer, iMm As Integer, ISs As Integer
        Dim fFecha As Date
        Dim dHorarioV As Double
        Dim sGMT As String
        sFecha_Certificado = Trim(sFecha_Certificado)
        s3Mes = Mid(sFecha_Certificado, 1, 3)
        Select Case s3Mes
            Case "Ene", "Jan" : iMes = 1
            Case "Feb" : iMes = 2
            Case "Mar" : iMes = 3
            Case "Abr", "Apr" : iMes = 4
            Case "May" : iMes = 5
            Case "Jun" : iMes = 6
            Case "Jul" : iMes = 7
            Case "Ago", "Aug" : iMes = 8
            Case "Sep" : iMes = 9
            Case "Oct" : iMes = 10
            Case "Nov" : iMes = 11
            Case "Dic", "Dec" : iMes = 12
            ' Any other first three letters hand the whole text to CDate, which parses with the
            ' current culture and throws when it cannot.
            Case Else
                'Error
                Return CDate(sFecha_Certificado)
        End Select
        iDia = CInt(Mid(sFecha_Certificado, 5, 2))
        iHh = CInt(Mid(sFecha_Certificado, 8, 2))
        iMm = CInt(Mid(sFecha_Certificado, 11, 2))
        ISs = CInt(Mid(sFecha_Certificado, 14, 2))
        fFecha = DateSerial(CInt(Mid(sFecha_Certificado, 17, 4)), iMes, iDia)
        fFecha = fFecha.AddHours(iHh)
        fFecha = fFecha.AddMinutes(iMm)
        fFecha = fFecha.AddSeconds(ISs)
        ' The current local offset from UTC in hours, taken at the moment of the call, not at the
        ' certificate's date.
        dHorarioV = DateDiff(DateInterval.Hour, (Date.UtcNow), (Date.Now))
        sGMT = Mid(sFecha_Certificado, 22, 3)
        If sGMT = "GMT" Then
            'Se agrego el incremento o reduccion de la hora GMT dependiendo del desfase de la fecha-hora
            CVFecha_Certificado = DateAdd(DateInterval.Hour, dHorarioV, fFecha)
        Else
            ' Only stamps marked GMT are shifted. With a local offset of -6 hours, 18:00 GMT
            ' becomes 12:00; other stamps keep the parsed time.
            CVFecha_Certificado = fFecha
        End If
    End Function
    'FECHAS
    Public Function CVFechaT(ByVal sFecha As String) As Date
        'AAAA-MM-DDTHH:MM:SS
        If sFecha = "" Or sFecha = "0" Then
            ' "" and "0" return Nothing, which for a Date is its default value.
            Return Nothing
        Else
            Dim oFecha As Date
            ' Reads fixed positions: year 1-4, month 6-7, day 9-10, hour 12-13, minutes 15-16 and
            ' seconds 18-19; the separator characters are never checked. DateSerial rolls an
            ' out-of-range month or day into the next period instead of failing, while non-digits
            ' make CInt throw.
            oFecha = DateSerial(CInt(Mid(sFecha, 1, 4)), CInt(Mid(sFecha, 6, 2)), CInt(Mid(sFecha, 9, 2)))
            oFecha = oFecha.AddHours(CInt(Mid(sFecha, 12, 2)))
            oFecha = oFecha.AddMinutes(CInt(Mid(sFecha, 15, 2)))
            oFecha = oFecha.AddSeconds(CInt(Mid(sFecha, 18, 2)))
            Return oFecha
        End If
    End Function
    ''' <summary>
    ''' Works like CVFechaT but reads only the year, month and day, at positions 1-4, 6-7 and 9-10.
    ''' "" and "0" give the default Date.
    ''' </summary>
    Public Function CVFechaAMD(ByVal sFecha As String) As Date
        'AAAA-MM-DD
        If sFecha = "" Or sFecha = "0" Then
            Return Nothing
        Else
            Dim oFecha As Date
            oFecha = DateSerial(CInt(Mid(sFecha, 1, 4)), CInt(Mid(sFecha, 6, 2)), CInt(Mid(sFecha, 9, 2)))
            Return oFecha
        End If
    End Function
    ''' <summary>
    ''' Removes "_", "-", "/", ":" and spaces, then reads fixed positions from the compact text.
    ''' "yyyy-MM-dd HH:mm:ss" becomes "yyyyMMddHHmmss": the date is at 1-8 and, with boIncHora, the
    ''' time at 9-14. "" and "0" give the default Date.
    ''' </summary>
    Public Function CVFechaTxt(ByVal sFecha As String, Optional ByVal boIncHora As Boolean = False) As Date
        If sFecha = "" Or sFecha = "0" Then
            Return Nothing
        Else
            Dim oFecha As Date
            sFecha = Replace(sFecha, "_", "", 1, -1, CompareMethod.Text)
            sFecha = Replace(sFecha, "-", "", 1, -1, CompareMethod.Text)
            sFecha = Replace(sFecha, "/", "", 1, -1, CompareMethod.Text)
            sFecha = Replace(sFecha, ":", "", 1, -1, CompareMethod.Text)
            sFecha = Replace(sFecha, " ", "", 1, -1, CompareMethod.Text)
            oFecha = DateSerial(CInt(Mid(sFecha, 1, 4)), CInt(Mid(sFecha, 5, 2)), CInt(Mid(sFecha, 7, 2)))
            If boIncHora Then
                oFecha = oFecha.AddHours(CInt(Mid(sFecha, 9, 2)))
                oFecha = oFecha.AddMinutes(CInt(Mid(sFecha, 11, 2)))
                oFecha = oFecha.AddSeconds(CInt(Mid(sFecha, 13, 2)))
            End If
            Return oFecha
        End If
    End Function
    ''' <summary>
    ''' Drops the time of day by truncating the OLE Automation value, whose whole part counts days:
    ''' 45000.75 becomes 45000, midnight of the same day.
    ''' </summary>
    Public Function CVFechaF(ByVal fFecha As Date) As Date
        'Solo fecha
        Return Date.FromOADate(Fix(fFecha.ToOADate))
    End Function
    'NUMEROS
    Public Function CV_ValBinaryToLong(ByVal binary_value As String) As Long
        ' Convert a binary string into a Long.
        binary_value = binary_value.Trim().ToUpper()
        ' After trimming, upper-casing and removing an "&B" prefix and spaces, the text is
        ' left-padded to 64 characters. Only the first 64 characters are read, and any character
        ' other than "1" counts as 0.
        If binary_value.StartsWith("&B") Then binary_value = binary_value.Substring(2)
        binary_value = binary_value.Replace(" ", "")
        binary_value = binary_value.PadLeft(64, "0")

        Dim hex_value As String = ""
        For i As Integer = 0 To 15
            ' Convert this byte.
            Dim place As Integer = 1
            Dim total As Integer = 0
            For bit As Integer = 3 To 0 Step -1
                ' Within each 4-character group the weights run from the right: 1, 2, 4, 8. "101"
                ' pads to ...0101, the last group totals 5, and the result is 5.
                If binary_value.Substring(i * 4 + bit, 1).Equals("1") Then total += place
                place *= 2
            Next bit
            hex_value &= total.ToString("X")
        Next
        ' The sixteen hex digits are parsed as a Long, so a leading "1" in a full 64-character
        ' input gives a negative number (two's complement).
        Return Long.Parse(hex_value, Globalization.NumberStyles.HexNumber)

    End Function
    Public Function CV_ValLongToBinary(ByVal long_value As Long, Optional ByVal separate_bytes As Boolean = True, Optional ByVal iCantChr As Integer = -1) As String
        ' Convert Long to a Binary string.
        Dim hex_value As String = long_value.ToString("X")
        ' ToString("X") of a negative Long already gives its 16 two's-complement hex digits, so
        ' the padding only affects non-negative values. Each digit then expands to 4 bits, highest
        ' bit first.
        hex_value = hex_value.PadLeft(16, "0")

        Dim binary_value As String = ""
        Dim nibble As Integer
        Dim bit_value As Integer
        Dim txt As String
        For i As Integer = 0 To 15
            nibble = Integer.Parse(hex_value.Substring(i, 1), Globalization.NumberStyles.HexNumber)
            bit_value = 8
            txt = ""
            For bit As Integer = 0 To 3
                If (nibble And bit_value) <> 0 Then
                    txt &= "1"
                Else
                    txt &= "0"
                End If
                bit_value \= 2
            Next bit
            binary_value &= txt
        Next
        ' With separate_bytes, the default, the 64 bits come out as 8 groups of 8 joined by
        ' spaces, and iCantChr is ignored. Otherwise an iCantChr above 0 drops leading zeros and
        ' pads back to that width: 5 with iCantChr 8 gives "00000101". A value needing more bits
        ' than iCantChr keeps them all.
        If separate_bytes Then
            Dim result As String = ""
            For i As Integer = 0 To binary_value.Length - 8 Step 8
                result &= binary_value.Substring(i, 8) & " "
            Next
            binary_value = result.Substring(0, result.Length - 1)
        Else
            If iCantChr > 0 Then
                Dim ix As Long
                ix = InStr(binary_value, "1", CompareMethod.Text)
                ' For 0 there is no "1", so only the last character, "0", is kept before padding.
                If ix = 0 Then ix = binary_value.Length
                binary_value = Mid(binary_value, ix).PadLeft(iCantChr, "0")
            End If
        End If
        Return binary_value
    End Function
    Public Function CS_Null(ByVal sDato As String) As Double
        'Control de registros nulos
        CS_Null = 0
        ' Nothing and "" give 0. IsNumeric and CDbl both follow the current culture, and any text
        ' they reject also gives 0.
        If sDato Is Nothing Then
            CS_Null = 0
        ElseIf sDato = "" Then
            'Nulo
            CS_Null = 0
        Else
            If IsNumeric(sDato) Then
                CS_Null = CDbl(sDato)
            Else
                CS_Null = 0
            End If
        End If

    End Function

    'PROCESO
    Public Sub pfw_Proceso(ByVal sExe As String, ByVal sParametros As String, ByRef sValorDevuelto As String, Optional ByVal sArchivoSalida As String = "", Optional ByVal boValorDevuelto As Boolean = True, Optional ByVal boCrea_ArchivoSalida As Boolean = True, Optional ByVal boVerifShell As Boolean = False, Optional ByVal boShell_ArchivoSalida As Boolean = False)
        'Salida a un archivo del proceso
        If Not sArchivoSalida = "" Then
            ' Runs sExe with sParametros and returns its output in sValorDevuelto. It tries, in
            ' turn, redirected standard output, the file sArchivoSalida, and optional reruns
            ' through Shell. A leftover output file is deleted first, so any file found later was
            ' produced by this run.
            If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
                My.Computer.FileSystem.DeleteFile(sArchivoSalida)
            End If
        End If
        sValorDevuelto = ""
        ' Redirecting standard output requires UseShellExecute False. The process runs without a
        ' console window, in the folder that holds sExe.
        Using infoPc As New Process
            infoPc.StartInfo.WindowStyle = ProcessWindowStyle.Minimized ' para que no muestre la consola
            infoPc.StartInfo.CreateNoWindow = True
            infoPc.StartInfo.FileName = sExe
            infoPc.StartInfo.Arguments = sParametros ' comando que se ejecutara
            infoPc.StartInfo.WorkingDirectory = My.Computer.FileSystem.GetParentPath(sExe)
            infoPc.StartInfo.UseShellExecute = False
            infoPc.StartInfo.ErrorDialog = False
            infoPc.StartInfo.RedirectStandardOutput = True
            infoPc.Start()
            ' ReadToEnd runs before WaitForExit, because waiting first can block forever once the
            ' child fills the output pipe and waits for it to be drained.
            sValorDevuelto = infoPc.StandardOutput.ReadToEnd
            infoPc.WaitForExit()
        End Using
        ' Non-empty output is copied into sArchivoSalida only when no file is there yet, so a file
        ' the program wrote itself is kept. With empty output and boValorDevuelto, the file the
        ' program wrote becomes the result.
        If Not sValorDevuelto = "" And Not sArchivoSalida = "" And boCrea_ArchivoSalida Then
            If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
            Else
                System.IO.File.AppendAllText(sArchivoSalida, sValorDevuelto)
            End If
        ElseIf boValorDevuelto And sValorDevuelto = "" Then
            'Desde archivo
            If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
                sValorDevuelto = System.IO.File.ReadAllText(sArchivoSalida)
            End If
        End If
        ' With boVerifShell, if the output file still does not exist, the command runs again
        ' through Shell with a wait of up to 5000 ms. The file it leaves is read if no output was
        ' captured.
        If boVerifShell And Not sArchivoSalida = "" And boCrea_ArchivoSalida Then
            If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
            Else
                Shell(sExe & " " & sParametros, AppWinStyle.MinimizedNoFocus, True, 5000)
                'Desde archivo
                If boValorDevuelto And sValorDevuelto = "" Then
                    If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
                        sValorDevuelto = System.IO.File.ReadAllText(sArchivoSalida)
                    End If
                End If
            End If
        End If
        ' This is the last attempt when nothing was captured. The command line gets " > " and the
        ' file name appended and runs through Shell with the same 5000 ms wait; the file is then
        ' read if boValorDevuelto is set.
        If boShell_ArchivoSalida And sValorDevuelto = "" And sArchivoSalida <> "" Then
            If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
            Else
                Shell(sExe & " " & sParametros & " > " & sArchivoSalida, AppWinStyle.MinimizedNoFocus, True, 5000)
                'Desde archivo
                If boValorDevuelto Then
                    If My.Computer.FileSystem.FileExists(sArchivoSalida) Then
                        sValorDevuelto = System.IO.File.ReadAllText(sArchivoSalida)
                    End If
                End If
            End If
        End If
    End Sub
    'PC

    'PAQUETES

    Public Function pfw_FTP_Descarga(ByVal sArchivo_FTP As String, ByVal sArchivo_Local As String, ByVal sUsuario As String, ByVal sContrasenya As String) As Boolean
        ' Downloads sArchivo_FTP into sArchivo_Local while showing progress, and returns True on
        ' error or cancel and False on success. Any existing local file is deleted first, so a
        ' failed run leaves no copy with old content.
        If My.Computer.FileSystem.FileExists(sArchivo_Local) Then
            My.Computer.FileSystem.DeleteFile(sArchivo_Local)
        End If
        Dim iTam As Integer
        ' A size of -1 means the size query itself failed, which ends the call before any form or
        ' transfer. A size of 0 means unknown and only keeps the bar at 0.
        iTam = telviRex_Comun.pfw_FTP_ArchivoTamanyo(sArchivo_FTP, sArchivo_Local, sUsuario, sContrasenya)
        If iTam < 0 Then
            pfw_FTP_Descarga = True  ' error en la descarga
            Exit Function

        End If
        ' The form shows the remote path and a bar from 0 to 100; DoEvents lets it paint before
        ' the blocking request.
        Dim ofrmProc = New frmUTC_Proceso()
        ofrmProc.Text = "Descarga de archivos"
        ofrmProc.lbEstado.Text = sArchivo_FTP
        ofrmProc.Progreso1.Value = 0
        ofrmProc.Show()

        Application.DoEvents()
        Dim requestFTP As System.Net.FtpWebRequest
        requestFTP = CType(System.Net.FtpWebRequest.Create(sArchivo_FTP), System.Net.FtpWebRequest)
        'Configuramos nuestra solicitud
        requestFTP.Credentials = New System.Net.NetworkCredential(sUsuario, sContrasenya)
        ' Each request uses its own connection, in binary mode so the bytes are copied unchanged.
        requestFTP.KeepAlive = False
        requestFTP.UseBinary = True
        requestFTP.Method = System.Net.WebRequestMethods.Ftp.DownloadFile

        'De la  respuesta que nos da el servidor obtendremos
        'la información que nos envia
        Try
            Using responseStream As System.Net.FtpWebResponse = CType(requestFTP.GetResponse(), System.Net.FtpWebResponse)
                Using ftpStream As System.IO.Stream = responseStream.GetResponseStream()
                    Using localFileStream As System.IO.FileStream = New System.IO.FileStream(sArchivo_Local, System.IO.FileMode.Create)
                        'utilizaremos un buffer lo cual nos ayudara a pasar
                        'la información del servidor a nuestro archivo
                        Dim byteBuffer(2047) As Byte
                        Dim bytesLeidos As Integer = 0

                        Dim iLeidos As Long
                        iLeidos = 0
                        Do
                            ' Reads 2048-byte blocks until Read returns 0; the last, empty read
                            ' writes nothing.
                            bytesLeidos = ftpStream.Read(byteBuffer, 0, byteBuffer.Length)
                            'Escribimos en el archivo
                            localFileStream.Write(byteBuffer, 0, bytesLeidos)
                            iLeidos = iLeidos + bytesLeidos
                            Dim iProc As Double
                            iProc = 0
                            If iTam > 0 Then
                                ' Progress is the bytes so far divided by the reported size,
                                ' capped at 1 and scaled to 0-100: 1024 of 4096 bytes shows 25.
                                iProc = CDbl(iLeidos) / CDbl(iTam)
                            End If
                            If iProc > 1 Then iProc = 1
                            iProc = iProc * 100
                            ofrmProc.Progreso1.Value = CInt(iProc)
                            ' DoEvents lets the form handle clicks between blocks, which is how a
                            ' cancel can reach gsTexto while this loop runs.
                            Application.DoEvents()
                            ' On cancel, the status text is switched so the request is handled
                            ' once, the form closes, and True is returned. Leaving through the
                            ' Using blocks closes the streams, but the partly written local file
                            ' stays.
                            If gsTexto = "Progreso-Cancelar" Then
                                gsTexto = "Progreso||Cancelar"
                                MsgBox("Proceso cancelado por el usuario", MsgBoxStyle.Information, "Descarga de archivos")
                                ofrmProc.Close()
                                pfw_FTP_Descarga = True
                                Exit Function
                            End If
                        Loop While bytesLeidos <> 0
                        ftpStream.Close()
                        localFileStream.Flush()
                        localFileStream.Close()

                    End Using
                    ftpStream.Close()
                End Using
                responseStream.Close()

            End Using
            ' On success the status is set to "Progreso||Descargar", the form closes, and False is
            ' returned.
            gsTexto = "Progreso||Descargar"

            ofrmProc.Close()
            pfw_FTP_Descarga = False

        Catch oErr As Exception
            ' Any failure in the transfer shows the exception message, closes the form and returns
            ' True.
            MsgBox(oErr.Message)
            gsTexto = "Progreso||Descargar"

            ofrmProc.Close()
            pfw_FTP_Descarga = True
        End Try

    End Function

    ''' <summary>
    ''' Asks the server for the file size with a separate GetFileSize request. It returns the byte
    ''' count, 0 when the server reports the size as unknown (-1), and -1 when the request throws,
    ''' for example on a wrong path, wrong credentials or a failed connection.
    ''' </summary>
    Public Function pfw_FTP_ArchivoTamanyo(ByVal sArchivo_FTP As String, ByVal sArchivo_Local As String, ByVal sUsuario As String, ByVal sContrasenya As String) As Integer
        Dim oConexion As Net.FtpWebRequest
        oConexion = CType(System.Net.FtpWebRequest.Create(sArchivo_FTP), System.Net.FtpWebRequest)
        oConexion.Credentials = New System.Net.NetworkCredential(sUsuario, sContrasenya)
        oConexion.KeepAlive = False
        oConexion.UseBinary = True
        Dim respuesta As System.Net.FtpWebResponse
        Try
            oConexion.Method = Net.WebRequestMethods.Ftp.GetFileSize
            respuesta = CType(oConexion.GetResponse(), System.Net.FtpWebResponse)

            Dim lBytes As Long
            lBytes = respuesta.ContentLength
            respuesta.Close()
            oConexion.Abort()

            'el servidor indica desconocido (-1)
            If lBytes < 0 Then
                lBytes = 0
            End If
            Return lBytes

        Catch ex As Exception

            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Returns the detailed listing of sDirectorio_FTP exactly as the server formats it, lines and
    ''' columns included, or "" on any error. The listing is also echoed to the console.
    ''' </summary>
    Public Function pfw_FTP_Listado(ByVal sDirectorio_FTP As String, ByVal sUsuario As String, ByVal sContrasenya As String) As String
        'Get fileList form directorio
        Dim request As System.Net.FtpWebRequest
        Try
            request = System.Net.FtpWebRequest.Create(sDirectorio_FTP)
            Dim netCredential As System.Net.NetworkCredential = New System.Net.NetworkCredential(sUsuario, sContrasenya)
            request.Credentials = netCredential
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectoryDetails
            request.Method = System.Net.WebRequestMethods.Ftp.ListDirectoryDetails
            Dim reader As StreamReader = New StreamReader(request.GetResponse().GetResponseStream())
            Dim filenames As String = reader.ReadToEnd()
            Console.WriteLine(filenames)
            reader.Close()
            Return filenames
        Catch ex As Exception
            Return ""
        End Try
    End Function
    'ACE
    Public Sub pfw_ElleLin(ByVal sPath As String, ByVal sExe As String, ByVal boAbrir As Boolean)
        ' Makes sure a small local HTML page of support links exists in sPath, then finds the
        ' program the system uses for that page. When boAbrir is set, it runs that program with
        ' the support site address. sPath must end with a separator, because the file name is
        ' appended directly. Errors only show a message box.
        On Error GoTo ErrH
        Dim fl As String
        'String del Archivo
        fl = sPath & "soporte-cfdi.html"
        If My.Computer.FileSystem.FileExists(fl) Then
        Else
            Dim sTexto As String
            sTexto = "<html>< head ><meta http-equiv=" & Chr(34) & "Content-Language" & Chr(34) & " content=" & Chr(34) & "es-mx" & Chr(34) & ">"
            sTexto = sTexto & "<meta http-equiv=" & Chr(34) & "Content-Type" & Chr(34) & " content=" & Chr(34) & "text/html; charset=windows-1252" & Chr(34) & "><title>soporte-cfdi.example</title></head>"
            sTexto = sTexto & "<body><p><a href=" & Chr(34) & "http://www.soporte-cfdi.example" & Chr(34) & ">www.soporte-cfdi.example</a></p>"
            sTexto = sTexto & "<p><a href=" & Chr(34) & "mailto:contacto@soporte-cfdi.example" & Chr(34) & ">contacto@soporte-cfdi.example</a></p>"
            sTexto = sTexto & "<p><a href=" & Chr(34) & "mailto:soporte@soporte-cfdi.example" & Chr(34) & ">soporte@soporte-cfdi.example</a></p>"
            sTexto = sTexto & "<p>&nbsp;</p></body></html>"
            System.IO.File.WriteAllText(fl, sTexto)
        End If
        ' The lookup needs an existing .html file, which is why the page is written first. The
        ' result replaces the ByVal sExe, so the caller's variable is untouched.
        sExe = pfw_Archivo_Exe(fl)
        If Not boAbrir Then Exit Sub
        Shell(sExe & " " & Chr(34) & "http://www.soporte-cfdi.example" & Chr(34), AppWinStyle.NormalFocus)

        Exit Sub
ErrH:
        On Error GoTo 0
        MsgBox("Error al cargar la página de ineternet" & vbCrLf & "Error # " & Err().Number & "; " & Err().Description, MsgBoxStyle.Critical, "Sistema Fiscal")
    End Sub
    ''' <summary>
    ''' Binds the numbers from iInicio to iFinal, inclusive, as number/text pairs; when iInicio &gt;
    ''' iFinal the list is empty. Returns False on success and True after showing an error.
    ''' </summary>
    Public Function pfc_CB_Numeros(ByVal cbNumeros As ComboBox, ByVal iInicio As Integer, ByVal iFinal As Integer) As Boolean
        Try
            Dim oLista As New List(Of ComboList)
            For iNum As Integer = iInicio To iFinal
                oLista.Add(New ComboList(iNum, CStr(iNum)))
            Next
            cbNumeros.DataSource = oLista
            cbNumeros.DisplayMember = "name"
            cbNumeros.ValueMember = "id"
            Return False
        Catch ex As Exception
            MsgBox("Error al cargar los datos del combo" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "LLenado de datos")
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Binds each year from the loop's fixed first year up to modCFD.AP_EjercicioMax and makes the
    ''' combo visible, returning False. A failing conversion or binding jumps to ErrH, shows a
    ''' message and returns True.
    ''' </summary>
    Public Function pfrEMS_Ejercicios(ByVal cb As ComboBox) As Boolean
        On Error GoTo ErrH
        Dim oLista As New List(Of ComboList)
        Dim iEjercicioMax As Integer = CInt(modCFD.AP_EjercicioMax)
        For iEjercicio As Integer = 2015 To iEjercicioMax
            oLista.Add(New ComboList(iEjercicio, CStr(iEjercicio)))
        Next
        cb.DataSource = oLista
        cb.DisplayMember = "name"
        cb.ValueMember = "id"
        cb.Visible = True
        Return False
ErrH:
        MsgBox("Error al cargar los ejercicios." & vbCrLf & "Error # " & Err().Number & "; " & Err().Description, MsgBoxStyle.Critical, "Sistema Fiscal - CFDI")
        Return True
    End Function
    ''' <summary>
    ''' Keeps the path up to and including its last backslash: "C:\a\b.xml" gives "C:\a\". A path
    ''' without a backslash is returned whole.
    ''' </summary>
    Public Function pfwPath_Dir(ByVal sPath As String) As String
        Dim lPos As Long = InStrRev(sPath, "\", -1, CompareMethod.Text)
        If lPos > 0 Then
            Return Mid(sPath, 1, CInt(lPos))
        Else
            Return sPath
        End If
    End Function
    ''' <summary>
    ''' Keeps the path up to its second-to-last backslash: "C:\a\b\c.xml" gives "C:\a\". With only
    ''' one backslash, as in "C:\c.xml", the path comes back unchanged.
    ''' </summary>
    Public Function pfwPath_DirFuente(ByVal sPath As String) As String
        Dim lPos As Long = InStrRev(sPath, "\", -1, CompareMethod.Text)
        If lPos > 0 Then
            Dim lPosAnt As Long = InStrRev(sPath, "\", CInt(lPos - 1), CompareMethod.Text)
            If lPosAnt > 0 Then
                Return Mid(sPath, 1, CInt(lPosAnt))
            Else
                Return sPath
            End If
        Else
            Return sPath
        End If
    End Function
    ''' <summary>
    ''' Returns the file name after the last backslash. lPos is 1-based (InStrRev) and lPunto is
    ''' 0-based (LastIndexOf), so their difference is the length of the name without the dot. For
    ''' "C:\a\b.xml", lPos 5 and lPunto 6 give Mid from 6 for 1 character, "b". With boIncExt, 10 -
    ''' 5 gives "b.xml". A dot that appears only in a folder name is ignored.
    ''' </summary>
    Public Function pfwPath_Archivo(ByVal sPath As String, Optional ByVal boIncExt As Boolean = True) As String
        Dim lPos As Long = InStrRev(sPath, "\", -1, CompareMethod.Text)
        If lPos > 0 Then
            Dim lPunto As Long = sPath.LastIndexOf("."c)
            If lPunto < lPos Then
                lPunto = sPath.Length
            End If
            If boIncExt Then
                lPunto = sPath.Length
            End If
            lPunto = lPunto - lPos
            Return Mid(sPath, CInt(lPos + 1), CInt(lPunto))
        Else
            Return sPath
        End If
    End Function
    ''' <summary>
    ''' Returns the text after the last dot: "b.xml" gives "xml". Without a dot it returns the last
    ''' three characters; with fewer than three characters Mid gets a start below 1 and throws.
    ''' </summary>
    Public Function pfwPath_Extencion(ByVal sPath As String) As String
        Dim lPos As Long = InStrRev(sPath, ".", -1, CompareMethod.Text)
        If lPos > 0 Then
            Return Mid(sPath, CInt(lPos + 1))
        Else
            Return Mid(sPath, sPath.Length - 2)
        End If
    End Function
    ''' <summary>
    ''' A path is valid when GetDirectoryName does not throw and it holds no character from
    ''' GetInvalidPathChars. Unless it is a UNC path starting with "\\", its root must also be
    ''' exactly one of the strings GetLogicalDrives returns, such as "C:\". A relative path has an
    ''' empty root and fails, and any exception gives False.
    ''' </summary>
    Public Function pfwPath_Valido(ByVal sPath As String) As Boolean
        Try
            Path.GetDirectoryName(sPath)
            If Not pfwPath_EsNombreValido(sPath) Then
                Return False
            End If
            If Not sPath.StartsWith("\\") Then
                Dim sRaiz As String = Path.GetPathRoot(sPath)
                If sPath = "" OrElse Not Directory.GetLogicalDrives().Contains(sRaiz) Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Nothing is invalid; otherwise any character from the framework's invalid path list rejects
    ''' the path.
    ''' </summary>
    Private Function pfwPath_EsNombreValido(ByVal sPath As String) As Boolean
        If sPath Is Nothing Then
            Return False
        End If
        For Each cCar As Char In Path.GetInvalidPathChars()
            If InStr(sPath, CStr(cCar)) > 0 Then
                Return False
            End If
        Next
        Return True
    End Function
    'CORREO
    Public Sub pfw_DordeBex(ByVal sAsunto As String, ByVal sMensaje As String, ByVal boHTML As Boolean, ByVal sAdjuntos As String)
        ' Sends a message with sAsunto and sMensaje to the fixed support mailbox, as HTML when
        ' boHTML is set. Each file in sAdjuntos, split on "||", is attached, and empty entries are
        ' skipped. When modCFD.boMostrarProceso is set, the progress window steps through 0, 20,
        ' 40 and 100. Any error shows a message box, and the pause, status text and progress close
        ' after the send are then skipped.
        Try
            If modCFD.boMostrarProceso Then
                modCFD.pfaProceso("Enviando correo electrónico a Sistema Fiscal", "Cargando datos del correo.", 0, True)
            End If
            ' Disposing the message also releases the attachment files opened below.
            Using oCorreo As New System.Net.Mail.MailMessage()
                oCorreo.From = New System.Net.Mail.MailAddress("notificaciones@soporte-cfdi.example")
                oCorreo.To.Add("soporte@soporte-cfdi.example")
                oCorreo.Subject = sAsunto
                oCorreo.IsBodyHtml = boHTML
                oCorreo.Body = sMensaje
                If sAdjuntos <> "" Then
                    Dim sArchivos() As String = Split(sAdjuntos, "||", -1, CompareMethod.Text)
                    Dim oAdjunto As System.Net.Mail.Attachment
                    For i As Long = 0 To sArchivos.LongCount - 1
                        If sArchivos(i) <> "" Then
                            oAdjunto = New System.Net.Mail.Attachment(sArchivos(i))
                            oCorreo.Attachments.Add(oAdjunto)
                        End If
                    Next
                End If
                If modCFD.boMostrarProceso Then
                    modCFD.pfaProceso("Enviando correo electrónico a Sistema Fiscal", "Cargando datos del correo.", 20, True)
                End If
                Dim oSmtp As New System.Net.Mail.SmtpClient()
                oSmtp.UseDefaultCredentials = False
                oSmtp.Credentials = New System.Net.NetworkCredential("notificaciones@soporte-cfdi.example", "<SMTP_PASSWORD>")
                ' Port 587 with EnableSsl means the connection is upgraded to TLS before the
                ' credentials are sent.
                oSmtp.Port = 587
                oSmtp.EnableSsl = True
                oSmtp.Host = "smtp.gmail.com"
                If modCFD.boMostrarProceso Then
                    modCFD.pfaProceso("Enviando correo electrónico a: " & oCorreo.To(0).ToString(), 40)
                End If
                oSmtp.Send(oCorreo)
                If modCFD.boMostrarProceso Then
                    modCFD.pfaProceso("Correo elctrónico enviado a : " & oCorreo.To(0).ToString(), 100)
                End If
            End Using
            Thread.Sleep(1500)
            gsTexto = "Progreso||Descargar"
            modCFD.pfaProcesoCerrar()
        Catch ex As Exception
            MsgBox("Error al enviar el correo electrónico" & vbCrLf & ex.Message.ToString(), MsgBoxStyle.Critical, "Envío de correo electrónico")
        End Try
    End Sub
    'PREVIOUS INSTANCE
    Public Function pfw_PrevInstance() As Boolean
        'PROPOSIT: Verifica si hay una version anterior de la aplicacion
        '          en memori, usualmente para evitar inicios de 2da. instancia.
        '          RETORNA True si Existe otra versión anterior en memoria
        'USO: 1).Colocar esta funcion PRIMERAMENTE en una rutina de arranque Sub Main()
        '     2).IF PrevInstance() Then End
        Dim sNombrePrg As String

        ' GetProcessesByName includes this process, so a single match gives UBound 0 and False.
        ' Two or more processes with the same name give True, whichever started first.
        sNombrePrg = Process.GetCurrentProcess.ProcessName
        If (UBound(Process.GetProcessesByName(sNombrePrg))) > 0 Then
            pfw_PrevInstance = True
        Else
            pfw_PrevInstance = False
        End If


    End Function
    'ARCHIVO

#Region "XML CFD"
    'Verifica si el archivo esta en formato UTF-8
    Private Function pfXML_UTF8(ByVal sArchivo As String, ByVal boFormato As Boolean, ByVal boQuitarSecEsc As Boolean, ByRef sError As String) As Boolean
        'RETORNA: True = Hay algun Error
        On Error GoTo ErrH
        ' Returns True on error, with sError set. sError is reassigned before each risky step, so
        ' the message built in ErrH names the step that failed.
        sError = "Error al verificar el archivo XML del documento"
        If sArchivo = "" Then
            sError = "No se puede localizar el archivo seleccionado"
            Return True
        End If
        If Not IO.File.Exists(sArchivo) Then
            sError = "No se puede localizar el archivo: " & sArchivo
            Return True
        End If
        sError = "Error al cambiar el archivo a formato UTF-8"
        Dim sXML As String = IO.File.ReadAllText(sArchivo)
        Dim lPosIni As Long = InStr(1, sXML, "<cfdi:Complemento", CompareMethod.Text)
        Dim lPosFin As Long = 0
        If lPosIni > 0 Then
            lPosFin = InStr(CInt(lPosIni + 1), sXML, "<cfdi:Complemento", CompareMethod.Text)
        End If
        ' A second "<cfdi:Complemento" means two complement nodes, which pfCFD_VerifComplemento
        ' merges first; if that fails, this call stops with its sError. The condition is evaluated
        ' left to right, so the merge runs only when both positions were found.
        If lPosIni > 0 And lPosFin > 0 AndAlso pfCFD_VerifComplemento(sArchivo, sError) Then
            Return True
        End If
        Dim sUbiResp As String = ""
        modCFD.pfaUbic("Ubic_Resp_CFDI", sUbiResp, False)
        If Not My.Computer.FileSystem.DirectoryExists(sUbiResp) Then
            My.Computer.FileSystem.CreateDirectory(sUbiResp)
        End If
        Dim sNomBak As String
        sNomBak = sUbiResp & My.Computer.FileSystem.GetName(sArchivo)
        Dim iConta As Integer
        ' Picks the first backup name from name_00 to name_100 that does not exist. If all of them
        ' exist, the loop ends on _100, which is deleted and reused.
        For iConta = 0 To 100
            sNomBak = pfw_Archivo_CambiaFin(sUbiResp & My.Computer.FileSystem.GetName(sArchivo), "_" & Format(iConta, "00"))
            If Not IO.File.Exists(sNomBak) Then Exit For
        Next
        If IO.File.Exists(sNomBak) Then IO.File.Delete(sNomBak)
        sError = "Error al crear el archivo de respaldo"
        ' The file is read again because pfCFD_VerifComplemento may have rewritten it. After the
        ' move the source path is empty until the final write, so a later failure leaves the
        ' content only in the backup.
        sXML = IO.File.ReadAllText(sArchivo)
        My.Computer.FileSystem.MoveFile(sArchivo, sNomBak)
        Dim sEncabezadoXML As String, sPrimerNodo As String
        If boQuitarSecEsc Then
            lPosIni = InStr(1, sXML, "<cfdi:Comprobante", CompareMethod.Text)
            lPosFin = InStr(CInt(lPosIni + 1), sXML, "<cfdi:Emisor", CompareMethod.Text)
            Dim sBuscar As String = "&#xD;&#xA;"
            Dim sNuevo As String = sXML
            ' The &#xD;&#xA; escapes are removed only from <cfdi:Comprobante up to <cfdi:Emisor
            ' when both are found; otherwise every occurrence in the file is removed.
            If lPosIni > 0 And lPosFin > 0 Then
                Dim sComprobante As String = Mid(sXML, CInt(lPosIni), CInt(lPosFin - lPosIni))
                Dim sComprobanteLimpio As String = Replace(sComprobante, sBuscar, "", 1, -1, CompareMethod.Text)
                sNuevo = Replace(sXML, sComprobante, sComprobanteLimpio, 1, -1, CompareMethod.Text)
            Else
                sNuevo = Replace(sXML, sBuscar, "", 1, -1, CompareMethod.Text)
            End If
            sXML = sNuevo
            ' After the escape step, every CR LF pair is removed, then every gap of 1 to 20 spaces
            ' between tags, so ">   <" becomes "><". Each pass matches one exact width, and a gap
            ' of 21 spaces or more stays.
            sBuscar = vbCrLf
            sXML = Replace(sXML, sBuscar, "", 1, -1, CompareMethod.Text)
            For lPosIni = 1 To 20
                sBuscar = ">" & Space(CInt(lPosIni)) & "<"
                sXML = Replace(sXML, sBuscar, "><", 1, -1, CompareMethod.Text)
            Next
            ' From the first attribute-less "<cfdi:Complemento>" on, the xsi namespace declaration
            ' is removed. Replace with a start position returns only the text from that position,
            ' so the untouched prefix sNuevo is put back in front. The first pass removes the
            ' declaration with its trailing space, the second without.
            lPosIni = InStr(1, sXML, "<cfdi:Complemento>", CompareMethod.Text)
            If lPosIni > 0 Then
                sNuevo = Mid(sXML, 1, CInt(lPosIni - 1))
                sBuscar = "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" "
                sXML = sNuevo & Replace(sXML, sBuscar, "", CInt(lPosIni), -1, CompareMethod.Text)
                sBuscar = "xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"""
                sXML = sNuevo & Replace(sXML, sBuscar, "", CInt(lPosIni), -1, CompareMethod.Text)
            End If
        End If
        sError = "Error al verificar la codificación del archivo XML"
        sEncabezadoXML = "<?xml version=""1.0"" encoding=""utf-8""?>"
        ' The first node is everything up to the first ">". An exact utf-8 declaration is kept,
        ' any other "?xml" declaration (one naming ISO-8859-1, say) is replaced, and a file with
        ' no declaration gets one in front.
        Dim iPosCierre As Integer = InStr(sXML, ">", CompareMethod.Text)
        sPrimerNodo = Mid(sXML, 1, iPosCierre)
        If sPrimerNodo <> sEncabezadoXML Then
            If InStr(sPrimerNodo, "?xml", CompareMethod.Text) > 0 Then
                sXML = sEncabezadoXML & Mid(sXML, iPosCierre + 1)
            Else
                sXML = sEncabezadoXML & sXML
            End If
        End If
        ' The plain write uses Encoding.UTF8, which also writes the byte-order mark. With
        ' boFormato, the text is parsed as XML and saved through XmlDocument, so malformed text
        ' ends in ErrH.
        If Not boFormato Then
            IO.File.WriteAllText(sArchivo, sXML, System.Text.Encoding.UTF8)
        Else
            Dim oDoc As New System.Xml.XmlDocument
            oDoc.LoadXml(sXML)
            oDoc.Save(sArchivo)
        End If
        Return False
ErrH:
        sError = sError & vbCrLf & "Error # " & Err().Number & "; " & Err().Description
        Return True
    End Function
    ''' <summary>
    ''' Rebuilds a CFDI file holding two complement nodes into one. A numbered copy in the backup
    ''' folder is loaded as doc and the original as doc2. From doc2 it takes the fiscal stamp and
    ''' the first Nomina, NotariosPublicos and ImpuestosLocales nodes; the stamp and at least one of
    ''' the three are required. In doc, both complement children are removed and a new one is
    ''' appended holding those nodes, stamp last. Returns True with sError on any failure.
    ''' </summary>
    Private Function pfCFD_VerifComplemento(ByVal sArchivoXML As String, ByRef sError As String) As Boolean
        'PROPOSITO: Recuperar el contenido del complemento
        On Error GoTo ErrH
        sError = "Error al verificar el archivo XML del documento"
        If Not IO.File.Exists(sArchivoXML) Then
            sError = "No se puede localizar el archivo: " & sArchivoXML
            Return True
        End If
        Dim sUbiResp As String = ""
        modCFD.pfaUbic("Ubic_Resp_CFDI", sUbiResp, False)
        If Not My.Computer.FileSystem.DirectoryExists(sUbiResp) Then
            My.Computer.FileSystem.CreateDirectory(sUbiResp)
        End If
        Dim sNomBak As String
        sNomBak = sUbiResp & My.Computer.FileSystem.GetName(sArchivoXML)
        Dim iConta2 As Integer
        ' Numbers the backup the same way as pfXML_UTF8: the first free name from _00 to _100, or
        ' _100 reused after deleting it. This copy of the unchanged original stays in the backup
        ' folder.
        For iConta2 = 0 To 100
            sNomBak = pfw_Archivo_CambiaFin(sUbiResp & My.Computer.FileSystem.GetName(sArchivoXML), "_" & Format(iConta2, "00"))
            If Not IO.File.Exists(sNomBak) Then Exit For
        Next
        If IO.File.Exists(sNomBak) Then IO.File.Delete(sNomBak)
        'Copia el acrhivo sin hacer nada
        System.IO.File.Copy(sArchivoXML, sNomBak)
        Dim doc As System.Xml.XmlDocument
        Dim doc2 As System.Xml.XmlDocument
        doc = New System.Xml.XmlDocument
        doc2 = New System.Xml.XmlDocument
        doc.Load(sNomBak)
        doc2.Load(sArchivoXML)

        Dim nsmgr As Xml.XmlNamespaceManager
        ' Both managers map the same prefixes, and each is built on its own document's name table;
        ' XPath needs a prefix even for names in a default namespace.
        nsmgr = New System.Xml.XmlNamespaceManager(doc2.NameTable)
        nsmgr.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
        nsmgr.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
        nsmgr.AddNamespace("nomina", "http://www.sat.gob.mx/nomina")

        nsmgr.AddNamespace("notariospublicos", "http://www.sat.gob.mx/notariospublicos")
        nsmgr.AddNamespace("implocal", "http://www.sat.gob.mx/implocal")
        nsmgr.AddNamespace("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital")
        nsmgr.AddNamespace("terceros", "http://www.sat.gob.mx/terceros")
        Dim oCfdi As Xml.XmlNode

        Dim oSello As Xml.XmlNode
        ' Each node is looked up three ways, keeping the first hit: anywhere with "//", then at
        ' its expected path under Comprobante, then as the document root.
        oSello = doc2.SelectSingleNode("//tfd:TimbreFiscalDigital", nsmgr)
        If oSello Is Nothing Then
            oSello = doc2.SelectSingleNode("cfdi:Comprobante/cfdi:Complemento/tfd:TimbreFiscalDigital", nsmgr)
            If oSello Is Nothing Then
                oSello = doc2.SelectSingleNode("tfd:TimbreFiscalDigital", nsmgr)
            End If
        End If
        If oSello Is Nothing Then
            sError = "No ha sido posible localizar el sello del documento CFDI"
            Return True
        End If

        Dim oNom As Xml.XmlNode = Nothing, oNotPub As Xml.XmlNode = Nothing, oImpLoc As Xml.XmlNode = Nothing
        oNom = doc2.SelectSingleNode("//nomina:Nomina", nsmgr)
        If oNom Is Nothing Then
            oNom = doc2.SelectSingleNode("cfdi:Comprobante/cfdi:Complemento/nomina:Nomina", nsmgr)
            If oNom Is Nothing Then
                oNom = doc2.SelectSingleNode("nomina:Nomina", nsmgr)
            End If
        End If

        oNotPub = doc2.SelectSingleNode("//notariospublicos:NotariosPublicos", nsmgr)
        If oNotPub Is Nothing Then
            oNotPub = doc2.SelectSingleNode("cfdi:Comprobante/cfdi:Complemento/notariospublicos:NotariosPublicos", nsmgr)
            If oNotPub Is Nothing Then
                oNotPub = doc2.SelectSingleNode("notariospublicos:NotariosPublicos", nsmgr)
            End If
        End If
        oImpLoc = doc2.SelectSingleNode("//implocal:ImpuestosLocales", nsmgr)
        If oImpLoc Is Nothing Then
            oImpLoc = doc2.SelectSingleNode("cfdi:Comprobante/cfdi:Complemento/implocal:ImpuestosLocales", nsmgr)
            If oImpLoc Is Nothing Then
                oImpLoc = doc2.SelectSingleNode("implocal:ImpuestosLocales", nsmgr)
            End If
        End If
        If ((oNom Is Nothing And oNotPub Is Nothing) And oImpLoc Is Nothing) Then
            sError = "No ha sido posible localizar el complemento seleccionado"
            Return True
        End If

        Dim nsmgr2 As Xml.XmlNamespaceManager
        nsmgr2 = New System.Xml.XmlNamespaceManager(doc.NameTable)
        nsmgr2.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
        nsmgr2.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
        nsmgr2.AddNamespace("nomina", "http://www.sat.gob.mx/nomina")
        nsmgr2.AddNamespace("notariospublicos", "http://www.sat.gob.mx/notariospublicos")
        nsmgr2.AddNamespace("implocal", "http://www.sat.gob.mx/implocal")
        nsmgr2.AddNamespace("tfd", "http://www.sat.gob.mx/TimbreFiscalDigital")
        nsmgr2.AddNamespace("terceros", "http://www.sat.gob.mx/terceros")
        oCfdi = doc.SelectSingleNode("//cfdi:Comprobante", nsmgr2)
        If oCfdi Is Nothing Then
            oCfdi = doc.SelectSingleNode("//cfdi:Comprobante", nsmgr2)
            If oCfdi Is Nothing Then
                oCfdi = doc.SelectSingleNode("cfdi:Comprobante", nsmgr2)
            End If
        End If
        If oCfdi Is Nothing Then
            sError = "No ha sido posible seleccionar el comprobante"
            Return True
        End If

        Dim oCompl As System.Xml.XmlElement = Nothing
        oCompl = doc.SelectSingleNode("//cfdi:Complemento", nsmgr2)
        If oCompl Is Nothing Then
            oCompl = doc.SelectSingleNode("//cfdi:Comprobante/Complemento", nsmgr2)
            If oCompl Is Nothing Then
                oCompl = doc.SelectSingleNode("cfdi:Complemento", nsmgr2)
            End If
        End If
        If oCompl Is Nothing Then
            sError = "No ha sido posible seleccionar el complemento"
            Return True
        End If
        ' RemoveChild only accepts a direct child of oCfdi, so a complement found elsewhere throws
        ' and ends in ErrH. The lookup is repeated because the file is expected to hold two
        ' complements; a missing second one is an error.
        oCfdi.RemoveChild(oCompl)
        oCompl = Nothing
        oCompl = doc.SelectSingleNode("//cfdi:Complemento", nsmgr2)
        If oCompl Is Nothing Then
            oCompl = doc.SelectSingleNode("//cfdi:Comprobante/Complemento", nsmgr2)
            If oCompl Is Nothing Then
                oCompl = doc.SelectSingleNode("cfdi:Complemento", nsmgr2)
            End If
        End If
        If oCompl Is Nothing Then
            sError = "No ha sido posible seleccionar el complemento"
            Return True
        End If
        oCfdi.RemoveChild(oCompl)
        oCompl = Nothing
        Dim sNodoReal As String = "http://www.sat.gob.mx/cfd/3"
        ' The new element is created in the same cfdi namespace, with the cfdi prefix, and is
        ' appended as the last child of Comprobante.
        oCompl = doc.CreateElement(prefix:="cfdi", localName:="Complemento", namespaceURI:=sNodoReal)

        oCfdi.AppendChild(oCompl)
        Dim oNodInsi As Xml.XmlNode
        If Not oNom Is Nothing Then
            ' ImportNode copies each node and its subtree from doc2 into doc, since a node from
            ' another document cannot be appended directly.
            oNodInsi = doc.ImportNode(oNom, True)
            oCompl.AppendChild(oNodInsi)
            oNodInsi = Nothing
        End If

        If Not oNotPub Is Nothing Then
            oNodInsi = doc.ImportNode(oNotPub, True)
            oCompl.AppendChild(oNodInsi)
            oNodInsi = Nothing
        End If
        If Not oImpLoc Is Nothing Then
            oNodInsi = doc.ImportNode(oImpLoc, True)
            oCompl.AppendChild(oNodInsi)
            oNodInsi = Nothing
        End If
        oNodInsi = doc.ImportNode(oSello, True)
        oCompl.AppendChild(oNodInsi)
        doc2 = Nothing
        sNomBak = sUbiResp & "\" & My.Computer.FileSystem.GetName(sArchivoXML)
        If IO.File.Exists(sNomBak) Then IO.File.Delete(sNomBak)
        If IO.File.Exists(sNomBak) Then
            sError = "No ha sido posible borrar el archivo de respaldo"
            Return True
        End If
        sError = "Error al crear el archivo de respaldo"
        System.IO.File.Move(sArchivoXML, sNomBak)
        sError = "Error al modificar el nuevo archivo XML"
        doc.Save(sArchivoXML)
        doc = Nothing
        sNomBak = sUbiResp & My.Computer.FileSystem.GetName(sArchivoXML)
        pfw_Archivo_Eliminar(sNomBak)

        Return False
ErrH:
        sError = sError & vbCrLf & "Error # " & Err().Number & "; " & Err().Description
        Return True

    End Function
    ''' <summary>
    ''' Returns True, as an Object since no type is declared, as soon as the text contains one of
    ''' the fixed sequences below, compared case-insensitively. It also returns True when a
    ''' sequence's Asc codes, joined with "|", appear in the same coding of the whole text. Empty
    ''' text or no match gives False.
    ''' </summary>
    Private Function isUTF8(ByVal ptstr As String)
        Dim lccstr As Object
        Dim lccod As String
        Dim lcstr As String
        Dim lci As Integer
        Dim lcj As Integer
        Dim llutf8 As Boolean
        llutf8 = False
        lcstr = ""
        For lci = 1 To Len(ptstr)
            ' Each character becomes its Asc code followed by "|": "AB" gives "65|66|".
            lcstr = lcstr & Asc(Mid(ptstr, lci, 1)) & "|"
        Next lci
        lccstr = Split(
          "Ã„|Ã…|Ã‡|Ã‰|Ã‘|Ã–|ÃŒ|Ã¡|Ã" & ChrW(&H10) & "|Ã¢|Ã¤|Ã£|Ã¥|Ã§|Ã©|Ã¨|Ãª|Ã«|Ã" & ChrW(&HAD) & "|Ã¬|Ã®|Ã¯|Ã±|Ã³|Ã²|Ã´|Ã¶|Ãµ|Ãº|Ã¹|Ã»|Ã¼|â€|Â°|Â¢|Â£|Â§|â€¢|Â¶|ÃŸ|Â®|Â©|â„¢|Â´|Â¨|â‰|Ã†|Ã˜|âˆž|Â±|â‰¤|â‰¥|Â¥|Âµ|âˆ‚|âˆ‘|âˆ" & ChrW(&H8F) & "|Ï€|âˆ«|Âª|Âº|Î©|Ã¦|Ã¸|Â¿|Â¡|Â¬|âˆš|Æ’|â‰ˆ|âˆ†|Â«|Â»|â€¦|Â" & ChrW(&H10) & "|Ã€|Ãƒ|Ã•|Å’|Å|â€""" & _
          "|â€|â€œ|â€" & ChrW(&H9D) & "|â€˜|â€™|Ã·|â—Š|Ã¿|Å¸|â" & ChrW(&H81) & "„|â‚¬|â€¹|â€º|ï¬" & ChrW(&H81) & "|ï¬‚|â€¡|Â·|â€š|â€ž|â€°|Ã‚|Ãš|Ã" & ChrW(&H81) & "|Ã‹|Ãˆ|Ã" & ChrW(&H8D) & "|ÃŽ|Ã" & ChrW(&H8F) & "|ÃŒ|Ã|Ã" & _
          "|ï£¿|Ã’|Ãš|Ã›|Ã™|Ä±|Ë†|Ëœ|Â¯|Ë˜|Ë™|Ëš|Â¸|Ë" & ChrW(&H9D) & "|Ë›|Ë‡|Å" & ChrW(&H10) & "|Å¡|Â¦|Â²|Â³|Â¹|Â¼|Â½|Â¾|Ã" & ChrW(&H90) & "|Ã—|Ã" & ChrW(&H9D) & "|Ãž|Ã°|Ã½|Ã¾|â‰|âˆž|â‰¤|â‰¥|âˆ‚|âˆ‘|âˆ" & ChrW(&H8F) & "|Ï€|âˆ«|Î©|âˆš|â‰ˆ|âˆ†|â—Š|â" & ChrW(&H81) & "„|ï¬" & ChrW(&H81) & "|ï¬‚|ï£¿|Ä±|Ë˜|Ë™|Ëš|Ë" & ChrW(&H9D) & "|Ë›|Ë‡", _
          "|")
        If UBound(lccstr) > 0 Then
            lci = 0
            Do While llutf8 = False And lci <= UBound(lccstr)
                If InStr(1, ptstr, lccstr(lci), CompareMethod.Text) > 0 Then
                    llutf8 = True
                End If

                If llutf8 = False Then
                    lccod = ""
                    For lcj = 1 To Len(lccstr(lci))
                        lccod = lccod & Asc(Mid(lccstr(lci), lcj, 1)) & "|"
                    Next lcj
                    If InStr(1, lcstr, lccod) > 0 Then
                        llutf8 = True
                    End If

                End If
                lci = lci + 1
            Loop
        End If
        isUTF8 = llutf8
    End Function
    ''' <summary>
    ''' Collapses a character with code 128 or more into one character. When it has exactly one
    ''' following continuation character (code 128 to 191, top bits 10) and its own top bits are
    ''' 110, the two combine into one; any other high sequence becomes the single code &amp;HBF. It
    ''' takes and returns untyped values.
    ''' </summary>
    Public Function DecodeUTF8(ByVal s)
        Dim idx
        Dim n
        ' Precaución contra el recursivo dependiente de la aplicación
        ' el uso de esta función.
        s = s & " "
        idx = 1
        Do While idx <= Len(s)
            Dim c
            c = Asc(Mid(s, idx, 1))
            If (c And &H80) Then
                n = 1
                ' Counts the continuation characters after the lead. The space appended above
                ' keeps the bound "< Len(s)" from cutting off a continuation at the true end of
                ' the text.
                Do While (idx + n) < Len(s)
                    If (Asc(Mid(s, idx + n, 1)) And &HC0) <> &H80 Then
                        Exit Do
                    End If
                    n = n + 1
                Loop

                If (n = 2) And ((c And &HE0) = &HC0) Then
                    ' Only the lowest bit of the lead adds to the second code: lead &HC3 with &HA9
                    ' gives &HA9 + &H40 = &HE9, while lead &HC2 keeps &HA9. The result goes
                    ' through Chr and stays in the 128-255 range.
                    c = Asc(Mid(s, idx + 1, 1)) + &H40 * (c And 1)
                Else
                    c = &HBF
                End If

                ' The n characters of the sequence are replaced by one, so idx + 1 moves to the
                ' character after it.
                s = Left(s, idx - 1) & Chr(c) & Mid(s, idx + n)
            End If
            idx = idx + 1
        Loop
        DecodeUTF8 = Left(s, Len(s) - 1)
    End Function
    ''' <summary>
    ''' Replaces fixed two-character sequences with single accented letters. The calls nest, so the
    ''' pairs apply in the order written, each on the output of the one before, and a sequence
    ''' consumed by an earlier pair is not seen by later ones. Returns an untyped value.
    ''' </summary>
    Private Function Utf8Iso(ByVal vsStr As String)
        Utf8Iso = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(vsStr, "Ã§", "ç"), "ä§", "ç"), "Ã©", "é"), "ä©", "é"), "Ã¨", "è"), "ä¨", "è"), "Ãª", "ê"), "äª", "ê"), "Ã«", "ë"), "ä«", "ë"), "ÃŠ", "Ê"), "äŠ", "Ê"), "Ã‹", "Ë"), "ä‹", "Ë"), "Ã®", "î"), "ä®", "î"), "Ã¯", "ï"), "ä¯", "ï"), "Ã¬", "ì"), "ÃŽ", "Î"), "äŽ", "Î"), "Ã²", "ò"), "ä²", "ò"), "Ã´", "ô"), "ä´", "ô"), "Ã¶", "ö"), "ä¶", "ö"), "Ãµ", "õ"), "Ã³", "ó"), "Ã¸", "ø"), "äµ", "õ"), "ä³", "ó"), "ä¸", "ø"), "Ã""", "Ô"), "ä""", "Ô"), "Ã–", "Ö"), "ä–", "Ö"), "Ã ", "à"), "ä ", "à"), "Ã¢", "â"), "ä¢", "â"), "Ã¤", "ä"), "ä¤", "ä"), "Ã¥", "å"), "ä¥", "å"), "Ã‚", "Â"), "ä‚", "Â"), "Ã„", "Ä"), "ä„", "Ä"), "Ã¹", "u"), "Ã»", "û"), "Ã¼", "ü"), "ä¼", "ü"), "Ã›", "Û"), "Ãœ", "Ü"), "ä¹", "u"), "ä»", "û"), "ä¼", "ü"), "ä¼", "ü"), "ä›", "Û"), "äœ", "Ü"), "Ã²", "ñ"), "Ã±", "ñ")
    End Function
#End Region

    ''' <summary>
    ''' Returns a new random GUID text of 36 characters whose first characters are replaced by
    ''' sConstante. "ABC" gives "ABC" followed by the GUID from its fourth character on, keeping the
    ''' length at 36. A constant longer than 36 characters makes Substring throw, and Nothing or ""
    ''' gives the plain GUID.
    ''' </summary>
    Public Function NuevoUUID(ByVal sConstante As String) As String
        Dim oGuid As Guid = Guid.NewGuid()
        If String.IsNullOrEmpty(sConstante) Then
            Return oGuid.ToString()
        Else
            Return sConstante & oGuid.ToString().Substring(sConstante.Length)
        End If
    End Function

#Region "Archivos"
    ''' <summary>"C:\a\b.xml" with "_00" gives "C:\a\b_00.xml".</summary>
    Public Function pfw_Archivo_CambiaFin(ByVal sArchivo As String, ByVal sFin As String) As String
        ' GetExtension includes the dot, so the suffix goes right before it; a name without an
        ' extension gets sFin at the end.
        Dim sExt As String = IO.Path.GetExtension(sArchivo)
        Return sArchivo.Substring(0, sArchivo.Length - sExt.Length) & sFin & sExt
    End Function
    ''' <summary>
    ''' Uses the framework's ChangeExtension: sExt works with or without a leading dot, and Nothing
    ''' removes the extension.
    ''' </summary>
    Public Function pfw_Archivo_ExtCambia(ByVal sArchivo As String, ByVal sExt As String) As String
        Return IO.Path.ChangeExtension(sArchivo, sExt)
    End Function
    ''' <summary>Returns True when the file could not be deleted.</summary>
    Public Function pfw_Archivo_Eliminar(ByVal sArchivo As String) As Boolean
        ' A missing file counts as deleted and returns False.
        Try
            If IO.File.Exists(sArchivo) Then IO.File.Delete(sArchivo)
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function
    ''' <summary>The program the system opens sArchivo with.</summary>
    Public Function pfw_Archivo_Exe(ByVal sArchivo As String) As String
        ' FindExecutable writes a null-terminated path into the 260-character buffer; the text
        ' before the first null, trimmed, is the result.
        Dim sExe As String = Space(260)
        FindExecutable(sArchivo, "", sExe)
        Return Trim(sExe.Split(Chr(0))(0))
    End Function
    ''' <summary>Opens sArchivo with the program the system has for it.</summary>
    Public Sub pfw_Archivo_Abrir(ByVal sArchivo As String)
        ' UseShellExecute True opens a document through its file association. Start may return
        ' Nothing when an already running program takes the file, so the Dispose call is
        ' null-conditional.
        Process.Start(New ProcessStartInfo(sArchivo) With {.UseShellExecute = True})?.Dispose()
    End Sub
#End Region

#Region "Fechas"
    ''' <summary>
    ''' The date as text. Formats: "FSL" 15 de diciembre de 2026, "FC" 15/12/2026, "MES" diciembre,
    ''' "FMA" diciembre 2026; "HC" after FSL/FC adds hh:mm and "HL" hh:mm:ss, with " - " before the
    ''' hour when the format ends in "-". boMayuscula capitalizes the first letter.
    ''' </summary>
    Public Function pffFecha(ByVal fFecha As Date, ByVal sFormato As String, Optional ByVal boMayuscula As Boolean = False) As String
        Dim oCultura As New Globalization.CultureInfo("es-MX")
        ' A trailing "-" only selects " - " as the separator. "FSLHL-" gives sSep " - " and sFmt
        ' "FSLHL", then an hour text of " - " plus hh:mm:ss, leaving "FSL" for the date part.
        Dim sSep As String = If(sFormato.EndsWith("-"), " - ", " ")
        Dim sFmt As String = sFormato.TrimEnd("-"c)
        Dim sHora As String = ""
        If sFmt.EndsWith("HC") Then sHora = sSep & fFecha.ToString("HH:mm", oCultura)
        If sFmt.EndsWith("HL") Then sHora = sSep & fFecha.ToString("HH:mm:ss", oCultura)
        If sHora <> "" Then sFmt = sFmt.Substring(0, sFmt.Length - 2)
        Dim sTexto As String
        ' Month names come from es-MX in lower case; "FC" and any unknown code fall to dd/MM/yyyy.
        Select Case sFmt
            Case "FSL"
                sTexto = fFecha.ToString("d 'de' MMMM 'de' yyyy", oCultura)
            Case "MES"
                sTexto = fFecha.ToString("MMMM", oCultura)
            Case "FMA"
                sTexto = fFecha.ToString("MMMM yyyy", oCultura)
            Case Else
                sTexto = fFecha.ToString("dd/MM/yyyy", oCultura)
        End Select
        sTexto &= sHora
        ' Only the first character changes, so texts that start with a digit, as "FSL" and "FC"
        ' do, are unaffected.
        If boMayuscula Then sTexto = UCase(Left(sTexto, 1)) & Mid(sTexto, 2)
        Return sTexto
    End Function
    ''' <summary>
    ''' "fIni sSep fFin", each as pffFecha gives it; of the first date only its first iPalabras
    ''' words are kept.
    ''' </summary>
    Public Function pffPeriodo(ByVal fIni As Date, ByVal fFin As Date, ByVal sFormato As String, ByVal iPalabras As Integer, ByVal sSep As String) As String
        ' With "FSL", whose text reads day, "de", month, "de" and year, iPalabras 3 keeps the day,
        ' "de" and the month. The end date keeps its full text, and only the start date is
        ' capitalized.
        Dim sIni() As String = Split(pffFecha(fIni, sFormato, True), " ")
        Return String.Join(" ", sIni.Take(iPalabras)) & sSep & pffFecha(fFin, sFormato)
    End Function
#End Region

#Region "Números y textos"
    ''' <summary>
    ''' The number as text, "." for decimals. "MilesF" + n: thousands and 2 to n decimals
    ''' ("MilesF8": 1,064.28 and 0.123456); "MilesF0" + n (PDF/ManejaCeros = "ceros"): the same
    ''' with no zero left of the point (.50). "Miles" + n: thousands and n decimals. "DEC" + n: up
    ''' to n decimals, no thousands. "%" + n (+ letter): the fraction as a percentage with n
    ''' decimals (0.5 with "%2E" gives 50.00%). iAncho above 0 pads the text on the left to it.
    ''' </summary>
    Public Function pffNum(ByVal dValor As Double, ByVal sFormato As String, ByVal iAncho As Integer) As String
        ' Only the last digit in sFormato sets the decimals: "MilesF8" gives 8, "MilesF08" also
        ' gives 8, and "DEC" alone gives 2.
        Dim sDig As String = New String(sFormato.Where(Function(c) Char.IsDigit(c)).ToArray())
        Dim iDec As Integer = If(sDig = "", 2, CInt(Right(sDig, 1)))
        ' Up to two decimals are fixed and the rest optional: iDec 8 gives "00######", iDec 1
        ' gives "0".
        Dim sFijos As String = New String("0"c, Math.Min(iDec, 2)) & New String("#"c, Math.Max(iDec - 2, 0))
        Dim sMascara As String
        If sFormato.StartsWith("DEC") Then
            sMascara = "0." & New String("#"c, iDec)
        ElseIf sFormato.StartsWith("%") Then
            dValor *= 100
            sMascara = "0." & New String("0"c, iDec)
        ElseIf sFormato.StartsWith("MilesF") Then
            ' A leading "0" among several digits, as in "MilesF08", drops the zero before the
            ' point: the mask "#,###.00######" turns 0.5 into ".50".
            sMascara = If(sDig.Length > 1 AndAlso sDig.StartsWith("0"), "#,###.", "#,##0.") & sFijos
        Else
            sMascara = "#,##0." & New String("0"c, iDec)
        End If
        ' The invariant culture fixes "," for thousands and "." for decimals whatever the
        ' machine's settings. PadLeft leaves the text alone for widths up to its length and throws
        ' for a negative width.
        Return (dValor.ToString(sMascara, Globalization.CultureInfo.InvariantCulture) & If(sFormato.StartsWith("%"), "%", "")).PadLeft(iAncho)
    End Function

    ''' <summary>The state's name from its SAT key (c_Estado: AGU, BCN ... ZAC); "" for another key.</summary>
    Public Function pfc_ClaveEstado(ByVal sClave As String, ByVal sFormato As String) As String
        ' The list alternates key and name, and the loop steps by 2 over the keys. The key is
        ' trimmed and upper-cased first, so " jal " gives "Jalisco"; CMX and DIF give the same
        ' name.
        Dim sEstados() As String = Split("AGU|Aguascalientes|BCN|Baja California|BCS|Baja California Sur|CAM|Campeche|CHP|Chiapas|" &
            "CHH|Chihuahua|CMX|Ciudad de México|DIF|Ciudad de México|COA|Coahuila de Zaragoza|COL|Colima|DUR|Durango|GUA|Guanajuato|" &
            "GRO|Guerrero|HID|Hidalgo|JAL|Jalisco|MEX|México|MIC|Michoacán de Ocampo|MOR|Morelos|NAY|Nayarit|NLE|Nuevo León|OAX|Oaxaca|" &
            "PUE|Puebla|QUE|Querétaro|ROO|Quintana Roo|SLP|San Luis Potosí|SIN|Sinaloa|SON|Sonora|TAB|Tabasco|TAM|Tamaulipas|" &
            "TLA|Tlaxcala|VER|Veracruz de Ignacio de la Llave|YUC|Yucatán|ZAC|Zacatecas", "|")
        For i As Integer = 0 To sEstados.Length - 2 Step 2
            If sEstados(i) = UCase(Trim(sClave)) Then Return sEstados(i + 1)
        Next
        Return ""
    End Function

    ''' <summary>Each word capitalized, but "de", "del", "la", "las", "los" and "y" after the first.</summary>
    Public Function NCase(ByVal sTexto As String) As String
        ' StrConv ProperCase capitalizes every word and lowers the rest; from the second word on,
        ' the listed connectors go back to lower case, so "ESTADO DE MEXICO" gives "Estado de
        ' Mexico". Splitting on single spaces keeps double spaces as empty words, which Join
        ' restores.
        Dim sPal() As String = Split(StrConv(sTexto, VbStrConv.ProperCase), " ")
        For i As Integer = 1 To sPal.Length - 1
            If Array.IndexOf({"De", "Del", "La", "Las", "Los", "Y"}, sPal(i)) >= 0 Then sPal(i) = LCase(sPal(i))
        Next
        Return Join(sPal, " ")
    End Function

    ''' <summary>An 11-digit social security number as 12-34-56-7890-1; anything else as given.</summary>
    Public Function CS_IMSS(ByVal sNSS As String) As String
        Dim s As String = Trim(sNSS)
        ' Trim applies only for the check; input that is not 11 digits comes back untouched,
        ' spaces included.
        If s.Length <> 11 OrElse Not s.All(Function(c) Char.IsDigit(c)) Then Return sNSS
        Return s.Substring(0, 2) & "-" & s.Substring(2, 2) & "-" & s.Substring(4, 2) & "-" & s.Substring(6, 4) & "-" & s.Substring(10)
    End Function

    ''' <summary>
    ''' The amount in words: "MIL DOSCIENTOS TREINTA Y CUATRO PESOS 56/100 M.N."; with boUSD
    ''' "... DÓLARES 56/100 USD"; another currency code gives "... 56/100 EUR".
    ''' </summary>
    Public Function CS_Cantidad_Letra(ByVal dTotal As Double, ByVal boUSD As Boolean, ByVal sMoneda As String) As String
        ' Rounds the absolute value to cents, away from zero, so the sign is dropped and 0.995
        ' gives "UN PESO 00/100 M.N.". 1234.56 splits into 1234 and 56.
        Dim dRed As Decimal = Math.Round(CDec(Math.Abs(dTotal)), 2, MidpointRounding.AwayFromZero)
        Dim lEntero As Long = CLng(Decimal.Truncate(dRed))
        Dim iCent As Integer = CInt((dRed - lEntero) * 100)
        ' Pesos apply only without boUSD and with sMoneda "" or "MXN"; any other code gets no
        ' currency word and is printed after the cents.
        Dim boPesos As Boolean = Not boUSD AndAlso (sMoneda = "" Or sMoneda = "MXN")
        Dim sRes As String = If(lEntero = 0, "CERO", CS_Letras(lEntero))
        ' Exact millions take "DE": 2000000 gives "DOS MILLONES DE PESOS".
        If lEntero > 0 AndAlso lEntero Mod 1000000 = 0 Then sRes &= " DE"
        If boUSD Then sRes &= If(lEntero = 1, " DÓLAR", " DÓLARES")
        If boPesos Then sRes &= If(lEntero = 1, " PESO", " PESOS")
        Return sRes & " " & Format(iCent, "00") & "/100 " & If(boUSD, "USD", If(boPesos, "M.N.", sMoneda))
    End Function

    ''' <summary>
    ''' Converts any positive Long to upper-case Spanish words by recursing on millions, thousands,
    ''' hundreds and tens. 0 gives "", because the first entry of sUni is empty. The final Trim
    ''' removes the space left by an empty remainder, so "MIL " for 1000 becomes "MIL".
    ''' </summary>
    Private Function CS_Letras(ByVal n As Long) As String
        Dim sUni() As String = Split(",UN,DOS,TRES,CUATRO,CINCO,SEIS,SIETE,OCHO,NUEVE,DIEZ,ONCE,DOCE,TRECE,CATORCE,QUINCE,DIECISÉIS,DIECISIETE," &
            "DIECIOCHO,DIECINUEVE,VEINTE,VEINTIÚN,VEINTIDÓS,VEINTITRÉS,VEINTICUATRO,VEINTICINCO,VEINTISÉIS,VEINTISIETE,VEINTIOCHO,VEINTINUEVE", ",")
        Dim sDec() As String = Split(",,,TREINTA,CUARENTA,CINCUENTA,SESENTA,SETENTA,OCHENTA,NOVENTA", ",")
        Dim sCen() As String = Split(",CIENTO,DOSCIENTOS,TRESCIENTOS,CUATROCIENTOS,QUINIENTOS,SEISCIENTOS,SETECIENTOS,OCHOCIENTOS,NOVECIENTOS", ",")
        Dim sRes As String
        If n >= 1000000 Then
            ' One million reads "UN MILLÓN"; more reads the count followed by "MILLONES", so
            ' 3500000 gives "TRES MILLONES QUINIENTOS MIL".
            sRes = If(n \ 1000000 = 1, "UN MILLÓN", CS_Letras(n \ 1000000) & " MILLONES") & " " & CS_Letras(n Mod 1000000)
        ElseIf n >= 1000 Then
            ' The short forms in sUni carry into thousands, so 21000 gives "VEINTIÚN MIL", and
            ' 1000 alone is "MIL" without "UN".
            sRes = If(n \ 1000 = 1, "MIL", CS_Letras(n \ 1000) & " MIL") & " " & CS_Letras(n Mod 1000)
        ElseIf n = 100 Then
            sRes = "CIEN"
        ElseIf n > 100 Then
            ' Exactly 100 is "CIEN" above; 101 to 999 use the hundreds word plus the rest, so 101
            ' gives "CIENTO UN".
            sRes = sCen(CInt(n \ 100)) & " " & CS_Letras(n Mod 100)
        ElseIf n >= 30 Then
            ' 30 to 99 join the tens and the units with "Y", so 34 gives "TREINTA Y CUATRO"; below
            ' 30 each number has its own word in sUni.
            sRes = sDec(CInt(n \ 10)) & If(n Mod 10 > 0, " Y " & sUni(CInt(n Mod 10)), "")
        Else
            sRes = sUni(CInt(n))
        End If
        Return sRes.Trim()
    End Function
#End Region

End Module
