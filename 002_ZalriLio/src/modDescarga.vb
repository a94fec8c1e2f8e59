Imports System.Globalization
Imports System.Text

''' <summary>
''' Helpers of the SAT download screen (frmUT_DescargaCFDIs): its lists, focus marks, date checks,
''' the stored password and the data of the downloaded CFDIs.
''' </summary>
Module modDescarga
    ''' <summary>Keys of the 14 rows pfrCFDI_DatosXML2 fills for each CFDI, in row order.</summary>
    Private ReadOnly aCamposCFDI() As String = {"UUID", "RfcEmisor", "NombreEmisor", "RfcReceptor", "NombreReceptor", "Fecha", "FechaTimbrado", "RfcProvCertif", "Total", "TipoDeComprobante", "Serie", "Folio", "SubTotal", "Archivo"}

    ''' <summary>
    ''' Fills cb with the periods of the fiscal year lEjercicio: IDs 1 to 12 are its months ("Enero
    ''' 2018"); with iTipo 3 ID 13, "Rango de fechas", follows. Returns True on error.
    ''' </summary>
    Public Function pfaCB_Periodo(ByVal cb As ComboBox, ByVal lEjercicio As Long, ByVal iTipo As Integer) As Boolean
        Try
            Dim oLista As New List(Of ComboList)
            For iMes As Integer = 1 To 12
                oLista.Add(New ComboList(iMes, pffFecha(DateSerial(CInt(lEjercicio), iMes, 1), "FMA", True)))
            Next
            If iTipo = 3 Then oLista.Add(New ComboList(13, "Rango de fechas"))
            cb.DataSource = oLista
            cb.DisplayMember = "Name"
            cb.ValueMember = "ID"
            Return False
        Catch ex As Exception
            MsgBox("Error al cargar los períodos" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "LLenado de datos")
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Marks the label of the control that takes ("Az2": blue) or leaves ("Neg": black) the focus;
    ''' lb may be Nothing. boSelTodo selects the whole text of tx, boSelParte iLargo characters of
    ''' txParte from iInicio.
    ''' </summary>
    Public Sub pfcTx_Foco(ByVal lb As Label, ByVal sColor As String, ByVal boSelTodo As Boolean, ByVal tx As TextBox, ByVal boSelParte As Boolean, ByVal txParte As TextBox, ByVal iInicio As Integer, ByVal iLargo As Integer)
        If lb IsNot Nothing Then lb.ForeColor = If(sColor = "Az2", Color.RoyalBlue, Color.Black)
        If boSelTodo AndAlso tx IsNot Nothing Then tx.SelectAll()
        If boSelParte AndAlso txParte IsNot Nothing Then txParte.Select(iInicio, iLargo)
    End Sub

    ''' <summary>
    ''' Reads the date typed in tx ("1 de marzo de 2018", "01/03/2018" or "2018-03-01"). A date that
    ''' can't be read or lies outside fMin..fMax is refused with a message (boEnvMsg and boCancel
    ''' set); an accepted one goes to fFecha and is written back in sFormato. An empty text keeps
    ''' fActual when boVacio. Nothing is checked while boEnProceso. Returns True when refused.
    ''' </summary>
    Public Function pfcTB_Fecha_Validar(ByVal tx As TextBox, ByVal fActual As Date, ByVal sFormato As String, ByVal fMax As Date, ByVal fMin As Date, ByVal sMsgMax As String, ByVal sMsgMin As String, ByVal sTitulo As String, ByRef boCancel As Boolean, ByRef boEnvMsg As Boolean, ByRef fFecha As Date, ByVal boEnProceso As Boolean, ByVal boVacio As Boolean) As Boolean
        boCancel = False
        boEnvMsg = False
        If boEnProceso Then Return False
        Dim sTexto As String = tx.Text.Trim
        If sTexto = "" AndAlso boVacio Then
            fFecha = fActual
            Return False
        End If

        Dim oCultura As New CultureInfo("es-MX")
        Dim fLeida As Date
        Dim sMsg As String = ""
        If Not Date.TryParseExact(sTexto, {"d 'de' MMMM 'de' yyyy", "d/M/yyyy", "yyyy-MM-dd"}, oCultura, DateTimeStyles.None, fLeida) Then
            sMsg = "La fecha """ & sTexto & """ no es válida"
        ElseIf fLeida > fMax Then
            sMsg = sMsgMax
        ElseIf fLeida < fMin Then
            sMsg = sMsgMin
        End If
        If sMsg <> "" Then
            MsgBox(sMsg, MsgBoxStyle.Exclamation, sTitulo)
            boEnvMsg = True
            boCancel = True
            Return True
        End If

        fFecha = fLeida
        tx.Text = pffFecha(fLeida, sFormato, True)
        Return False
    End Function

    ''' <summary>
    ''' The text to store for a saved password (the caller puts it between "|"): the Base64 of its
    ''' UTF-8 bytes. This only keeps it from being read at a glance; it is no protection. lLargo and
    ''' lTipo are taken as the callers give them and do not change the result.
    ''' </summary>
    Public Function pfcAP_CodificarLinea(ByVal sLinea As String, ByVal lLargo As Long, ByVal lTipo As Long) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(sLinea))
    End Function

    ''' <summary>
    ''' Reads the CFDI in sArchivo (any version) into column iPos of aDatos, one row for each name in
    ''' aCamposCFDI (the last row is the file itself). Returns True when the file can't be read.
    ''' </summary>
    Public Function pfrCFDI_DatosXML2(ByVal sArchivo As String, ByVal aDatos(,) As String, ByVal iPos As Integer) As Boolean
        Try
            Dim oXML As XDocument = XDocument.Load(sArchivo)
            Dim oNodo = Function(sNombre As String) oXML.Descendants().FirstOrDefault(Function(x) x.Name.LocalName = sNombre)
            Dim oAtr = Function(oEl As XElement, sNombre As String) If(oEl Is Nothing, "", If(oEl.Attributes().FirstOrDefault(Function(a) String.Equals(a.Name.LocalName, sNombre, StringComparison.OrdinalIgnoreCase))?.Value, ""))
            Dim oComp As XElement = oXML.Root
            Dim oEmisor As XElement = oNodo("Emisor")
            Dim oReceptor As XElement = oNodo("Receptor")
            Dim oTimbre As XElement = oNodo("TimbreFiscalDigital")
            Dim aValores() As String = {oAtr(oTimbre, "UUID"), oAtr(oEmisor, "Rfc"), oAtr(oEmisor, "Nombre"), oAtr(oReceptor, "Rfc"), oAtr(oReceptor, "Nombre"),
                oAtr(oComp, "Fecha"), oAtr(oTimbre, "FechaTimbrado"), oAtr(oTimbre, "RfcProvCertif"), oAtr(oComp, "Total"), oAtr(oComp, "TipoDeComprobante"),
                oAtr(oComp, "Serie"), oAtr(oComp, "Folio"), oAtr(oComp, "SubTotal"), sArchivo}
            For iX As Integer = 0 To aValores.Length - 1
                aDatos(iX, iPos) = aValores(iX)
            Next
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Saves column iPos of aDatos in the ini sArchivoDB: one section per UUID, a key per row
    ''' (aCamposCFDI) and Verificado = fVerif. Returns True when there is no file or no UUID.
    ''' </summary>
    Public Function pfrCFDI_NM_GuardarXML(ByVal aDatos(,) As String, ByVal iPos As Integer, ByVal sArchivoDB As String, ByVal fVerif As Date) As Boolean
        Dim sUUID As String = aDatos(0, iPos)
        If sArchivoDB = "" OrElse String.IsNullOrEmpty(sUUID) Then Return True
        For iX As Integer = 1 To aCamposCFDI.Length - 1
            pfwIni_Guardar(sArchivoDB, sUUID, aCamposCFDI(iX), aDatos(iX, iPos), False)
        Next
        pfwIni_Guardar(sArchivoDB, sUUID, "Verificado", Format(fVerif, "yyyy-MM-dd HH:mm:ss"), False)
        Return False
    End Function
End Module

''' <summary>Whether the machine has a working network connection.</summary>
Public Class Internet
    Public Shared ReadOnly Property IsConnectedToInternet As Boolean
        Get
            Return Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
        End Get
    End Property
End Class

''' <summary>
''' The cookies the WebBrowser (Internet Explorer's engine) holds for a URL, HttpOnly ones
''' included, as a Cookie header value. Windows only (wininet).
''' </summary>
Public Class CookieReader
    Private Const INTERNET_COOKIE_HTTPONLY As Integer = &H2000

    Private Declare Unicode Function InternetGetCookieEx Lib "wininet.dll" Alias "InternetGetCookieExW" (ByVal lpszUrl As String, ByVal lpszCookieName As String, ByVal lpszCookieData As StringBuilder, ByRef lpdwSize As Integer, ByVal dwFlags As Integer, ByVal lpReserved As IntPtr) As Boolean

    Public Shared Function GetCookie(ByVal sUrl As String) As String
        Dim iLargo As Integer = 0
        If Not InternetGetCookieEx(sUrl, Nothing, Nothing, iLargo, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero) OrElse iLargo <= 0 Then Return ""
        Dim sbCookie As New StringBuilder(iLargo)
        If Not InternetGetCookieEx(sUrl, Nothing, sbCookie, iLargo, INTERNET_COOKIE_HTTPONLY, IntPtr.Zero) Then Return ""
        Return sbCookie.ToString()
    End Function
End Class
