' Lays out text fields on PDF pages with PdfSharp and writes a QR image for a document. Each
' layout function follows the same path. It first splits long words that contain no space into
' pieces that fit the column. It then lays the text out with a formatter on gfxPrev, using a white
' brush, to learn where the text ends. From that it derives a row height and a vertical offset,
' optionally fills a background, and only then draws on gfx. The X position moves forward through
' the ByRef dUbicX and the next Y is the return value, so callers chain calls by passing both into
' the next call.
Imports System.Runtime.InteropServices
Imports IO = System.IO
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Pdf

Partial Module modPDF

    ''' <summary>
    ''' Draws one text field in a box of width dAncho starting at (dUbicX, dUbicY), moves dUbicX by
    ''' dAncho and returns the Y where the next row should start. dAlto is the height of one line,
    ''' and iRenglonesMax and iRenglonesMin set the lines allowed for layout and the minimum box
    ''' height. When iRenglonesMax is 1, boRecortarTexto cuts the text to what fits. Since dUbicY is
    ''' passed by value, the caller sees the new Y only through the return value.
    ''' </summary>
    Private Function pfPDF_Impresion(sCampo As String, ByRef dUbicX As Double, dUbicY As Double, dAncho As Double, dAlto As Double _
                                     , iAlineacion1 As Long, iAlineacionV As Long _
                                     , gfx As XGraphics, gfxPrev As XGraphics, font1 As XFont, brush1 As XBrush, brushFondo As XBrush, boFondo1 As Boolean, boImpresion95p As Boolean, Optional iRenglonesMax As Long = 1, Optional boRecortarTexto As Boolean = False, Optional iRenglonesMin As Long = 1) As Double
        'iAlineacion1 , alineación del primer campo, 2 center, 3 Derecha
        Dim dAnchoImp As Double = dAncho
        ' With boImpresion95p the text is laid out in 95% of the column, leaving a margin inside
        ' the box, while the background and the X advance still use the full dAncho; e.g. dAncho
        ' 100 gives a text width of 95.
        If boImpresion95p = True Then
            dAnchoImp = dAncho * 0.95
        End If
        ' The layout rectangle allows the larger of iRenglonesMax and iRenglonesMin lines; e.g.
        ' dAlto 12, max 1 and min 3 give a height of 36.
        Dim dAltoImp As Double = dAlto * iRenglonesMax
        If iRenglonesMin > iRenglonesMax Then
            dAltoImp = dAlto * iRenglonesMin
        End If
        Dim gRect As XRect
        gRect = New XRect(dUbicX, dUbicY, dAnchoImp, dAltoImp)

        ' From here dAltoImp no longer holds the rectangle height but the minimum box height,
        ' iRenglonesMin font heights, which the computed row height may not go under.
        dAltoImp = font1.Height * iRenglonesMin

        Dim tf As New XTextFormatter(gfx)
        Dim tfPrev As New XTextFormatter(gfxPrev)
        ' Both formatters get the same alignment so the measuring pass wraps the text exactly as
        ' the real drawing will.
        Select Case iAlineacion1
            Case 2
                tf.Alignment = XParagraphAlignment.Center
                tfPrev.Alignment = XParagraphAlignment.Center

            Case 3
                tf.Alignment = XParagraphAlignment.Right
                tfPrev.Alignment = XParagraphAlignment.Right

            Case Else
                tf.Alignment = XParagraphAlignment.Left
                tfPrev.Alignment = XParagraphAlignment.Left

        End Select
        Dim textSize As XSize = gfx.MeasureString(sCampo, font1)
        ' InStr is 1-based and returns 0 when there is no space, so the split below runs only on a
        ' single word longer than 5 characters; text with spaces is left for the formatter to
        ' wrap.
        Dim iLong As Long = InStr(sCampo, " ", CompareMethod.Text)
        Dim sCampo2 As String = sCampo
        Dim dLine As Double = 0
        Dim dTextY As Double
        Dim dAltoImp2 As Double
        ' Removes one character at a time from the remaining piece until it fits dAncho, the full
        ' width rather than the 95% width, then places a break after it and continues on the rest.
        ' dLine holds the offset just past the last break. Example: a 20-character word whose
        ' first 12 characters fit gives iLong 12 and dLine 13, and sCampo becomes those 12
        ' characters, a newline and the last 8; measuring then resumes on the 8. With
        ' iRenglonesMax 1, sCampo is cut to the first piece instead. The loop stops once a piece
        ' would drop under 5 characters.
        If iLong = 0 And sCampo <> "" And sCampo.Length > 5 Then
            sCampo2 = sCampo
            textSize = gfx.MeasureString(sCampo2, font1)
            dLine = 0
            Do While textSize.Width > dAncho
                sCampo2 = Mid(sCampo2, 1, sCampo2.Length - 1)
                If sCampo2.Length < 5 Then
                    Exit Do
                End If
                textSize = gfx.MeasureString(sCampo2, font1)
                If textSize.Width <= dAncho Then
                    iLong = sCampo2.Length
                    iLong = iLong + dLine
                    dLine = iLong + 1
                    sCampo2 = Mid(sCampo, iLong + 1)
                    If iRenglonesMax = 1 Then
                        sCampo = Mid(sCampo, 1, iLong)
                    Else
                        sCampo = Mid(sCampo, 1, iLong) + vbNewLine + Mid(sCampo, iLong + 1)
                    End If
                    textSize = gfx.MeasureString(sCampo2, font1)
                End If
            Loop
        End If

        ' For a single line with boRecortarTexto, keeps the longest prefix that fits dAncho. As
        ' soon as a shortened copy fits, it becomes sCampo and the loop condition ends the loop.
        ' If no prefix of at least 5 characters fits, sCampo is left as it is.
        If sCampo <> "" And iRenglonesMax = 1 And sCampo.Length > 5 And boRecortarTexto = True Then
            sCampo2 = sCampo
            textSize = gfx.MeasureString(sCampo2, font1)
            dLine = 0
            Do While textSize.Width > dAncho
                sCampo2 = Mid(sCampo2, 1, sCampo2.Length - 1)
                If sCampo2.Length < 5 Then
                    Exit Do
                End If
                textSize = gfx.MeasureString(sCampo2, font1)
                If textSize.Width <= dAncho Then
                    sCampo = sCampo2
                    textSize = gfx.MeasureString(sCampo2, font1)
                End If
            Loop
        End If

        Dim dAnchoTab As Double = 0
        ' Measuring pass: the text is laid out on gfxPrev in white, and the returned value is used
        ' as the Y where the laid-out text ends; nothing is drawn on gfx yet.
        dTextY = tfPrev.DrawString(sCampo, font1, XBrushes.White, gRect)

        ' When the text ends below one line height, the box grows to the text height plus two
        ' spaced font heights. The offset becomes half of one spaced font height for centre
        ' alignment, or a whole one for bottom. Example: dUbicY 100, dAlto 12, text ending at 130
        ' and font1.Height*dEspaciado 10 give a box of 30 + 20 = 50 and offsets of 5 or 10.
        If dTextY > dUbicY + dAlto Then
            dAltoImp2 = (dTextY - dUbicY) + (font1.Height * dEspaciado * 2)
            If dAltoImp2 < dAltoImp Then
                dAltoImp2 = dAltoImp
            End If
            Select Case iAlineacionV    '1 arriba, 2 centro, 3 abajo
                Case 2
                    dAnchoTab = (font1.Height * dEspaciado) / 2
                Case 3
                    dAnchoTab = font1.Height * dEspaciado
            End Select
        Else
            ' When the text fits one line, the box keeps dAlto (or the iRenglonesMin floor). The
            ' text moves down by a third of the free space for centre alignment, or all of it for
            ' bottom. Example: dUbicY 100, dAlto 12 and text ending at 108 leave 4, giving offsets
            ' of 1.33 or 4.
            dAltoImp2 = dAlto
            If dAltoImp2 < dAltoImp Then
                dAltoImp2 = dAltoImp
            End If
            Select Case iAlineacionV          '1 arriba, 2 centro, 3 abajo
                Case 2
                    dAnchoTab = (dUbicY + dAlto - dTextY) / 3
                Case 3
                    dAnchoTab = dUbicY + dAlto - dTextY
            End Select
        End If
        ' Clamped so the text is never drawn above the top of the box.
        If dAnchoTab < 0 Then
            dAnchoTab = 0
        End If

        ' The background is filled before the text so the text stays on top, and it always spans
        ' the full dAncho, even with the 95% option.
        If boFondo1 = True Then
            gRect = New XRect(dUbicX, dUbicY, dAncho, dAltoImp2)

            gfx.DrawRectangle(brushFondo, gRect)

        End If


        gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAncho, dAltoImp2)
        If boImpresion95p = True Then
            gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAnchoImp, dAltoImp2)
        End If
        dTextY = tf.DrawString(sCampo, font1, brush1, gRect)
        ' The Y advances only when the drawn text ends below dUbicY, so empty text leaves Y
        ' unchanged while X still moves. With top alignment (1) the next row starts where the text
        ' ends; otherwise it starts below the full computed box.
        If dTextY > dUbicY Then
            If iAlineacionV <> 1 Then
                dUbicY = dUbicY + dAltoImp2
            Else
                dUbicY = dTextY
            End If
        End If
        ' dUbicX is the only ByRef position, so the caller's X moves to the next column here
        ' whatever was drawn.
        dUbicX = dUbicX + dAncho
        Return dUbicY

    End Function
    ''' <summary>
    ''' Draws a label (sCampo) and a value (sCampo2) side by side across two column widths, 2 *
    ''' dAncho in total, and returns the next Y while dUbicX moves past both. How the width is split
    ''' between the columns depends on the flags, checked in this order: boTitMayor, boTitMenor,
    ''' boImpresion95p, boTitCorto.
    ''' </summary>
    Private Function pfPDF_Impresion_CamposDer(sCampo As String, sCampo2 As String, ByRef dUbicX As Double, dUbicY As Double, dAncho As Double, dAlto As Double _
                    , iAlineacion1 As Long, iAlineacion2 As Long, iAlineacionV As Long _
                    , gfx As XGraphics, gfxPrev As XGraphics, font1 As XFont, font2 As XFont, brush1 As XBrush _
                    , brush2 As XBrush, brushFondo As XBrush, boFondo1 As Boolean, boFondo2 As Boolean, boImpresion95p As Boolean, Optional iRenglonesMax As Long = 1, Optional boTitMenor As Boolean = False _
                    , Optional boTitMayor As Boolean = False, Optional boTitCorto As Boolean = False) As Double

        'boTitMayor, el titulo es de mayor tamaño, y el campo de la derecha es de menor tamaño
        'boTitMenor, el titulo es de menor tamaño, y el campo de la derecha es de mayor tamaño
        Dim dAnchoIzq As Double = dAncho
        Dim dAnchoImp As Double = dAncho
        Dim dAnchoDer As Double = dAncho
        Dim dAnchoImp2 As Double = dAncho
        Dim dAltoImp As Double = dAlto
        ' Worked widths for dAncho 90: boTitMayor gives a 120 label (text 114) and a 60 value, and
        ' boTitMenor gives 60 (text 57) and 120. boTitCorto, reached only without boImpresion95p,
        ' gives 30 (text 28.5) and 150. boImpresion95p alone keeps 90 and 90, with each text at
        ' 85.5.
        If boTitMayor = True Then
            dAnchoIzq = dAnchoIzq * 4 / 3
            dAnchoDer = (dAncho * 2) - dAnchoIzq
            dAnchoImp = dAnchoIzq * 0.95
            dAnchoImp2 = dAnchoDer
        Else
            If boTitMenor = True Then
                dAnchoIzq = dAnchoIzq * 2 / 3
                dAnchoDer = (dAncho * 2) - dAnchoIzq
                dAnchoImp = dAnchoIzq * 0.95
                dAnchoImp2 = dAnchoDer
            Else
                If boImpresion95p = True Then
                    dAnchoImp = dAncho * 0.95
                    dAnchoImp2 = dAncho * 0.95
                Else
                    If boTitCorto = True Then
                        dAnchoIzq = dAncho / 3
                        dAnchoDer = (dAncho * 2) - dAnchoIzq
                        dAnchoImp = dAnchoIzq * 0.95
                        dAnchoImp2 = dAnchoDer
                    End If
                End If
            End If
        End If

        Dim gRect As XRect
        ' The measuring rectangle for the label uses the label's print width and allows
        ' iRenglonesMax lines.
        gRect = New XRect(dUbicX, dUbicY, dAnchoImp, dAlto * iRenglonesMax)

        Dim tf As New XTextFormatter(gfx)
        Dim tfPrev As New XTextFormatter(gfxPrev)
        Select Case iAlineacion1
            Case 2
                tf.Alignment = XParagraphAlignment.Center
                tfPrev.Alignment = XParagraphAlignment.Center

            Case 3
                tf.Alignment = XParagraphAlignment.Right
                tfPrev.Alignment = XParagraphAlignment.Right

            Case Else
                tf.Alignment = XParagraphAlignment.Left
                tfPrev.Alignment = XParagraphAlignment.Left

        End Select
        Dim textSize As XSize = gfx.MeasureString(sCampo, font1)
        Dim iLong As Long = InStr(sCampo, " ", CompareMethod.Text)
        Dim sCampo2_Temp As String = sCampo
        Dim dLine As Double = 0
        Dim dTextY1 As Double
        Dim dTextY2 As Double
        Dim dAnchoTab As Double = 0
        ' Same word splitting as pfPDF_Impresion, but each field is checked against its own print
        ' width and font: the label against dAnchoImp with font1, and the value below against
        ' dAnchoImp2 with font2.
        If iLong = 0 And sCampo <> "" And sCampo.Length > 5 Then
            sCampo2_Temp = sCampo
            textSize = gfx.MeasureString(sCampo2_Temp, font1)
            dLine = 0
            Do While textSize.Width > dAnchoImp
                sCampo2_Temp = Mid(sCampo2_Temp, 1, sCampo2_Temp.Length - 1)
                If sCampo2_Temp.Length < 5 Then
                    Exit Do
                End If
                textSize = gfx.MeasureString(sCampo2_Temp, font1)
                If textSize.Width <= dAnchoImp Then
                    iLong = sCampo2_Temp.Length
                    iLong = iLong + dLine
                    dLine = iLong + 1
                    sCampo2_Temp = Mid(sCampo, iLong + 1)
                    If iRenglonesMax = 1 Then
                        sCampo = Mid(sCampo, 1, iLong)
                    Else
                        sCampo = Mid(sCampo, 1, iLong) + vbNewLine + Mid(sCampo, iLong + 1)
                    End If
                    textSize = gfx.MeasureString(sCampo2_Temp, font1)
                End If
            Loop
        End If

        ' iLong is reused for the value, and the value's own space test decides whether it gets
        ' split.
        iLong = InStr(sCampo2, " ", CompareMethod.Text)
        If iLong = 0 And sCampo2 <> "" And sCampo2.Length > 5 Then
            sCampo2_Temp = sCampo2
            textSize = gfx.MeasureString(sCampo2_Temp, font2)
            dLine = 0
            Do While textSize.Width > dAnchoImp2
                sCampo2_Temp = Mid(sCampo2_Temp, 1, sCampo2_Temp.Length - 1)
                If sCampo2_Temp.Length < 5 Then
                    Exit Do
                End If
                textSize = gfx.MeasureString(sCampo2_Temp, font2)
                If textSize.Width <= dAnchoImp2 Then
                    iLong = sCampo2_Temp.Length
                    iLong = iLong + dLine
                    dLine = iLong + 1
                    sCampo2_Temp = Mid(sCampo2, iLong + 1)
                    If iRenglonesMax = 1 Then
                        sCampo2 = Mid(sCampo2, 1, iLong)
                    Else
                        sCampo2 = Mid(sCampo2, 1, iLong) + vbNewLine + Mid(sCampo2, iLong + 1)
                    End If
                    textSize = gfx.MeasureString(sCampo2_Temp, font2)
                End If
            Loop
        End If

        ' Both fields are measured on gfxPrev, with the value's rectangle starting at dUbicX +
        ' dAnchoIzq. The lower of the two end positions sets the shared row height, so both boxes
        ' line up.
        dTextY1 = tfPrev.DrawString(sCampo, font1, XBrushes.White, gRect)

        dTextY2 = tfPrev.DrawString(sCampo2, font2, XBrushes.White, New XRect(dUbicX + dAnchoIzq, dUbicY, IIf(boImpresion95p = True, dAnchoImp2, dAnchoDer), dAlto * iRenglonesMax))
        If dTextY2 > dTextY1 Then
            dTextY1 = dTextY2
        End If
        If dTextY1 > dUbicY + dAlto Then
            ' Height and offsets follow the rules of pfPDF_Impresion, based on font1's height even
            ' when the value uses font2, and without an iRenglonesMin floor.
            dAltoImp = (dTextY1 - dUbicY) + (font1.Height * dEspaciado * 2)
            Select Case iAlineacionV
                Case 2
                    dAnchoTab = (font1.Height * dEspaciado) / 2
                Case 3
                    dAnchoTab = font1.Height * dEspaciado
            End Select
        Else
            dAltoImp = dAlto
            Select Case iAlineacionV
                Case 2
                    dAnchoTab = (dUbicY + dAlto - dTextY1) / 3
                Case 3
                    dAnchoTab = dUbicY + dAlto - dTextY1
            End Select
        End If

        If dAnchoTab < 0 Then
            dAnchoTab = 0
        End If
        If boFondo1 = True Then
            ' The label background uses the print width when boTitMenor, boTitMayor or
            ' boImpresion95p is set, and the full left column otherwise.
            gRect = New XRect(dUbicX, dUbicY, IIf(boTitMenor = True Or boTitMayor = True Or boImpresion95p = True, dAnchoImp, dAnchoIzq), dAltoImp)
            gfx.DrawRectangle(brushFondo, gRect)
        End If

        gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAnchoImp, dAltoImp)

        dTextY1 = tf.DrawString(sCampo, font1, brush1, gRect)
        ' X moves by the full left column, not by the print width, so the value starts at the
        ' column boundary.
        dUbicX = dUbicX + dAnchoIzq

        ' Only tf gets the value's alignment, because both measuring passes have already run with
        ' iAlineacion1.
        Select Case iAlineacion2
            Case 2
                tf.Alignment = XParagraphAlignment.Center

            Case 3
                tf.Alignment = XParagraphAlignment.Right

            Case Else
                tf.Alignment = XParagraphAlignment.Left

        End Select
        gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAnchoDer, dAltoImp)
        ' With boFondo2, the value background covers the whole right column from the row top,
        ' ignoring the vertical offset.
        If boFondo2 = True Then
            gRect = New XRect(dUbicX, dUbicY, dAnchoDer, dAltoImp)
            gfx.DrawRectangle(brushFondo, gRect)
        End If

        If boImpresion95p = True Then
            gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAnchoImp2, dAltoImp)
        Else
            gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAnchoDer, dAltoImp)
        End If

        dTextY2 = tf.DrawString(sCampo2, font2, brush2, gRect)

        ' The Y advances by the shared height only when the value text ends below dUbicY; the
        ' label's result does not affect it.
        If dTextY2 > dUbicY Then
            dUbicY = dUbicY + dAltoImp
        End If
        ' The total X advance is dAnchoIzq + dAnchoDer, which equals 2 * dAncho in every mode.
        dUbicX = dUbicX + dAnchoDer

        Return dUbicY

    End Function

    ''' <summary>
    ''' Variant with explicit widths: the label takes dAncho1, then a gap of dSepara, then the value
    ''' takes dAncho2, so dUbicX ends at start + dAncho1 + dSepara + dAncho2. Here dAnchoIzq holds
    ''' the shared row height, not a width. Long unspaced words are always split onto new lines,
    ''' whatever iRenglonesMax is.
    ''' </summary>
    Private Function pfPDF_Impresion_CamposDer2(sCampo As String, sCampo2 As String, ByRef dUbicX As Double, dUbicY As Double, dAncho1 As Double, dAncho2 As Double, dSepara As Double, dAlto As Double _
                    , iAlineacion1 As Long, iAlineacion2 As Long, iAlineacionV As Long _
                    , gfx As XGraphics, gfxPrev As XGraphics, font1 As XFont, font2 As XFont, brush1 As XBrush _
                    , brush2 As XBrush, brushFondo As XBrush, boFondo1 As Boolean, boFondo2 As Boolean, boImpresion95p As Boolean, Optional iRenglonesMax As Long = 1) As Double

        Dim dAnchoIzq As Double = dAlto
        Dim dAnchoTab As Double = 0
        Dim gRect As XRect
        gRect = New XRect(dUbicX, dUbicY, dAncho1, dAlto * iRenglonesMax)
        Dim gRect2 As XRect
        ' gRect2 is the value's measuring rectangle, offset by the label width plus the gap.
        gRect2 = New XRect(dUbicX + dAncho1 + dSepara, dUbicY, dAncho2, dAlto * iRenglonesMax)

        Dim tf As New XTextFormatter(gfx)
        Dim tfPrev As New XTextFormatter(gfxPrev)
        Select Case iAlineacion1
            Case 2
                tf.Alignment = XParagraphAlignment.Center
                tfPrev.Alignment = XParagraphAlignment.Center

            Case 3
                tf.Alignment = XParagraphAlignment.Right
                tfPrev.Alignment = XParagraphAlignment.Right

            Case Else
                tf.Alignment = XParagraphAlignment.Left
                tfPrev.Alignment = XParagraphAlignment.Left

        End Select
        Dim textSize As XSize = gfx.MeasureString(sCampo, font1)
        Dim iLong As Long = InStr(sCampo, " ", CompareMethod.Text)
        Dim sCampo2_Tmp As String = sCampo
        Dim dLine As Double = 0
        ' Same splitting as the multi-line case of pfPDF_Impresion, with the label checked against
        ' dAncho1 and font1; the next block checks the value against dAncho2 and font2.
        If iLong = 0 And sCampo <> "" And sCampo.Length > 5 Then
            sCampo2_Tmp = sCampo
            textSize = gfx.MeasureString(sCampo2_Tmp, font1)
            dLine = 0
            Do While textSize.Width > dAncho1
                sCampo2_Tmp = Mid(sCampo2_Tmp, 1, sCampo2_Tmp.Length - 1)
                If sCampo2_Tmp.Length < 5 Then
                    Exit Do
                End If
                textSize = gfx.MeasureString(sCampo2_Tmp, font1)
                If textSize.Width <= dAncho1 Then
                    iLong = sCampo2_Tmp.Length
                    iLong = iLong + dLine
                    dLine = iLong + 1
                    sCampo2_Tmp = Mid(sCampo, iLong + 1)
                    sCampo = Mid(sCampo, 1, iLong) + vbNewLine + Mid(sCampo, iLong + 1)
                    textSize = gfx.MeasureString(sCampo2_Tmp, font1)
                End If
            Loop
        End If

        iLong = InStr(sCampo2, " ", CompareMethod.Text)
        If iLong = 0 And sCampo2 <> "" And sCampo2.Length > 5 Then
            sCampo2_Tmp = sCampo2
            textSize = gfx.MeasureString(sCampo2_Tmp, font2)
            dLine = 0
            Do While textSize.Width > dAncho2
                sCampo2_Tmp = Mid(sCampo2_Tmp, 1, sCampo2_Tmp.Length - 1)
                If sCampo2_Tmp.Length < 5 Then
                    Exit Do
                End If
                textSize = gfx.MeasureString(sCampo2_Tmp, font2)
                If textSize.Width <= dAncho2 Then
                    iLong = sCampo2_Tmp.Length
                    iLong = iLong + dLine
                    dLine = iLong + 1
                    sCampo2_Tmp = Mid(sCampo2, iLong + 1)
                    sCampo2 = Mid(sCampo2, 1, iLong) + vbNewLine + Mid(sCampo2, iLong + 1)
                    textSize = gfx.MeasureString(sCampo2_Tmp, font2)
                End If
            Loop
        End If

        Dim dTextY1 As Double
        ' Both measurements here lay out the label, so the first height and vertical offset come
        ' from the label alone.
        dTextY1 = tfPrev.DrawString(sCampo, font1, XBrushes.White, gRect)

        Dim dTextY2 As Double
        dTextY2 = tfPrev.DrawString(sCampo, font1, XBrushes.White, gRect)
        If dTextY2 > dTextY1 Then
            dTextY1 = dTextY2
        End If
        If dTextY1 > dUbicY + dAlto Then
            dAnchoIzq = (dTextY1 - dUbicY) + (font1.Height * dEspaciado * 2)
            Select Case iAlineacionV
                Case 2
                    dAnchoTab = (font1.Height * dEspaciado) / 2
                Case 3
                    dAnchoTab = font1.Height * dEspaciado
            End Select
        Else
            dAnchoIzq = dAlto
            Select Case iAlineacionV
                Case 2
                    dAnchoTab = (dUbicY + dAlto - dTextY1) / 3
                Case 3
                    dAnchoTab = dUbicY + dAlto - dTextY1
            End Select
        End If

        If dAnchoTab < 0 Then
            dAnchoTab = 0
        End If
        ' The second pass measures the value in gRect2 and the label again. If the taller one
        ' overflows one line and the label's end Y exceeds the current height value, the height is
        ' recomputed from the taller one. The vertical offset set earlier is kept.
        dTextY1 = tfPrev.DrawString(sCampo2, font2, XBrushes.White, gRect2)
        dTextY2 = tfPrev.DrawString(sCampo, font1, XBrushes.White, gRect)

        If dTextY2 > dTextY1 Then
            dTextY1 = dTextY2
        End If
        If dTextY1 > dUbicY + dAlto Then
            If dTextY2 > dAnchoIzq Then
                dAnchoIzq = (dTextY1 - dUbicY) + (font1.Height * dEspaciado * 2)
            End If
        End If

        If dAnchoTab < 0 Then
            dAnchoTab = 0
        End If

        ' Backgrounds start at the row top and span the column widths, while the text rectangles
        ' start lower by dAnchoTab.
        If boFondo1 = True Then
            gRect = New XRect(dUbicX, dUbicY, dAncho1, dAnchoIzq)
            gfx.DrawRectangle(brushFondo, gRect)
        End If

        gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAncho1, dAnchoIzq)
        dTextY1 = tf.DrawString(sCampo, font1, brush1, gRect)

        ' X skips the gap dSepara so the value starts after it.
        dUbicX = dUbicX + (dAncho1 + dSepara)

        Select Case iAlineacion2
            Case 2
                tf.Alignment = XParagraphAlignment.Center

            Case 3
                tf.Alignment = XParagraphAlignment.Right

            Case Else
                tf.Alignment = XParagraphAlignment.Left

        End Select
        gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAncho2, dAnchoIzq)
        If boFondo2 = True Then
            gRect = New XRect(dUbicX, dUbicY, dAncho2, dAnchoIzq)
            gfx.DrawRectangle(brushFondo, gRect)
        End If

        gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAncho2, dAnchoIzq)
        dTextY1 = tf.DrawString(sCampo2, font2, brush2, gRect)

        ' As in pfPDF_Impresion_CamposDer, the Y advances only when the value text ends below
        ' dUbicY.
        If dTextY1 > dUbicY Then
            dUbicY = dUbicY + dAnchoIzq
        End If
        dUbicX = dUbicX + dAncho2

        Return dUbicY

    End Function


    ''' <summary>
    ''' Draws a label and, below it, a value in the same column of width dAncho, returns the Y under
    ''' the value and moves dUbicX by dAncho. Each part gets its own height and vertical offset,
    ''' computed as in pfPDF_Impresion with font1's height for both. iRenglonesMax defaults to 2
    ''' here, so each measuring rectangle allows two lines.
    ''' </summary>
    Private Function pfPDF_Impresion_CamposAbajo(sCampo As String, sCampo2 As String, ByRef dUbicX As Double, dUbicY As Double, dAncho As Double, dAlto As Double _
                                                 , iAlineacion1 As Long, iAlineacion2 As Long, iAlineacionV As Long _
                                                 , gfx As XGraphics, gfxPrev As XGraphics, font1 As XFont, font2 As XFont, brush1 As XBrush _
                                                 , brush2 As XBrush, brushFondo As XBrush, boFondo1 As Boolean, boFondo2 As Boolean, boImpresion95p As Boolean, Optional iRenglonesMax As Long = 2 _
                                                 , Optional boSombraFondo2 As Boolean = False) As Double

        Dim dAnchoImp As Double = dAncho
        Dim dAltoImp As Double = dAlto

        Dim dAnchoTab As Double = 0

        ' The 95% width narrows only the value's text; the label is drawn at the full dAncho.
        If boImpresion95p = True Then
            dAnchoImp = dAncho * 0.95
        End If

        Dim gRect As XRect
        gRect = New XRect(dUbicX, dUbicY, dAncho, dAlto * iRenglonesMax)


        Dim tf As New XTextFormatter(gfx)
        Dim tfPrev As New XTextFormatter(gfxPrev)
        Select Case iAlineacion1
            Case 2
                tf.Alignment = XParagraphAlignment.Center
                tfPrev.Alignment = XParagraphAlignment.Center

            Case 3
                tf.Alignment = XParagraphAlignment.Right
                tfPrev.Alignment = XParagraphAlignment.Right

            Case Else
                tf.Alignment = XParagraphAlignment.Left
                tfPrev.Alignment = XParagraphAlignment.Left

        End Select
        Dim textSize As XSize = gfx.MeasureString(sCampo, font1)
        Dim iLong As Long = InStr(sCampo, " ", CompareMethod.Text)
        Dim sCampo2_Temp As String = sCampo
        Dim dLine As Double = 0
        ' Both fields are split against the full dAncho, always with line breaks rather than
        ' truncation.
        If iLong = 0 And sCampo <> "" And sCampo.Length > 5 Then
            sCampo2_Temp = sCampo
            textSize = gfx.MeasureString(sCampo2_Temp, font1)
            dLine = 0
            Do While textSize.Width > dAncho
                sCampo2_Temp = Mid(sCampo2_Temp, 1, sCampo2_Temp.Length - 1)
                If sCampo2_Temp.Length < 5 Then
                    Exit Do
                End If
                textSize = gfx.MeasureString(sCampo2_Temp, font1)
                If textSize.Width <= dAncho Then
                    iLong = sCampo2_Temp.Length
                    iLong = iLong + dLine
                    dLine = iLong + 1
                    sCampo2_Temp = Mid(sCampo, iLong + 1)
                    sCampo = Mid(sCampo, 1, iLong) + vbNewLine + Mid(sCampo, iLong + 1)
                    textSize = gfx.MeasureString(sCampo2_Temp, font1)
                End If
            Loop
        End If

        iLong = InStr(sCampo2, " ", CompareMethod.Text)
        If iLong = 0 And sCampo2 <> "" And sCampo2.Length > 5 Then
            sCampo2_Temp = sCampo2
            textSize = gfx.MeasureString(sCampo2_Temp, font2)
            dLine = 0
            Do While textSize.Width > dAncho
                sCampo2_Temp = Mid(sCampo2_Temp, 1, sCampo2_Temp.Length - 1)
                If sCampo2_Temp.Length < 5 Then
                    Exit Do
                End If
                textSize = gfx.MeasureString(sCampo2_Temp, font2)
                If textSize.Width <= dAncho Then
                    iLong = sCampo2_Temp.Length
                    iLong = iLong + dLine
                    dLine = iLong + 1
                    sCampo2_Temp = Mid(sCampo2, iLong + 1)
                    sCampo2 = Mid(sCampo2, 1, iLong) + vbNewLine + Mid(sCampo2, iLong + 1)
                    textSize = gfx.MeasureString(sCampo2_Temp, font2)
                End If
            Loop
        End If

        Dim dTextY As Double
        dTextY = tfPrev.DrawString(sCampo, font1, XBrushes.White, gRect)

        If dTextY > dUbicY + dAlto Then
            dAltoImp = (dTextY - dUbicY) + (font1.Height * dEspaciado * 2)
            Select Case iAlineacionV
                Case 2
                    dAnchoTab = (font1.Height * dEspaciado) / 2
                Case 3
                    dAnchoTab = font1.Height * dEspaciado
            End Select
        Else
            dAltoImp = dAlto
            Select Case iAlineacionV
                Case 2
                    dAnchoTab = (dUbicY + dAlto - dTextY) / 3
                Case 3
                    dAnchoTab = dUbicY + dAlto - dTextY
            End Select
        End If

        If dAnchoTab < 0 Then
            dAnchoTab = 0
        End If

        If boFondo1 = True Then
            gRect = New XRect(dUbicX, dUbicY, dAncho, dAltoImp)
            gfx.DrawRectangle(brushFondo, gRect)
        End If

        gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAncho, dAltoImp)
        dTextY = tf.DrawString(sCampo, font1, brush1, gRect)
        ' A quarter of a spaced font1 height separates the label from the value. E.g. with
        ' font1.Height*dEspaciado 10, a label box of 12 starting at 100 puts the value at 114.5.
        ' Empty label text leaves Y unchanged, so the value starts where the label would have.
        If dTextY > dUbicY Then
            dUbicY = dUbicY + dAltoImp + (font1.Height * dEspaciado * 0.25)
        End If

        Select Case iAlineacion2
            Case 2
                tf.Alignment = XParagraphAlignment.Center
                tfPrev.Alignment = XParagraphAlignment.Center

            Case 3
                tf.Alignment = XParagraphAlignment.Right
                tfPrev.Alignment = XParagraphAlignment.Right

            Case Else
                tf.Alignment = XParagraphAlignment.Left
                tfPrev.Alignment = XParagraphAlignment.Left

        End Select

        ' The value is measured at the new dUbicY, so its end Y is compared against the shifted
        ' row.
        gRect = New XRect(dUbicX, dUbicY, dAncho, dAlto * iRenglonesMax)

        dTextY = tfPrev.DrawString(sCampo2, font2, XBrushes.White, gRect)

        If dTextY > dUbicY + dAlto Then
            dAltoImp = (dTextY - dUbicY) + (font1.Height * dEspaciado * 2)
            Select Case iAlineacionV
                Case 2
                    dAnchoTab = (font1.Height * dEspaciado) / 2
                Case 3
                    dAnchoTab = font1.Height * dEspaciado
            End Select
        Else
            dAltoImp = dAlto
            Select Case iAlineacionV
                Case 2
                    dAnchoTab = (dUbicY + dAlto - dTextY) / 3
                Case 3
                    dAnchoTab = dUbicY + dAlto - dTextY
            End Select
        End If

        If dAnchoTab < 0 Then
            dAnchoTab = 0
        End If

        gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAncho, dAltoImp)
        ' boFondo2 takes precedence. boSombraFondo2 applies only without it and fills with a brush
        ' that ConvertToRbg builds from a fixed colour string, instead of brushFondo.
        If boFondo2 = True Then
            gRect = New XRect(dUbicX, dUbicY, dAncho, dAltoImp)
            gfx.DrawRectangle(brushFondo, gRect)
        ElseIf boSombraFondo2 = True Then
            gRect = New XRect(dUbicX, dUbicY, dAncho, dAltoImp)
            Dim brushSombraFondo As XBrush = ConvertToRbg("#7FFFD4")
            gfx.DrawRectangle(brushSombraFondo, gRect)
        End If

        gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAncho, dAltoImp)
        If boImpresion95p = True Then
            gRect = New XRect(dUbicX, dUbicY + dAnchoTab, dAnchoImp, dAltoImp)
        End If
        dTextY = tf.DrawString(sCampo2, font2, brush2, gRect)

        If dTextY > dUbicY Then
            dUbicY = dUbicY + dAltoImp
        End If
        dUbicX = dUbicX + dAncho

        Return dUbicY

    End Function

    ''' <summary>
    ''' Writes a QR image of sDatos to the path pfw_Archivo_ExtCambia gives for sArchivoPDF with
    ''' "bmp", and returns the path of the image it tried to create. If writing there fails, it
    ''' retries with the same file name in the folder of sArchivoIni and returns that path on
    ''' success. Errors are only collected into sError. The message box appears only when both
    ''' attempts fail, and the returned path is then still the first one.
    ''' </summary>
    Private Function pfPDF_CBB(sArchivoPDF As String, sDatos As String) As String
        Dim sError As String = "Error al generar el archivo CBB (net)" & vbNewLine
        Dim sArchivoImagen As String = pfw_Archivo_ExtCambia(sArchivoPDF, "bmp")
        ' An existing image is removed first; a failed delete is recorded but does not stop
        ' generation.
        If IO.File.Exists(sArchivoImagen) = True Then
            Try
                IO.File.Delete(sArchivoImagen)
            Catch ex As Exception
                sError = sError & String.Format("{0} Error al borrar el archivo: {1}", vbNewLine, sArchivoImagen)
            End Try
        End If
        Try
            FastQRCode(sDatos, sArchivoImagen)
        Catch ex As Exception
            sError = sError & String.Format("{0} {1}Datos: {2}", ex.Message, vbNewLine, sDatos)
            ' The fallback location combines only the directory of sArchivoIni with the image's
            ' file name.
            Dim sArchivoProg As String = IO.Path.Combine(IO.Path.GetDirectoryName(sArchivoIni), IO.Path.GetFileName(sArchivoImagen))
            Try
                FastQRCode(sDatos, sArchivoProg)
                sArchivoImagen = sArchivoProg
            Catch ex2 As Exception
                sError = sError & String.Format("{0} Error2: {1}", vbNewLine, ex2.Message)
                ' This message also carries the deletion error and the first exception, since
                ' sError has been collecting them.
                MsgBox(sError, vbCritical + vbOKOnly, "Creación de CFDI")
            End Try
        End Try
        Return sArchivoImagen
    End Function


End Module
