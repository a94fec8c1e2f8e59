' Draws three fiscal complement sections into a PdfSharp document, each from a "||"-delimited
' value read from the "Complementos" group of the INI file. Each routine follows the same
' sequence: split the value, build a regular and a bold Arial font at size iLetra, and derive the
' line height from dEspaciado. It then calls pfPDF_Empresa when the section would pass 97% of the
' page height, prints a navy bold title carrying the version from item 1, lays out its fields and
' leaves a trailing gap. The page, graphics and the vertical position dUbicY are ByRef, so the
' caller keeps drawing from wherever the section ends.
Option Compare Text

Imports System.Data.SqlClient
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Partial Module modPDF

#Region "Complemento Servicios Parciales de Construcción"
    ''' <summary>
    ''' Prints the construction-services complement: a title, then five rows of two labelled fields
    ''' taken from items 2 through 11 of the INI value, so the split must give at least 12 items.
    ''' </summary>
    Private Sub pfPDF_Compl_COC_F2(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics,
                                    ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long,
                                   fFact As Date, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        Dim dtCompl As DataTable, sTemp() As String, iFila As Long, sTitulo As String, sDato As String, sTipoLeyenda As String
        Dim fAnchoDato As Double, fAnchoTit As Double, fAnchoVal As Double, fAncho2Dato As Double, fAnchoTotDato As Double
        Dim fuTitulo As XFont, dTotalProp As Double, dEnvio As Double, dMsIVA As Double, dMsTot As Double, intIVA As Double, fuDato As XFont
        Dim iColuAnchoCarac As Long, iColuWidth As Long, bUnLigar As Boolean, sLinea As String, i02 As Long, sLinea2 As String
        Dim dUbicIni As Double, dUbicFin As Double, dUbicLinea As Double, dUbicColu2 As Double, sValeUnit As String
        Dim dTotConIVA As Double, iImpuestos() As Double, iRetenciones() As Double, sTipoTraslado() As String, arrDatos() As String
        Dim sTipoRetencion() As String, sNumLinea1() As String, sNumLinea2() As String, iImpuestoCve() As Long, iFilasTot() As Integer
        Dim dImportePdo As Double, dValorPdo As Double, sCadTot As String, sCadVUnit As String, sCadImp As String
        Dim iConcepto As Long, iCta As Long, iCtaPdo As Long, iCtaOtrosTrasl As Long, sLenguaje As String

        ' sError is filled before any drawing with a message naming this section; it is ByRef and
        ' is also handed to pfPDF_Empresa.
        sError = "Error al exportar los datos del complemento de Complemento Servicio Parciales de Construcción"
        sTitulo = pfwIni_LeerGrupo(sArchivoIni, "Complementos", "Compl_COC", "")
        sTemp = Split(sTitulo, "||")
        fuTitulo = New XFont("Arial", iLetra, XFontStyle.Regular)
        fuDato = New XFont("Arial", iLetra, XFontStyle.Bold)
        fAnchoTit = dIniIzq
        fAnchoDato = dAnchoMax
        fAnchoTotDato = 0
        ' Line height grows with the spacing factor, e.g. a font height of 10 with dEspaciado = 1
        ' gives 10 * 1.5 = 15.
        dUbicLinea = fuTitulo.Height * (1 + dEspaciado / 2)
        Dim dAltMax As Double = pdfPagina.Height
        Dim dUbicYComp As Double = dUbicY
        ' Only 97% of the page height is treated as usable, leaving a bottom margin.
        dAltMax *= 0.97

        sTitulo = "Datos del Complemento Servicio Parciales de Construcción Versión " & sTemp(1)
        '*** Salto de hoja
        If dUbicY + (dUbicLinea * 6) > dAltMax Then
            ' Six line heights are reserved, one for the title and one for each of the five rows,
            ' because the row loop below makes no page check of its own.
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        '*** Empieza impresión del Titulo
        fAnchoTit = dIniIzq
        ' The title uses the bold font on a navy brush, and its returned bottom becomes the new
        ' dUbicY.
        dUbicFin = pfPDF_Impresion(sTitulo, fAnchoTit, dUbicY, dAnchoMax, dUbicLinea, 2, 2, gfx, gfxPrev, fuDato, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
        dUbicY = dUbicFin
        fAnchoTit = dIniIzq
        ' dUbicYComp starts at the title's bottom and then tracks the lowest bottom reached by
        ' either field of the current row.
        dUbicYComp = dUbicY
        ' The gap between columns is 1% of the usable width, e.g. 5 for a width of 500.
        fAnchoTotDato = dAnchoMax * 0.01

        ' The width minus three gaps is split into 8.5 units, and a value gets three units; with a
        ' width of 500 that is (500 - 15) / 8.5 ≈ 57.06 and ≈ 171.18.
        fAnchoDato = (dAnchoMax - (fAnchoTotDato * 3)) / 8.5
        fAncho2Dato = fAnchoDato * 3

        ' Row n reads item 2n for the left field and item 2n + 1 for the right, so rows 1 to 5
        ' cover items 2..11 in pairs.
        For iFila = 1 To 5
            fAnchoTit = dIniIzq
            sDato = sTemp(iFila * 2)
            Select Case iFila
                Case 1
                    sTitulo = "Licencia"
                Case 2
                    sTitulo = "Número Exterior"
                Case 3
                    sTitulo = "Colonia"
                Case 4
                    sTitulo = "Referencia"
                Case 5
                    sTitulo = "Entidad"
                    ' The state key in item 10 is also passed to pfc_ClaveEstado with "Completo",
                    ' and the result is appended to the key after a dash.
                    sDato &= " - " & pfc_ClaveEstado(sTemp(10), "Completo")
            End Select
            ' Both fields of a row are drawn from the same dUbicY; fAnchoTit is reset only at the
            ' start of the row, so the right field starts wherever this call leaves it.
            dUbicFin = pfPDF_Impresion_CamposDer2(sTitulo, sDato, fAnchoTit, dUbicY, fAnchoDato, fAncho2Dato, fAnchoTotDato, dUbicLinea, 2, 1, 2, gfx, gfxPrev, fuDato, fuTitulo, XBrushes.Black, XBrushes.Black, brushFondo, False, False, False, 3)
            ' Keeping the larger bottom means a field that wraps onto more lines pushes the next
            ' row down.
            If dUbicFin > dUbicYComp Then
                dUbicYComp = dUbicFin
            End If
            sDato = sTemp(iFila * 2 + 1)
            Select Case iFila
                Case 1
                    sTitulo = "Calle"
                Case 2
                    sTitulo = "Número Interior"
                Case 3
                    sTitulo = "Localidad"
                Case 4
                    sTitulo = "Municipio"
                Case 5
                    sTitulo = "C.P."
            End Select
            dUbicFin = pfPDF_Impresion_CamposDer2(sTitulo, sDato, fAnchoTit, dUbicY, fAnchoDato, fAncho2Dato, fAnchoTotDato, dUbicLinea, 2, 1, 2, gfx, gfxPrev, fuDato, fuTitulo, XBrushes.Black, XBrushes.Black, brushFondo, False, False, False, 3)
            If dUbicFin > dUbicYComp Then
                dUbicYComp = dUbicFin
            End If
            ' The next row starts below the taller of the two fields just drawn.
            dUbicY = dUbicYComp


        Next
        ' Leaves a gap of two spacing units below the section.
        dUbicY += (fuTitulo.Height * dEspaciado * 2)

    End Sub
#End Region

#Region "Complemento Donatarias"
    ''' <summary>
    ''' Prints the donee complement: a title, then authorization number, authorization date and
    ''' legend from items 2, 3 and 4. A legend longer than 50 characters is moved out of the grid
    ''' into its own full-width block.
    ''' </summary>
    Private Sub pfPDF_Compl_Donat(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics,
                                    ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long,
                                   fFact As Date, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        Dim dtCompl As DataTable, sTemp() As String, iFila As Long, sTitulo As String, sDato As String, sTipoLeyenda As String
        Dim fAnchoDato As Double, fAnchoTit As Double, fAnchoVal As Double, fAncho2Dato As Double, fAnchoTotDato As Double
        Dim fuTitulo As XFont, dTotalProp As Double, dEnvio As Double, dMsIVA As Double, dMsTot As Double, intIVA As Double, fuDato As XFont
        Dim iColuAnchoCarac As Long, iColuWidth As Long, bUnLigar As Boolean, sLinea As String, i02 As Long, sLinea2 As String
        Dim dUbicIni As Double, dUbicFin As Double, dUbicLinea As Double, dUbicColu2 As Double, sValeUnit As String
        Dim dTotConIVA As Double, iImpuestos() As Double, iRetenciones() As Double, sTipoTraslado() As String, arrDatos() As String
        Dim sTipoRetencion() As String, sNumLinea1() As String, sNumLinea2() As String, iImpuestoCve() As Long, iFilasTot() As Integer
        Dim dImportePdo As Double, dValorPdo As Double, sCadTot As String, sCadVUnit As String, sCadImp As String
        Dim iConcepto As Long, iCta As Long, iCtaPdo As Long, iCtaOtrosTrasl As Long, sLenguaje As String

        sError = "Error al exportar los datos del Complemento Donatarias"
        sTemp = Split(pfwIni_LeerGrupo(sArchivoIni, "Complementos", "Compl_Donat", ""), "||")
        fuTitulo = New XFont("Arial", iLetra, XFontStyle.Regular)
        fuDato = New XFont("Arial", iLetra, XFontStyle.Bold)
        fAnchoTit = dIniIzq
        fAnchoDato = dAnchoMax
        fAnchoTotDato = 0
        dUbicLinea = fuTitulo.Height * (1 + dEspaciado / 2)
        Dim dAltMax As Double = pdfPagina.Height
        dAltMax *= 0.97

        sTitulo = "Datos del Complemento Donatarias Versión " & sTemp(1)
        iFila = 1
        ' iFila ends at 2, so the page check reserves room for the title plus one line only.
        iFila += 1
        '*** Salto de hoja
        If dUbicY + (dUbicLinea * iFila) > dAltMax Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        '*** Empieza impresión del Titulo
        fAnchoTit = dIniIzq
        dUbicFin = pfPDF_Impresion(sTitulo, fAnchoTit, dUbicY, dAnchoMax, dUbicLinea, 2, 2, gfx, gfxPrev, fuDato, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
        dUbicY = dUbicFin
        fAnchoTit = dIniIzq
        ' iDato is the next free slot in arrDatos; labels go at even indexes and values at the
        ' following odd ones.
        Dim iDato As Integer = 0
        ' Six slots (0 to 5) hold exactly three label/value pairs.
        ReDim arrDatos(5)
        sError = "Error al exportar los datos del Complemento Donatarias. Datos del complemento"
        '*** Impresion del Título con los datos

        For iFila = 2 To 4
            ' Choose is 1-based, so iFila 2, 3 and 4 pick "Número de Autorización", "Fecha de
            ' Autorización" and "Leyenda"; "Version" is never chosen.
            arrDatos(iDato) = Choose(iFila, "Version", "Número de Autorización", "Fecha de Autorización", "Leyenda")
            If iFila = 3 Then
                ' Item 3 is converted with CVFechaAMD and then formatted by pffFecha with "FSL".
                arrDatos(iDato + 1) = pffFecha(CVFechaAMD(sTemp(iFila)), "FSL", True)
            Else
                If iFila = 4 And sTemp(iFila).Length > 50 Then
                    ' Subtracting 2 here cancels the +2 below, so a long legend leaves the count
                    ' at 4. Its label still sits in slot 4 but falls outside the count passed on;
                    ' a short legend leaves iDato at 6.
                    iDato -= 2
                Else
                    arrDatos(iDato + 1) = sTemp(iFila)
                End If
            End If

            iDato += 2
        Next
        dUbicLinea = fuTitulo.Height * (1 + dEspaciado / 2)
        fAnchoTotDato = dAnchoMax * 0.01

        ' Splits the width minus three 1% gaps into three equal columns, e.g. (500 - 15) / 3 ≈
        ' 161.67.
        fAnchoDato = (dAnchoMax - (fAnchoTotDato * 3)) / 3

        ' iDato tells pfPDF_Nomina_Impresion how many slots of arrDatos to print: 6 with a short
        ' legend and 4 with a long one.
        pfPDF_Nomina_Impresion(arrDatos, iDato, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, fuTitulo, fuDato,
                            fAnchoTit, dUbicY, dIniIzq, dUbicLinea, dAltMax,
                            dAnchoMax, fAnchoDato, fAnchoTotDato, iLetra, fFact, sManejoEM, iFormato, 4, sError)
        ' The same 50-character test as in the loop, so the legend is printed either in the grid
        ' or here, never both.
        If sTemp(4).Length > 50 Then
            '*** Impresión de Leyenda
            dUbicFin = pfPDF_Impresion_CamposAbajo("Leyenda", sTemp(4), dIniIzq, dUbicY, dAnchoMax, dUbicLinea, 1, 1, 2, gfx, gfxPrev, fuDato, fuTitulo, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 5, False)
            ' After a long legend this gap adds to the one below, leaving three spacing units in
            ' total.
            dUbicY = dUbicFin + (fuTitulo.Height * dEspaciado * 1.5)
        End If
        dUbicY += (fuTitulo.Height * dEspaciado * 1.5)
    End Sub
#End Region

#Region "Complemento Leyendas Fiscales"
    ''' <summary>
    ''' Prints the fiscal legends section from the "Compl_LeyFiscal" value. The split must give at
    ''' least 6 items, since items 1, 3, 4 and 5 are read.
    ''' </summary>
    Private Sub pfPDF_Compl_LeyFiscal(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics,
                                    ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long,
                                   fFact As Date, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        Dim dtCompl As DataTable, sTemp() As String, iFila As Long, sTitulo As String, sDato As String, sTipoLeyenda As String
        Dim fAnchoDato As Double, fAnchoTit As Double, fAnchoVal As Double, fAncho2Dato As Double, fAnchoTotDato As Double
        Dim fuTitulo As XFont, dTotalProp As Double, dEnvio As Double, dMsIVA As Double, dMsTot As Double, intIVA As Double, fuDato As XFont
        Dim iColuAnchoCarac As Long, iColuWidth As Long, bUnLigar As Boolean, sLinea As String, i02 As Long, sLinea2 As String
        Dim dUbicIni As Double, dUbicFin As Double, dUbicLinea As Double, dUbicColu2 As Double, sValeUnit As String
        Dim dTotConIVA As Double, iImpuestos() As Double, iRetenciones() As Double, sTipoTraslado() As String, arrDatos() As String
        Dim sTipoRetencion() As String, sNumLinea1() As String, sNumLinea2() As String, iImpuestoCve() As Long, iFilasTot() As Integer
        Dim dImportePdo As Double, dValorPdo As Double, sCadTot As String, sCadVUnit As String, sCadImp As String
        Dim iConcepto As Long, iCta As Long, iCtaPdo As Long, iCtaOtrosTrasl As Long, sLenguaje As String

        sError = "Error al exportar los datos del Complemento Leyendas Fiscales"
        ' The same variable first holds the raw INI value and is then reused for the printed
        ' title.
        sTitulo = pfwIni_LeerGrupo(sArchivoIni, "Complementos", "Compl_LeyFiscal", "")
        sTemp = Split(sTitulo, "||")
        fuTitulo = New XFont("Arial", iLetra, XFontStyle.Regular)
        fuDato = New XFont("Arial", iLetra, XFontStyle.Bold)
        fAnchoTit = dIniIzq
        fAnchoTotDato = 0
        dUbicLinea = fuTitulo.Height * (1 + dEspaciado / 2)
        Dim dAltMax As Double = pdfPagina.Height
        dAltMax *= 0.97

        sTitulo = "Datos del Complemento Leyendas Fiscales Versión " & sTemp(1)
        ' The fiscal provision and the standard are appended to the title only when present, so
        ' empty items add no dangling labels.
        If sTemp(3) <> "" Then sTitulo &= " Disposición Fiscal: " & sTemp(3)
        If sTemp(4) <> "" Then sTitulo &= " Norma: " & sTemp(4)
        iFila = 1
        iFila += 1
        '*** Salto de hoja
        If dUbicY + (dUbicLinea * iFila) > dAltMax Then
            ' Two line heights are reserved, for the title and one more line, before the optional
            ' legend text is printed.
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        '*** Empieza impresión del Titulo
        fAnchoTit = dIniIzq
        dUbicFin = pfPDF_Impresion(sTitulo, fAnchoTit, dUbicY, dAnchoMax, dUbicLinea, 2, 2, gfx, gfxPrev, fuDato, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
        dUbicY = dUbicFin
        fAnchoTit = dIniIzq
        ' The legend text is printed in the regular font, unlike the bold title, and is skipped
        ' entirely when item 5 is empty.
        If sTemp(5) <> "" Then
            dUbicFin = pfPDF_Impresion(sTemp(5), fAnchoTit, dUbicY, dAnchoMax, dUbicLinea, 1, 2, gfx, gfxPrev, fuTitulo, XBrushes.Navy, brushFondo, False, False, 5, False, 1)
            dUbicY = dUbicFin
        End If

        ' Leaves a gap of 1.5 spacing units before whatever the caller draws next.
        dUbicY += (fuTitulo.Height * dEspaciado * 1.5)
    End Sub
#End Region
End Module
