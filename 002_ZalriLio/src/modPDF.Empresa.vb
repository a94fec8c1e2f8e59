' Draws the issuer header at the top of a PDFsharp page: up to two logos, the commercial name, the
' issuer name, RFC and CURP, and lines that depend on the format code and module flags, with every
' value read from the INI file through pfwIni_Leer. pfPDF_Empresa first lays out the text in a
' column that leaves room for the logos, moving the shared ByRef dUbicY down after each line. It
' then calls pfPDF_Logotipos to fit the images into the reserved columns. Finally it leaves dUbicY
' below whichever ends lower, the text or the logos. When it is not the first section it inserts a
' page and replaces gfx, so callers must go on with the returned pdfPagina and gfx.
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Pdf

Partial Module modPDF


    ''' <summary>
    ''' sError is set before each phase and is not cleared at the end, so on return it holds the
    ''' message of the last phase entered. Format 61 draws every text line twice, in the left and
    ''' right halves of the page. Format 62 puts the logo in a band above the text. Format 59 adds
    ''' the Registro Patronal line.
    ''' </summary>
    Private Sub pfPDF_Empresa(ByVal pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics,
                              gfxPrev As XGraphics,
                              ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double,
                              iLetra As Long, fFact As Date, sManejoEM As String, iFormato As Long,
                              ByVal boInicio As Boolean, ByVal boRetencion As Boolean, ByRef sError As String)

        Dim sSeccion As String = IIf(boRetencion, "Emisor", "EMISOR")

        sError = "Error al exportar los datos de la empresa - Logotipo(s)"
        If boMostrarProceso Then pfaProceso("Exportando los datos de la empresa - Logotipo(s)", False)
        If boInicio Then
            If boMostrarProceso Then pfaProceso(5)
        Else
            ' iPagina is the insertion index and is advanced after use. Disposing the previous
            ' XGraphics closes drawing on its page before a new one is bound to the inserted page.
            pdfPagina = pdfDoc.InsertPage(iPagina)
            pdfPagina.Size = PageSize.Letter
            gfx.Dispose()
            gfx = XGraphics.FromPdfPage(pdfPagina)
            iPagina += 1
        End If
        ' Text starts 2.5% down the page. On a Letter page of 792 pt that is 19.8 pt.
        dUbicY = pdfPagina.Height
        dUbicY *= 0.025

        Dim dUbicY2 As Double = 0
        Dim sLogo2 As String = ""
        Dim sLogo As String = pfwIni_Leer(sArchivoIni, "PDF", "Logo", "")
        Dim sTG As String = "0.18"

        ' In format 62 with a logo, the text moves a further 8.5% of the page down (67.32 pt on
        ' Letter). sLogo is cleared so the text keeps the full width, and the logo is drawn later
        ' in that top band.
        If iFormato = 62 AndAlso sLogo <> "" Then
            dUbicY2 = pdfPagina.Height
            dUbicY += dUbicY2 * 0.085
            dUbicY2 = 0
            sLogo = ""
        ElseIf iFormato = 61 Then
            sLogo = ""
        End If
        Dim boLogo As Boolean = (sLogo <> "")
        Dim dIniIzq1 As Double = dIniIzq
        Dim dAnchoMax1 As Double = dAnchoMax
        ' Format 61 never has a logo, so each copy of the text gets exactly half of the width.
        If iFormato = 61 Then
            dAnchoMax1 = dAnchoMax / 2
        End If
        ' The first logo's column defaults to 18% of the width, and Logo_Ancho can replace it with
        ' another fraction.
        If boLogo Then
            dAnchoMax1 = dAnchoMax * 0.18
            sTG = pfwIni_Leer(sArchivoIni, "PDF", "Logo_Ancho", "")
            If sTG <> "" AndAlso sTG <> "0.18" AndAlso sTG <> "0.180" Then
                dAnchoMax1 = (dAnchoMax * CDbl(sTG))
            End If
            sLogo2 = pfwIni_Leer(sArchivoIni, "PDF", "Logo2", "")
            If iFormato = 61 Then
                sLogo2 = ""
            End If
            Dim sLogo2T As String = pfwIni_Leer(sArchivoIni, "PDF", "Logo2T", "")
            Dim dLogo2 As Double = dAnchoMax1 / dAnchoMax
            ' The second-logo fraction is clamped to 0.1–0.35. When Logo2T is missing or not
            ' numeric, dLogo2 starts from the first logo's column fraction.
            If sLogo2T <> "" And IsNumeric(sLogo2T) Then
                dLogo2 = CDbl(sLogo2T)
            End If
            If dLogo2 < 0.1 Then dLogo2 = 0.1
            If dLogo2 > 0.35 Then dLogo2 = 0.35

            ' With a second logo, equal columns are reserved on both sides. Example: dAnchoMax 500
            ' and Logo2T 0.2 leave the text 300 wide, starting 100 in. With only the default first
            ' logo, the text starts 90 in and is 410 wide.
            If sLogo2 <> "" Then
                dAnchoMax1 = dAnchoMax * dLogo2
                dIniIzq1 = dIniIzq + dAnchoMax1
                dAnchoMax1 = dAnchoMax - (dAnchoMax1 * 2)
            Else
                dIniIzq1 = dIniIzq + dAnchoMax1
                dAnchoMax1 = dAnchoMax - dAnchoMax1
            End If
        Else
            sLogo2 = ""
        End If

        sError = "Error al exportar los datos de la empresa"
        If boMostrarProceso Then pfaProceso("Exportando los datos de la empresa", False)
        If boInicio And boMostrarProceso Then pfaProceso(5)

        ' The heading font is four points larger than iLetra, or two points larger in format 61.
        Dim fFont As New XFont("Arial", iLetra + IIf(iFormato = 61, 2, 4), XFontStyle.Bold)
        ' Each box is two lines tall plus the module spacing, so a name can wrap once inside it.
        Dim dAlturaR As Double = fFont.Height * (2 + dEspaciado)
        Dim rFormato As New XRect(dIniIzq1, dUbicY, dAnchoMax1, dAlturaR)
        Dim formato As New XTextFormatter(gfx)
        Dim sDes As String
        Dim dTexto As Double

        sDes = pfwIni_Leer(sArchivoIni, "PDF", "NomComercial", "")
        If iFormato = 61 Then
            sDes = ""
        End If
        If sDes <> "" Then
            formato.Alignment = XParagraphAlignment.Center
            dTexto = formato.DrawString(sDes, fFont, XBrushes.Navy, rFormato)
            ' The formatter's returned value becomes the new vertical position, plus spacing, only
            ' when it lies below the current one.
            If dTexto > dUbicY Then
                dUbicY = dTexto + (fFont.Height * dEspaciado)
            End If
        End If

        ' sSeccion is "Emisor" for retention documents and "EMISOR" otherwise. The name is drawn
        ' even when it is empty.
        sDes = pfwIni_Leer(sArchivoIni, sSeccion, "nombre", "")
        rFormato = New XRect(dIniIzq1, dUbicY, dAnchoMax1, dAlturaR)
        formato.Alignment = XParagraphAlignment.Center
        dTexto = formato.DrawString(sDes, fFont, XBrushes.Navy, rFormato)
        If iFormato = 61 Then
            ' The second copy is shifted by half of the full width, not by dAnchoMax1, so it lands
            ' in the right half.
            rFormato = New XRect(dIniIzq1 + dAnchoMax / 2, dUbicY, dAnchoMax1, dAlturaR)
            formato.Alignment = XParagraphAlignment.Center
            dTexto = formato.DrawString(sDes, fFont, XBrushes.Navy, rFormato)
        End If
        If dTexto > dUbicY Then
            dUbicY = dTexto + (fFont.Height * dEspaciado)
        End If

        fFont = New XFont("Arial", iLetra + IIf(iFormato = 61, 1, 3), XFontStyle.Regular)
        dAlturaR = fFont.Height * (1 + dEspaciado)

        ' The RFC label is always written, even when the value is empty. The CURP is appended only
        ' when present. sLogo serves here as a scratch variable.
        sDes = pfwIni_Leer(sArchivoIni, sSeccion, "rfc", "")
        If iFormato = 61 Then
            sDes = "R.F.C. del Emisor: " & sDes
        Else
            sDes = "R.F.C. : " & sDes
        End If
        sLogo = pfwIni_Leer(sArchivoIni, sSeccion, "curp", "")
        If sLogo <> "" Then
            sDes &= "    CURP: " & sLogo
        End If

        ' gfx.DrawString does not wrap, so the RFC and CURP must fit on one line. The box is one
        ' line tall and XStringFormats.Center centers the text in it both ways.
        gfx.DrawString(sDes, fFont, XBrushes.Black,
            New XRect(dIniIzq1, dUbicY, dAnchoMax1, dAlturaR), XStringFormats.Center)
        If iFormato = 61 Then
            gfx.DrawString(sDes, fFont, XBrushes.Black,
                New XRect(dIniIzq1 + dAnchoMax / 2, dUbicY, dAnchoMax1, dAlturaR), XStringFormats.Center)
        End If
        ' This line did not go through the formatter, so the position advances by exactly one box
        ' height.
        dUbicY += dAlturaR

        ' Format 61 ends with a fixed title and legend, each drawn in both halves, instead of the
        ' fiscal details.
        If iFormato = 61 Then
            dUbicY += (dAlturaR * 0.5)

            fFont = New XFont("Arial", iLetra, XFontStyle.Bold)
            dAlturaR = fFont.Height * (2 + dEspaciado)

            sDes = "Recibo de entrega de CFDI"
            rFormato = New XRect(dIniIzq1, dUbicY, dAnchoMax1, dAlturaR)
            formato.Alignment = XParagraphAlignment.Center
            dTexto = formato.DrawString(sDes, fFont, XBrushes.Black, rFormato)
            rFormato = New XRect(dIniIzq1 + dAnchoMax / 2, dUbicY, dAnchoMax1, dAlturaR)
            formato.Alignment = XParagraphAlignment.Center
            dTexto = formato.DrawString(sDes, fFont, XBrushes.Black, rFormato)
            If dTexto > dUbicY Then
                dUbicY = dTexto + (fFont.Height * (dEspaciado + 0.2))
            End If

            fFont = New XFont("Arial", iLetra - 2, XFontStyle.Regular)
            dAlturaR = fFont.Height * (2 + dEspaciado)

            sDes = "según regla miscelánea I.2.7.5.2 de 2014"
            rFormato = New XRect(dIniIzq1, dUbicY, dAnchoMax1, dAlturaR)
            formato.Alignment = XParagraphAlignment.Center
            dTexto = formato.DrawString(sDes, fFont, XBrushes.Black, rFormato)
            rFormato = New XRect(dIniIzq1 + dAnchoMax / 2, dUbicY, dAnchoMax1, dAlturaR)
            formato.Alignment = XParagraphAlignment.Center
            dTexto = formato.DrawString(sDes, fFont, XBrushes.Black, rFormato)
            If dTexto > dUbicY Then
                dUbicY = dTexto + (fFont.Height * (dEspaciado + 0.2))
            End If

            ' Leaves one further box height of blank space below the legend.
            dUbicY += (dAlturaR * 1)
        Else
            fFont = New XFont("Arial", iLetra + 1, XFontStyle.Regular)
            dAlturaR = fFont.Height * (2 + dEspaciado)

            sDes = pfwIni_Leer(sArchivoIni, sSeccion, "RegimenFiscal", "")
            ' When boRE_CFDI is False, the "Régimen Fiscal" label is printed even with an empty
            ' value.
            If sDes <> "" Or boRE_CFDI = False Then
                sDes = "Régimen Fiscal: " & pfcSAT_RegimenFiscal(sDes)
                rFormato = New XRect(dIniIzq1, dUbicY, dAnchoMax1, dAlturaR)
                formato.Alignment = XParagraphAlignment.Center
                dTexto = formato.DrawString(sDes, fFont, XBrushes.Black, rFormato)
                If dTexto > dUbicY Then
                    dUbicY = dTexto + (fFont.Height * (dEspaciado + 0.2))
                End If
            End If

            Dim iRenObs As Long
            Dim sAux1 As String
            If iFormato = 59 Then
                If boNomina_12 Then
                    sDes = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM1_Emisor", "")
                Else
                    sDes = pfwIni_LeerGrupo(sArchivoIni, "Nomina", "Nomina1", "")
                End If
                fFont = New XFont("Arial", iLetra + 1, XFontStyle.Regular)
                dAlturaR = fFont.Height * (2 + dEspaciado)
                Dim sAux() As String = Split(sDes, "||", -1, CompareMethod.Text)
                ' The line is printed only when the group splits into more than two fields and the
                ' second field is not all zeros. "a||0000||b" is skipped and "a||A123||b" prints
                ' "A123".
                If sAux.Length > 2 AndAlso Replace(sAux(1), "0", "", 1, -1, CompareMethod.Text) <> "" Then
                    sDes = "Registro Patronal: " & sAux(1)
                    rFormato = New XRect(dIniIzq1, dUbicY, dAnchoMax1, dAlturaR)
                    formato.Alignment = XParagraphAlignment.Center
                    dTexto = formato.DrawString(sDes, fFont, XBrushes.Black, rFormato)
                    If dTexto > dUbicY Then
                        dUbicY = dTexto + (fFont.Height * (dEspaciado + 0.2))
                    End If
                End If
                sAux = Nothing
            End If

            fFont = New XFont("Arial", iLetra, XFontStyle.Regular)

            iRenObs = 0
            sLogo = pfwIni_Leer(sArchivoIni, "EMISOR", "IncDom", "")
            ' The address is shown when none of the three document flags is set, or when IncDom
            ' holds exactly "IncDom".
            If (boNomina_12 = False And boCFDI33 = False And boRE_CFDI = False) Or (sLogo = "IncDom") Then
                sDes = "Domicilio: " & pfrEF_Domicilio(sArchivoIni, 1, True, iRenObs)
                ' The box height is iRenObs + 1 lines plus spacing, using the value iRenObs has
                ' after the pfrEF_Domicilio call.
                dAlturaR = fFont.Height * (iRenObs + 1 + dEspaciado)
                rFormato = New XRect(dIniIzq1, dUbicY, dAnchoMax1, dAlturaR)
                formato.Alignment = XParagraphAlignment.Center
                dTexto = formato.DrawString(sDes, fFont, XBrushes.Black, rFormato)
                If dTexto > dUbicY Then
                    dUbicY = dTexto + (fFont.Height * dEspaciado)
                End If
            End If
            Dim fFont1 As XFont

            ' This block reuses the current dAlturaR. The folio is padded to three digits, so
            ' series "A" with folio 7 gives "A-007". An empty or non-numeric folio is printed
            ' as it is.
            If boPA_CFDI Then
                fFont1 = New XFont("Arial", iLetra + 1, XFontStyle.Bold)
                sLogo = pfwIni_Leer(sArchivoIni, "ACE", "TipoDocTxt", "")
                sAux1 = pfwIni_Leer(sArchivoIni, "Comprobante", "Serie", "")
                sLogo = sLogo & "  " & IIf(sAux1 <> "", sAux1 & "-", "")
                sAux1 = pfwIni_Leer(sArchivoIni, "Comprobante", "Folio", "")
                sDes = sLogo & If(IsNumeric(sAux1), Format(CLng(sAux1), "000"), sAux1)
                rFormato = New XRect(dIniIzq1, dUbicY, dAnchoMax1, dAlturaR)
                formato.Alignment = XParagraphAlignment.Center
                dTexto = formato.DrawString(sDes, fFont1, XBrushes.Black, rFormato)
                If dTexto > dUbicY Then
                    dUbicY = dTexto + (fFont.Height * (dEspaciado + 0.2))
                End If
            End If

            ' ecalle is read before sSeccion may switch to "Comprobante". The street check
            ' therefore uses the issuer section, while LugarExpedicion comes from the Comprobante
            ' section in CFDI 3.3.
            sDes = pfwIni_Leer(sArchivoIni, sSeccion, "ecalle", "")
            If boCFDI33 Then sSeccion = "Comprobante"
            If sDes <> "" Then
                ' Mid is 1-based and returns an empty string when sManejoEM is shorter than 73
                ' characters, so the plain "Expedido en" wording is used then. "LF" or "MF" adds
                ' the invoice date.
                If Mid(sManejoEM, 73, 2) = "LF" Or Mid(sManejoEM, 73, 2) = "MF" Then
                    sDes = "Lugar y Fecha de expedición : " & pfrEF_Domicilio(sArchivoIni, 2, False, iRenObs) & " a " & pffFecha(fFact, "FSL", True)
                Else
                    sDes = "Expedido en: " & pfrEF_Domicilio(sArchivoIni, 2, False, iRenObs)
                End If
            Else
                If Mid(sManejoEM, 73, 2) = "LF" Or Mid(sManejoEM, 73, 2) = "MF" Then
                    sDes = "Lugar y Fecha de expedición : " & pfwIni_Leer(sArchivoIni, sSeccion, "LugarExpedicion", "") &
                        " a " & pffFecha(fFact, "FSL", True)
                Else
                    sDes = "Expedido en" & IIf(boNomina_12 Or boCFDI33, " el C.P. ", ": ") &
                        pfwIni_Leer(sArchivoIni, sSeccion, "LugarExpedicion", "")
                    ' Setting iRenObs to 1 makes the box below two lines tall. The other branches
                    ' keep the value from the last pfrEF_Domicilio call, or 0.
                    iRenObs = 1
                End If
            End If

            ' Right alignment stays set on the formatter and is not reset afterwards in this
            ' method.
            formato.Alignment = XParagraphAlignment.Right

            dAlturaR = fFont.Height * (iRenObs + 1 + dEspaciado)
            rFormato = New XRect(dIniIzq1, dUbicY, dAnchoMax1, dAlturaR)
            dTexto = formato.DrawString(sDes, fFont, XBrushes.Black, rFormato)
            ' No spacing is added here. It is added at the end of the Else branch, or the position
            ' is corrected after the payment line.
            If dTexto > dUbicY Then
                dUbicY = dTexto
            End If

            If boNomina_12 And boCFDI33 = False And boInicio Then
                If boCFDI33 Then
                    sAux1 = pfwIni_Leer(sArchivoIni, sSeccion, "MetodoPagoTxt", "")
                    sLogo = pfwIni_Leer(sArchivoIni, sSeccion, "FormaPagoTxt", "")
                    sDes = If(sLogo <> "", "Método de Pago: " & sLogo & If(sAux1 <> "", ", ", ""), "") & If(sAux1 <> "", "Forma de Pago: " & sAux1, "")

                Else
                    ' A comma joins the two parts only when both are present. With an empty method
                    ' it gives "Forma de Pago: X", and with an empty form it gives "Método de
                    ' Pago: X".
                    sLogo = pfwIni_Leer(sArchivoIni, sSeccion, "metodoDePago", "")
                    sAux1 = pfwIni_Leer(sArchivoIni, sSeccion, "formaDePago", "")
                    sDes = If(sLogo <> "", "Método de Pago: " & sLogo & If(sAux1 <> "", ", ", ""), "") & If(sAux1 <> "", "Forma de Pago: " & sAux1, "")
                End If
                ' The payment line is pulled up by 10% of a box and spans the full width, starting
                ' at dIniIzq, under any logo columns.
                dUbicY -= (dAlturaR * 0.1)
                dIniIzq1 = dIniIzq
                fFont1 = New XFont("Arial", iLetra - 1, XFontStyle.Italic)
                dTexto = pfPDF_Impresion(sDes, dIniIzq1, dUbicY, dAnchoMax, dAlturaR, 3, 2, gfx, gfxPrev, fFont1,
                            XBrushes.Black, ConvertToRbg("#FFCC99"), False, False, 1, False, 1)
                ' After the boxed payment line, the position is raised by 30% of a box to tighten
                ' the gap before the next content.
                If dTexto > dUbicY Then
                    dUbicY = dTexto - (dAlturaR * 0.3)
                End If
            Else
                dUbicY += (fFont.Height * dEspaciado)
            End If
        End If

        ' Format 62 cleared sLogo earlier, so it is read again. dUbicY2 starts at 2.5% of the page
        ' height, which counts as the logo's bottom if no logo is drawn.
        If iFormato = 62 Then
            sLogo = pfwIni_Leer(sArchivoIni, "PDF", "Logo", "")
            boLogo = (sLogo <> "")
            dUbicY2 = pdfPagina.Height
            dUbicY2 *= 0.025
        Else
            ' sLogo was reused for CURP, IncDom and TipoDocTxt, so the path must be read again
            ' before the logos are drawn.
            If boLogo Then sLogo = pfwIni_Leer(sArchivoIni, "PDF", "Logo", "")
        End If
        If boLogo Then
            sError = "Error al exportar los datos de la empresa - impresion de Logotipo(s)"
            If boMostrarProceso Then pfaProceso("Exportando los datos de la empresa - Logotipo(s)", False)
            If boInicio And boMostrarProceso Then pfaProceso(8)
            ' dAnchoMax - dAnchoMax1 is the space taken by the logo columns. With two logos it
            ' covers both, and halving gives one column: in the 500/300 example, 200 / 2 = 100.
            dTexto = dAnchoMax - dAnchoMax1
            dAlturaR = dUbicY
            If iFormato = 62 Then
                dAlturaR = pdfPagina.Height
                ' In format 62 the logo band runs down to 10% of the page height and the logo may
                ' use the full width.
                dAlturaR *= 0.1
                dTexto = dAnchoMax
            End If
            If sLogo2 <> "" Then dTexto /= 2

            ' The arguments map to top = dIniIzq, ByRef bottom = dUbicY2, lower limit = dAlturaR,
            ' left = dIniIzq and column width = dTexto. The top edge passed is the same value as
            ' the left margin.
            pfPDF_Logotipos(sLogo, sLogo2, gfx, gfxPrev,
                    dIniIzq, dUbicY2, dAlturaR, dIniIzq, dAnchoMax, dTexto, True)
        End If
        dUbicY += (fFont.Height * dEspaciado * 0.8)
        ' If the logo ends lower than the text, the next content starts below the logo.
        If dUbicY2 > dUbicY Then
            dUbicY = dUbicY2
        End If
    End Sub

    ''' <summary>
    ''' Fits the first logo into a column of width dAnchoLogo at the left, and an optional second
    ''' logo into a column of the same width at the right edge of dAnchoMax. Both lie between
    ''' dUbicY_Inicial and dUbicY_Maxima. dUbicY_Final receives the bottom of the last image drawn.
    ''' Nothing is drawn, and dUbicY_Final is left unchanged, when the file check is requested and
    ''' the first file does not exist.
    ''' </summary>
    Private Sub pfPDF_Logotipos(sLogo As String, sLogo2 As String, gfx As XGraphics,
                                    gfxPrev As XGraphics,
                                    dUbicY_Inicial As Double, ByRef dUbicY_Final As Double, dUbicY_Maxima As Double,
                                    dIniIzq As Double,
                                    dAnchoMax As Double,
                                    dAnchoLogo As Double,
                                    boVerificarArchivo As Boolean)

        ' The existence check covers only the first path. sLogo2 is loaded without a check.
        If Not boVerificarArchivo OrElse My.Computer.FileSystem.FileExists(sLogo) Then
            Dim Logo As XImage = XImage.FromFile(sLogo)
            '12 - para la imagen, obtendra los valores en puntos
            Dim dPuntoAncho As Double = Logo.PointWidth
            Dim dPuntoAlto As Double = Logo.PointHeight
            ' Mono's libgdiplus reads every BMP at 0 dpi, an infinite size; GDI+ takes 96 dpi then.
            If Logo.HorizontalResolution = 0 Then dPuntoAncho = Logo.PixelWidth * 0.75 : dPuntoAlto = Logo.PixelHeight * 0.75
            ' Points are 1/72 inch, and the 0.75 fallback treats pixels as 96 dpi, so 400 px
            ' becomes 300 pt.
            Dim dEscala As Double = 0
            Dim dAltoMax As Double = (dUbicY_Maxima - dUbicY_Inicial)
            ' The logo is shrunk to the column width, then to the band height. Example: 300×100 pt
            ' into a 90×60 box gives 90×30, which touches the width, so it is not enlarged.
            If dPuntoAncho > dAnchoLogo Then
                dEscala = dAnchoLogo / dPuntoAncho
                dPuntoAncho = dAnchoLogo
                dPuntoAlto *= dEscala
            End If
            If dPuntoAlto > dAltoMax Then
                dEscala = dAltoMax / dPuntoAlto
                dPuntoAlto = dAltoMax
                dPuntoAncho *= dEscala
            End If
            ' If neither limit is touched within 1 pt, the logo is scaled until it reaches the
            ' band height or the column width. For example, a 50×20 logo in a 100×60 box
            ' becomes 100×40.
            If Math.Abs(dPuntoAlto - dAltoMax) > 1 AndAlso Math.Abs(dPuntoAncho - dAnchoLogo) > 1 Then
                dEscala = Math.Min((dUbicY_Maxima - dUbicY_Inicial) / dPuntoAlto, dAnchoLogo / dPuntoAncho)
                dPuntoAlto *= dEscala
                dPuntoAncho *= dEscala
            End If

            ' The logo is also never wider than the whole header width, even if dAnchoLogo is
            ' larger.
            If dPuntoAncho > dAnchoMax Then
                dEscala = dAnchoMax / dPuntoAncho
                dPuntoAlto *= dEscala
                dPuntoAncho *= dEscala
            End If
            Dim dIniIzqAux As Double = dIniIzq
            ' A logo narrower than its column is centered inside it.
            If dPuntoAncho < dAnchoLogo Then
                dIniIzqAux += ((dAnchoLogo - dPuntoAncho) / 2)
            End If

            gfx.DrawImage(Logo, dIniIzqAux, dUbicY_Inicial, dPuntoAncho, dPuntoAlto)

            ' dUbicY_Final is set from the first logo here. If a second logo follows, it is
            ' overwritten with the second logo's bottom.
            dUbicY_Final = dUbicY_Inicial + dPuntoAlto
            'Fin 12
            Logo.Dispose()

            ' The second logo is only shrunk and never enlarged, so a small image keeps its
            ' natural size.
            If sLogo2 <> "" Then
                Logo = XImage.FromFile(sLogo2)
                dPuntoAncho = Logo.PointWidth
                dPuntoAlto = Logo.PointHeight
                If Logo.HorizontalResolution = 0 Then dPuntoAncho = Logo.PixelWidth * 0.75 : dPuntoAlto = Logo.PixelHeight * 0.75
                If dPuntoAncho > dAnchoLogo Then
                    dEscala = dAnchoLogo / dPuntoAncho
                    dPuntoAncho = dAnchoLogo
                    dPuntoAlto *= dEscala
                End If
                ' The second logo's height is capped at the column width before the band height is
                ' checked.
                If dPuntoAlto > dAnchoLogo Then
                    dEscala = dAnchoLogo / dPuntoAlto
                    dPuntoAlto = dAnchoLogo
                    dPuntoAncho *= dEscala
                End If
                ' A final shrink keeps the image's bottom within dUbicY_Maxima.
                If dUbicY_Inicial + dPuntoAlto > dUbicY_Maxima Then
                    dEscala = (dUbicY_Maxima - dUbicY_Inicial) / dPuntoAlto
                    dPuntoAlto *= dEscala
                    dPuntoAncho *= dEscala
                End If
                ' The image is aligned to the right edge, then moved left by half of its slack so
                ' it is centered in a right-hand column dAnchoLogo wide.
                dIniIzqAux = dIniIzq + dAnchoMax - dPuntoAncho
                If dPuntoAncho < dAnchoLogo Then
                    dIniIzqAux -= ((dAnchoLogo - dPuntoAncho) / 2)
                End If
                gfx.DrawImage(Logo, dIniIzqAux, dUbicY_Inicial, dPuntoAncho, dPuntoAlto)
                dUbicY_Final = dUbicY_Inicial + dPuntoAlto
                'Fin 12
                Logo.Dispose()
            End If

        End If
    End Sub

End Module
