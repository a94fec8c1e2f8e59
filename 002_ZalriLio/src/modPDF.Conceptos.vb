' Draws the line-item table of an invoice PDF with PdfSharp. It reads the concepts and layout
' options from the INI file named by sArchivoIni, then builds a column list whose titles and
' relative widths depend on iFormato, the boCFDI33 and boCFDI40 flags, and two-letter codes inside
' sManejoEM. It prints the header band, then one row per concept, plus optional extra lines for
' additional data, customs entries and the education complement. The vertical cursor dUbicY is
' advanced after every block, and whenever the next block would pass 97% of the page height,
' pfPDF_Empresa is called before drawing continues. Row printing reuses the aConAd, iAncho,
' iCntColumnas and iCntTit values filled by the header pass, so the two parts must change
' together. After the rows come optional shipping totals, prepaid and single-unit summary blocks,
' and the accumulated amounts are passed to pfPDF_Totales as the final step.
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Partial Module modPDF

    ''' <summary>
    ''' pdfPagina, gfx and dUbicY are ByRef, so whatever the helpers called here leave in them after
    ''' a page break also reaches the caller. sError is ByRef and holds the message for the stage in
    ''' progress. The font parameter is reassigned below for the rows, and that larger font is also
    ''' the one passed on to the later helpers.
    ''' </summary>
    Private Sub pfPDF_Conceptos(ByVal pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, ByVal gfxPrev As XGraphics,
                                ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double,
                                ByVal iLetra As Long, ByVal sTipoDoc As String, ByVal sTxtTipoDoc As String,
                                ByVal fFact As Date, ByVal sManejoEM As String, ByVal font As XFont, ByVal fontB As XFont,
                                ByVal iFormato As Long, ByVal brushFondo As XBrush, ByVal boClieSinRFC As Boolean, ByVal aDatAmotrA() As String, ByVal boAmortAnt As Boolean,
                                ByVal boFirmas As Boolean, ByVal boNomina As Boolean, ByVal boComplementos As Boolean,
                                ByVal boPagareFirma As Boolean, ByVal boDatosAddVinetta As Boolean, ByRef sError As String)
        Dim dAltoMaxDato As Double
        ' sError is overwritten before each phase: here, before the totals setup and before the
        ' row loop. If anything fails, its last value names the stage that was running.
        sError = "Error al exportar los datos de los movimientos del documento"

        ' Progress is reported in a band that starts at dSegundos (25) and spans dConcepto (65 -
        ' 25 = 40). The calls below therefore report 27 at the start, 29 after the header, 25 + 34
        ' * i1 / iCnt during the rows, and 65 just before the totals.
        Dim dSegundos As Double = 25
        Dim dConcepto As Double = 65 - dSegundos
        ' One point smaller than the base letter size; it is used only for the Objeto Impuesto
        ' cell of each row.
        Dim fontFiscal As XFont = New XFont("Arial", iLetra - 1, XFontStyle.Regular)

        Dim dIniIzqLoc As Double = dIniIzq
        Dim dAnchoMaxLoc As Double = dAnchoMax

        Dim dCntI1 As Double = 0

        ' One text line plus the module-wide dEspaciado fraction. For example, a font height of 10
        ' with dEspaciado 0.2 gives a 12-unit row. The value is recomputed once the row font is
        ' chosen, and the header pass can enlarge it.
        Dim dAltoCell As Double = font.Height * (1 + dEspaciado)

        ' The usable bottom is 97% of the page height; for example, 792 gives 768.24. Every fit
        ' test in this method compares against this value rather than the page edge.
        Dim dMargenSup As Double = pdfPagina.Height
        dMargenSup *= 0.97

        Dim boPedimentoAduanal As Boolean

        boPedimentoAduanal = (pfwIni_Leer(sArchivoIni, "CONCEPTO", "PedimentoAduanal", "") = "Si")

        ' This clamp keeps the progress span from going negative if dSegundos is ever set above
        ' 65.
        If dConcepto < 0 Then
            dConcepto = 0
        End If
        ' When boAmortAnt is set, boClieSinRFC is cleared. The per-concept tax share added at the
        ' "ID" checks then stays at zero, and pfPDF_Totales receives the adjusted flag.
        boClieSinRFC = boClieSinRFC And Not boAmortAnt

        ' The header band plus at least one data row need about three cell heights. With less room
        ' left, pfPDF_Empresa runs before anything is drawn.
        If dUbicY + dAltoCell * 3 > dMargenSup Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

        ' For these four formats, a compact strip of labelled fields is printed above the table.
        ' It uses only the first concept's values, which is why the keys end in 0.
        If iFormato = 51 Or iFormato = 54 Or iFormato = 55 Or iFormato = 60 Then
            Dim dAnchoR As Double = 0
            ' dAnchoR is the width of the Clave SAT Unidad field, 8/59 of the full width. It stays
            ' 0 without CFDI33, so the other fields then share the whole width.
            If boCFDI33 Then
                dAnchoR = dAnchoMax * 8 / 59
            End If
            ' Mid is 1-based, so this compares the two characters at positions 106 and 107 of
            ' sManejoEM. For example, with dAnchoMax 590 and CFDI33, dAnchoR is 80, the field
            ' width is (590 - 160) * 9 / 59 ≈ 65.6, and the X step is 430 / 59 ≈ 7.29.
            If Mid(sManejoEM, 106, 2) = "SS" Then
                dAnchoMaxLoc = (dAnchoMax - dAnchoR * 2) * 9 / 59
                dCntI1 = (dAnchoMax - dAnchoR * 2) / 59

                Dim DCampo As String = pfwIni_Leer(sArchivoIni, "PDF", "Unidad", "") 'Texto que muestra el campo
                Dim DDato As String = pfwIni_Leer(sArchivoIni, "CONCEPTO", "unidad0", "") 'Texto que muestra el dato

                ' The return value is a Y coordinate. Each later call in this branch overwrites
                ' it, so only the last field's result reaches the check below.
                dAltoMaxDato = pfPDF_Impresion_CamposDer(DCampo, DDato, dIniIzqLoc, dUbicY, dAnchoMaxLoc, dAltoCell, 2, 1, 2, gfx, gfxPrev,
                                                   fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, False, False)

                dIniIzqLoc += dCntI1

                DCampo = "Precio Unitario" 'Texto que muestra el campo
                ' The price text goes through pffNum with the sMilesF pattern plus "2", the same
                ' formatting the summary block at the end uses for prices.
                DDato = pffNum(pfwIni_Leer(sArchivoIni, "CONCEPTO", "valorunitario0", ""), sMilesF & "2", 0) 'Texto que muestra el dato

                dAltoMaxDato = pfPDF_Impresion_CamposDer(DCampo, DDato, dIniIzqLoc, dUbicY, dAnchoMaxLoc, dAltoCell, 2, 1, 2, gfx, gfxPrev,
                                                   fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, False, False)

                dIniIzqLoc += dCntI1

                If boCFDI33 Then
                    DCampo = "Clave SAT Unidad" 'Texto que muestra el campo
                    DDato = pfwIni_Leer(sArchivoIni, "CONCEPTO", "ClaveUnidad0", "") 'Texto que muestra el dato
                    dAltoMaxDato = pfPDF_Impresion_CamposDer(DCampo, DDato, dIniIzqLoc, dUbicY, dAnchoR, dAltoCell, 2, 1, 2, gfx, gfxPrev,
                                                       fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, False, False)

                End If

                ' If the helper reports a Y above the cursor, the cursor still moves down one full
                ' cell, so the table never starts on top of the strip.
                If dAltoMaxDato < dUbicY Then dAltoMaxDato = dUbicY + dAltoCell

                ' Three dEspaciado fractions of the font height are left as a gap between the
                ' strip and the table header.
                dUbicY = dAltoMaxDato + font.Height * (dEspaciado * 3)

            ElseIf Mid(sManejoEM, 106, 2) = "SU" Or Mid(sManejoEM, 106, 2) = "S2" Then
                dAnchoMaxLoc = (dAnchoMax - dAnchoR * 2) * 9 / 39
                dCntI1 = (dAnchoMax - dAnchoR * 2) / 39

                Dim DCampo As String = pfwIni_Leer(sArchivoIni, "PDF", "Unidad", "") 'Texto que muestra el campo
                Dim DDato As String = pfwIni_Leer(sArchivoIni, "CONCEPTO", "unidad0", "") 'Texto que muestra el dato

                dAltoMaxDato = pfPDF_Impresion_CamposDer(DCampo, DDato, dIniIzqLoc, dUbicY, dAnchoMaxLoc, dAltoCell, 2, 1, 2, gfx, gfxPrev,
                                                   fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, False, False)

                dIniIzqLoc += dCntI1

                If boCFDI33 Then
                    DCampo = "Clave SAT Unidad" 'Texto que muestra el campo
                    DDato = pfwIni_Leer(sArchivoIni, "CONCEPTO", "ClaveUnidad0", "") 'Texto que muestra el dato
                    dAltoMaxDato = pfPDF_Impresion_CamposDer(DCampo, DDato, dIniIzqLoc, dUbicY, dAnchoR, dAltoCell, 2, 1, 2, gfx, gfxPrev,
                                                       fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, False, False)

                End If

                If dAltoMaxDato < dUbicY Then dAltoMaxDato = dUbicY + dAltoCell

                dUbicY = dAltoMaxDato + font.Height * (dEspaciado * 3)

            End If

            ' At least 1.1 cell heights must remain after the strip; otherwise the header starts
            ' after pfPDF_Empresa.
            If dUbicY + dAltoCell * 1.1 > dMargenSup Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            End If
        End If

        ' Columns use indexes 1 to 13 of both arrays, and index 0 is never assigned, so iAncho(0)
        ' stays 0. The widest layout built below (cajas with both CFDI flags) uses 11 columns.
        Dim iCntColumnas As Long = 0
        Dim aConAd(13) As String
        Dim iAncho(13) As Long

        ' An empty INI group becomes "0", so each Split below returns at least one element and the
        ' indexing by concept that follows has something to read.
        Dim DatosAdd1 As String = pfwIni_LeerGrupo(sArchivoIni, "PDF", "DatosAdd1", "")
        If DatosAdd1 = "" Then DatosAdd1 = "0"
        Dim DatosAdd2 As String = pfwIni_LeerGrupo(sArchivoIni, "PDF", "DatosAdd2", "")
        If DatosAdd2 = "" Then DatosAdd2 = "0"

        Dim aDatAdd1() As String = Split(DatosAdd1, "|", -1, CompareMethod.Text)
        Dim aDatAdd2() As String = Split(DatosAdd2, "|", -1, CompareMethod.Text)
        Dim DatosAdd3 As String = pfwIni_LeerGrupo(sArchivoIni, "PDF", "DatosAdd3", "")
        If DatosAdd3 = "" Then DatosAdd3 = "0"

        Dim aDatAdd3() As String = Split(DatosAdd3, "|", -1, CompareMethod.Text)

        ' Box columns need more than one element in DatosAdd2, one of the listed formats, and a
        ' first element equal to -1. With the default "0", UBound is 0, so they stay off.
        Dim boUsarCamposCajas As Boolean = (UBound(aDatAdd2) > 0) And (iFormato = 50 Or iFormato = 53 Or iFormato = 56 Or iFormato = 57 Or iFormato = 59) And (aDatAdd2(0) = -1)
        ' The first progress tick comes after the configuration reads, at 25 + 40 * 0.05 = 27.
        If boMostrarProceso Then pfaProceso(dSegundos + dConcepto * 0.05)

        Dim iCntTit As Long = 0
        ' Widths are relative weights, not units. Each column's share of dAnchoMax is its weight
        ' divided by the sum of all weights computed after the list is built.
        If iFormato = 50 Or iFormato = 53 Or iFormato = 56 Or iFormato = 57 Or iFormato = 58 Or iFormato = 59 Then

            If boUsarCamposCajas Then
                aConAd(iCntColumnas + 1) = "Caja"
                iAncho(iCntColumnas + 1) = 3
                aConAd(iCntColumnas + 2) = "Kilos"
                iAncho(iCntColumnas + 2) = 3
                aConAd(iCntColumnas + 3) = "Pieza"
                iAncho(iCntColumnas + 3) = 3
                iCntColumnas += 3
                ' The description column's width is set here before its title. It sits after the
                ' optional Clave SAT Prod/Serv column, so its index is iCntColumnas + 2 with
                ' CFDI33 and + 1 without.
                iAncho(iCntColumnas + If(boCFDI33, 2, 1)) = 8

            ElseIf iFormato = 58 Then
                ' Format 58 replaces quantity with two configurable code titles. Each weight drops
                ' from 4 to 3 under CFDI33 to make room for the SAT key columns.
                aConAd(iCntColumnas + 1) = pfwIni_Leer(sArchivoIni, "PDF", "ConceptoCodigo", "")
                iAncho(iCntColumnas + 1) = 4 - If(boCFDI33, 1, 0)

                aConAd(iCntColumnas + 2) = pfwIni_Leer(sArchivoIni, "PDF", "ConceptoCodigo2", "")
                iAncho(iCntColumnas + 2) = 4 - If(boCFDI33, 1, 0)

                iCntColumnas += 2

                iAncho(iCntColumnas + If(boCFDI33, 2, 1)) = 14

            Else
                ' Other formats in this group start with Cantidad. Format 53 adds a Clave column
                ' whose title comes from PR_Mov_Clave_Desc when that text has at least 3
                ' characters, and is "Clave" otherwise.
                aConAd(iCntColumnas + 1) = "Cantidad"
                iAncho(iCntColumnas + 1) = 3
                iCntColumnas += 1
                If iFormato = 53 Then
                    Dim sClaveDes As String = ""
                    sClaveDes = pfwIni_Leer(sArchivoIni, "PDF", "PR_Mov_Clave_Desc", "")
                    If sClaveDes <> "" AndAlso sClaveDes.Length >= 3 Then
                        aConAd(iCntColumnas + 1) = sClaveDes
                    Else
                        aConAd(iCntColumnas + 1) = "Clave"
                    End If
                    iAncho(iCntColumnas + 1) = 5 - If(boCFDI33, 2, 0)
                    iCntColumnas += 1
                    sClaveDes = ""
                    ' With the Clave column present, the description weight is 12; the else branch
                    ' gives 16 when Cantidad is the only leading column.
                    iAncho(iCntColumnas + If(boCFDI33, 2, 1)) = 12

                Else
                    iAncho(iCntColumnas + If(boCFDI33, 2, 1)) = 16

                End If

            End If

            If boCFDI33 Then
                aConAd(iCntColumnas + 1) = "Clave SAT Prod/Serv"
                iAncho(iCntColumnas + 1) = 3
                iCntColumnas += 1
            End If

            ' The description's weight was already stored ahead of time by the branches above.
            ' Only its title is added here.
            aConAd(iCntColumnas + 1) = "Descripción"
            iCntColumnas += 1

            ' iCntTit records the description column's index. Rows use it to place the
            ' description, and the additional-data and customs lines use it to sit under that
            ' column.
            iCntTit = iCntColumnas
            ' With box columns, the quantity moves to just after the description.
            If boUsarCamposCajas Then
                aConAd(iCntColumnas + 1) = "Cantidad"
                iAncho(iCntColumnas + 1) = 3
                iCntColumnas += 1

            End If

            If boCFDI33 Then
                aConAd(iCntColumnas + 1) = "Clave SAT Unidad"
                iAncho(iCntColumnas + 1) = 3
                iCntColumnas += 1
            End If

            ' Format 58 has no Unidad column, and the row code skips the unit cell for that format
            ' to match.
            If iFormato <> 58 Then
                aConAd(iCntColumnas + 1) = pfwIni_Leer(sArchivoIni, "PDF", "Unidad", "")
                iAncho(iCntColumnas + 1) = 3
                iCntColumnas += 1
            End If

            aConAd(iCntColumnas + 1) = "Precio"
            ' Precio shrinks from weight 4 to 3 when the box columns are present.
            iAncho(iCntColumnas + 1) = If(Not boUsarCamposCajas, 4, 3)
            iCntColumnas += 1


        ElseIf iFormato = 52 Then
            If boCFDI33 Then
                aConAd(iCntColumnas + 1) = "Clave SAT Prod/Serv"
                iAncho(iCntColumnas + 1) = 3
                iCntColumnas += 1

            End If
            aConAd(iCntColumnas + 1) = "Descripción"
            iAncho(iCntColumnas + 1) = 23 - If(boCFDI33, 4, 0)

            iCntColumnas += 1

            iCntTit = iCntColumnas
            If boCFDI33 Then
                aConAd(iCntColumnas + 1) = "Clave SAT Unidad"
                iAncho(iCntColumnas + 1) = 3
                iCntColumnas += 1

            End If
            aConAd(iCntColumnas + 1) = pfwIni_Leer(sArchivoIni, "PDF", "Unidad", "")
            iAncho(iCntColumnas + 1) = 3
            iCntColumnas += 1

        Else
            ' In the remaining formats, the description dominates with weight 26, or 20 under
            ' CFDI33. Only format 62 adds a unit-type column, and that column is the SAT unit key
            ' when CFDI33 is set.
            If boCFDI33 Then
                aConAd(iCntColumnas + 1) = "Clave SAT Prod/Serv"
                iAncho(iCntColumnas + 1) = 3
                iCntColumnas += 1

            End If
            aConAd(iCntColumnas + 1) = "Descripción"
            iAncho(iCntColumnas + 1) = 26 - If(boCFDI33, 6, 0)

            iCntColumnas += 1
            iCntTit = iCntColumnas

            If iFormato = 62 Then
                If boCFDI33 Then
                    aConAd(iCntColumnas + 1) = "Clave SAT Unidad"
                    iAncho(iCntColumnas + 1) = 3
                    iCntColumnas += 1

                Else
                    aConAd(iCntColumnas + 1) = pfwIni_Leer(sArchivoIni, "PDF", "Unidad", "")
                    iAncho(iCntColumnas + 1) = 3
                    iCntColumnas += 1

                End If

            End If
        End If

        ' Importe and, under CFDI40, Objeto Impuesto appear unless the code at position 106 is I2
        ' or S2. The row code checks the same two codes, so cells and titles stay aligned.
        If Mid(sManejoEM, 106, 2) <> "I2" And Mid(sManejoEM, 106, 2) <> "S2" Then
            aConAd(iCntColumnas + 1) = "Importe"
            iAncho(iCntColumnas + 1) = 4
            iCntColumnas += 1

            If boCFDI40 Then
                aConAd(iCntColumnas + 1) = "Objeto Impuesto"
                iAncho(iCntColumnas + 1) = 3
                iCntColumnas += 1
            End If

        End If

        ' iCntAnch is the total weight. For example, format 52 without CFDI flags has Descripción
        ' 23, Unidad 3 and Importe 4, giving 30; with dAnchoMax 540, those columns get 414, 54 and
        ' 72.
        Dim iCntAnch As Long = 0
        For i1 As Long = 1 To iCntColumnas
            iCntAnch += iAncho(i1)
        Next i1

        dIniIzqLoc = dIniIzq

        Dim dUbicMax As Double = dUbicY

        Dim dAnchoMaxTit As Double
        Dim dAnchoMaxDato As Double

        ' This is a measuring pass. Titles are drawn with white brushes and gfxPrev passed as both
        ' targets, only to learn the lowest bottom any wrapped title reaches.
        For i1 As Long = 1 To iCntColumnas

            dAnchoMaxTit = dAnchoMax * (iAncho(i1) / iCntAnch)
            dAltoMaxDato = pfPDF_Impresion(aConAd(i1), dIniIzqLoc, dUbicY, dAnchoMaxTit, dAltoCell, 2, 2, gfxPrev, gfxPrev, fontB, XBrushes.White, XBrushes.White, True, False, 3, False, 1)

            If dAltoMaxDato > dUbicMax Then
                dUbicMax = dAltoMaxDato
            End If

        Next i1

        ' If a title wraps, the header height grows to fit the tallest one. Otherwise, the header
        ' is exactly one cell tall.
        If dUbicMax - dUbicY > dAltoCell Then
            dAltoCell = dUbicMax - dUbicY
        Else
            dUbicMax = dUbicY + dAltoCell
        End If

        dIniIzqLoc = dIniIzq
        ' The full-width band is filled white and then with brushFondo before the visible pass
        ' draws the titles in black, using the now-final dAltoCell.
        gfx.DrawRectangle(XBrushes.White, New XRect(dIniIzqLoc, dUbicY, dAnchoMax, dAltoCell))
        gfx.DrawRectangle(brushFondo, New XRect(dIniIzqLoc, dUbicY, dAnchoMax, dAltoCell))
        For i1 As Long = 1 To iCntColumnas

            dAnchoMaxTit = dAnchoMax * (iAncho(i1) / iCntAnch)
            dAltoMaxDato = pfPDF_Impresion(aConAd(i1), dIniIzqLoc, dUbicY, dAnchoMaxTit, dAltoCell, 2, 2, gfx, gfxPrev, fontB, XBrushes.Black, brushFondo, True, False, 3, False, 1)

        Next i1

        If boMostrarProceso Then pfaProceso(dSegundos + dConcepto * 0.1)

        ' Rows start below the header. From here on, dUbicMax tracks the lowest bottom of any cell
        ' in the current row.
        dUbicY = dUbicMax

        ' The concept count is read as text and converted implicitly to Long.
        Dim iCnt As Long = pfwIni_Leer(sArchivoIni, "CONCEPTO", "Conceptos", "")
        If Not boNomina Then
            ' Rows get a larger font unless boNomina is set. Sizes below 10 grow by 2, sizes below
            ' 14 by 1, and others stay the same; for example, 8 becomes 10, 12 becomes 13, and 14
            ' stays 14.
            font = New XFont("Arial", iLetra + IIf(iLetra < 10, 2, IIf(iLetra < 14, 1, 0)), XFontStyle.Regular)
        End If

        dAltoCell = font.Height * (1 + dEspaciado)

        ' Each concept takes nine slots starting at 1 + 9 * i1, and slot 0 is left empty. For i1 =
        ' 2, cantidad is at 19, descripcion at 22 and importe at 24.
        Dim aExportCtas(iCnt * 9) As String

        For i1 As Long = 0 To iCnt - 1
            aExportCtas(1 + 9 * i1) = pfwIni_Leer(sArchivoIni, "CONCEPTO", "cantidad" & Format(i1, "0"), "")
            aExportCtas(2 + 9 * i1) = pfwIni_Leer(sArchivoIni, "CONCEPTO", "unidad" & Format(i1, "0"), "")
            aExportCtas(3 + 9 * i1) = pfwIni_Leer(sArchivoIni, "CONCEPTO", "codigo" & Format(i1, "0"), "")
            aExportCtas(4 + 9 * i1) = pfwIni_Leer(sArchivoIni, "CONCEPTO", "descripcion" & Format(i1, "0"), "")
            aExportCtas(5 + 9 * i1) = pfwIni_Leer(sArchivoIni, "CONCEPTO", "valorunitario" & Format(i1, "0"), "")
            aExportCtas(6 + 9 * i1) = pfwIni_Leer(sArchivoIni, "CONCEPTO", "importe" & Format(i1, "0"), "")
            aExportCtas(7 + 9 * i1) = pfwIni_Leer(sArchivoIni, "CONCEPTO", "ClaveProdServ" & Format(i1, "0"), "")
            aExportCtas(8 + 9 * i1) = pfwIni_Leer(sArchivoIni, "CONCEPTO", "ClaveUnidad" & Format(i1, "0"), "")
            aExportCtas(9 + 9 * i1) = pfwIni_Leer(sArchivoIni, "CONCEPTO", "c_ObjetoImp" & Format(i1, "0"), "")
        Next i1

        ' For format 57, the concept array goes to pfPDF_Comision, and the count is recomputed
        ' from its upper bound. For example, a UBound of 27 gives 27 \ 9 = 3 concepts.
        If iFormato = 57 Then
            pfPDF_Comision(aExportCtas)
            iCnt = UBound(aExportCtas) \ 9
        End If
        ' Both flags are true only when the INI value is exactly "Si".
        Dim boPorCuentaTerceros As Boolean = (pfwIni_Leer(sArchivoIni, "CONCEPTO", "PorCuentaTerceros", "") = "Si")

        Dim boCompIEDU As Boolean = (pfwIni_Leer(sArchivoIni, "CONCEPTO", "Compl_IEDU", "") = "Si")

        sError = "Error al verificar las variables iniciales de los conceptos de la factura"

        ' These totals, together with dImpImporteOtro, iNumDec and boConFletes, are handed
        ' unchanged to pfPDF_Totales at the end.
        Dim dTotSub As Double
        Dim dImpLocEstT As Double
        Dim dImpTotalSplit As Double
        Dim boConFletes As Boolean
        Dim dImpImporteOtro As Double
        Dim dImpDescuento As Double
        Dim dImpTotal As Double
        Dim iNumDec As Integer
        Dim iPosPunto As Long

        Dim dAUbicTotales As Double
        Dim dAUbicCpos As Double
        Dim DExportFld As String
        Dim DExportF3 As String
        Dim dExportTI1 As Double

        dImpImporteOtro = 0
        dImpLocEstT = 0
        boConFletes = False

        dAUbicTotales = dUbicY
        ' dAUbicCpos keeps the Y where the first row starts; the spacing rules after the table
        ' measure from it.
        dAUbicCpos = dUbicY

        ' Document totals come from the Comprobante section under CFDI33 and from the EMISOR
        ' section otherwise.
        Dim Emi_Rec As String = If(boCFDI33, "Comprobante", "EMISOR")
        dExportTI1 = pfwIni_Leer(sArchivoIni, Emi_Rec, "Impuestos", "")
        dTotSub = pfwIni_Leer(sArchivoIni, Emi_Rec, "subtotal", "")
        dImpDescuento = CVDoble(pfwIni_Leer(sArchivoIni, Emi_Rec, "descuento", ""))
        dImpTotal = pfwIni_Leer(sArchivoIni, Emi_Rec, "total", "")

        ' The decimal count follows the digits after the point in the total, clamped to 2..8. For
        ' example, "1234.567" gives 8 - 5 = 3, "100.5" gives 1, which becomes 2, and a total with
        ' no point keeps 2.
        iNumDec = 2
        DExportFld = pfwIni_Leer(sArchivoIni, Emi_Rec, "total", "")
        iPosPunto = InStr(DExportFld, ".", CompareMethod.Text)
        If iPosPunto > 0 Then
            iNumDec = CInt(DExportFld.Length - iPosPunto)
            If iNumDec < 2 Then
                iNumDec = 2
            ElseIf iNumDec > 8 Then
                iNumDec = 8
            End If
        End If


        'Checamos si tiene impuestos locales
        Dim sImpTI_Local_Ini1 As String = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "TImporte1", "")
        ' An empty TImporte1 becomes "0", so CDbl does not see empty text.
        If sImpTI_Local_Ini1 = "" Then sImpTI_Local_Ini1 = "0"
        Dim dImpTI_Local_Ini1 As Double = CDbl(sImpTI_Local_Ini1)
        If dImpTI_Local_Ini1 > 0 Then
            'Si tiene impuesto locales revisamos si tiene retenciones
            'Si tiene retenciones y solo deja uno en retenciones para poner bien el importe no se considera el impuesto local
            DExportFld = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "ISH", "")
            ' When an ISH entry exists, the local tax amount is taken out of dExportTI1 before
            ' that amount is spread over the concepts.
            If DExportFld <> "" Then
                dExportTI1 -= dImpTI_Local_Ini1
            End If

        End If

        ' This mode needs the TR code at position 76 and more than one concept.
        Dim bMuestraIVA_Enc As Boolean = (Mid(sManejoEM, 76, 2) = "TR") And iCnt > 1

        If bMuestraIVA_Enc Then
            'Dato para evitar error al no existir todos los elementos del IVA
            iPosPunto = 0
            ' iPosPunto is reused here as a counter of concepts whose fourth DatosAdd2 value is
            ' -1. If no concept has that value, the mode is switched off and boConFletes is
            ' cleared.
            For i1 As Long = 0 To iCnt - 1
                If aDatAdd2(4 + i1 * 4) <> -1 Then
                    boConFletes = True
                Else
                    iPosPunto += 1
                End If
            Next i1
            If iPosPunto = 0 Then
                bMuestraIVA_Enc = False
                boConFletes = False
            End If
        End If

        sError = "Error al crear los conceptos de la factura"
        For i1 As Long = 0 To iCnt - 1
            If boMostrarProceso Then pfaProceso(dSegundos + dConcepto * 0.85 * (i1 / iCnt))
            ' iPosPunto starts at 1, meaning the row is drawn. In the mode above, a concept whose
            ' fourth DatosAdd2 value is not -1 sets it to 0, so that concept's row is skipped.
            iPosPunto = 1
            If bMuestraIVA_Enc Then
                dImpLocEstT = 0
                If aExportCtas(4 + i1 * 9) = "FLETE" Then
                    dImpLocEstT = CDbl(aExportCtas(5 + i1 * 9))
                End If

                If aDatAdd2(4 + i1 * 4) <> -1 Then

                    iPosPunto = 0

                End If
            End If

            ' The literal text "Chr(13)" inside a description is turned into a real line break
            ' before wrapping.
            Dim sDescripcion As String = Replace(aExportCtas(4 + i1 * 9), "Chr(13)", vbCrLf, 1, -1, CompareMethod.Text)
            If boPorCuentaTerceros Then
                ' Text stored for this concept under PorCuentaTerceros_ has its pipes turned into
                ' line breaks and is appended under the description.
                Dim dExportX As String = pfwIni_LeerGrupo(sArchivoIni, "CONCEPTO", "PorCuentaTerceros_" & Format(i1, ""), "")
                dExportX = Replace(dExportX, "|", vbCrLf, 1, -1, CompareMethod.Text)
                If dExportX <> "" Then
                    sDescripcion = sDescripcion & vbCrLf & dExportX
                End If
            End If
            dIniIzqLoc = dIniIzq
            If iPosPunto >= 1 Then

                iPosPunto = iCntTit

                ' The description's X is the left edge plus the widths of every column before
                ' iCntTit.
                For i3 As Long = 1 To iCntTit - 1
                    dAnchoMaxTit = dAnchoMax * (iAncho(i3) / iCntAnch)
                    dIniIzqLoc = dIniIzqLoc + dAnchoMaxTit
                Next i3

                dAnchoMaxTit = dAnchoMax * (iAncho(iPosPunto) / iCntAnch)

                ' The description is first drawn white onto gfxPrev, as in the header measuring
                ' pass, to learn where it would end. If that is past dMargenSup, the page break
                ' happens before any cell of the row reaches gfx.
                If dAnchoMaxTit > 0 Then
                    dAltoMaxDato = pfPDF_Impresion(sDescripcion, dIniIzqLoc, dUbicY, dAnchoMaxTit, dAltoCell, 1, 2, gfxPrev, gfxPrev, font, XBrushes.White, brushFondo, False, True, 30, False, 1)
                    If dAltoMaxDato > dMargenSup Then

                        pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                        dUbicMax = dUbicY

                    End If

                End If

                ' From here on, iPosPunto is the index of the next column to fill, starting again
                ' at the left edge.
                iPosPunto = 1

                dIniIzqLoc = dIniIzq
                If iFormato = 50 Or iFormato = 53 Or iFormato = 56 Or iFormato = 57 Or iFormato = 58 Or iFormato = 59 Then

                    If boUsarCamposCajas Then

                        ' The three box values sit at offsets 1..3 of the concept's four-value
                        ' block in DatosAdd2 and are formatted with DEC8. A value of -1 leaves its
                        ' cell empty.
                        For i2 As Integer = 1 To 3
                            dAnchoMaxDato = dAnchoMax * (iAncho(i2) / iCntAnch)
                            If aDatAdd2(i2 + i1 * 4) <> -1 Then
                                DExportF3 = pffNum(aDatAdd2(i2 + i1 * 4), "DEC8", 0)
                                dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 2, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo,
                                                           False, True, 1, False, 1)
                                If dAltoMaxDato > dUbicMax Then
                                    dUbicMax = dAltoMaxDato
                                End If

                            Else
                                ' The code relies on the print call moving dIniIzqLoc past each
                                ' drawn cell. When a cell is skipped, the X cursor is advanced
                                ' here by hand so the later columns stay under their titles.
                                dIniIzqLoc = dIniIzqLoc + dAnchoMaxDato
                            End If
                        Next i2

                        iPosPunto = iPosPunto + 3

                    ElseIf iFormato = 58 Then
                        'ENTRADA/SALIDA
                        dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch) 'Codigo
                        ' Format 58 prints the concept's code (slot 3), then an observation from
                        ' DatosAdd3 at index i1 + 1, or blank when that list is shorter.
                        DExportF3 = aExportCtas(3 + 9 * i1)
                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 1, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo,
                                                   False, True, 1, True, 1)
                        If dAltoMaxDato > dUbicMax Then dUbicMax = dAltoMaxDato
                        iPosPunto += 1

                        dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch) 'Observaciones
                        If aDatAdd3.Length > 1 + i1 * 1 Then
                            DExportF3 = aDatAdd3(1 + i1 * 1)
                        Else
                            DExportF3 = ""
                        End If
                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 1, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo,
                                                   False, True, 1, False, 1)
                        If dAltoMaxDato > dUbicMax Then dUbicMax = dAltoMaxDato
                        iPosPunto += 1

                    Else
                        ' Other formats in this group print the quantity with DEC8. Format 53 then
                        ' adds the concept code under its Clave column.
                        dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch)
                        DExportF3 = pffNum(aExportCtas(1 + 9 * i1), "DEC8", 0)
                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 2, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo,
                                                   False, True, 1, False, 1)

                        If dAltoMaxDato > dUbicMax Then dUbicMax = dAltoMaxDato

                        iPosPunto = iPosPunto + 1
                        If iFormato = 53 Then
                            'Exportador / Comision
                            dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch) 'CLAVE
                            DExportF3 = aExportCtas(3 + 9 * i1)

                            dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 1, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo,
                                                   False, True, 1, True, 1)

                            If dAltoMaxDato > dUbicMax Then
                                dUbicMax = dAltoMaxDato
                            End If
                            iPosPunto = iPosPunto + 1

                        End If
                    End If

                    If boCFDI33 Then
                        dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch) 'Clave Prod
                        DExportF3 = aExportCtas(7 + 9 * i1)

                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 1, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo,
                                                   False, True, 1, True, 1)

                        If dAltoMaxDato > dUbicMax Then
                            dUbicMax = dAltoMaxDato
                        End If
                        iPosPunto = iPosPunto + 1

                    End If


                    ' iCntTit is refreshed to the description's index for this row, which equals
                    ' the index set while building the header.
                    dAnchoMaxTit = dAnchoMax * (iAncho(iPosPunto) / iCntAnch)
                    iCntTit = iPosPunto
                    dAltoMaxDato = pfPDF_Impresion(sDescripcion, dIniIzqLoc, dUbicY, dAnchoMaxTit, dAltoCell, 1, 2, gfx, gfxPrev, font,
                                               XBrushes.Black, brushFondo, False, True, 30, False, 1)
                    If dAltoMaxDato > dUbicMax Then dUbicMax = dAltoMaxDato
                    iPosPunto = iPosPunto + 1


                    If Mid(sManejoEM, 106, 2) = "SU" Or Mid(sManejoEM, 106, 2) = "SS" Or
                        Mid(sManejoEM, 106, 2) = "SD" Or Mid(sManejoEM, 106, 2) = "S2" Then
                        dAUbicTotales = dUbicY
                    Else
                        dAUbicTotales = dUbicY
                        If dAltoMaxDato > dAUbicTotales Then
                            dAUbicTotales = dAltoMaxDato - font.Height
                        End If
                        If dUbicY > dAUbicTotales Then
                            dAUbicTotales = dUbicY
                        End If
                    End If

                    If boUsarCamposCajas Then
                        ' With box columns, the quantity cell follows the description, matching
                        ' the title order.
                        dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch) 'Cantidad
                        DExportF3 = pffNum(aExportCtas(1 + 9 * i1), "DEC8", 0)
                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 2, 2, gfx, gfxPrev, font,
                                                   XBrushes.Black, brushFondo, False, True, 1, False, 1)
                        If dAltoMaxDato > dUbicMax Then dUbicMax = dAltoMaxDato

                        iPosPunto = iPosPunto + 1
                    End If

                    If boCFDI33 Then
                        dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch) 'Clave Unidad
                        DExportF3 = aExportCtas(8 + 9 * i1)

                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 1, 2, gfx, gfxPrev, font,
                                                   XBrushes.Black, brushFondo, False, True, 1, True, 1)
                        If dAltoMaxDato > dUbicMax Then
                            dUbicMax = dAltoMaxDato
                        End If
                        iPosPunto = iPosPunto + 1
                    End If

                    If iFormato <> 58 Then
                        dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch) 'Unidad
                        DExportF3 = aExportCtas(2 + 9 * i1)
                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 2, 2, gfx, gfxPrev, font,
                                                   XBrushes.Black, brushFondo, False, True, 1, False, 1)
                        If dAltoMaxDato > dUbicMax Then dUbicMax = dAltoMaxDato
                        iPosPunto = iPosPunto + 1


                    End If


                    ' The tax share is recomputed for every row, so no amount carries over from
                    ' the previous concept.
                    dImpLocEstT = 0

                    If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC Then
                        ' Under "ID" at position 136 for a customer without RFC, each concept gets
                        ' tax in proportion to its importe, divided per unit. For example, importe
                        ' 250 of subtotal 1000 with taxes 160 gives 40, and with quantity 5 adds 8
                        ' to the unit price.
                        dImpTotalSplit = (CDbl(aExportCtas(6 + i1 * 9)) / dTotSub)
                        dImpLocEstT = Math.Round((dExportTI1 * dImpTotalSplit) / CDbl(aExportCtas(1 + i1 * 9)), 8)

                    End If
                    ' A dash replaces the price only when the stored unit value is exactly the
                    ' text "0". For FL documents whose aDatAmotrA(12) is 0 (and not L2),
                    ' aDatAmotrA(10) is added to the price.
                    If Mid(sManejoEM, 76, 2) = "TR" And aExportCtas(5 + i1 * 9) = "0" Then
                        'No se muestra Porque no es tasa tradicional
                        DExportF3 = "-"
                    ElseIf sTipoDoc = "FL" And aDatAmotrA(12) = 0 And Mid(sManejoEM, 88, 2) <> "L2" Then
                        DExportF3 = pffNum(CDbl(aExportCtas(5 + i1 * 9)) + aDatAmotrA(10) + dImpLocEstT, sMilesF & "8", 0)
                    Else
                        DExportF3 = pffNum(CDbl(aExportCtas(5 + i1 * 9)) + dImpLocEstT, sMilesF & "8", 0)
                    End If
                    dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch)
                    dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 3, 2, gfx, gfxPrev, font,
                                               XBrushes.Black, brushFondo, False, True, 1, False, 1)
                    If dAltoMaxDato > dUbicMax Then dUbicMax = dAltoMaxDato

                    iPosPunto = iPosPunto + 1

                Else

                    ' Formats 52, 62 and the rest start with the optional Clave SAT Prod/Serv key,
                    ' then the description. Only 52 and 62 add unit columns after it.
                    iPosPunto = 1
                    If boCFDI33 Then
                        dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch)
                        DExportF3 = aExportCtas(7 + 9 * i1)

                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 1, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo,
                                                   False, True, 1, True, 1)
                        If dAltoMaxDato > dUbicMax Then
                            dUbicMax = dAltoMaxDato
                        End If
                        iPosPunto = iPosPunto + 1
                    End If
                    iCntTit = iPosPunto
                    dAnchoMaxTit = dAnchoMax * (iAncho(iPosPunto) / iCntAnch)
                    dAltoMaxDato = pfPDF_Impresion(sDescripcion, dIniIzqLoc, dUbicY, dAnchoMaxTit, dAltoCell, 1, 2, gfx, gfxPrev, font,
                                               XBrushes.Black, brushFondo, False, True, 30, False, 1)

                    If dAltoMaxDato > dUbicMax Then dUbicMax = dAltoMaxDato

                    iPosPunto = iPosPunto + 1
                    If Mid(sManejoEM, 106, 2) = "SU" Or Mid(sManejoEM, 106, 2) = "SS" Or
                        Mid(sManejoEM, 106, 2) = "SD" Or Mid(sManejoEM, 106, 2) = "S2" Then
                        dAUbicTotales = dUbicY
                    Else
                        dAUbicTotales = dUbicY
                        If dAltoMaxDato > dAUbicTotales Then
                            dAUbicTotales = dAltoMaxDato - font.Height
                        End If
                        If dUbicY > dAUbicTotales Then
                            dAUbicTotales = dUbicY
                        End If
                    End If

                    If iFormato = 52 Or iFormato = 62 Then
                        If boCFDI33 Then
                            dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch) 'Clave Unidad
                            DExportF3 = aExportCtas(8 + 9 * i1)

                            dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 1, 2, gfx, gfxPrev, font,
                                                        XBrushes.Black, brushFondo, False, True, 1, True, 1)
                            If dAltoMaxDato > dUbicMax Then
                                dUbicMax = dAltoMaxDato
                            End If
                            iPosPunto = iPosPunto + 1

                        End If

                        ' Format 62 under CFDI33 shows only the SAT unit key, while 52 shows both
                        ' keys; this mirrors the titles built for the header.
                        If iFormato <> 62 Or Not boCFDI33 Then
                            dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch) 'Unidad
                            DExportF3 = aExportCtas(2 + 9 * i1)
                            dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 2, 2, gfx, gfxPrev, font,
                                                       XBrushes.Black, brushFondo, False, True, 1, False, 1)
                            If dAltoMaxDato > dUbicMax Then dUbicMax = dAltoMaxDato
                            iPosPunto = iPosPunto + 1
                        End If
                    End If

                End If

                dImpLocEstT = 0
                '11/08/2017
                'Importes completos.
                If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC And Not boAmortAnt Then
                    dImpTotalSplit = (CDbl(aExportCtas(6 + i1 * 9)) / dTotSub)
                    dImpLocEstT = Math.Round((dExportTI1 * dImpTotalSplit), 8)

                End If

                If Mid(sManejoEM, 106, 2) <> "I2" And Mid(sManejoEM, 106, 2) <> "S2" Then
                    If Mid(sManejoEM, 76, 2) = "TR" And aExportCtas(5 + i1 * 9) = "0" And Not boAmortAnt Then
                        'No se muestra Porque no es tasa tradicional
                        DExportF3 = "-"
                    ElseIf Not boAmortAnt Then

                        DExportF3 = pffNum(CDbl(aExportCtas(6 + i1 * 9)) + dImpLocEstT, sMilesF & "8", 0)

                    Else
                        ' With an amortization, FL documents whose aDatAmotrA(12) is 0 (excluding
                        ' L2 and A2) add aDatAmotrA(10) and use the "2" pattern. The other cases
                        ' use "8".
                        If sTipoDoc = "FL" And aDatAmotrA(12) = 0 And Mid(sManejoEM, 88, 2) <> "L2" And Mid(sManejoEM, 88, 2) <> "A2" Then
                            DExportF3 = pffNum(CDbl(aExportCtas(6 + i1 * 9)) + aDatAmotrA(10) + dImpLocEstT, sMilesF & "2", 0)
                        Else
                            DExportF3 = pffNum(CDbl(aExportCtas(6 + i1 * 9)) + dImpLocEstT, sMilesF & "8", 0)
                        End If
                    End If
                    dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch)
                    dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 3, 2, gfx, gfxPrev,
                                                   font, XBrushes.Black, brushFondo, False, True, 1, True, 1)
                    If dAltoMaxDato > dUbicMax Then
                        dUbicMax = dAltoMaxDato
                    End If
                    iPosPunto += 1


                    If boCFDI40 Then
                        ' Codes 01, 02 and 03 get a text label after the code. Any other value is
                        ' printed as stored, in the smaller fiscal font.
                        Select Case aExportCtas(9 + 9 * i1)
                            Case "01"
                                DExportF3 = aExportCtas(9 + 9 * i1) & " No objeto impuesto"
                            Case "02"
                                DExportF3 = aExportCtas(9 + 9 * i1) & " Objeto impuesto"
                            Case "03"
                                DExportF3 = aExportCtas(9 + 9 * i1) & " Objeto impuesto sin desglose"
                            Case Else
                                DExportF3 = aExportCtas(9 + 9 * i1)
                        End Select
                        dAnchoMaxDato = dAnchoMax * (iAncho(iPosPunto) / iCntAnch)
                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 3, 2, gfx, gfxPrev,
                                                   fontFiscal, XBrushes.Black, brushFondo, False, True, 1, True, 1)
                        If dAltoMaxDato > dUbicMax Then
                            dUbicMax = dAltoMaxDato
                        End If
                        iPosPunto += 1

                    End If
                End If


                ' Only drawn rows add their importe here, converted implicitly from text. The sum
                ' reaches pfPDF_Totales as dImpImporteOtro.
                dImpImporteOtro = dImpImporteOtro + aExportCtas(6 + i1 * 9)
                ' The next content starts below the tallest cell of the row.
                dUbicY = dUbicMax

                ' The additional data for concept i1 is element i1 + 1 of DatosAdd1. It is printed
                ' under the description column unless boDatosAddVinetta defers all of it to
                ' pfPDF_Vinetta.
                If UBound(aDatAdd1) >= (i1 + 1) And boDatosAddVinetta = False Then
                    If aDatAdd1(i1 + 1) <> "" Then
                        dIniIzqLoc = dIniIzq
                        ' The loop starts at 0, but iAncho(0) is never assigned and stays 0, so
                        ' the X offset equals the sum of the columns before the description.
                        For i2 As Long = 0 To iCntTit - 1
                            dAnchoMaxTit = dAnchoMax * (iAncho(i2) / iCntAnch)
                            dIniIzqLoc = dIniIzqLoc + dAnchoMaxTit
                        Next i2

                        iPosPunto = iCntTit
                        dAnchoMaxTit = dAnchoMax * (iAncho(iPosPunto) / iCntAnch)
                        DExportF3 = aDatAdd1(i1 + 1)

                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxTit, dAltoCell, 1, 2, gfx, gfxPrev, font,
                                          XBrushes.Black, brushFondo, False, True, 10, False, 1)
                        If dAltoMaxDato > dUbicMax Then
                            dUbicMax = dAltoMaxDato
                        End If
                        dUbicY = dUbicMax
                    End If
                End If

                If boPedimentoAduanal Then
                    DExportF3 = ""

                    ' Customs entries are read as numbered keys _0, _1 and so on, up to 101 of
                    ' them, stopping at the first missing one.
                    For invc As Integer = 0 To 100
                        DExportFld = pfwIni_LeerGrupo(sArchivoIni, "CONCEPTO",
                                                      "PedimentoAduanal" & Format(i1, "0") & "_" &
                                                                           Format(invc, "0"), "")
                        If DExportFld = "" Then
                            Exit For
                        End If
                        Dim ArrPedimento() As String = Split(DExportFld, "|", -1, CompareMethod.Text)
                        ' Entries with fewer than three pipe-separated parts are ignored. Parts
                        ' are number, date and customs office, and an office of "-" or empty is
                        ' left out. Several entries are joined with commas.
                        If UBound(ArrPedimento) >= 2 Then
                            Dim dExportD1 As Date = CVFechaAMD(ArrPedimento(1))

                            DExportF3 = IIf(DExportF3 = "", "", DExportF3 & ", ") & "Pedimento Aduanal # " & ArrPedimento(0) &
                                " del " & pffFecha(dExportD1, "FC", True)
                            If ArrPedimento(2) <> "" And ArrPedimento(2) <> "-" Then
                                DExportF3 &= " Aduana: " & ArrPedimento(2)
                            End If
                        End If
                    Next

                    If DExportF3 <> "" Then
                        dIniIzqLoc = dIniIzq
                        For t1 As Long = 0 To iCntTit - 1
                            dAnchoMaxTit = dAnchoMax * (iAncho(t1) / iCntAnch)
                            dIniIzqLoc += dAnchoMaxTit
                        Next
                        iPosPunto = iCntTit
                        dAnchoMaxTit = dAnchoMax * (iAncho(iPosPunto) / iCntAnch)

                        Dim fontPedAdc As XFont = New XFont("Arial", iLetra - 2, XFontStyle.Regular)
                        ' The customs text moves up a tenth of a row and uses a font two points
                        ' smaller than the base size, so it reads as a note under the description.
                        dUbicY = dUbicY - dAltoCell * 0.1
                        dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxTit, fontPedAdc.Height * (1 + dEspaciado), 1, 2, gfx, gfxPrev, fontPedAdc,
                                            XBrushes.Black, brushFondo, False, True, 10, False, 1)
                        If dAltoMaxDato > dUbicMax Then
                            dUbicMax = dAltoMaxDato
                        End If
                        dUbicY = dUbicMax
                    End If

                End If
                ' Each row must leave 1.1 cell heights free. Otherwise, pfPDF_Empresa runs, and
                ' the row maximum restarts from the new cursor.
                If dUbicY + dAltoCell * 1.1 > dMargenSup Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    dUbicMax = dUbicY

                End If
            End If
            ' This block sits outside the skip check, so education data is printed even for a
            ' concept whose row was skipped.
            If boCompIEDU Then
                DExportF3 = "Compl_IEDU_" & Format(i1, "00")
                DExportFld = pfwIni_LeerGrupo(sArchivoIni, "Concepto", DExportF3, "")
                Dim fontIEDU As XFont = New XFont("Arial", iLetra, XFontStyle.Regular)
                Dim dAltoIEDU As Double = fontIEDU.Height * (1 + dEspaciado)
                dAnchoMaxTit = dAnchoMax
                If DExportFld <> "" Then
                    ' The text splits on "||" into groups of six. The first field of each group is
                    ' not printed, and fields 2 to 6 get the five labels.
                    Dim aDatosIEDU() As String = Split(DExportFld, "||", -1, CompareMethod.Text)
                    For k As Integer = 0 To UBound(aDatosIEDU) Step 6
                        Dim sDatosIEDU As String = ""
                        For j As Integer = 1 To 5
                            DExportF3 = CStr(Choose(j, "Alumno", "CURP", "Nivel Educativo", "RVOE", "RFC Pago"))
                            DExportFld = aDatosIEDU(k + j)

                            ' Empty and "-" values are omitted. The fifth field is also omitted
                            ' when it equals XAXX010101000.
                            If DExportFld <> "" And DExportFld <> "-" And (Not (j = 5) Or DExportFld <> "XAXX010101000") Then
                                sDatosIEDU = sDatosIEDU & If(j <> 1, ", ", "") & DExportF3 & " : " & DExportFld
                            End If
                        Next j
                        ' Each education line is indented by 7% of the table width and uses the
                        ' base letter size.
                        dIniIzqLoc = dIniIzq + dAnchoMax * 0.07

                        dAltoMaxDato = pfPDF_Impresion(sDatosIEDU, dIniIzqLoc, dUbicY, dAnchoMaxTit, dAltoIEDU, 1, 2, gfx, gfxPrev, fontIEDU,
                                              XBrushes.Black, brushFondo, False, True, 10, False, 1)
                        If dAltoMaxDato > dUbicMax Then
                            dUbicMax = dAltoMaxDato
                        End If
                        dUbicY = dUbicMax
                        If dUbicY + dAltoCell * 1.1 > dMargenSup Then
                            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                            dUbicMax = dUbicY

                        End If

                    Next k

                End If
            End If

        Next i1
        If boMostrarProceso Then pfaProceso(dSegundos + dConcepto * 0.95)

        ' Deferred additional data is printed after all rows, with the row font and the full
        ' DatosAdd1 list.
        If boDatosAddVinetta Then
            pfPDF_Vinetta(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, font, fontB,
                          brushFondo, iLetra, fFact, sManejoEM, aDatAdd1, iFormato, sError)
            If boMostrarProceso Then pfaProceso(dSegundos + dConcepto * 0.96)
        End If

        ' With boPA_CFDI, a payment section is drawn, and dTotSub is replaced by the document
        ' total for the totals that follow.
        If boPA_CFDI Then
            pfPDF_PagoCFDIs(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, brushFondo, iLetra, fFact, sManejoEM, aDatAdd1, iFormato, dImpTotal, sError)

            dTotSub = dImpTotal

        End If

        DExportFld = pfwIni_Leer(sArchivoIni, "PDF", "EnvioTotProd", "")
        Dim DExportE2 As String = pfwIni_Leer(sArchivoIni, "PDF", "EnvioTotBultos", "")

        ' This shipping block prints only if a product or package total is configured. It first
        ' leaves one blank row and needs five rows of room.
        If DExportFld <> "" Or DExportE2 <> "" Then

            dUbicY = dUbicY + dAltoCell

            If dUbicY + dAltoCell * 5 > dMargenSup Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                dAUbicTotales = dUbicY

            End If

            Dim DExportA2 As String = pfwIni_LeerGrupo(sArchivoIni, "PDF", "EnviarA", "")

            Dim dAnchoMaxDR As Double
            ' The label width is dAnchoMax * 7.25 / 30 * 2 / 3; for example, 540 gives about 87.
            dAnchoMaxDR = dAnchoMax * 7.25 / 30 * 2 / 3

            If DExportA2 <> "" Then
                dIniIzqLoc = dIniIzq
                DExportF3 = "Remitir o Enviar a:"

                dAltoMaxDato = pfPDF_Impresion(DExportF3, dIniIzqLoc, dUbicY, dAnchoMaxDR, dAltoCell, 2, 2, gfx, gfxPrev, fontB,
                                               XBrushes.Black, brushFondo, True, False, 1, False, 1)
                If dAltoMaxDato > dUbicY Then dUbicY = dAltoMaxDato

                dIniIzqLoc = dIniIzq
                DExportA2 = Replace(DExportA2, "Chr(13)", vbCrLf, 1, -1, CompareMethod.Text)
                dAltoMaxDato = pfPDF_Impresion(DExportA2, dIniIzqLoc, dUbicY, dAnchoMax, dAltoCell, 1, 1, gfx, gfxPrev, font,
                                               XBrushes.Black, brushFondo, False, False, 10, False, 1)

                ' After the multi-line address, the cursor moves below it, plus one dEspaciado
                ' fraction of a cell.
                If dAltoMaxDato > dUbicY Then dUbicY = dAltoMaxDato + (dAltoCell * dEspaciado)

            End If

            If dUbicY + dAltoCell * 5 > dMargenSup Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                dAUbicTotales = dUbicY

            End If

            dIniIzqLoc = dIniIzq
            ' Both totals start at the same X and cursor. The following check uses the Y from the
            ' last call that ran.
            If DExportFld <> "" Then
                dAltoMaxDato = pfPDF_Impresion_CamposDer("Total de Productos", "  " & DExportFld, dIniIzqLoc, dUbicY, dAnchoMaxDR, dAltoCell, 2, 1, 2, gfx, gfxPrev,
                                                   fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False, False, False)
            End If
            If DExportE2 <> "" Then

                dAltoMaxDato = pfPDF_Impresion_CamposDer("Total de Bultos", "  " & DExportE2, dIniIzqLoc, dUbicY, dAnchoMaxDR, dAltoCell, 2, 1, 2, gfx, gfxPrev,
                                                   fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False, False, False)
            End If
            If dAltoMaxDato > dUbicY Then dUbicY = dAltoMaxDato + (dAltoCell * dEspaciado)

        End If

        'Checador de prepagada
        If sTipoDoc = "FL" And Mid(sManejoEM, 88, 2) <> "L2" And Mid(sManejoEM, 88, 2) <> "AA" And Not iFormato = 60 Then
            pfPDF_FL_Desc(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, font, fontB, brushFondo,
                          iLetra, fFact, dTotSub, dImpTotal, sManejoEM, aDatAmotrA, iFormato, sError)
            If boMostrarProceso Then pfaProceso(dSegundos + dConcepto * 0.97)
        End If


        ' Amortization, FL or FH documents, and signatures get one plain row of spacing. Payroll
        ' or complements get 1.25 rows.
        If boAmortAnt Or (sTipoDoc = "FL" Or sTipoDoc = "FH") Or boFirmas Then
            dUbicY = dUbicY + font.Height * (1 + dEspaciado)

        Else
            If boNomina Or boComplementos Then
                dUbicY = dUbicY + font.Height * (1.25 + dEspaciado)
            ElseIf boPagareFirma And sTipoDoc <> "NC" Then
                ' Otherwise, the table block is padded to a minimum height measured from the first
                ' row's top: 5 font heights with a promissory signature, or 8 otherwise. For
                ' example, with height 10 and dEspaciado 0.2, the minimum is 52 or 82.
                If dUbicY < dAUbicCpos + font.Height * (5 + dEspaciado) Then
                    dUbicY = dAUbicCpos + font.Height * (5 + dEspaciado)
                End If
            Else
                If dUbicY < dAUbicCpos + font.Height * (8 + dEspaciado) Then
                    dUbicY = dAUbicCpos + font.Height * (8 + dEspaciado)
                End If
            End If

        End If

        ' For the same four formats, a summary of the first concept follows the table, unless the
        ' position-106 code is SU, SS or S2.
        If iFormato = 51 Or iFormato = 54 Or iFormato = 55 Or iFormato = 60 Then

            dIniIzqLoc = dIniIzq
            If Mid(sManejoEM, 106, 2) = "II" Then
                ' II splits the width into 59ths. For example, with 590, each field is 70 wide
                ' under CFDI33 (90 without) and the X step is 10.
                dAnchoMaxDato = dAnchoMax * If(boCFDI33, 7, 9) / 59
                dCntI1 = dAnchoMax / 59

                If boCFDI33 Then
                    DExportF3 = "Clave SAT Unidad" 'Texto que muestra el campo
                    DExportFld = pfwIni_Leer(sArchivoIni, "CONCEPTO", "ClaveUnidad0", "") 'Texto que muestra el dato
                    dAltoMaxDato = pfPDF_Impresion_CamposDer(DExportF3, DExportFld, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 2, 1, 2, gfx, gfxPrev,
                                                               fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, False, False)
                End If
                DExportF3 = pfwIni_Leer(sArchivoIni, "PDF", "Unidad", "") 'Texto que muestra el campo
                DExportFld = pfwIni_Leer(sArchivoIni, "CONCEPTO", "unidad0", "") 'Texto que muestra el dato

                dAltoMaxDato = pfPDF_Impresion_CamposDer(DExportF3, DExportFld, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 2, 2, 2, gfx, gfxPrev,
                                                           fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, False, False)
                dIniIzqLoc += dCntI1

                DExportF3 = "Cantidad" 'Texto que muestra el campo
                DExportFld = pffNum(pfwIni_Leer(sArchivoIni, "CONCEPTO", "cantidad0", ""), sMilesF & "2", 0) 'Texto que muestra el dato

                dAltoMaxDato = pfPDF_Impresion_CamposDer(DExportF3, DExportFld, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 2, 2, 2, gfx, gfxPrev,
                                                           fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, False, False)
                dIniIzqLoc += dCntI1

                DExportF3 = "Precio Unitario" 'Texto que muestra el campo
                DExportFld = pffNum(pfwIni_Leer(sArchivoIni, "CONCEPTO", "valorunitario0", ""), sMilesF & "2", 0) 'Texto que muestra el dato

                dAltoMaxDato = pfPDF_Impresion_CamposDer(DExportF3, DExportFld, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 2, 3, 2, gfx, gfxPrev,
                                                           fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, False, False)


            ElseIf Mid(sManejoEM, 106, 2) <> "SU" And Mid(sManejoEM, 106, 2) <> "SS" And Mid(sManejoEM, 106, 2) <> "S2" Then
                ' Other codes use 39ths. With 590, a field is about 105.9 wide under CFDI33 or
                ' 136.2 without, and the SAT unit field gets two thirds of that.
                dAnchoMaxDato = dAnchoMax * If(boCFDI33, 7, 9) / 39
                dCntI1 = dAnchoMax / 39

                If boCFDI33 Then
                    DExportF3 = "Clave SAT Unidad" 'Texto que muestra el campo
                    DExportFld = pfwIni_Leer(sArchivoIni, "CONCEPTO", "ClaveUnidad0", "") 'Texto que muestra el dato
                    dAltoMaxDato = pfPDF_Impresion_CamposDer(DExportF3, DExportFld, dIniIzqLoc, dUbicY, dAnchoMaxDato * 2 / 3, dAltoCell, 2, 1, 2, gfx, gfxPrev,
                                                               fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, True, False)
                End If

                DExportF3 = pfwIni_Leer(sArchivoIni, "PDF", "Unidad", "") 'Texto que muestra el campo
                DExportFld = pfwIni_Leer(sArchivoIni, "CONCEPTO", "unidad0", "") 'Texto que muestra el dato

                dAltoMaxDato = pfPDF_Impresion_CamposDer(DExportF3, DExportFld, dIniIzqLoc, dUbicY, dAnchoMaxDato, dAltoCell, 2, 1, 2, gfx, gfxPrev,
                                                           fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, True, False, False)
                dIniIzqLoc += dCntI1

            End If

            ' As with the upper strip, the cursor moves down at least one cell, then by the
            ' three-fraction gap.
            If dAltoMaxDato < dUbicY Then dAltoMaxDato = dUbicY + dAltoCell
            dUbicY = dAltoMaxDato + font.Height * (dEspaciado * 3)

            If dUbicY + dAltoCell * 1.1 > dMargenSup Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            End If
        End If

        If boMostrarProceso Then pfaProceso(dSegundos + dConcepto)

        ' The totals section receives the possibly recomputed iCnt, the concept array and the
        ' amounts gathered above, and the row font chosen for the table.
        pfPDF_Totales(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, sTipoDoc, sTxtTipoDoc, fFact, sManejoEM, font, fontB,
                      iFormato, brushFondo, boClieSinRFC, aDatAmotrA, boAmortAnt, boFirmas,
                      iCnt, aExportCtas, aDatAdd1, aDatAdd2, dTotSub, dExportTI1, dImpDescuento, dImpTotal, dImpImporteOtro, iNumDec, boConFletes, sError)
    End Sub

End Module
