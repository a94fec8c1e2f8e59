Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

''' <summary>
''' Interim, until modPDF.15 comes into the build: stands in for its members that the rest of
''' modPDF calls. modPDF.15 waits for the C# classes Dividendos and Pagosaextranjeros (issue 3). Each
''' fails with an error that names the part it waits for, so a PDF that needs one is not made
''' without that section. Delete this file when those parts build.
''' </summary>
Partial Module modPDF
    Private Sub pfPDF_Pendiente(ByVal sParte As String, ByRef sError As String)
        sError = "La sección " & sParte & " del PDF aún no está disponible"
        Throw New NotSupportedException(sError)
    End Sub

    Private Sub pfPDF_FL_Desc(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, font1 As XFont, fontb As XFont, brushFondo As XBrush, iLetra As Long, fFact As System.DateTime, dSubTotal As Double, dTotal As Double, sManejoEM As String, aDatAmotrA As String(), iFormato As Long, ByRef sError As String)
        pfPDF_Pendiente("Amortización de anticipos (modPDF.15)", sError)
    End Sub

    Private Sub pfPDF_Compl_Dividendos(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As System.DateTime, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        pfPDF_Pendiente("Complemento Dividendos (modPDF.15)", sError)
    End Sub

    Private Sub pfPDF_Compl_PagosAExtranjeros(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As System.DateTime, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        pfPDF_Pendiente("Complemento Pagos a Extranjeros (modPDF.15)", sError)
    End Sub
End Module
