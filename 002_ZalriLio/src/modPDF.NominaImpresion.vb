' Draws data blocks onto PdfSharp pages: a grid of label/value pairs, and two complement sections
' whose values come from an INI file (vehicle and customs data, and INE data). Every routine moves
' a shared vertical cursor, dUbicY, which is passed by reference and only grows down the page.
' When the next block would pass the usable height, each routine calls pfPDF_Empresa, handing it
' the page, the graphics object and the cursor by reference. Drawing then continues on whatever
' gfx and dUbicY hold afterwards. The module-level dEspaciado scales all vertical gaps, and the
' complement routines read their values from sArchivoIni.
Imports Newtonsoft.Json
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Partial Module modPDF

    ''' <summary>
    ''' Lays aImpresion out as a grid. Even indices hold bold captions and the following odd index
    ''' holds the value drawn beneath. Cells are dAncho wide, with dAncho2 of extra space between
    ''' columns. A row holds at most the smaller of iCols and 4 cells; for example, iCols = 6 wraps
    ''' after 4 cells, iCols = 3 after 3, and iCols of 0 or less puts one cell per row. On return,
    ''' dUbicY lies below the last value drawn, and dUbicX is left at that cell's left edge.
    ''' </summary>
    Private Sub pfPDF_Nomina_Impresion(aImpresion() As String, iCantMov As Long, pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, brushFondo As XBrush, font As XFont, fontB As XFont, ByRef dUbicX As Double, ByRef dUbicY As Double, dIniIzq As Double, dAlto As Double, dAltoMax As Double, dAnchoMax As Double, dAncho As Double, dAncho2 As Double, iLetra As Long, fFact As DateTime, sManejoEM As String, iFormato As Long, iCols As Integer, ByRef sError As String)
        Dim gTF As XTextFormatter
        Dim iC As Integer
        Dim rRect As XRect
        Dim dY2 As Double
        Dim iI As Int64

        ' dY2 carries the bottom of the cell just drawn. It is used to lower dUbicY when a new row
        ' starts.
        iC = 0
        dY2 = 0
        ' Steps over caption/value pairs, so iCantMov counts array entries, not pairs.
        For iI = 0 To iCantMov - 1 Step 2
            ' A formatter is bound to a specific XGraphics, so it is rebuilt on each pass.
            gTF = New XTextFormatter(gfx)
            If iC = 0 Then
                dUbicX = dIniIzq
                ' Before every row except the first, the cursor drops to the bottom of the last
                ' cell drawn in the previous row. The other cells in that row are not measured.
                If iI <> 0 Then
                    If dY2 > dUbicY Then dUbicY = dY2
                End If
                ' Asks for room of about two cell heights (2.1 × dAlto) before starting a row.
                ' Otherwise the caption/value pair would be split across pages.
                If dUbicY + (dAlto * 2.1) > dAltoMax Then
                    Call pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    ' pfPDF_Empresa can replace gfx, so the formatter is rebuilt on the current
                    ' graphics object.
                    gTF = New XTextFormatter(gfx)
                End If
            Else
                ' Later cells in a row shift right by one cell width plus the column gap.
                dUbicX = dUbicX + (dAncho + dAncho2)
            End If
            rRect = New XRect(dUbicX, dUbicY, dAncho, dAlto)
            gTF.Alignment = XParagraphAlignment.Center
            gfx.DrawRectangle(brushFondo, rRect)
            ' The formatter's DrawString result is used as the y coordinate where the drawn text
            ' ends.
            dY2 = gTF.DrawString(aImpresion(iI), fontB, XBrushes.Black, rRect)
            ' A gap of 1.5 × dEspaciado line heights is added only when the text actually moved
            ' below the row top.
            If dY2 > dUbicY Then dY2 = dY2 + font.Height * (dEspaciado * 1.5)
            rRect = New XRect(dUbicX, dY2, dAncho, dAlto)
            gTF.Alignment = XParagraphAlignment.Center
            dY2 = gTF.DrawString(aImpresion(iI + 1), font, XBrushes.Black, rRect)
            If dY2 > dUbicY Then dY2 = dY2 + font.Height * (dEspaciado * 1.5)
            iC = iC + 1
            ' Column wrap: the counter resets at iCols or at 4, whichever comes first.
            If iC >= iCols Then
                iC = 0
            ElseIf iC >= 4 Then
                iC = 0
            End If
        Next
        ' Leaves the shared cursor below the final row so the caller continues beneath the grid.
        If dY2 > dUbicY Then dUbicY = dY2
    End Sub
    ''' <summary>
    ''' Same row, column and page-break logic as pfPDF_Nomina_Impresion, but draws only the values
    ''' at odd indices. There is no caption and no background rectangle, and each value starts at
    ''' the row top.
    ''' </summary>
    Private Sub pfPDF_Nomina_Impresion2(aImpresion() As String, iCantMov As Long, pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, brushFondo As XBrush, font As XFont, fontB As XFont, ByRef dUbicX As Double, ByRef dUbicY As Double, dIniIzq As Double, dAlto As Double, dAltoMax As Double, dAnchoMax As Double, dAncho As Double, dAncho2 As Double, iLetra As Long, fFact As DateTime, sManejoEM As String, iFormato As Long, iCols As Integer, ByRef sError As String)
        Dim gTF As XTextFormatter
        Dim iC As Integer
        Dim rRect As XRect
        Dim dY2 As Double
        Dim iI As Int64

        iC = 0
        dY2 = 0
        For iI = 0 To iCantMov - 1 Step 2
            gTF = New XTextFormatter(gfx)
            If iC = 0 Then
                dUbicX = dIniIzq
                If iI <> 0 Then
                    If dY2 > dUbicY Then dUbicY = dY2
                End If
                If dUbicY + (dAlto * 2.1) > dAltoMax Then
                    Call pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    gTF = New XTextFormatter(gfx)
                End If
            Else
                dUbicX = dUbicX + (dAncho + dAncho2)
            End If
            rRect = New XRect(dUbicX, dUbicY, dAncho, dAlto)
            ' The value starts at the row's top instead of below a caption.
            dY2 = dUbicY
            rRect = New XRect(dUbicX, dY2, dAncho, dAlto)
            gTF.Alignment = XParagraphAlignment.Center
            dY2 = gTF.DrawString(aImpresion(iI + 1), font, XBrushes.Black, rRect)
            If dY2 > dUbicY Then dY2 = dY2 + font.Height * (dEspaciado * 1.5)
            iC = iC + 1
            If iC >= iCols Then
                iC = 0
            ElseIf iC >= 4 Then
                iC = 0
            End If
        Next
        If dY2 > dUbicY Then dUbicY = dY2
    End Sub

    ''' <summary>
    ''' Renders the vehicle and customs complement blocks. The number of INI entries comes from
    ''' CONCEPTO/Conceptos, defaulting to 1. Each entry, "ComplAA00", "ComplAA01" and so on, is a
    ''' "||"-separated list of tags, each followed by its fields: "VU" takes 10 values, "VV" takes 2
    ''' and "AD" takes 3. For example, "VU||v1||…||v10||AD||doc||date||customs" handles VU at index
    ''' 0, reads 1–10, then finds AD at index 11 and reads 12–14. Any other token is skipped on its
    ''' own.
    ''' </summary>
    Private Sub pfPDF_ComplAA(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As DateTime, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        Dim sValor As String
        Dim sValor2 As String
        Dim sValores() As String
        Dim iConceptos As Integer
        Dim font As XFont
        Dim fontB As XFont
        Dim dIniDer As Double
        Dim dAnchoMax2 As Double
        Dim dEspacioMedio As Double
        Dim dAltoRenglon As Double
        Dim dAltoMax As Double
        Dim dUbicY2 As Double
        Dim dUbicY3 As Double
        Dim iC As Integer
        Dim iR As Integer
        Dim iCC As Integer

        sError = "Error al exportar los datos del complemento de Vehículos Usados"

        sValor = pfwIni_LeerGrupo(sArchivoIni, "CONCEPTO", "Conceptos", "")
        iConceptos = 1
        ' The INI text is converted implicitly to the entry count.
        If sValor <> "" Then iConceptos = sValor

        font = New XFont("Arial", iLetra, XFontStyle.Regular)
        fontB = New XFont("Arial", iLetra, XFontStyle.Bold)

        dIniDer = dIniIzq
        dAnchoMax2 = dAnchoMax
        dEspacioMedio = 0
        ' One line height is font.Height × (1 + dEspaciado/2). Page-break checks are expressed in
        ' these units.
        dAltoRenglon = font.Height * (1 + dEspaciado / 2)
        dAltoMax = pdfPagina.Height
        dUbicY2 = dUbicY
        ' Only 97% of the page height is treated as usable.
        dAltoMax = dAltoMax * 0.97
        dEspacioMedio = dAnchoMax * 0.01
        ' Four columns separated by three gaps of 1% of the width. For example, dAnchoMax = 500
        ' gives gaps of 5 and columns of (500 − 15)/4 = 121.25.
        dAnchoMax2 = (dAnchoMax - (dEspacioMedio * 3)) / 4

        For iC = 0 To iConceptos - 1
            ' Keys are zero-padded to two digits, so concept 3 reads "ComplAA03".
            sValor = pfwIni_LeerGrupo(sArchivoIni, "CONCEPTO", "ComplAA" & Format(iC, "00"), "")
            If sValor <> "" Then
                sValores = Split(sValor, "||", , vbTextCompare)
                iR = 0
                Do While iR < sValores.Length
                    Select Case sValores(iR)
                        Case "VU"
                            sValor = "Datos del Complemento de Vehículos Usados Versión 1.0"
                            ' Reserves seven line heights for the title plus three rows of fields
                            ' before starting the block.
                            If dUbicY + (dAltoRenglon * 7) > dAltoMax Then
                                Call pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                            End If
                            dIniDer = dIniIzq
                            dUbicY = pfPDF_Impresion(sValor, dIniDer, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontB, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
                            dIniDer = dIniIzq
                            dUbicY2 = dUbicY
                            ' Ten fields are laid out in rows of 4, 4 and 2. dUbicY2 tracks the
                            ' lowest bottom reached in the current row.
                            For iCC = 1 To 10
                                sValor = Choose(iCC, "Monto de Adquisición", "Monto de Enajenación", "Clave Vehicular", "Marca", "Tipo", "Modelo", "Numero de Motor", "Numero de Serie", "NIV", "Valor")
                                sValor2 = sValores(iR + iCC)
                                ' The two amounts and the value (fields 1, 2 and 10) are
                                ' reformatted as numbers with two decimals when present. They are
                                ' also passed 3 instead of 2 in the argument that follows the line
                                ' height.
                                If (iCC = 1 Or iCC = 2 Or iCC = 10) And sValor2 <> "" Then sValor2 = pffNum(CVDoble(sValor2), sMilesF & "2", 0)
                                dUbicY3 = pfPDF_Impresion_CamposAbajo(sValor, sValor2, dIniDer, dUbicY, dAnchoMax2, dAltoRenglon, 2, IIf(iCC = 1 Or iCC = 2 Or iCC = 10, 3, 2), 2, gfx, gfxPrev, fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                                If dUbicY3 > dUbicY2 Then dUbicY2 = dUbicY3
                                dIniDer = dIniDer + dEspacioMedio
                                ' After the fourth and eighth fields, the next row starts at the
                                ' left margin, one spacing below the row's tallest field.
                                If iCC = 4 Or iCC = 8 Then
                                    dIniDer = dIniIzq
                                    dUbicY = dUbicY2 + (font.Height * dEspaciado)
                                    dUbicY2 = dUbicY
                                End If
                            Next
                            dUbicY = dUbicY2 + (font.Height * dEspaciado * 2)
                            ' Skips the ten fields consumed. The +1 at the end of the loop then
                            ' skips the tag itself.
                            iR = iR + 10

                        Case "VV"
                            sValor = "Datos del Complemento de Venta de Vehículos Versión 1.0"
                            If dUbicY + (dAltoRenglon * 4) > dAltoMax Then
                                Call pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                            End If
                            dIniDer = dIniIzq
                            dUbicY = pfPDF_Impresion(sValor, dIniDer, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontB, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
                            dIniDer = dIniIzq
                            dEspacioMedio = dAnchoMax * 0.01
                            dAnchoMax2 = (dAnchoMax - (dEspacioMedio * 3)) / 4
                            dUbicY2 = dUbicY
                            ' Only two fields are drawn, so the wrap test for fields 4 and 8 never
                            ' fires and both stay on one row.
                            For iCC = 1 To 2
                                sValor = Choose(iCC, "Clave Vehicular", "NIV")
                                sValor2 = sValores(iR + iCC)
                                dUbicY3 = pfPDF_Impresion_CamposAbajo(sValor, sValor2, dIniDer, dUbicY, dAnchoMax2, dAltoRenglon, 2, 2, 2, gfx, gfxPrev, fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                                If dUbicY3 > dUbicY2 Then dUbicY2 = dUbicY3
                                dIniDer = dIniDer + dEspacioMedio
                                If iCC = 4 Or iCC = 8 Then
                                    dIniDer = dIniIzq
                                    dUbicY = dUbicY2 + (font.Height * dEspaciado)
                                    dUbicY2 = dUbicY
                                End If
                            Next
                            dUbicY = dUbicY2 + (font.Height * dEspaciado * 2)
                            iR = iR + 2

                        Case "AD"
                            sValor = "Datos de la Información Aduanera"
                            If dUbicY + (dAltoRenglon * 4) > dAltoMax Then
                                Call pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                            End If
                            dIniDer = dIniIzq
                            dUbicY = pfPDF_Impresion(sValor, dIniDer, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontB, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
                            dIniDer = dIniIzq
                            dEspacioMedio = dAnchoMax * 0.01
                            dAnchoMax2 = (dAnchoMax - (dEspacioMedio * 3)) / 4
                            dUbicY2 = dUbicY
                            ' Three fields are drawn on one row.
                            For iCC = 1 To 3
                                sValor = Choose(iCC, "Número del Documento", "Fecha", "Aduana")
                                sValor2 = sValores(iR + iCC)
                                ' The date field is converted and reformatted before printing.
                                If iCC = 2 Then sValor2 = pffFecha(CVFechaT(sValor2), "FSL", True)
                                dUbicY3 = pfPDF_Impresion_CamposAbajo(sValor, sValor2, dIniDer, dUbicY, dAnchoMax2, dAltoRenglon, 2, 2, 2, gfx, gfxPrev, fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                                If dUbicY3 > dUbicY2 Then dUbicY2 = dUbicY3
                                dIniDer = dIniDer + dEspacioMedio
                                If iCC = 4 Or iCC = 8 Then
                                    dIniDer = dIniIzq
                                    dUbicY = dUbicY2 + (font.Height * dEspaciado)
                                    dUbicY2 = dUbicY
                                End If
                            Next
                            dUbicY = dUbicY2 + (font.Height * dEspaciado * 2)
                            iR = iR + 3

                        Case Else
                    End Select
                    ' Advances past the tag or past an unrecognised token.
                    iR = iR + 1
                Loop
            End If
        Next
        ' Adds a gap after all blocks. It breaks the page only if the cursor is already past the
        ' usable height.
        dUbicY = dUbicY + (font.Height * dEspaciado * 2)
        If dUbicY > dAltoMax Then
            Call pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
    End Sub
    ''' <summary>
    ''' Renders the INE complement from the INI value Complementos/INE, split on "||". Index 0 is
    ''' not read. Indices 1–3 are process type, committee type and accounting key, shown in three
    ''' columns. From index 4 on, the list is read in groups of three: "INE_EDO" with a state key
    ''' and scope, or "INE_IDCE" with an accounting key whose third slot is ignored.
    ''' </summary>
    Private Sub pfPDF_Compl_INE(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As DateTime, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        Dim sValor As String
        Dim sValores() As String
        Dim sValor2 As String
        Dim font As XFont
        Dim fontB As XFont
        Dim dIniDer As Double
        Dim dAnchoMax2 As Double
        Dim dEspacioMedio As Double
        Dim dAltoRenglon As Double
        Dim dAltoMax As Double
        Dim dUbicY2 As Double
        Dim dUbicY3 As Double
        Dim iEdo As Integer
        Dim iR As Integer

        sError = "Error al exportar los datos del complemento de INE"

        sValor = pfwIni_LeerGrupo(sArchivoIni, "Complementos", "INE", "")
        sValores = Split(sValor, "||", , vbTextCompare)

        font = New XFont("Arial", iLetra, XFontStyle.Regular)
        fontB = New XFont("Arial", iLetra, XFontStyle.Bold)

        dIniDer = dIniIzq
        dAnchoMax2 = dAnchoMax
        dEspacioMedio = 0
        dAltoRenglon = font.Height * (1 + dEspaciado / 2)
        dAltoMax = pdfPagina.Height
        dUbicY2 = dUbicY
        dAltoMax = dAltoMax * 0.97

        sValor = "Datos del Complemento INE Versión 1.1"
        ' Estimates the rows needed before the page check. For example, 10 tokens gives Fix(10/3)
        ' = 3, then +1 = 4, then +1 more because 4 > 2, for 5 line heights.
        dEspacioMedio = Fix(sValores.Length / 3)
        dEspacioMedio += 1
        If dEspacioMedio > 2 Then dEspacioMedio += 1
        If dUbicY + (dAltoRenglon * dEspacioMedio) > dAltoMax Then
            Call pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        dIniDer = dIniIzq
        dUbicY = pfPDF_Impresion(sValor, dIniDer, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontB, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

        dIniDer = dIniIzq
        dUbicY2 = dUbicY
        dEspacioMedio = dAnchoMax * 0.01
        ' Three columns separated by two gaps of 1% of the width.
        dAnchoMax2 = (dAnchoMax - (dEspacioMedio * 2)) / 3

        For iR = 1 To 3
            sValor = sValores(iR)
            ' Empty or "-" values are left out, and the next field takes their column position.
            If sValor <> "" And sValor <> "-" Then
                sValor2 = sValor
                If iR = 1 Then
                    ' Known codes are replaced by their descriptions. Unknown codes print as
                    ' given.
                    Select Case sValor
                        Case "ORD"
                            sValor2 = "Ordinario"
                        Case "PRE"
                            sValor2 = "Precampaña"
                        Case "CAM"
                            sValor2 = "Campaña"
                    End Select
                ElseIf iR = 2 Then
                    Select Case sValor
                        Case "EN"
                            sValor2 = "Ejecutivo Nacional"
                        Case "EE"
                            sValor2 = "Ejecutivo Estatal"
                        Case "DE"
                            sValor2 = "Directivo Estatal"
                    End Select
                End If
                sValor = Choose(iR, "Tipo de proceso", "Tipo de comité", "Clave de contabilidad")
                dUbicY3 = pfPDF_Impresion_CamposAbajo(sValor, sValor2, dIniDer, dUbicY, dAnchoMax2, dAltoRenglon, 2, 2, 2, gfx, gfxPrev, fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                If dUbicY3 > dUbicY2 Then dUbicY2 = dUbicY3
                dIniDer = dIniDer + dEspacioMedio
            End If
        Next
        dUbicY = dUbicY2

        iEdo = 0
        ' Starting at index 4, each step of 3 expects a tag followed by two slots.
        For iR = 4 To UBound(sValores) Step 3
            If sValores(iR) = "INE_EDO" Then
                ' iEdo = −1 means the previous entity still has no accounting key beside it. A
                ' second entity in a row therefore first drops to the lowest point reached,
                ' starting a new line.
                If iEdo = -1 Then dUbicY = dUbicY2
                iEdo = -1
                dIniDer = dIniIzq

                sValor = "Entidad"
                sValor2 = NCase(pfc_ClaveEstado(sValores(iR + 1), "Completo"))
                ' Only the group at index 4 prints captions above its values; later entities print
                ' the value alone.
                If iR = 4 Then
                    dUbicY3 = pfPDF_Impresion_CamposAbajo(sValor, sValor2, dIniDer, dUbicY, dAnchoMax2, dAltoRenglon, 2, 2, 2, gfx, gfxPrev, fontB, fontB, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                Else
                    dUbicY3 = pfPDF_Impresion(sValor2, dIniDer, dUbicY, dAnchoMax2, dAltoRenglon, 2, 2, gfx, gfxPrev, fontB, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                End If
                If dUbicY3 > dUbicY2 Then dUbicY2 = dUbicY3
                dIniDer = dIniDer + dEspacioMedio

                sValor = "Tipo de ámbito"
                ' Scope codes other than LO and FE print nothing and do not move the column.
                Select Case sValores(iR + 2)
                    Case "LO"
                        sValor2 = "Local"
                    Case "FE"
                        sValor2 = "Federal"
                    Case Else
                        sValor2 = ""
                End Select
                If sValor2 <> "" Then
                    If iR = 4 Then
                        dUbicY3 = pfPDF_Impresion_CamposAbajo(sValor, sValor2, dIniDer, dUbicY, dAnchoMax2, dAltoRenglon, 2, 2, 2, gfx, gfxPrev, fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                    Else
                        dUbicY3 = pfPDF_Impresion(sValor2, dIniDer, dUbicY, dAnchoMax2, dAltoRenglon, 2, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                    End If

                    If dUbicY3 > dUbicY2 Then dUbicY2 = dUbicY3
                    dIniDer = dIniDer + dEspacioMedio
                End If

            ElseIf sValores(iR) = "INE_IDCE" Then
                sValor2 = sValores(iR + 1)
                sValor = "Clave de contabilidad"
                ' The accounting key always goes in the third column: the left margin plus two
                ' column widths plus two gaps.
                dIniDer = dIniIzq + (dAnchoMax2 * 2) + (dEspacioMedio * 2)
                ' With a caption only when it follows an entity in state −1. Afterwards the state
                ' becomes 1, and the cursor moves below the row so the next entity starts on a new
                ' line.
                If iEdo = -1 Then
                    dUbicY3 = pfPDF_Impresion_CamposAbajo(sValor, sValor2, dIniDer, dUbicY, dAnchoMax2, dAltoRenglon, 2, 2, 2, gfx, gfxPrev, fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                Else
                    dUbicY3 = pfPDF_Impresion(sValor2, dIniDer, dUbicY, dAnchoMax2, dAltoRenglon, 2, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                End If
                If dUbicY3 > dUbicY2 Then dUbicY2 = dUbicY3
                If iEdo = -1 Then iEdo = 1
                dUbicY = dUbicY2
            End If
        Next
        ' If the last entity had no accounting key, the cursor still has to move below its row.
        If iEdo = -1 Then dUbicY = dUbicY2
        dUbicY = dUbicY + (font.Height * dEspaciado * 2)
        If dUbicY > dAltoMax Then
            Call pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
    End Sub

End Module
