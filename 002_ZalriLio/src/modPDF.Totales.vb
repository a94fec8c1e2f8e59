' Draws the closing part of a tax document page with PdfSharp: an optional transferred and
' withheld tax table, then a right-hand column of subtotal, discount or advance, transferred
' taxes, retentions and local taxes, then the total and the amount in words. After that come an
' optional local-tax table, signature block, legend, extra text and cancelled stamp. Almost every
' value is read from the INI file in sArchivoIni through pfwIni_Leer and pfwIni_LeerGrupo, or from
' the passed arrays, especially aDatAmotrA. The vertical cursor dUbicY is passed ByRef and
' threaded through every step. Before each block the code compares the space it needs with a
' bottom limit of 97% of the page height, calls pfPDF_Empresa when the block would pass it, and
' then keeps drawing from whatever dUbicY holds.
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Imports EVVOLIO.modCFD
Imports ZalriLio.telviRex_Comun

Partial Module modPDF
    ''' <summary>
    ''' Renders everything below the line items and leaves dUbicY at the next free position.
    ''' pdfPagina, gfx, dUbicY, iCantMov and sError are ByRef, so page changes, the cursor, a forced
    ''' movement count and the last section message all reach the caller. font and fontB are
    ''' replaced locally by larger Arial fonts from the totals section on. Elements of aDatAmotrA
    ''' are compared with numbers, so indexes 10, 12, 40 and the deduction amounts must convert to
    ''' numbers.
    ''' </summary>
    Private Sub pfPDF_Totales(ByVal pdfDoc As PdfSharp.Pdf.PdfDocument,
                              ByRef pdfPagina As PdfSharp.Pdf.PdfPage,
                              ByRef gfx As PdfSharp.Drawing.XGraphics,
                              ByVal gfxPrev As PdfSharp.Drawing.XGraphics,
                              ByRef dUbicY As Double,
                              ByVal dIniIzq As Double, ByVal dAnchoMax As Double,
                              ByVal iLetra As Long,
                              ByVal sTipoDoc As String,
                              ByVal sTxtTipoDoc As String,
                              ByVal fFact As Date,
                              ByVal sManejoEM As String,
                              ByVal font As PdfSharp.Drawing.XFont, ByVal fontB As PdfSharp.Drawing.XFont,
                              ByVal iFormato As Long,
                              ByVal brushFondo As PdfSharp.Drawing.XBrush,
                              ByVal boClieSinRFC As Boolean,
                              ByVal aDatAmotrA() As String,
                              ByVal boAmortAnt As Boolean,
                              ByVal boFirmas As Boolean,
                              ByRef iCantMov As Long,
                              ByVal aConceptos() As String,
                              ByVal aDatosAdd1() As String,
                              ByVal aDatosAdd2() As String,
                              ByVal dSubTotal As Double,
                              ByVal dImpuestos As Double,
                              ByVal dDescuento As Double,
                              ByVal dTotal As Double,
                              ByVal dSuma As Double,
                              ByVal iDecimales As Integer,
                              ByVal boSubTotEsp As Boolean, ByRef sError As String)
        'Preparar impuestos
        Dim sCampo As String = ""
        Dim sDato As String = ""
        Dim sDato1 As String
        Dim dHeightMax As Double
        Dim dHeightRect As Double
        Dim dWidthMax As Double
        Dim dWidthRect As Double
        Dim dUbicDatX As Double
        Dim dUbicDatY As Double
        Dim dUbicDatY1 As Double
        Dim dWidthTot As Double

        ' Row height is the font height plus one spacing fraction. For example, a font height of
        ' 10 with dEspaciado 0.2 gives 12.
        dHeightRect = font.Height * (1 + dEspaciado)
        Dim dPageHeight As Double = CDbl(pdfPagina.Height)
        Dim iCliTipPer As Integer
        Dim iImp As Long
        Dim igj As Long
        Dim iIndice As Long
        Dim sTraslados As String
        Dim iCantImp As Long
        Dim sTaza As String
        Dim dTraslado As Double
        Dim dIVA As Double
        Dim dDed As Double

        ' Every page-break test below uses this reduced height, which keeps a 3% bottom margin; a
        ' page height of 800 gives a limit of 776.
        dPageHeight *= 0.97
        Dim dIniDer As Double
        Dim dAnchoUnTercio As Double
        Dim dDivs As Double
        Dim iFila As Long
        Dim iGrupo As Long
        Dim boPrimero As Boolean
        Dim anchoSuma As Double
        Dim iTotCptos As Long
        Dim sDatosImpLoc() As String
        Dim boImpLoc As Boolean
        Dim iCantImpLoc As Long
        Dim iAmAntAccion As Long
        Dim aImpLoc() As String
        Dim aTraslado() As String
        ' sError is rewritten at the start of each phase so that it names the section currently
        ' being drawn.
        sError = "Error al exportar los datos de los impuestos de la " & sTxtTipoDoc

        Dim sImpuestos As String = ""
        Dim sRet As String = ""
        Dim sMostrar As String = ""
        Dim iRetenciones As Long
        Dim dImpLoc As Double = 0
        Dim boDesRecPorIngreso As Boolean = False
        ' Under CFDI 3.3 the Desglose setting decides whether the tax table is printed. When
        ' position 136 of sManejoEM is "ID", the client has no RFC, the ISH name is set and
        ' TImporte1 is positive, sImpuestos is forced to "-". That value fails the "Desg" test
        ' below, so the table is skipped in that case.
        If boCFDI33 Then

            If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True Then
                sImpuestos = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "ISH", "")
                sMostrar = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "TImporte1", "")
                If sMostrar = "" Then
                    sMostrar = "0"
                End If
                ' The empty-value default of "0" above keeps CDbl from receiving an empty string;
                ' the flag needs both a positive amount and a non-empty ISH name.
                boDesRecPorIngreso = (CDbl(sMostrar) > 0 And sImpuestos <> "")
            End If


            sImpuestos = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "Desglose", "")
            If boDesRecPorIngreso Then
                sImpuestos = "-"
            End If
        End If

        Dim iTraslados As Long
        Dim boNoTra As Boolean

        ' The tax table is printed for every type except "NM" when CFDI 4.0 is active, and under
        ' 3.3 only for a non-payment document whose Desglose is "Desg".
        If sTipoDoc <> "NM" And (boCFDI40 Or (boCFDI33 And Not boPA_CFDI And sImpuestos = "Desg")) Then

            dUbicY = dUbicY + font.Height * (dEspaciado * 2)
            dHeightMax = dHeightRect * 0.9
            If boMostrarProceso Then
                pfaProceso("Exportando los impuestos de " & sTxtTipoDoc, 66)
            End If

            ' Two columns share the width, with three 2% gutters. With dAnchoMax 500, dDivs is 10
            ' and each column is (500 - 30) / 2 = 235. The unit dWidthRect is the column divided
            ' by 12.7, because the five field widths 3 + 2.5 + 1.7 + 2.5 + 3 add up to 12.7 units
            ' and so fill the column exactly.
            dDivs = dAnchoMax * 0.02
            dAnchoUnTercio = (dAnchoMax - (dDivs * 3)) / 2
            dWidthRect = dAnchoUnTercio / 12.7
            dUbicDatX = dIniIzq + dDivs

            ' Retenciones and Traslados must hold numbers in the INI, because the conversions do
            ' not accept an empty value.
            iRetenciones = CInt(pfwIni_Leer(sArchivoIni, "IMPUESTOS", "Retenciones", ""))
            iTraslados = CLng(pfwIni_Leer(sArchivoIni, "IMPUESTOS", "Traslados", ""))                   'Total de Traslados
            ' At least one transfer group is walked, so the TRASLADOS heading is always drawn when
            ' this table is printed.
            If iTraslados <= 0 Then
                iTraslados = 1
            End If


            Dim sTit As String = "Concepto"
            If boPA_CFDI Then
                iCantMov = 5    '- Un PA 3.3 solo puede tener un CRP; pero podria tener +1 impuesto, La impresión debe ser vertical, por eso requiero saber cuantos campos cabrian en la impresión, y debido a ancho puse 5
                sTit = "IMPUESTOS"
            End If

            ' Estimates the table height from the larger group count times the movements per group
            ' plus two heading rows. With 2 groups, 5 movements and a row height of 12, the
            ' estimate is 12 × 12 = 144. The early page break is skipped when iCantMov is 10 or
            ' more; page breaks inside the loops handle that case.
            If dUbicY + (dHeightRect * If(iRetenciones > iTraslados, iRetenciones * iCantMov + 2, iTraslados * iCantMov + 2)) > dPageHeight And iCantMov < 10 Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
            End If

            ' dUbicDatY keeps the table top so that the retention column can start level with it.
            ' dUbicDatY1 tracks the lowest bottom reached in either column. dLTR is the Y of the
            ' first data row, whose fields get captions. dUbicRen is the top of the row being
            ' drawn.
            dUbicDatY = dUbicY
            dUbicDatY1 = dUbicY
            Dim dLTR As Double = dUbicY
            Dim dUbicRen As Double = dUbicY
            ' Exento transfer rows are printed only for payment documents or when TrIVA_IE is not
            ' "NIm".
            boImpLoc = boPA_CFDI Or pfwIni_Leer(sArchivoIni, "PDF", "TrIVA_IE", "") <> "NIm"

            ' Keys are built as prefix, movement index, underscore and group index. Movement 2 of
            ' group 0, for example, reads TrasladoBase2_0, TrasladoImpuesto2_0 and so on from the
            ' section named by sTit.
            For igj = 0 To iTraslados - 1
                If igj = 0 Then
                    dWidthTot = pfPDF_Impresion("TRASLADOS", dUbicDatX, dUbicY, dAnchoUnTercio, dHeightRect, 2, 2, gfx, gfxPrev,
                                               fontB, XBrushes.Black, brushFondo, True, True, 1, False, 1)
                    ' pfPDF_Impresion returns a value that is used as the bottom Y of what it
                    ' drew, so the cursor moves down only when that value is lower on the page.
                    If dWidthTot > dUbicY Then
                        dUbicY = dWidthTot
                    End If
                    If dUbicDatY1 < dUbicY Then
                        dUbicDatY1 = dUbicY
                    End If
                    dLTR = dUbicY
                    dUbicRen = dUbicY
                End If
                For iImp = 0 To iCantMov - 1
                    ' When a row would cross the bottom limit, a new page is requested and the
                    ' TRASLADOS heading is redrawn at the new dUbicY. All row trackers are reset
                    ' to that position, so the next row is again treated as a first row and gets
                    ' captions.
                    If dUbicY + dHeightRect > dPageHeight Then
                        pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                                      False, False, sError)
                        dUbicDatX = dIniIzq + dDivs
                        dWidthTot = pfPDF_Impresion("TRASLADOS", dUbicDatX, dUbicY, dAnchoUnTercio, dHeightRect, 2, 2, gfx, gfxPrev,
                                                    fontB, XBrushes.Black, brushFondo, True, True, 1, False, 1)
                        dUbicY = dWidthTot
                        dUbicDatY1 = dUbicY
                        dLTR = dUbicY
                        dUbicRen = dUbicY
                    End If
                    dUbicDatX = dIniIzq + dDivs


                    ' The factor field decides whether the movement exists at all, before any of
                    ' its five fields is read.
                    sCampo = "TrasladoFactor" & Format(iImp, "0") & "_" & Format(igj, "0")

                    sDato = pfwIni_Leer(sArchivoIni, sTit, sCampo, "")
                    ' Because And binds tighter than Or, a row is skipped when the factor is
                    ' empty, or when it is "Exento" and Exento rows are not wanted.
                    If Not (String.IsNullOrEmpty(sDato) Or sDato = "Exento" And Not boImpLoc) Then
                        For iCliTipPer = 1 To 5 '5 campos; Base, traslado, Tipo factor,tasa o cuota, Importe
                            ' All five fields of a row start at the same top, dUbicRen, so they
                            ' sit side by side; the row height comes from the tallest field.
                            dUbicY = dUbicRen

                            sCampo = Choose(iCliTipPer, "TrasladoBase", "TrasladoImpuesto", "TrasladoFactor", "TrasladoTasaOCuota", "TrasladoImporte") & Format(iImp, "0") & "_" & Format(igj, "0")
                            sDato = pfwIni_Leer(sArchivoIni, sTit, sCampo, "")
                            ' A missing Base ends the row without drawing anything, even when a
                            ' factor was found.
                            If iCliTipPer = 1 And sDato = "" Then
                                Exit For
                            End If

                            ' Known tax codes get their name appended, so "002" prints as "002-
                            ' IVA"; any other code prints as read. Base and Importe are
                            ' reformatted as numbers through pffNum with the "2" suffix.
                            If iCliTipPer = 2 Then
                                Select Case sDato
                                    Case "001" : sDato &= "- ISR"
                                    Case "002" : sDato &= "- IVA"
                                    Case "003" : sDato &= "- IEPS"
                                End Select
                            ElseIf iCliTipPer = 1 Or iCliTipPer = 5 Then
                                sDato = pffNum(CVDoble(sDato), sMilesF & "2", 0)
                            End If

                            sCampo = Choose(iCliTipPer, "Base", "Impuesto", "Tipo factor", "Tasa o cuota", "Importe")
                            ' Field widths in units are 3, 2.5, 1.7, 2.5 and 3. Base and Importe
                            ' get alignment 3 and the other fields alignment 2.
                            dWidthMax = Choose(iCliTipPer, 3, 2.5, 1.7, 2.5, 3) * dWidthRect
                            ' Only the row at dLTR is drawn with captions above the values through
                            ' pfPDF_Impresion_CamposAbajo; later rows draw the values alone.
                            If dUbicRen = dLTR Then
                                dWidthTot = pfPDF_Impresion_CamposAbajo(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightMax, 2,
                                    If(iCliTipPer = 1 Or iCliTipPer = 5, 3, 2), 2, gfx, gfxPrev, fontB, font,
                                    XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                            Else
                                dWidthTot = pfPDF_Impresion(sDato, dUbicDatX, dUbicY, dWidthMax, dHeightMax, If(iCliTipPer = 1 Or iCliTipPer = 5, 3, 2), 2, gfx, gfxPrev,
                                                            font, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                            End If

                            If dWidthTot > dUbicY Then
                                dUbicY = dWidthTot
                            End If

                            If dUbicDatY1 < dUbicY Then
                                dUbicDatY1 = dUbicY
                            End If
                        Next
                        ' The next movement starts below the lowest field drawn so far in this
                        ' column.
                        dUbicRen = dUbicDatY1
                    End If
                Next
            Next

            ' Places the retention column. For payment documents it sits in the second column and
            ' always walks 5 retention groups. Otherwise the group count becomes the INI
            ' Retenciones value and iRetenciones is set to -1. With -1, the heading step below
            ' leaves dLTR at the transfer column's first data row, so retention rows line up with
            ' transfer rows.
            anchoSuma = dIniIzq + dDivs
            If boPA_CFDI Then
                anchoSuma = (dIniIzq + (dDivs * 2) + dAnchoUnTercio)
                iTraslados = 5
            ElseIf iTraslados > 0 Then
                anchoSuma = dIniIzq + (dDivs * 2) + dAnchoUnTercio
                iTraslados = iRetenciones
                iRetenciones = -1
            Else
                iTraslados = iRetenciones
            End If

            ' dUbicRetY is the lowest bottom reached in the retention column and sets where each
            ' following retention row starts.
            Dim dUbicRetY As Double = 0
            For igj = 0 To iTraslados - 1
                If igj = 0 Then
                    ' The retention column starts back at the table top, beside the transfers, not
                    ' below them.
                    dUbicY = dUbicDatY
                    dUbicDatX = anchoSuma

                    dWidthTot = pfPDF_Impresion("RETENCIONES", dUbicDatX, dUbicY, dAnchoUnTercio, dHeightRect, 2, 2, gfx, gfxPrev,
                                                fontB, XBrushes.Black, brushFondo, True, True, 1, False, 1)
                    If dWidthTot > dUbicY Then
                        dUbicY = dWidthTot
                    End If
                    If dUbicDatY1 < dUbicY Then
                        dUbicDatY1 = dUbicY
                    End If

                    If iRetenciones > 0 Then
                        dLTR = dUbicY
                    End If

                    dUbicY = dLTR
                    dUbicRen = dUbicY
                    dUbicRetY = dUbicY
                End If
                For iImp = 0 To iCantMov - 1
                    ' Same page-break handling as the transfer column, redrawing the RETENCIONES
                    ' heading at the new position.
                    If dUbicY + dHeightRect > dPageHeight Then
                        pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                                      False, False, sError)
                        dUbicDatX = anchoSuma
                        dWidthTot = pfPDF_Impresion("RETENCIONES", dUbicDatX, dUbicY, dAnchoUnTercio, dHeightRect, 2, 2, gfx, gfxPrev,
                                                    fontB, XBrushes.Black, brushFondo, True, True, 1, False, 1)
                        dUbicY = dWidthTot
                        dUbicDatY1 = dUbicY
                        dLTR = dUbicY
                        dUbicRen = dUbicY
                    End If
                    dUbicDatX = anchoSuma

                    For iCliTipPer = 1 To 5 '5 campos; Base, traslado, Tipo factor,tasa o cuota, Importe
                        dUbicY = dUbicRen
                        ' Unlike transfers, retentions have no factor check; only a missing
                        ' RetBase ends the row.
                        sCampo = Choose(iCliTipPer, "RetBase", "RetImpuesto", "RetFactor", "RetTasaOCuota", "RetImporte") & Format(iImp, "0") & "_" & Format(igj, "0")
                        sDato = pfwIni_Leer(sArchivoIni, sTit, sCampo, "")
                        If iCliTipPer = 1 And sDato = "" Then
                            Exit For
                        End If

                        If iCliTipPer = 2 Then
                            Select Case sDato
                                Case "001" : sDato &= "- ISR"
                                Case "002" : sDato &= "- IVA"
                                Case "003" : sDato &= "- IEPS"
                            End Select
                        ElseIf iCliTipPer = 1 Or iCliTipPer = 5 Then
                            sDato = pffNum(CVDoble(sDato), sMilesF & "2", 0)
                        End If

                        sCampo = Choose(iCliTipPer, "Base", "Impuesto", "Tipo factor", "Tasa o cuota", "Importe")
                        dWidthMax = Choose(iCliTipPer, 3, 2.5, 1.7, 2.5, 3) * dWidthRect
                        If dUbicRen = dLTR Then
                            dWidthTot = pfPDF_Impresion_CamposAbajo(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightMax, 2,
                                    If(iCliTipPer = 1 Or iCliTipPer = 5, 3, 2), 2, gfx, gfxPrev, fontB, font,
                                    XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                        Else
                            dWidthTot = pfPDF_Impresion(sDato, dUbicDatX, dUbicY, dWidthMax, dHeightMax, If(iCliTipPer = 1 Or iCliTipPer = 5, 3, 2), 2, gfx, gfxPrev,
                                                    font, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                        End If
                        If dWidthTot > dUbicY Then
                            dUbicY = dWidthTot
                        End If
                        If dUbicDatY1 < dUbicY Then
                            dUbicDatY1 = dUbicY
                        End If
                        ' dUbicRetY follows only this column, while dUbicDatY1 follows both
                        ' columns, so the code after the table continues below whichever column is
                        ' longer.
                        If dUbicRetY < dUbicY Then
                            dUbicRetY = dUbicY
                        End If
                    Next
                    dUbicRen = dUbicRetY
                Next
            Next
            ' Continues below the longer column, plus a gap of 2.5 spacing units.
            dUbicY = dUbicDatY1 + font.Height * (dEspaciado * 2.5)
        End If

        '-- Calculos previos
        sError = "Error al exportar los datos de los totales de la " & sTxtTipoDoc
        If boMostrarProceso Then
            pfaProceso("Exportando los totales de " & sTxtTipoDoc, 66)
        End If

        ' dUbicDatY marks the top of the totals block; the amount in words and the DEDUCCIONES
        ' column are drawn on the left starting from here.
        dUbicDatY = dUbicY

        ' The totals use a label width of 14% of the page width and fonts two points larger than
        ' iLetra, so the row height is recomputed from the new font.
        dWidthRect = dAnchoMax * 0.14
        font = New XFont("Arial", iLetra + 2, XFontStyle.Regular)
        fontB = New XFont("Arial", iLetra + 2, XFontStyle.Bold)
        dHeightRect = font.Height * (1 + dEspaciado)

        ' Needs room for at least three total rows before starting the block.
        If dUbicY + (dHeightRect * 3) > dPageHeight Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                          False, False, sError)
            dUbicDatY = dUbicY
        End If

        iAmAntAccion = 0
        ' boTotPartidas is false only when AmortAnt_Resumen is "SR"; in that case the right-column
        ' deduction rows are left out.
        Dim boTotPartidas As Boolean = (pfwIni_Leer(sArchivoIni, "PDF", "AmortAnt_Resumen", "") <> "SR")
        ' Advance handling is evaluated for every type except "FL". An "FL" document qualifies
        ' only when index 10 is positive and index 12 is zero, or when the two-character code at
        ' position 88 of sManejoEM is "L2".
        If boAmortAnt And (sTipoDoc <> "FL" Or
                           (sTipoDoc = "FL" And ((aDatAmotrA(10) > 0 And aDatAmotrA(12) = 0) Or Mid(sManejoEM, 88, 2) = "L2"))) Then
            ' iAmAntAccion picks the layout used later. Actions 1 to 3 print the advance before
            ' SUMA. Actions 2, 4 and 6 list deductions in the right column. Actions 3, 5, 7 and 8
            ' draw a DEDUCCIONES column on the left. Actions 8 and 9 go through the discount path.
            ' When indexes 10 and 40 are both zero, advance handling is turned off altogether.
            If aDatAmotrA(10) = 0 And aDatAmotrA(40) = 0 Then
                iAmAntAccion = 0
                boAmortAnt = False
            ElseIf aDatAmotrA(12) > 0 And Mid(sManejoEM, 88, 2) = "AI" Then
                iAmAntAccion = 8
            ElseIf Mid(sManejoEM, 88, 2) = "AI" Then
                iAmAntAccion = 9
            ElseIf Mid(sManejoEM, 88, 2) = "L2" Then
                If aDatAmotrA(40) <= 0 Then
                    If aDatAmotrA(10) > 0 And aDatAmotrA(12) = 0 Then
                        iAmAntAccion = 1
                    Else
                        iAmAntAccion = 4
                    End If
                Else
                    If aDatAmotrA(10) > 0 Then
                        If aDatAmotrA(12) = 0 Then
                            iAmAntAccion = 2
                        Else
                            iAmAntAccion = 4
                        End If
                    Else
                        iAmAntAccion = 6
                    End If
                End If
            Else
                If aDatAmotrA(10) > 0 And aDatAmotrA(12) = 0 Then
                    ' The step adds 2 when index 40 is above 2 and the code is not "AD", and adds
                    ' 1 when index 40 is 1 or 2 or the code is "AD". With index 40 = 3 the result
                    ' is 3, with 1 it is 2, and with 0 and a code other than "AD" it is 1.
                    iAmAntAccion = 1 + IIf(aDatAmotrA(40) > 2 And Mid(sManejoEM, 88, 2) <> "AD", 2, IIf(aDatAmotrA(40) < 3 And aDatAmotrA(40) > 0 Or Mid(sManejoEM, 88, 2) = "AD", 1, 0))
                ElseIf aDatAmotrA(10) > 0 And (aDatAmotrA(40) < 2 Or Mid(sManejoEM, 88, 2) = "AD") Then
                    iAmAntAccion = 4
                ElseIf aDatAmotrA(10) > 0 Then
                    iAmAntAccion = 5
                Else
                    ' With index 10 not positive, the result is 6 for fewer than three items or
                    ' code "AD", and 7 otherwise.
                    If (aDatAmotrA(40) < 3 Or Mid(sManejoEM, 88, 2) = "AD") Then
                        iAmAntAccion = 6
                    Else
                        iAmAntAccion = 7
                    End If
                End If
            End If
            ' Format 60 folds every action above 2 into 2.
            If iFormato = 60 Then
                If iAmAntAccion > 2 Then
                    iAmAntAccion = 2
                ElseIf iAmAntAccion = 5 Then
                    iAmAntAccion = 3
                End If
            End If
        End If

        ' The left deduction column needs wider labels (22% of the width) and room for about ten
        ' rows before it starts.
        If boAmortAnt And (iAmAntAccion = 3 Or iAmAntAccion = 5 Or iAmAntAccion = 7 Or iAmAntAccion = 8) Then

            dWidthRect = dAnchoMax * 0.22
            If dUbicY + (dHeightRect * 10) > dPageHeight Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
                dUbicDatY = dUbicY
            End If
        End If

        ' Each value cell is 4/3 of the label width, and the right block is two cells wide,
        ' anchored to the right edge. With dAnchoMax 500 and a 14% label, dWidthMax is 93.33 and
        ' dIniDer is dIniIzq + 313.33. Action 9 widens the cells by half, to 140.
        dWidthMax = dWidthRect * 4 / 3
        If iAmAntAccion = 9 Then
            dWidthMax *= 1.5
        End If
        dIniDer = dIniIzq + dAnchoMax - (dWidthMax * 2)
        dUbicDatX = dIniDer
        ' With code "TR" at position 76 and a special subtotal, a FLETE row (when dSuma is
        ' nonzero) and one row per concept are listed before the subtotal.
        If Mid(sManejoEM, 76, 2) = "TR" And boSubTotEsp Then
            dUbicDatX = dIniDer
            If dSuma <> 0 Then
                sCampo = "FLETE"
                sDato = pffNum(dSuma, sMilesF & "2", 0)

                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                       gfxPrev, fontB, fontB, XBrushes.Black, XBrushes.Black, brushFondo,
                                                       True, True, True, 1, False, True, False)

                dUbicY = dUbicY + dHeightRect
            End If

            ' aConceptos holds nine entries per concept, and the row count is Fix(UBound / 9); a
            ' UBound of 27 gives 3 rows.
            iTotCptos = Fix(UBound(aConceptos) / 9)
            For iFila = 0 To iTotCptos - 1
                ' aDatosAdd2 holds four entries per concept; a concept whose entry at 4 + 4 × row
                ' equals -1 is not listed.
                If aDatosAdd2(4 + (iFila * 4)) <> -1 Then
                    dUbicDatX = dIniDer
                    ' Label and amount come from slots 4 and 6 of the concept's nine-entry block.
                    sCampo = aConceptos(4 + (9 * iFila))
                    sDato = pffNum(aConceptos(6 + (9 * iFila)), sMilesF & "2", 0)

                    dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2,
                                                           gfx, gfxPrev, fontB, fontB, XBrushes.Black, XBrushes.Black,
                                                           brushFondo, True, True, True, 1, False, True, False)

                    dUbicY = dUbicY + dHeightRect
                End If
            Next

            If dUbicY + dHeightRect * 3 > dPageHeight Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
                dUbicDatY = dUbicY
            End If
        End If

        dUbicDatX = dIniDer
        ' "FD" uses the caption at index 1. "FL" shows "Importe" when index 10 is positive and
        ' index 1 otherwise. Every other type shows "SubTotal".
        If sTipoDoc = "FD" Then
            sCampo = aDatAmotrA(1)
        ElseIf sTipoDoc = "FL" Then
            If aDatAmotrA(10) > 0 Then
                sCampo = "Importe"
            Else
                sCampo = aDatAmotrA(1)
            End If
        Else
            sCampo = "SubTotal"
        End If

        ' Whenever code "ID" at position 136 applies to a client without RFC, dImpuestos is folded
        ' into the subtotal. The same condition zeroes the individual tax rows further down, so
        ' the figures still add up.
        dImpLoc = 0
        If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True Then
            dImpLoc = dImpuestos
        End If


        ' Actions 1 to 3 outside format 60 show the subtotal with index 10 added back; 1000 plus
        ' 200 prints 1200. Subtotals here use the "8" suffix instead of "2".
        If boAmortAnt And (iAmAntAccion = 1 Or iAmAntAccion = 2 Or iAmAntAccion = 3) And iFormato <> 60 Then
            sDato = pffNum(dSubTotal + aDatAmotrA(10) + dImpLoc, sMilesF & "8", 0)
        Else
            ' "FL" documents with code "AA" also add index 10 into the shown subtotal.
            If sTipoDoc = "FL" And Mid(sManejoEM, 88, 2) = "AA" Then
                dImpLoc += aDatAmotrA(10)
            End If
            sDato = pffNum(dSubTotal + dImpLoc, sMilesF & "8", 0)
        End If

        ' Payment documents print no subtotal row.
        If sTipoDoc <> "PA" Then
            dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                   gfxPrev, fontB, fontB, XBrushes.Black, XBrushes.Black, brushFondo,
                                                   True, True, True, 1, False, True, False)
            dUbicY = dUbicY + dHeightRect
        End If

        boNoTra = False

        '-- Impuestos Retenidos
        sRet = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "Ret", "")
        If sRet = "" Then
            sRet = "0"
        End If
        ' Each retention takes four entries: the name at offset 1 and the amount at offset 2. The
        ' default "0" splits into one entry (UBound 0), which gives zero retentions; five entries
        ' (UBound 4) give one.
        Dim aRet() As String = Split(sRet, "||", -1, CompareMethod.Text)       'Arreglo con el listado de retenciones

        ' Rounding to six decimals makes a floating residue such as 0.0000004 count as no
        ' discount.
        dDescuento = Math.Round(dDescuento, 6)
        ' The discount path runs when there is a discount and there is no advance handling, or the
        ' action is 8 or 9, or the type is "NM".
        If dDescuento > 0 And (Not boAmortAnt Or (iAmAntAccion = 8 Or iAmAntAccion = 9) Or sTipoDoc = "NM") Then
            ' Action 9 replaces the single Descuento row with an itemized list. An "(-)
            ' Deducciones" caption is added when more than one item exists and the format is not 6
            ' or 54. The advance amount from index 10 under the caption at index 2 comes next,
            ' then each deduction.
            If iAmAntAccion = 9 Then
                dTraslado = dUbicY
                If iFormato <> 6 And iFormato <> 54 Then
                    ' Drawn with pfPDF_Impresion only, as a caption without an amount.
                    If aDatAmotrA(40) > 1 Then
                        sCampo = "(-) Deducciones"
                        dUbicDatX = dIniDer
                        pfPDF_Impresion(sCampo, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 1, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                        dUbicY = dUbicY + dHeightRect
                    End If
                    boNoTra = True
                End If
                If aDatAmotrA(10) > 0 Then
                    sCampo = aDatAmotrA(2)
                    sDato = pffNum(aDatAmotrA(10), sMilesF & "2", 0)
                    dUbicDatX = dIniDer
                    dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                           gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                           False, False, True, 1, False, True, False)
                    dUbicY = dUbicY + dHeightRect
                End If

                If dUbicY + dHeightRect * 2 > dPageHeight Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                                  False, False, sError)
                    dUbicDatY = dUbicY
                End If

                ' Deduction n takes its label from index 2 + n and its amount from index 14 + 2 ×
                ' (n - 1). With index 40 = 2, labels 3 and 4 pair with amounts 14 and 16. The
                ' Double counter runs up to the converted count.
                For dDed = 1 To aDatAmotrA(40)
                    If dUbicY + dHeightRect * 1 > dPageHeight Then
                        pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                                      False, False, sError)
                        dUbicDatY = dUbicY
                    End If
                    dUbicDatX = dIniDer
                    sCampo = aDatAmotrA(2 + dDed)
                    sDato = pffNum(aDatAmotrA(14 + ((dDed - 1) * 2)), sMilesF & "2", 0)
                    dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                           gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                           False, False, True, 1, False, True, False)

                    dUbicY = dUbicY + dHeightRect
                Next

                If dUbicY + dHeightRect * 3 > dPageHeight Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                                  False, False, sError)
                    dUbicDatY = dUbicY
                End If

            Else
                sCampo = "Descuento"
                sDato = pffNum(dDescuento, sMilesF & "2", 0)
                dUbicDatX = dIniDer
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                      gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                      False, False, True, 1, False, True, False)
                dUbicY = dUbicY + dHeightRect
            End If
            ' With And binding tighter than Or, the SUMA row prints for every non-"NM" document
            ' that has a discount or action 8 or 9. For "NM" it prints only when retentions exist.
            If (dDescuento > 0 Or iAmAntAccion = 8 Or iAmAntAccion = 9) And sTipoDoc <> "NM" Or (dDescuento > 0 Or iAmAntAccion = 8 Or iAmAntAccion = 9) And sTipoDoc = "NM" And Fix(UBound(aRet) / 4) > 0 Then
                If iFormato = 6 Or iFormato = 54 Then
                    sCampo = "SUBTOTAL"
                Else
                    sCampo = "SUMA"
                End If

                dImpLoc = 0
                If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True Then
                    dImpLoc = dImpuestos
                End If

                ' SUMA is the subtotal minus the discount, plus dImpuestos in the "ID" case; 1000
                ' - 50 prints 950.
                sDato = pffNum(dSubTotal - dDescuento + dImpLoc, sMilesF & "2", 0)
                dUbicDatX = dIniDer

                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                      gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                      sTipoDoc = "NM" Or dDescuento > 0, sTipoDoc = "NM" Or dDescuento > 0, True, 1, False, True, False)

                dUbicY = dUbicY + dHeightRect
            End If
        ElseIf boAmortAnt And (iAmAntAccion = 1 Or iAmAntAccion = 2 Or iAmAntAccion = 3 Or sTipoDoc = "FL" And aDatAmotrA(10) > 0 And aDatAmotrA(12) = 0) Then
            'Si es anticipo hay que mostrar los detalles del anticipo
            sCampo = aDatAmotrA(2)
            ' These rows show the advance amount from index 10 under its caption, then SUMA.
            sDato = pffNum(aDatAmotrA(10), sMilesF & "2", 0)
            dUbicDatX = dIniDer
            dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                   gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                   False, False, True, 1, False, True, False)
            dUbicY = dUbicY + dHeightRect

            If iFormato = 6 Or iFormato = 54 Then
                sCampo = "SUBTOTAL"
            Else
                sCampo = "SUMA"
            End If

            dImpLoc = 0
            If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True Then
                dImpLoc = dImpuestos
            End If

            ' In format 60, SUMA subtracts the index 10 amount instead of adding taxes; a subtotal
            ' of 1200 with 200 at index 10 shows 1000.
            If iFormato = 60 Then
                dImpLoc = aDatAmotrA(10) * -1
            End If

            sDato = pffNum(dSubTotal + dImpLoc, sMilesF & "2", 0)
            dUbicDatX = dIniDer
            dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                   gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                   True, True, True, 1, False, True, False)
            dUbicY = dUbicY + dHeightRect
        End If

        ' TTraslados selects one of three layouts: "NoTraslada" prints an optional notice, an
        ' empty value reads numbered keys, and anything else is parsed as a "||" list.
        sTraslados = pfwIni_LeerGrupo(sArchivoIni, "IMPUESTOS", "TTraslados", "")
        ' When TrIVA_IM is "TR", every transferred tax row is labelled "Impuestos Trasladados"
        ' instead of by tax name.
        boImpLoc = (pfwIni_LeerGrupo(sArchivoIni, "PDF", "TrIVA_IM", "") = "TR")

        If dUbicY + dHeightRect * 3 > dPageHeight Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                          False, False, sError)
            dUbicDatY = dUbicY
        End If

        If sTipoDoc <> "NM" And sTraslados = "NoTraslada" Then
            ' The notice appears only when NoTrasladaLeyenda is "-1". It shows "0.00" under the
            ' collective label, or "No Traslada" beside "IVA".
            If pfwIni_LeerGrupo(sArchivoIni, "IMPUESTOS", "NoTrasladaLeyenda", "") = "-1" Then

                If dUbicY + dHeightRect * 1 > dPageHeight Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                                  False, False, sError)
                    dUbicDatY = dUbicY
                End If

                If boImpLoc Then
                    sCampo = "Impuestos Trasladados"
                    sDato = "0.00"
                Else
                    sCampo = "IVA"
                    sDato = "No Traslada"
                End If

                dUbicDatX = dIniDer
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, If(boImpLoc, 3, 2), gfx,
                                           gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                           False, False, True, 1, False, True, False)
                dUbicY = dUbicY + dHeightRect
            End If
        ElseIf sTipoDoc <> "NM" And Not boPA_CFDI And sTraslados = "" Then
            ' The count comes from the same Traslados key as above, and keys are suffixed with two
            ' digits: TrasladoImpuesto00, TrasladoImpuesto01 and so on.
            iCantImp = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "Traslados", "")

            For iTraslados = 0 To iCantImp - 1
                If dUbicY + dHeightRect * 1 > dPageHeight Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                                  False, False, sError)
                    dUbicDatY = dUbicY
                End If

                sCampo = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "TrasladoImpuesto" & Format(iTraslados, "00"), "")

                ' TrasladoTasaE is printed as read; otherwise TrasladoTasa gets " %" appended.
                ' "IVA" with rate "16" becomes "IVA 16 %", and a tax with no name and no rate
                ' prints as "Exento".
                sDato = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "TrasladoTasaE" & Format(iTraslados, "00"), "")
                If sDato = "" Then
                    sDato = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "TrasladoTasa" & Format(iTraslados, "00"), "")
                    If sDato <> "" Then
                        sDato = sDato & " %"
                    End If
                End If

                If sDato <> "" Then
                    sCampo = sCampo & " " & sDato
                End If

                sDato = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "TrasladoImporte" & Format(iTraslados, "00"), "")
                If sCampo = "" Then
                    sCampo = "Exento"
                End If

                ' A missing amount is shown as "-". An amount that is present is converted, and
                ' forced to zero in the "ID" case.
                If sDato = "" Then
                    sDato = "-"
                Else
                    dImpLoc = CDbl(sDato)

                    If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True Then
                        dImpLoc = 0
                    End If
                    sDato = pffNum(dImpLoc, sMilesF & "2", 0)
                End If


                dUbicDatX = dIniDer
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                       gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                       False, False, True, 1, False, True, False)

                dUbicY = dUbicY + dHeightRect
            Next
        ElseIf sTipoDoc <> "NM" And Not boPA_CFDI Then
            ' Each transferred tax takes four list entries: name, rate and amount at offsets 0, 1
            ' and 2. The loop steps by 4.
            aTraslado = Split(sTraslados, "||")
            sTaza = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "Tasa", "")
            For iTraslados = 0 To UBound(aTraslado) Step 4
                If dUbicY + dHeightRect * 1 > dPageHeight Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                                  False, False, sError)
                    dUbicDatY = dUbicY
                End If

                If boImpLoc Then
                    sCampo = "Impuestos Trasladados"
                Else
                    ' Rate "0" on IVA shows "IVA Exento" when the Tasa key is "Exento"; other
                    ' rates show as "16 %" and so on.
                    sCampo = aTraslado(iTraslados) & " " & If(aTraslado(iTraslados) = "IVA" And (aTraslado(iTraslados + 1) = "0" And sTaza = "Exento"), sTaza, aTraslado(iTraslados + 1) & " %")
                    ' Rates "-1" or "-100" on IVA force the Exento label. They also set sTaza to
                    ' "Exento", which then applies to any later IVA entry with rate "0".
                    If aTraslado(iTraslados) = "IVA" And (aTraslado(iTraslados + 1) = "-1" Or aTraslado(iTraslados + 1) = "-100") Then
                        sTaza = "Exento"
                        sCampo = aTraslado(iTraslados) & " " & sTaza
                    End If
                End If

                ' The amount string converts implicitly to Double, so the entry at offset 2 must
                ' be numeric.
                dTraslado = aTraslado(iTraslados + 2)

                If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True Then
                    dTraslado = 0
                End If

                ' Format 60 subtracts the index 12 amount from the IVA row.
                If aTraslado(iTraslados) = "IVA" And iFormato = 60 Then
                    dTraslado -= aDatAmotrA(12)
                End If

                sDato = pffNum(dTraslado, sMilesF & "8", 0)

                ' When pffNum returns "-", the collective label shows "0.00" instead.
                If sDato = "-" And boImpLoc Then
                    sDato = "0.00"
                End If
                dUbicDatX = dIniDer
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                       gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                       False, False, True, 1, False, True, False)
                dUbicY = dUbicY + dHeightRect
            Next
        End If

        If dUbicY + dHeightRect * 3 > dPageHeight Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                          False, False, sError)
            dUbicDatY = dUbicY
        End If

        ' The same Fix(UBound / 4) count drives both the intermediate subtotal and the retention
        ' rows.
        iRetenciones = Fix((UBound(aRet) / 4))

        ' An intermediate subtotal appears before retentions, or with advance actions other than 8
        ' and 9, for every type except "NM". Its value is subtotal plus taxes in the "ID" case,
        ' subtotal plus IVA for non-"FL" advances, and otherwise subtotal minus discount plus IVA,
        ' less index 12 in format 60. For example, 1000 - 50 + 152 prints 1102.
        If (iRetenciones > 0 Or boAmortAnt And Not iAmAntAccion = 8 And Not iAmAntAccion = 9) And sTipoDoc <> "NM" Then
            If iFormato = 6 Or iFormato = 54 Then
                sCampo = "TOTAL"
            Else
                sCampo = "SubTotal"
            End If

            dImpLoc = 0
            ' The IVA key must be numeric, because CDbl does not accept an empty value.
            dIVA = CDbl(pfwIni_Leer(sArchivoIni, "IMPUESTOS", "IVA", ""))
            If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True Then
                dImpLoc = dSubTotal + dImpuestos
            ElseIf boAmortAnt And sTipoDoc <> "FL" And Not iAmAntAccion = 8 And Not iAmAntAccion = 9 Then
                dImpLoc = dSubTotal + dIVA
            Else
                If iFormato = 60 Then
                    dImpLoc = dSubTotal - dDescuento + dIVA - aDatAmotrA(12)
                Else
                    dImpLoc = dSubTotal - dDescuento + dIVA
                End If
            End If

            sDato = pffNum(dImpLoc, sMilesF & "2", 0)

            dUbicDatX = dIniDer
            dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                  gfxPrev, fontB, fontB, XBrushes.Black, XBrushes.Black, brushFondo,
                                                  True, True, True, 1, False, True, False)

            dUbicY = dUbicY + dHeightRect
        End If

        ' Each retention is labelled "Retención de" plus its name and shows its amount, zeroed in
        ' the "ID" case.
        For iFila = 0 To iRetenciones - 1
            If dUbicY + dHeightRect * 1 > dPageHeight Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
                dUbicDatY = dUbicY
            End If

            sCampo = "Retención de " & aRet(1 + (iFila * 4))

            dImpLoc = CDbl(aRet(2 + (iFila * 4)))

            If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True Then
                dImpLoc = 0
            End If

            sDato = pffNum(dImpLoc, sMilesF & "2", 0)

            dUbicDatX = dIniDer
            dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                  gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                  False, False, True, 1, False, True, False)

            dUbicY = dUbicY + dHeightRect
        Next

        If dUbicY + dHeightRect * 3 > dPageHeight Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                          False, False, sError)
            dUbicDatY = dUbicY
        End If

        '--- Impresion de Impuestos Locales
        boImpLoc = False
        ' Local taxes fill aImpLoc, one "name||rate %||amount" string per tax. Slot 0 is for the
        ' TImporte1/ISH tax, and slots 1 to 6 are for Importe1 to Importe6. The same strings feed
        ' the local-tax table drawn near the end.
        boDesRecPorIngreso = False
        sDato = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "TImporte1", "")
        If sDato = "" Then
            sDato = "0"
        End If

        ReDim aImpLoc(0)
        ' Slot 0 is filled only when TImporte1 is positive; otherwise it holds "-", and the table
        ' loop skips that slot.
        If CDbl(sDato) > 0 Then
            boImpLoc = True

            'verificar si el impuesto es ISH
            sCampo = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "ISH", "")

            ' A tax with an ISH name keeps its real amount even in the "ID" case, where the other
            ' tax rows are zeroed.
            boDesRecPorIngreso = (sCampo <> "")

            sDato1 = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "TTasa1", "")
            aImpLoc(0) = sCampo & "||" & sDato1 & " %"

            sCampo = sCampo & " " & sDato1
            ' Drops a trailing ".00" from the label. "ISH 3.00" has length 8, the three characters
            ' from position 6 are ".00", and the label becomes "ISH 3 %".
            If Mid(sCampo, sCampo.Length - 2, 3) = ".00" Then
                sCampo = Mid(sCampo, 1, sCampo.Length - 3)
            End If
            sCampo = sCampo & " %"

            dImpLoc = CDbl(sDato)
            aImpLoc(0) = aImpLoc(0) & "||" & pffNum(dImpLoc, sMilesF & "2", 0)

            If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True And Not boDesRecPorIngreso Then
                dImpLoc = 0
            End If

            sDato = pffNum(dImpLoc, sMilesF & "2", 0)

            dUbicDatX = dIniDer
            dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                  gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                  False, False, True, 1, False, True, False)

            dUbicY = dUbicY + dHeightRect
        Else
            aImpLoc(0) = "-"
        End If

        sDato = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "Importe1", "")
        If sDato = "" Then
            sDato = "0"
        End If


        ' Reads Importe1 to Importe6 and stops at the first missing key. ReDim Preserve grows the
        ' array so that slot n always holds tax n.
        If CDbl(sDato) > 0 Then
            Dim boNoSumarA As Boolean = False
            ' For actions 2, 4 and 6 with the summary enabled, local taxes are stored for the
            ' table but not listed in the totals column.
            If boAmortAnt And (iAmAntAccion = 2 Or iAmAntAccion = 4 Or iAmAntAccion = 6) And boTotPartidas Then
                boNoSumarA = True
            End If
            For iTraslados = 1 To 6
                sDato = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "Importe" & Format(iTraslados, "0"), "")
                If sDato = "" Then
                    Exit For
                End If
                boImpLoc = True

                ReDim Preserve aImpLoc(iTraslados)

                sCampo = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "ImpLoc" & Format(iTraslados, "0"), "")

                sDato1 = pfwIni_Leer(sArchivoIni, "IMP_LOCALES", "Tasa" & Format(iTraslados, "0"), "") & " %"
                aImpLoc(iTraslados) = sCampo & "||" & sDato1

                sCampo = sCampo & " " & sDato1

                dImpLoc = CDbl(sDato)
                aImpLoc(iTraslados) = aImpLoc(iTraslados) & "||" & pffNum(dImpLoc, sMilesF & "2", 0)

                If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True Then
                    dImpLoc = 0
                End If

                sDato = pffNum(dImpLoc, sMilesF & "2", 0)

                If Not boNoSumarA Then
                    dUbicDatX = dIniDer
                    dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                          gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                          False, False, True, 1, False, True, False)
                    dUbicY = dUbicY + dHeightRect
                End If
            Next
        End If

        If dUbicY + dHeightRect * 3 > dPageHeight Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                          False, False, sError)
            dUbicDatY = dUbicY
        End If

        ' boNoTra set to True means the generic TOTAL row at the end is drawn. Only the
        ' left-column deduction branch clears it, because that branch draws its own TOTAL.
        boNoTra = True

        ' Plain "FL" documents (code neither "L2" nor "AA", format not 60) show an "Amortización"
        ' row with indexes 10 and 12 added together when both are positive. They always show
        ' "Otras retenciones", the sum of every deduction amount.
        If sTipoDoc = "FL" And Not Mid(sManejoEM, 88, 2) = "L2" And Not Mid(sManejoEM, 88, 2) = "AA" And iFormato <> 60 Then
            If aDatAmotrA(10) > 0 And aDatAmotrA(12) > 0 And Mid(sManejoEM, 88, 2) <> "AA" Then
                sCampo = "Amortización"
                sDato = pffNum(CDbl(aDatAmotrA(10)) + CDbl(aDatAmotrA(12)), sMilesF & "2", 0)
                dUbicDatX = dIniDer
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                   gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                   False, False, True, 1, False, True, False)
            End If
            sCampo = "Otras retenciones"
            dImpLoc = 0
            For dDed = 1 To aDatAmotrA(40)
                dImpLoc = dImpLoc + aDatAmotrA(14 + ((dDed - 1) * 2))
            Next
            If Mid(sManejoEM, 136, 2) = "ID" And boClieSinRFC = True Then
                dImpLoc = 0
            End If

            sDato = pffNum(dImpLoc, sMilesF & "2", 0)

            dUbicDatX = dIniDer
            dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                  gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                  False, False, True, 1, False, True, False)

            dUbicY = dUbicY + dHeightRect
        ElseIf boAmortAnt And (iAmAntAccion = 2 Or iAmAntAccion = 4 Or iAmAntAccion = 6) Then
            'Si es anticipo hay que mostrar los detalles del anticipo
            dTraslado = dUbicY

            ' Deductions are listed in the right column only when the AmortAnt_Resumen summary is
            ' not "SR". Action 4 also shows the advance amount and its IVA from index 12.
            If boTotPartidas Then
                If iFormato <> 6 And iFormato <> 54 Then
                    If aDatAmotrA(40) > 1 Then
                        sCampo = "(-) Deducciones"
                        dUbicDatX = dIniDer
                        pfPDF_Impresion(sCampo, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 1, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                        dUbicY = dUbicY + dHeightRect
                    End If
                    boNoTra = True
                End If

                If iAmAntAccion = 4 Then
                    sCampo = aDatAmotrA(2)
                    sDato = pffNum(aDatAmotrA(10), sMilesF & "2", 0)
                    dUbicDatX = dIniDer
                    dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                           gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                           False, False, True, 1, False, True, False)
                    dUbicY = dUbicY + dHeightRect

                    'Mostrar el detalle del IVA del CFDI anterior
                    sCampo = "I.V.A. del Anticipo"
                    sDato = pffNum(aDatAmotrA(12), sMilesF & "2", 0)
                    dUbicDatX = dIniDer
                    dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                           gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                           False, False, True, 1, False, True, False)
                    dUbicY = dUbicY + dHeightRect
                End If

                ' Uses the same label and amount index pairing as the action 9 list, without
                ' per-row page checks.
                For dDed = 1 To aDatAmotrA(40)
                    sCampo = aDatAmotrA(2 + dDed)
                    sDato = pffNum(aDatAmotrA(14 + ((dDed - 1) * 2)), sMilesF & "2", 0)
                    dUbicDatX = dIniDer
                    dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                           gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                           False, False, True, 1, False, True, False)

                    dUbicY = dUbicY + dHeightRect
                Next
            End If
        ElseIf boAmortAnt And (iAmAntAccion = 3 Or iAmAntAccion = 5 Or iAmAntAccion = 7 Or iAmAntAccion = 8) Then
            'Si es anticipo hay que mostrar los detalles del anticipo, columnado a la derecha de DEDUCCIONES

            dTraslado = dUbicY 'para el total abajo ya que las deducciones van por columnas
            ' Starts back at the top of the totals block so that the DEDUCCIONES column sits to
            ' the left of the totals already drawn. dTraslado keeps the right column's bottom.
            dUbicY = dUbicDatY 'aqui va el subtitulo DEDUCCIONES
            sCampo = "DEDUCCIONES"

            dUbicDatX = dIniIzq
            ' dDivs is reused as the left column width, from the left margin up to the totals
            ' block less one label width.
            dDivs = dIniDer - dIniIzq - dWidthRect
            pfPDF_Impresion(sCampo, dUbicDatX, dUbicY, dDivs, dHeightRect, 1, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo, False, False, 1, False, 1)

            dUbicY = dUbicY + dHeightRect

            dImpLoc = 0
            ' For actions 5 and 8 the advance and its IVA open the list, and their sum seeds the
            ' running total in dImpLoc.
            If iAmAntAccion = 5 Or iAmAntAccion = 8 Then
                sCampo = "  " & aDatAmotrA(2)
                sDato = pffNum(aDatAmotrA(10), sMilesF & "2", 0)
                dUbicDatX = dIniIzq
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                       gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                       False, False, True, 1, False, True, False)
                dUbicY = dUbicY + dHeightRect
                sCampo = "  I.V.A. del Anticipo"
                sDato = pffNum(aDatAmotrA(12), sMilesF & "2", 0)
                dUbicDatX = dIniIzq
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                       gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                       False, False, True, 1, False, True, False)
                dUbicY = dUbicY + dHeightRect
                dImpLoc = CDbl(aDatAmotrA(10)) + CDbl(aDatAmotrA(12))
            End If

            ' Each deduction is drawn in the left column and added to dImpLoc, so the left TOTAL
            ' equals the advance plus IVA plus all deductions.
            For dDed = 1 To aDatAmotrA(40)
                If dUbicY + dHeightRect * 1 > dPageHeight Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                                  False, False, sError)
                End If

                sCampo = "  " & aDatAmotrA(2 + dDed)
                sDato = pffNum(aDatAmotrA(14 + ((dDed - 1) * 2)), sMilesF & "2", 0)
                dUbicDatX = dIniIzq
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dDivs, dHeightRect, 2, 3, 2, gfx,
                                                       gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                       False, False, True, 1, False, True, False)

                dUbicY = dUbicY + dHeightRect
                dImpLoc = dImpLoc + aDatAmotrA(14 + ((dDed - 1) * 2))
            Next

            If dUbicY + dHeightRect * 3 > dPageHeight Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
            End If

            ' Stretches the left TOTAL down to the right column's bottom. With the right column
            ' ending at 430 and the left at 400, the row is 30 high.
            If dTraslado > dUbicY Then
                dHeightRect = dTraslado - dUbicY
            End If

            sCampo = "TOTAL"
            ' Both TOTAL rows here use iDecimales instead of the fixed "2" suffix.
            sDato = pffNum(dImpLoc, sMilesF & iDecimales.ToString(), 0)

            dUbicDatX = dIniIzq
            dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dDivs, dHeightRect, 2, 3, 2, gfx,
                                                  gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                  False, False, True, 1, False, True, False)

            dUbicY = dUbicY + dHeightRect

            dHeightRect = font.Height * (1 + dEspaciado)

            ' The right column repeats the deduction sum as "Deducciones" at its own cursor,
            ' dTraslado. This is skipped for action 8 and when the summary is off.
            If iAmAntAccion <> 8 And boTotPartidas Then
                sCampo = "Deducciones"
                sDato = pffNum(dImpLoc, sMilesF & "2", 0)

                dUbicDatX = dIniDer
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dTraslado, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                      gfxPrev, font, font, XBrushes.Black, XBrushes.Black, brushFondo,
                                                      False, False, True, 1, False, True, False)
                dTraslado = dTraslado + dHeightRect
            End If

            'Ajustar la altura del total para que quede abajo de las deducciones
            If dUbicY > dTraslado + dHeightRect Then
                dHeightRect = dUbicY - (dTraslado + dHeightRect)
            End If
            dUbicY = dTraslado

            ' The right TOTAL shows dTotal, drawn from dTraslado with its height adjusted against
            ' the left column's bottom. dUbicY is left at the right column, where the amount in
            ' words starts.
            sCampo = "TOTAL"
            sDato = pffNum(dTotal, sMilesF & iDecimales.ToString(), 0)

            dUbicDatX = dIniDer
            dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                  gfxPrev, fontB, fontB, XBrushes.Black, XBrushes.Black, brushFondo,
                                                  True, True, True, 1, False, True, False)
            dTraslado = dTraslado + dHeightRect

            ' Clearing boNoTra stops the generic TOTAL row from printing a second total.
            boNoTra = False
            dHeightRect = font.Height * (1 + dEspaciado)
        End If

        '+Total
        If boNoTra Then
            If dUbicY + dHeightRect * 1 > dPageHeight Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
            End If

            dUbicDatX = dIniDer
            sDato = pffNum(dTotal, sMilesF & iDecimales.ToString(), 0)

            ' Payments label the total with the MonedaP currency and draw that label one point
            ' smaller than the bold value font.
            If sTipoDoc = "PA" Then
                sCampo = "TOTAL DEL PAGO (" & pfwIni_Leer(sArchivoIni, "CFDI_Pago", "MonedaP", "") & ")"
                Dim fontAux As New XFont("Arial", fontB.Size - 1, XFontStyle.Bold)
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                   gfxPrev, fontAux, fontB, XBrushes.Black, XBrushes.Black, brushFondo,
                                                   True, True, True, 1, False, True, False)
            Else
                sCampo = If(iFormato = 6 Or iFormato = 54, "NETO A PAGAR", "TOTAL")
                dWidthTot = pfPDF_Impresion_CamposDer(sCampo, sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 3, 2, gfx,
                                                   gfxPrev, fontB, fontB, XBrushes.Black, XBrushes.Black, brushFondo,
                                                   True, True, True, 1, False, True, False)
            End If

            dUbicY = dUbicY + dHeightRect
        End If

        ' The currency comes from MonedaP for payments, and otherwise from Moneda in "Comprobante"
        ' under 3.3 or "EMISOR". "MXN" is blanked before CS_Cantidad_Letra is called, and a USD
        ' flag is passed beside it.
        If sTipoDoc = "PA" Then
            sCampo = pfwIni_Leer(sArchivoIni, "CFDI_Pago", "MonedaP", "")
        Else
            Dim sSec As String = If(boCFDI33, "Comprobante", "EMISOR")
            sCampo = pfwIni_Leer(sArchivoIni, sSec, "Moneda", "")
        End If

        If sCampo = "MXN" Then
            sCampo = ""
        End If

        sDato = "---( " & CS_Cantidad_Letra(dTotal, sCampo = "USD", sCampo) & " )---"
        sCampo = "Importe con Letra"
        'Determinar si hay amotización de anticipo
        If boAmortAnt And (iAmAntAccion = 3 Or iAmAntAccion = 5 Or iAmAntAccion = 7 Or iAmAntAccion = 8) Then
            ' With the left deduction column, the amount in words goes below all totals: a 25%
            ' label and a 75% text box at the left margin.
            dUbicY = dUbicY + font.Height * (1 + dEspaciado)
            If dUbicY + dHeightRect * 1 > dPageHeight Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
            End If

            dWidthMax = dAnchoMax * 0.25
            dUbicDatX = dIniIzq
            pfPDF_Impresion(sCampo, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 2, gfx, gfxPrev, fontB, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            dWidthMax = dAnchoMax * 0.75
            dWidthTot = pfPDF_Impresion(sDato, dUbicDatX, dUbicY, dWidthMax, dHeightRect, 1, 2, gfx, gfxPrev, font,
                                        XBrushes.Black, brushFondo, False, False, 4, False, 1)
            dUbicY = dUbicY + (dWidthTot + font.Height * dEspaciado)
            dUbicDatY = dUbicY
        Else
            dWidthMax = dAnchoMax * 0.25
            dUbicDatX = dIniIzq
            ' Otherwise the amount in words is drawn on the left starting at the top of the totals
            ' block, beside the right column, with the text limited to the space left of dIniDer.
            dWidthTot = pfPDF_Impresion(sCampo, dUbicDatX, dUbicDatY, dWidthMax, dHeightRect, 2, 2, gfx, gfxPrev, fontB, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            dUbicDatY = dWidthTot + ((font.Height * dEspaciado) * 0.5)
            dUbicDatX = dIniIzq
            dWidthMax = dIniDer - dIniIzq
            dWidthTot = pfPDF_Impresion(sDato, dUbicDatX, dUbicDatY, dWidthMax, dHeightRect, 1, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo, False, False, 4, False, 1)
            dUbicDatY = dWidthTot + (font.Height * dEspaciado)
            ' The cursor moves down only if the text runs lower than the totals column. dUbicDatY
            ' then sits two spacing units lower, where the local-tax table starts.
            If dUbicDatY > dUbicY Then
                dUbicY = dUbicDatY
            End If
            dUbicDatY = dUbicDatY + ((font.Height * dEspaciado) * 2)
        End If


        '--- Impresion de Impuestos Locales
        '- Obtener si si mostraran
        If boImpLoc Then
            sCampo = "Si"

            ' DesgloseLocales decides whether the table is shown: any value except "No" shows it.
            ' When that key is empty, the general Desglose must be "Desg".
            sCampo = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "DesgloseLocales", "")
            If sCampo = "" Then
                sCampo = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "Desglose", "")
                boImpLoc = (sCampo = "Desg")
            Else
                boImpLoc = sCampo <> "No"
            End If
        End If

        '- Analizar si hay impuestos
        '- Se imprimen los impuestos en grupo de 3 campos y despues vuelve a formar el cuadro
        If boImpLoc Then
            ' The count includes slot 0 even when it holds "-", and the page estimate multiplies
            ' it by iCantMov.
            iCantImpLoc = aImpLoc.Length()

            If dUbicY + ((dHeightRect * (iCantImpLoc * iCantMov)) + 2) > dPageHeight Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
                dUbicDatY = dUbicY
            End If

            ' dDivs holds its last assignment: the 2% gutter from the tax table, the left-column
            ' width from the deduction branch, or zero when neither ran. Fields take 6, 3 and 4
            ' units of the width divided by 13, so the three fields fill it.
            dWidthMax = (dAnchoMax - (dDivs * 3)) / 2
            dWidthRect = dWidthMax / 13
            dUbicDatX = dIniIzq
            dWidthTot = pfPDF_Impresion("IMPUESTOS LOCALES", dUbicDatX, dUbicDatY, dWidthMax, dHeightRect, 2, 2, gfx, gfxPrev, fontB, XBrushes.Black, brushFondo, True, True, 1, False, 1)
            If dWidthTot > dUbicDatY Then
                dUbicDatY = dWidthTot
            End If
            If dUbicDatY > dUbicY Then
                dUbicY = dUbicDatY
            End If
            dTraslado = dUbicDatY

            dHeightMax = dHeightRect * 0.9
            boPrimero = False

            For iGrupo = 0 To iCantImpLoc - 1
                If aImpLoc(iGrupo) <> "-" Then
                    dUbicDatX = dIniIzq
                    sDatosImpLoc = Split(aImpLoc(iGrupo), "||", -1, CompareMethod.Text)
                    ' Captions are drawn with the first printed entry only; boPrimero turns true
                    ' after it, and later entries print values alone.
                    Dim boTitulos As Boolean = boPrimero
                    For iTraslados = 1 To 3
                        sCampo = Choose(iTraslados, "Impuesto", "Tasa o cuota", "Importe")
                        dWidthMax = Choose(iTraslados, 6, 3, 4) * dWidthRect
                        ' The entry string splits into name, rate and amount, and an empty part
                        ' ends that entry. The field index doubles as the alignment argument, 1 to
                        ' 3.
                        sDato = sDatosImpLoc(iTraslados - 1)

                        If sDato = "" Then
                            Exit For
                        End If

                        If Not boTitulos Then
                            dWidthTot = pfPDF_Impresion_CamposAbajo(sCampo, sDato, dUbicDatX, dTraslado, dWidthMax, dHeightMax, 2,
                                                                iTraslados, 2, gfx,
                                                                gfxPrev, fontB, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                            boPrimero = True
                        Else
                            dWidthTot = pfPDF_Impresion(sDato, dUbicDatX, dTraslado, dWidthMax, dHeightMax, iTraslados, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                        End If

                        If dWidthTot > dUbicDatY Then
                            dUbicDatY = dWidthTot
                        End If
                    Next

                    If dUbicDatY > dUbicY Then
                        dUbicY = dUbicDatY
                    End If

                    ' The next entry starts below the lowest field of this one.
                    dTraslado = dUbicDatY
                End If
            Next
        End If

        dUbicY = dUbicY + (font.Height * dEspaciado)
        '- Firmas
        If boFirmas Then
            dUbicY = dUbicY + font.Height * (1 + dEspaciado)
            If dUbicY + (dHeightRect * 8) > dPageHeight Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
            End If

            '- Determinar el tipo de firma
            iIndice = 0
            ' Signer k (1 to 4) uses four lines of aDatAmotrA starting at 23 + 4 × (k - 1), that
            ' is 23-26, 27-30, 31-34 and 35-38. A signer with any non-empty line is counted in
            ' iIndice and flagged in aMostrar.
            Dim aMostrar(4) As Object
            If aDatAmotrA(23) <> "" Or aDatAmotrA(24) <> "" Or aDatAmotrA(25) <> "" Or aDatAmotrA(26) <> "" Then
                aMostrar(1) = 1
                iIndice = iIndice + 1
            End If
            If aDatAmotrA(27) <> "" Or aDatAmotrA(28) <> "" Or aDatAmotrA(29) <> "" Or aDatAmotrA(30) <> "" Then
                aMostrar(2) = 1
                iIndice = iIndice + 1
            End If
            If aDatAmotrA(31) <> "" Or aDatAmotrA(32) <> "" Or aDatAmotrA(33) <> "" Or aDatAmotrA(34) <> "" Then
                aMostrar(3) = 1
                iIndice = iIndice + 1
            End If
            If aDatAmotrA(35) <> "" Or aDatAmotrA(36) <> "" Or aDatAmotrA(37) <> "" Or aDatAmotrA(38) <> "" Then
                aMostrar(4) = 1
                iIndice = iIndice + 1
            End If

            dImpLoc = 0
            If dUbicY + dHeightRect * 8 > dPageHeight Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
            End If

            dHeightMax = dUbicY
            ' With n signers the width is split into 10n - 1 units: each column is 9 units with a
            ' 1-unit gap. Two signers on a width of 500 give columns of 236.8 and a gap of 26.3.
            ' Math.Max treats zero signers as one full-width column.
            dWidthMax = dAnchoMax * 9 / ((Math.Max(iIndice, 1) * 10) - 1)
            dDivs = dAnchoMax / ((Math.Max(iIndice, 1) * 10) - 1)

            '-- Empieza proceso de firmas
            For igj = 0 To 3
                ' Pass igj prints line igj of every signer across one row. The first loop draws
                ' white text on gfxPrev only to measure the tallest entry, and the row height
                ' grows to fit it.
                dUbicDatX = dIniIzq
                dHeightRect = font.Height * (1 + dEspaciado)
                dTraslado = dUbicY + dHeightRect
                For iFila = 23 + igj To 35 + igj Step 4
                    If aDatAmotrA(iFila) <> "" Then
                        dWidthTot = pfPDF_Impresion(aDatAmotrA(iFila), dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 2, gfxPrev, gfxPrev, fontB, XBrushes.White, brushFondo, False, False, 1, False, 1)
                        If dWidthTot > dTraslado Then
                            dTraslado = dWidthTot
                        End If
                    End If
                Next
                If dTraslado > dUbicY + dHeightRect Then
                    dHeightRect = dTraslado - dUbicY
                End If

                ' Paints the row area white on the real page before the visible text is drawn.
                gfx.DrawRectangle(XBrushes.White, New XRect(dUbicDatX, dUbicY, dWidthMax, dHeightRect))
                dUbicDatX = dIniIzq
                ' After a drawn entry only the gap dDivs is added here. An empty entry advances a
                ' full column plus gap only when that signer has other lines, so absent signers
                ' take no space.
                For iFila = 23 + igj To 35 + igj Step 4
                    If aDatAmotrA(iFila) <> "" Then
                        dWidthTot = pfPDF_Impresion(aDatAmotrA(iFila), dUbicDatX, dUbicY, dWidthMax, dHeightRect, 2, 2, gfx, gfxPrev,
                                                    IIf(igj = 2, fontB, font), XBrushes.Black, brushFondo, False, False, 1, False, 1)
                        dUbicDatX += dDivs
                    ElseIf iFila < 35 + igj Then
                        ' Recovers the signer number from the array index; on pass 0, index 27
                        ' gives signer 2.
                        iIndice = Fix((iFila - (23 + igj)) / 4) + 1
                        If aMostrar(iIndice) = 1 Then
                            dUbicDatX += dWidthMax + dDivs
                        End If
                    End If
                Next
                dUbicY = dUbicY + dHeightRect

                ' Extra space after the second line, between the upper and lower line pairs.
                If igj = 1 Then
                    dUbicY = dUbicY + (font.Height * (1 + dEspaciado) * 1.5)
                End If
            Next
            dUbicY = dUbicY + (font.Height * dEspaciado)

            dUbicDatX = dIniIzq + dAnchoMax
            '- Dibujar Rectangulo de Firmas
            Dim penAux0 As New XPen(XColors.Black, 0.5)
            ' The rounded border spans from the Y saved in dHeightMax before the signer rows down
            ' to the current cursor.
            gfx.DrawRoundedRectangle(penAux0, New XRect(dIniIzq, dHeightMax, dAnchoMax, dUbicY - dHeightMax), New XSize(13, 13))

            '- Agregar la proxima posición para la siguiente actividad
            dUbicY = dUbicY + (font.Height * (1 + dEspaciado))
        End If

        '-- Leyenda
        dHeightMax = font.Height * (1 + dEspaciado)
        ' dHeightMax is reused here as a single row height for the closing texts.
        dUbicY = dUbicY + (font.Height * dEspaciado)
        If dUbicY + dHeightMax * 3 > dPageHeight Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                          False, False, sError)
        End If

        ' The literal text "Chr(13)" in the INI legend becomes a line break. Legends longer than
        ' 100 characters get alignment 1 instead of 2.
        sCampo = pfwIni_LeerGrupo(sArchivoIni, "PDF", "Leyenda", "")
        If sCampo <> "" Then
            If dUbicY + dHeightMax * 10 > dPageHeight Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                              False, False, sError)
            End If
            dWidthMax = dAnchoMax
            dUbicDatX = dIniIzq

            sCampo = sCampo.Replace("Chr(13)", vbCrLf)

            Dim iAlinea As Long = IIf(sCampo.Length > 100, 1, 2)
            dWidthTot = pfPDF_Impresion(sCampo, dUbicDatX, dUbicY, dWidthMax, dHeightMax, iAlinea, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo, False, False, 15, False, 1)

            If dWidthTot > dUbicY Then
                dUbicY = dWidthTot + ((font.Height * dEspaciado) * 1.25)
            End If
        End If

        ' aDatosAdd1(0) is printed full width unless it is empty or "0".
        If aDatosAdd1(0) <> "" And aDatosAdd1(0) <> "0" Then
            sCampo = aDatosAdd1(0)

            dWidthMax = dAnchoMax
            dUbicDatX = dIniIzq
            dWidthTot = pfPDF_Impresion(sCampo, dUbicDatX, dUbicY, dWidthMax, dHeightMax, 2, 2, gfx, gfxPrev, font, XBrushes.Black, brushFondo, False, False, 1, False, 1)

            If dWidthTot > dUbicY Then
                dUbicY = dWidthTot + ((font.Height * dEspaciado) * 1.25)
            End If
        End If

        '- Cancelada
        If dUbicY + dHeightMax * 3 > dPageHeight Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato,
                          False, False, sError)
        End If

        sCampo = pfwIni_Leer(sArchivoIni, "PDF", "Cancelada", "")
        ' The red stamp is built from the uppercased document caption. "FACTURAS" becomes "FACTURA
        ' CANCELADA", captions containing "RECIBO" get " CANCELADO", and all others get "
        ' CANCELADA".
        If sCampo = "-1" Then
            sCampo = UCase(sTxtTipoDoc)
            If sCampo = "FACTURAS" Then
                sCampo = "FACTURA CANCELADA"
            ElseIf InStr(1, sCampo, "RECIBO", vbTextCompare) > 0 Then
                sCampo = sCampo & " CANCELADO"
            Else
                sCampo = sCampo & " CANCELADA"
            End If

            dWidthMax = dAnchoMax
            dUbicDatX = dIniIzq

            dWidthTot = pfPDF_Impresion(sCampo, dUbicDatX, dUbicY, dWidthMax, dHeightMax, 2, 2, gfx, gfxPrev, fontB, XBrushes.Red, brushFondo, False, False, 1, False, 1)

            If dWidthTot > dUbicY Then
                dUbicY = dWidthTot + ((font.Height * dEspaciado) * 1.25)
            End If
        End If
    End Sub

End Module
