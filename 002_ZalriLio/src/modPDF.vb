' Declares module-wide state and a binding to a native QR-code routine that writes text to a file.
Imports System.Runtime.InteropServices

Partial Module modPDF

#Region "Variables Globales"
    Private sCFDI_Version As String
    ''' <summary>
    ''' Calls go straight to the FastQRCode export in QRCodeLib.dll, so the empty body never runs.
    ''' </summary>
    <DllImport("QRCodeLib.dll", EntryPoint:="FastQRCode")> Private Sub FastQRCode(ByVal texto As String, ByVal FileName As String)
    End Sub
    Private dEspaciado As Double = 0.3
    Private iPagina As Integer = 1
    Private boNomina_12 As Boolean = False
    Private boPA_CFDI As Boolean = False
    Private boRE_CFDI As Boolean = False
    Private boCFDI33 As Boolean = False
    Private boCFDI40 As Boolean = False
    Private sMilesF As String = "MilesF"
#End Region

End Module
