Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

''' <summary>
''' Interim, until modPDF.15 to modPDF.18 come into the build: stands in for their members that
''' the rest of modPDF calls. modPDF.15 waits for the C# classes Dividendos and Pagosaextranjeros
''' (issue 3), modPDF.16 to 18 for the Carta Porte loaders modCFD.pfCartaPorte_* (issue 4). Each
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

    Private Sub pfPDF_Compl_CartaPorte20(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As System.DateTime, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        pfPDF_Pendiente("Complemento Carta Porte 2.0 (modPDF.16)", sError)
    End Sub

    Private Sub pfPDF_Compl_CartaPorte30(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As System.DateTime, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        pfPDF_Pendiente("Complemento Carta Porte 3.0 (modPDF.17)", sError)
    End Sub

    Private Sub pfPDF_Compl_CartaPorte31(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As System.DateTime, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        pfPDF_Pendiente("Complemento Carta Porte 3.1 (modPDF.18)", sError)
    End Sub

    Private Sub pfPDF_Addenda_SANMINA(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As System.DateTime, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        pfPDF_Pendiente("Addenda SANMINA-SCI (modPDF.18)", sError)
    End Sub
End Module
