' Writes the certification block of a printed invoice: a legal notice, then either the SAT stamp
' data (CFDI), the original chain and digital seal (CFD), or the two-dimensional barcode and
' validity legend (CBB), and finally an optional promissory text and signature box. Content is
' read from the ini file modCFD.sArchivoIni, with fixed sample values put in when boPrever is set.
' The layout uses two columns: dUbicY tracks the bottom of the narrow left column (caption, RFC
' image, stamp image) and dYMostrar the bottom of the wide right text column, and each branch ends
' by moving dUbicY down to the lower of the two. Before each block the expected height is checked
' against 97% of the page, and pfPDF_Empresa is called when it will not fit; the column markers
' are then reset to the dUbicY it leaves behind.
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports EVVOLIO


Partial Module modPDF

    ''' <summary>
    ''' dUbicY is ByRef and returns the vertical position below everything drawn. sError is also
    ''' ByRef and is overwritten before each stage, so it holds the message of the last stage
    ''' entered. Output goes to gfx, with gfxPrev passed along to every drawing helper; measuring
    ''' passes send gfxPrev as both targets.
    ''' </summary>
    Private Sub pfPDF_Cadenas(ByVal pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, ByVal dAnchoMax As Double, iLetra As Long, ByVal sTipoDoc As String, sTxtTipoDoc As String, ByVal sTipoCFD As String, fFact As Date, fCertificacion As Date, sManejoEM As String, ByVal iFormato As Long, ByVal brushFondo As XBrush, ByVal boPrever As Boolean, sArchivoPDF As String, ByRef sError As String)
        Dim sTxt As String
        Dim dUbicIzq As Double, dTmp As Double, dAnchoLogo As Double, dAnchoTexto As Double, dSeparacion As Double
        Dim fuImpresion As XFont, fuImpresionN As XFont, dAltoTexto As Double
        Dim dAnchoTotal As Double
        Dim dAltoPag As Double
        Dim sLogoCFDI As String, dAnchoLogoCFDI As Double

        dUbicIzq = dIniIzq
        ' The left column is 3.5 cm wide, converted to points through the page's width in
        ' centimetres and in points. On a 21.59 cm (612 pt) page that gives 3.5 / 21.59 * 612 ≈
        ' 99.2 pt. This is the same for any width, because 1 cm is always 72 / 2.54 pt.
        dAnchoLogo = pdfPagina.Width.Centimeter
        dAnchoTotal = pdfPagina.Width.Point
        dAnchoLogo = (3.5 / dAnchoLogo) * dAnchoTotal
        ' The gutter is 1% of the usable width, and the text column takes what is left. With
        ' dAnchoMax = 560, dSeparacion = 5.6 and dAnchoTexto = 560 - 99.2 - 5.6 = 455.2.
        dSeparacion = 0.01 * dAnchoMax
        dAnchoTexto = dAnchoMax - dAnchoLogo - dSeparacion
        fuImpresion = New XFont("Arial", iLetra, XFontStyle.Regular)
        fuImpresionN = New XFont("Arial", iLetra, XFontStyle.Bold)
        ' One line step is the font height stretched by the global spacing factor dEspaciado. It
        ' is the unit for every fit estimate below.
        dAltoTexto = fuImpresion.Height * (1 + dEspaciado)
        ' The page height is converted to points and then kept to 97% of itself, leaving a bottom
        ' margin: 792 pt becomes 768.24. All fit checks except the promissory-text one compare
        ' against this reduced limit.
        dAltoPag = pdfPagina.Height
        dAltoPag = dAltoPag * 0.97

        Dim sTextoHead As String
        Dim sRFCEmiLugExp As String = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "PDF", "RFC", "")

        ' Most gaps after a printed item are font height × dMulLetra × a small factor. Under CFDI
        ' 3.3 the multiplier is halved, so with dEspaciado = 0.2 the gaps use 0.1.
        Dim dMulLetra As Double = dEspaciado
        If boCFDI33 Then
            dMulLetra = dMulLetra * 0.5
        End If

        ' The notice line needs about 2 line steps for CFDI (6 - 4) and 6 for every other type. If
        ' it would cross the limit, pfPDF_Empresa is called first.
        If dUbicY + (dAltoTexto * (6 + If(sTipoCFD = "CFDI", -4, 0))) > dAltoPag Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        ' dUbicYEnca records the top of the current block. Page breaks below reset it.
        Dim dUbicYEnca As Double = dUbicY

        Dim sSelloEmisor As String = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "CFDI", "selloSAT", "")
        ' In preview a fixed sample seal string replaces the stored SAT seal. This way the layout
        ' can be measured and shown without a real stamp.
        If boPrever Then sSelloEmisor = "yyqCIgzxSXKUbtWznamu9wFosWhqaQbK0CHAe2o26uEyo2XP9XF6F4IHpsF45zV1IG/T+i/zmM6+40JCsprjGOhR7t3GYG8U8fZxxsevJ0vBSK/mFwn6x2u6oJBbeJwuY2AqFZHFQiLont1oi534sqGbHRrZRBbgnypSVHv8wOE="
        '
        If sTipoCFD = "CFDI" Then
            If boPrever Then
                sTxt = "Este documento es una PRE-VISUALIZACIÓN de una representación impresa de un CFDI v " + sCFDI_Version + "  - COPIA SIN VALOR FISCAL"
            Else
                sTxt = UCase("Este documento es una representación impresa de un CFDI ") + " v " + sCFDI_Version
            End If
            dUbicIzq = dIniIzq
            ' The notice spans the full width (dAnchoMax) in bold, and the next item starts a gap
            ' of 1.5 scaled font heights below it.
            dTmp = pfPDF_Impresion(sTxt, dUbicIzq, dUbicY, dAnchoMax, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresionN, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            If dTmp > dUbicY Then
                dUbicY = dTmp + (fuImpresion.Height * dMulLetra * 1.5)
            End If

            sError = "Error al exportar los datos de la cadena original y el sello digital"
            ' boMostrarProceso enables progress reporting. pfaProceso receives a rising value at
            ' each stage of this block.
            If boMostrarProceso Then pfaProceso(81)
            dUbicIzq = dIniIzq
            ' This is a measuring pass. The seal is printed only to gfxPrev in white at the
            ' text-column width, and the returned bottom minus dUbicY is kept as the seal's
            ' height. The height is never less than one line step and feeds the fit estimates
            ' below.
            dTmp = pfPDF_Impresion(sSelloEmisor, dUbicIzq, dUbicY, dAnchoTexto, dAltoTexto, 1, 2, gfxPrev, gfxPrev, fuImpresionN, XBrushes.White, brushFondo, False, False, 1, False, 1)
            Dim dAltoSelloSAT As Double = (dTmp - dUbicY)
            If dAltoSelloSAT < dAltoTexto Then dAltoSelloSAT = dAltoTexto

            dUbicYEnca = dUbicY

            dUbicIzq = dIniIzq
            ' dYMostrar starts level with dUbicY. From here the right column advances dYMostrar
            ' while the left column advances dUbicY.
            Dim dYMostrar As Double = dUbicY
            '
            If sRFCEmiLugExp = "" And Not boCFDI33 Then
                dTmp = dUbicY + (dAltoTexto * 3)
                ' Fix on the OLE date keeps only the day number, so this is true when
                ' certification fell on a different calendar day than the invoice. It is also true
                ' when characters 52–53 of sManejoEM are "SH". Either case reserves 1.75 extra
                ' line steps.
                If Fix(fCertificacion.ToOADate) <> Fix(fFact.ToOADate) Or Mid(sManejoEM, 52, 2) = "SH" Then
                    dTmp = dTmp + (dAltoTexto * 1.75)
                End If

                ' The reserve is the larger of the fixed estimate and the measured seal height
                ' plus two line steps.
                If dUbicY + dAltoSelloSAT + (dAltoTexto * 2) > dTmp Then
                    dTmp = dUbicY + dAltoSelloSAT + (dAltoTexto * 2)
                End If
                If dTmp > dAltoPag Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    dUbicYEnca = dUbicY
                    dYMostrar = dUbicY
                End If
                '
                sTextoHead = "Fecha de Certificación:"
                ' The preview shows the current date and time in place of the certification date,
                ' which does not exist yet.
                If Not boPrever Then
                    sTxt = telviRex_Comun.pffFecha(fCertificacion, "FCHC-", True)
                Else
                    sTxt = telviRex_Comun.pffFecha(Now, "FCHC-", True)
                End If
                dUbicIzq = dIniIzq
                dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dUbicY, dAnchoLogo, dAltoTexto, 2, 2, 2, gfx, gfxPrev, fuImpresionN, fuImpresion, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 2, False)
                If dTmp > dUbicY Then
                    dUbicY = dTmp + (fuImpresion.Height * dMulLetra * 1.25)
                End If
                '
                dUbicIzq = dIniIzq + dAnchoLogo + dSeparacion
                sTextoHead = "Número de serie del Certificado de Sello Digital del SAT :"
                ' The preview shows a placeholder of zeros in place of the SAT certificate number.
                sTxt = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "CFDI", "noCertificadoSAT", "") : If boPrever Then sTxt = "00000000000000000000"
                ' This field is drawn at dYMostrar in the right column at half the text width.
                ' Only dYMostrar advances, so the left column's date stays independent.
                dTmp = pfPDF_Impresion_CamposDer(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoTexto / 2, dAltoTexto, 2, 1, 2, gfx, gfxPrev, fuImpresionN, fuImpresionN, XBrushes.Black, XBrushes.Black, brushFondo, True, False, True, 1, False, True, False)
                If dTmp > dYMostrar Then
                    dYMostrar = dTmp + (fuImpresion.Height * dMulLetra * 1.75)
                End If
            Else
                ' The needed height is estimated as 8 line steps plus the seal height, or 3 line
                ' steps plus the square logo if that is larger. The larger value is then checked
                ' against the page limit.
                dTmp = dUbicY + (dAltoTexto * 5) + dAltoSelloSAT
                dTmp = dTmp + (dAltoTexto * 3)
                If dUbicY + (dAltoTexto * 3) + dAnchoLogo > dTmp Then
                    dTmp = dUbicY + (dAltoTexto * 3) + dAnchoLogo
                End If
                If dTmp > dAltoPag Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    dUbicYEnca = dUbicY
                    dYMostrar = dUbicY
                End If
                '
                If sRFCEmiLugExp <> "" Then
                    sTextoHead = "R.F.C."
                    dTmp = pfPDF_Impresion(sTextoHead, dUbicIzq, dUbicY, dAnchoLogo, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresion, XBrushes.Black, brushFondo, True, False, 1, False, 1)
                    If dTmp > dUbicY Then
                        dUbicY = dTmp + (fuImpresion.Height * dMulLetra * 1.25)
                    End If
                Else
                    dUbicIzq = dIniIzq + dAnchoLogo
                End If
                Dim dAnchoData As Double = dAnchoTexto
                ' These widths share the text column among the fields on one row. CFDI 3.3 outside
                ' preview uses 0.315 + 0.01 + 0.315 + 0.01 + 0.35 = 1.0 of dAnchoTexto for
                ' certificate number, provider RFC and date. Other non-preview cases use 0.6 +
                ' 0.01 + 0.39 = 1.0. In preview there is no date field, so the certificate number
                ' keeps the full width.
                If boCFDI33 And Not boPrever Then
                    sTextoHead = "Número de serie del CSD del SAT"
                    dAnchoData = (dAnchoTexto * 0.63) / 2
                Else
                    sTextoHead = "Número de serie del Certificado de Sello Digital del SAT"
                End If
                sTxt = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "CFDI", "noCertificadoSAT", "") : If boPrever Then sTxt = "00000000000000000000"
                dUbicIzq += dSeparacion
                If Not boPrever And Not boCFDI33 Then dAnchoData = dAnchoTexto * 0.6
                dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoData, dAltoTexto, 2, 2, 2, gfx, gfxPrev, fuImpresionN, fuImpresion, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 2, False)

                ' The certifying provider's RFC appears only on CFDI 3.3 non-preview output. It is
                ' placed on the same row as the certificate number, with a 1% gap.
                If boCFDI33 And Not boPrever Then
                    sTextoHead = "RFC Proveedor Certificado"
                    sTxt = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "CFDI", "RfcProvCertif", "") : If boPrever Then sTxt = "00000000000000000000"
                    dUbicIzq += (dAnchoTexto * 0.01)
                    dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoData, dAltoTexto, 2, 2, 2, gfx, gfxPrev, fuImpresionN, fuImpresion, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 2, False)
                End If

                ' The certification date is left out of previews because no certification has
                ' happened.
                If Not boPrever Then
                    sTextoHead = "Fecha y Hora de Certificación"
                    sTxt = telviRex_Comun.pffFecha(fCertificacion, "FSLHL-", True)
                    dUbicIzq += (dAnchoTexto * 0.01)
                    If boCFDI33 Then
                        dAnchoData = dAnchoTexto * 0.35
                    Else
                        dAnchoData = dAnchoTexto * 0.39
                    End If

                    dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoData, dAltoTexto, 2, 2, 2, gfx, gfxPrev, fuImpresionN, fuImpresion, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 2, False)
                End If

                ' dTmp holds the bottom of whichever field on the row was drawn last, and the
                ' right column moves below it. The gap is smaller under CFDI 3.3.
                If dTmp > dYMostrar Then
                    If boCFDI33 Then
                        dYMostrar = dTmp + (fuImpresion.Height * dMulLetra * 0.5)
                    Else
                        dYMostrar = dTmp + (fuImpresion.Height * dMulLetra * 1.5)
                    End If
                End If

                If sRFCEmiLugExp <> "" Then
                    ' The RFC image is drawn square in the left column, from dUbicY to dUbicY +
                    ' dAnchoLogo. dTmp is then read as its bottom to advance dUbicY.
                    pfPDF_Logotipos(sRFCEmiLugExp, "", gfx, gfxPrev, dUbicY, dTmp, dUbicY + dAnchoLogo, dIniIzq, dAnchoMax, dAnchoLogo, True)
                    If dTmp > dUbicY Then
                        dUbicY = dTmp + (fuImpresion.Height * dMulLetra * 1.5)
                    End If
                End If
            End If

            ' For CFDI 3.3 both fonts shrink by one point from here on. Every later gap is based
            ' on fuImpresion.Height, so those gaps shrink too.
            If boCFDI33 Then
                fuImpresion = New XFont("Arial", iLetra - 1, XFontStyle.Regular)
                fuImpresionN = New XFont("Arial", iLetra - 1, XFontStyle.Bold)
                sTextoHead = "LEYENDA DEL SAT AL CFDI:"
                sTxt = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "CFDI", "Leyenda", "")
                ' An empty ini value or a single "-" means there is no legend, and the legend
                ' block is skipped.
                If sTxt <> "" And sTxt <> "-" Then
                    dUbicIzq = dIniIzq + dAnchoLogo + dSeparacion
                    dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoTexto, dAltoTexto, 2, 1, 2, gfx, gfxPrev, fuImpresionN, fuImpresion, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 4, False)
                    If dTmp > dYMostrar Then
                        dYMostrar = dTmp + (fuImpresion.Height * dMulLetra * 1.5)
                    End If
                End If
            End If

            sTextoHead = "SELLO DIGITAL DEL SAT:"
            sTxt = sSelloEmisor
            dUbicIzq = dIniIzq + dAnchoLogo + dSeparacion
            dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoTexto, dAltoTexto, 2, 1, 2, gfx, gfxPrev, fuImpresionN, fuImpresion, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 4, False)
            If dTmp > dYMostrar Then
                dYMostrar = dTmp + (fuImpresion.Height * dMulLetra * 1.5)
            End If

            ' dTmp is the lower of the two column bottoms, and the stamp image must fit below it.
            ' If it would not fit, the image is first shrunk to 6/7 of its size (99.2 → 85.0 pt).
            ' If it still would not fit, pfPDF_Empresa is called and the full size is restored.
            dTmp = IIf(dUbicY > dYMostrar, dUbicY, dYMostrar)
            dAnchoLogoCFDI = dAnchoLogo
            If dTmp + dAltoTexto + (fuImpresionN.Height * dMulLetra * 0.6) + dAnchoLogoCFDI > dAltoPag Then
                dAnchoLogoCFDI = dAnchoLogoCFDI * (6 / 7)
                If dTmp + dAltoTexto + (fuImpresionN.Height * dMulLetra * 0.6) + dAnchoLogoCFDI > dAltoPag Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    dUbicYEnca = dUbicY
                    dYMostrar = dUbicY
                    dAnchoLogoCFDI = dAnchoLogo
                End If
            End If
            '
            sError = "Error al exportar los datos de la cadena original y el sello digital"
            If boMostrarProceso Then pfaProceso(84)

            dUbicIzq = dIniIzq
            sTextoHead = "Código del timbre:"
            dTmp = pfPDF_Impresion(sTextoHead, dUbicIzq, dUbicY, dAnchoLogo, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresionN, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            If dTmp > dUbicY Then
                ' Under CFDI 3.3 the gap after the caption uses dEspaciado × 2 directly, not the
                ' halved dMulLetra, so the image sits lower beneath its caption.
                If boCFDI33 Then
                    dUbicY = dTmp + (fuImpresionN.Height * dEspaciado * 2)
                Else
                    dUbicY = dTmp + (fuImpresionN.Height * dMulLetra * 0.6)
                End If
            End If
            sError = "Error al exportar los datos de la cadena original y el sello digital (1)"
            sLogoCFDI = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "PDF", "CFDI_CBB", "")
            sError = "Error al exportar los datos de la cadena original y el sello digital (2)"
            ' The value "net" means the stamp image is produced by pfPDF_CBB from the PDF file
            ' name and the CFDI_CBB_Datos ini value. Any other non-empty value is passed to
            ' pfPDF_Logotipos as it is, and an empty value skips the image.
            If sLogoCFDI = "net" Then
                sTxt = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "PDF", "CFDI_CBB_Datos", "")
                sLogoCFDI = pfPDF_CBB(sArchivoPDF, sTxt)
            End If
            If sLogoCFDI <> "" Then
                ' The image height is dAnchoLogoCFDI, which may be the shrunk size, while
                ' dAnchoLogo is passed as the width argument.
                pfPDF_Logotipos(sLogoCFDI, "", gfx, gfxPrev, dUbicY, dTmp, dUbicY + dAnchoLogoCFDI, dIniIzq, dAnchoMax, dAnchoLogo, False)
                If dTmp > dUbicY Then
                    dUbicY = dTmp + (fuImpresion.Height * dMulLetra)
                End If
            End If

            ' The right column needs at least 4 line steps for the original chain. If there is not
            ' enough room, pfPDF_Empresa is called and both markers are reset.
            If dYMostrar + (dAltoTexto * 4) > dAltoPag Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                dUbicYEnca = dUbicY
                dYMostrar = dUbicY
            End If

            sError = "Error al exportar los datos de la cadena original y el sello digital (3)"
            If boMostrarProceso Then pfaProceso(90)
            sTextoHead = "CADENA ORIGINAL DEL COMPLEMENTO DE CERTIFICACION DIGITAL DEL SAT:"

            ' In preview, a sample chain with masked UUID, date and number fields is built around
            ' the current contents of sTxt.
            If boPrever Then
                sTxt = "||1.0|XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX|2012-00-00T24:00:00|" + sTxt + "|00000000000000000000||"
            Else
                ' Long values such as the chain and the CFDI seal are read with pfwIni_LeerGrupo,
                ' not with pfwIni_Leer.
                sTxt = telviRex_Comun.pfwIni_LeerGrupo(modCFD.sArchivoIni, "CFDI", "CadenaSAT", "")
            End If

            dUbicIzq = dIniIzq + dAnchoLogo + dSeparacion
            If boCFDI33 Then
                ' Under CFDI 3.3 the chain is printed two points smaller than the base size. The
                ' heading keeps the bold font.
                Dim fuPequeño As XFont = New XFont("Arial", iLetra - 2, XFontStyle.Regular)
                dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoTexto, dAltoTexto, 2, 1, 2, gfx, gfxPrev, fuImpresionN, fuPequeño, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 4, False)
            Else
                dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoTexto, dAltoTexto, 2, 1, 2, gfx, gfxPrev, fuImpresionN, fuImpresion, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 4, False)
            End If

            If dTmp > dYMostrar Then
                dYMostrar = dTmp + (fuImpresion.Height * dMulLetra * 1.5)
            End If
            '
            sTextoHead = "SELLO DIGITAL DEL CFDI:"
            sTxt = telviRex_Comun.pfwIni_LeerGrupo(modCFD.sArchivoIni, "CFDI", "SelloCFDI", "")
            dUbicIzq = dIniIzq + dAnchoLogo + dSeparacion
            If boPrever Then
                sTxt = "yyqCIgzxSXKUbtWznamu9wFosWhqaQbK0CHAe2o26uEyo2XP9XF6F4IHpsF45zV1IG/T+i/zmM6+40JCsprjGOhR7t3GYG8U8fZxxsevJ0vBSK/mFwn6x2u6oJBbeJwuY2AqFZHFQiLont1oi534sqGbHRrZRBbgnypSVHv8wOE="
            End If
            dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoTexto, dAltoTexto, 2, 1, 2, gfx, gfxPrev, fuImpresionN, fuImpresion, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 4, False)
            If dTmp > dYMostrar Then
                dYMostrar = dTmp + (fuImpresion.Height * dMulLetra * 1.5)
            End If

            ' Whichever column ended lower decides where the caller continues.
            If dYMostrar > dUbicY Then dUbicY = dYMostrar


            '
        ElseIf sTipoCFD <> "CBB" Then
            If boPrever Then
                sTxt = "Este documento es una PRE-VISUALIZACIÓN de una representación impresa de un CFD - COPIA SIN VALOR FISCAL"
            Else
                sTxt = UCase("Este documento es una representación impresa de un CFD")
            End If
            dUbicIzq = dIniIzq
            '
            dTmp = pfPDF_Impresion(sTxt, dUbicIzq, dUbicY, dAnchoMax, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresionN, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            If dTmp > dUbicY Then
                dUbicY = dTmp + (fuImpresion.Height * dMulLetra)
            End If

            sError = "Error al exportar los datos de la cadena original y el sello digital"
            If boMostrarProceso Then pfaProceso(81)

            ' With no RFC image, the left column is dropped for this branch: logo width and gutter
            ' become zero, so the chain and seal use the full width.
            If sRFCEmiLugExp = "" Then
                dAnchoLogo = 0
                dSeparacion = 0
                dAnchoTexto = dAnchoMax
            End If

            sTxt = telviRex_Comun.pfwIni_LeerGrupo(modCFD.sArchivoIni, "CFDI", "CadenaOriginal", "")
            dUbicIzq = dIniIzq + dAnchoLogo + dSeparacion
            ' Measuring pass for the original chain, printed white to gfxPrev only. Its height,
            ' floored at one line step, is used in the fit check below.
            dTmp = pfPDF_Impresion(sTxt, dUbicIzq, dUbicY, dAnchoTexto, dAltoTexto, 1, 2, gfxPrev, gfxPrev, fuImpresionN, XBrushes.White, brushFondo, False, False, 20, False, 1)
            Dim dAltoClaveOrigen As Double = (dTmp - dUbicY)
            If dAltoClaveOrigen < dAltoTexto Then dAltoClaveOrigen = dAltoTexto

            dUbicYEnca = dUbicY
            dUbicIzq = dIniIzq
            Dim dYMostrar As Double = dUbicY

            ' The estimate is the measured chain height plus two line steps for the heading.
            dTmp = dUbicY + (dAltoTexto * 2) + dAltoClaveOrigen
            If dTmp > dAltoPag Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                dUbicYEnca = dUbicY
                dYMostrar = dUbicY
            End If

            If sRFCEmiLugExp <> "" Then
                ' A second check makes sure that the caption plus the square RFC image fit as
                ' well.
                dTmp = dUbicY + (dAltoTexto * 2) + dAnchoLogo
                If dTmp > dAltoPag Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    dUbicYEnca = dUbicY
                    dYMostrar = dUbicY
                End If

                sTextoHead = "R.F.C."
                dUbicIzq = dIniIzq
                dTmp = pfPDF_Impresion(sTextoHead, dUbicIzq, dUbicY, dAnchoLogo, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresion, XBrushes.Black, brushFondo, True, False, 1, False, 1)
                If dTmp > dUbicY Then
                    dUbicY = dTmp + (fuImpresion.Height * dMulLetra)
                End If
                pfPDF_Logotipos(sRFCEmiLugExp, "", gfx, gfxPrev, dUbicY, dTmp, dUbicY + dAnchoLogo, dIniIzq, dAnchoMax, dAnchoLogo, True)
                If dTmp > dUbicY Then
                    dUbicY = dTmp + (fuImpresion.Height * dMulLetra)
                End If
            End If

            sTextoHead = "Cadena Original"
            sTxt = telviRex_Comun.pfwIni_LeerGrupo(modCFD.sArchivoIni, "CFDI", "CadenaOriginal", "")
            dUbicIzq = dIniIzq + dAnchoLogo + dSeparacion
            dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoTexto, dAltoTexto, 2, 1, 2, gfx, gfxPrev, fuImpresionN, fuImpresion, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 20, False)
            If dTmp > dYMostrar Then
                dYMostrar = dTmp + (fuImpresion.Height * dMulLetra)
            End If

            sError = "Error al exportar los datos de la cadena original y el sello digital"
            If boMostrarProceso Then pfaProceso(84)

            ' Once the right column has passed the left one, the seal below is given the full
            ' width, because the left column has nothing more to show there.
            If dYMostrar > dUbicY Then
                dUbicY = dYMostrar
                dAnchoLogo = 0
                dSeparacion = 0
                dAnchoTexto = dAnchoMax
            End If
            '
            If dUbicY + (dAltoTexto * 5) > dAltoPag Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                dUbicYEnca = dUbicY
                dYMostrar = dUbicY
                dAnchoLogo = 0
                dSeparacion = 0
                dAnchoTexto = dAnchoMax
            End If
            dUbicIzq = dIniIzq + dAnchoLogo + dSeparacion
            sTextoHead = "Sello Digital"
            sTxt = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "CFDI", "SelloDigital", "")
            dTmp = pfPDF_Impresion_CamposAbajo(sTextoHead, sTxt, dUbicIzq, dYMostrar, dAnchoTexto, dAltoTexto, 2, 1, 2, gfx, gfxPrev, fuImpresionN, fuImpresion, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 4, False)
            If dTmp > dYMostrar Then
                dYMostrar = dTmp + (fuImpresion.Height * dMulLetra)
            End If
            '
            If dYMostrar > dUbicY Then dUbicY = dYMostrar
            '
        Else
            If boPrever Then
                sTxt = "Este documento es una PRE-VISUALIZACIÓN de una representación impresa de un CFD - COPIA SIN VALOR FISCAL"
            Else
                sTxt = UCase("Este documento es una representación impresa de un CFD")
            End If
            sError = "Error al exportar los datos del Código de Barras Bidimensional"
            dUbicIzq = dIniIzq
            dTmp = pfPDF_Impresion(sTxt, dUbicIzq, dUbicY, dAnchoMax, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresionN, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            If dTmp > dUbicY Then
                dUbicY = dTmp + (fuImpresion.Height * dMulLetra)
            End If
            '
            If dUbicY + (dAltoTexto * 4) + dAnchoLogo > dTmp Then
                dTmp = dUbicY + (dAltoTexto * 3) + dAnchoLogo
            End If
            If dTmp > dAltoPag Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            End If
            dUbicYEnca = dUbicY

            Dim dYMostrar As Double = dUbicY

            sTextoHead = "Código de barras bidimensional"
            ' The caption is drawn at the current dUbicIzq, which still equals dIniIzq from the
            ' notice, inside the left-column width.
            dTmp = pfPDF_Impresion(sTextoHead, dUbicIzq, dUbicY, dAnchoLogo, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresion, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            If dTmp > dUbicY Then
                dUbicY = dTmp + (fuImpresion.Height * dMulLetra)
            End If

            sTxt = "La reproducción apócrifa de este comprobante constituye un delito en los términos de las disposiciones fiscales"
            dUbicIzq = dIniIzq + dAnchoLogo + dSeparacion
            ' The legend starts at dUbicYEnca, the top of the block.
            dTmp = pfPDF_Impresion(sTxt, dUbicIzq, dUbicYEnca, dAnchoTexto, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresionN, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            If dTmp > dYMostrar Then
                dYMostrar = dTmp + (fuImpresion.Height * dMulLetra)
            End If

            ' The barcode image path comes from the PDF/CBB ini key and is drawn square under the
            ' caption.
            sTxt = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "PDF", "CBB", "")
            pfPDF_Logotipos(sTxt, "", gfx, gfxPrev, dUbicY, dTmp, dUbicY + dAnchoLogo, dIniIzq, dAnchoMax, dAnchoLogo, False)
            If dTmp > dUbicY Then
                dUbicY = dTmp + (fuImpresion.Height * dMulLetra)
            End If

            sTxt = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "PDF", "CBB_Vig", "")
            ' The stored folio approval date is parsed with CVFechaT and printed in the long date
            ' format inside the validity legend.
            Dim fFechaVig As Date = telviRex_Comun.CVFechaT(sTxt)
            sTxt = "Este comprobante tendrá una vigencia de dos años contados a partir de la fecha aprobación de la asignación de folios, la cual es: " + telviRex_Comun.pffFecha(fFechaVig, "FSL", True)
            dUbicIzq = dIniIzq + dAnchoLogo + dSeparacion
            dTmp = pfPDF_Impresion(sTxt, dUbicIzq, dYMostrar, dAnchoTexto, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresionN, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            If dTmp > dYMostrar Then
                dYMostrar = dTmp + (fuImpresion.Height * dMulLetra)
            End If
            '
            If dYMostrar > dUbicY Then dUbicY = dYMostrar

        End If

        sError = "Error al exportar los datos de la cadena original y el sello digital"
        If boMostrarProceso Then pfaProceso(93)

        ' A non-empty PagareFirma value is printed as a promissory text inside a rounded box. It
        ' is never printed for "NC" documents.
        sTxt = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "PDF", "PagareFirma", "")
        If sTxt <> "" And sTipoDoc <> "NC" Then

            sError = "Error al generar el pagare"

            dUbicY = dUbicY + (fuImpresion.Height * dMulLetra)

            ' There must be room for at least 4 line steps before measuring.
            If dUbicY + (dAltoTexto * 4) > dAltoPag Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            End If

            ' Measuring pass: the text is printed white to gfxPrev at 98% width. This check
            ' compares against the full page height instead of the 97% limit, leaving room for
            ' three line steps and one gap after the text.
            dTmp = pfPDF_Impresion(sTxt, dUbicIzq, dUbicY, dAnchoMax * 0.98, dAltoTexto, 1, 1, gfxPrev, gfxPrev, fuImpresion, XBrushes.White, brushFondo, False, False, 5, False, 1)
            If dTmp + (dAltoTexto * 3) + (fuImpresion.Height * dMulLetra) > pdfPagina.Height.Point Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            End If

            ' The box starts here. The text is inset 1% from the left and is 98% wide, so it stays
            ' inside the box's rounded edges.
            dUbicYEnca = dUbicY
            dUbicY = dUbicY + (fuImpresion.Height * dMulLetra)
            dUbicIzq = dIniIzq + (0.01 * dAnchoMax)
            dAnchoLogo = dAnchoMax * 0.98
            dTmp = pfPDF_Impresion(sTxt, dUbicIzq, dUbicY, dAnchoLogo, dAltoTexto, 1, 1, gfx, gfxPrev, fuImpresion, XBrushes.Black, brushFondo, False, False, 5, False, 1)
            If dTmp > dUbicY Then
                dUbicY = dTmp + (fuImpresion.Height * dMulLetra)
            End If

            ' Two line steps of blank space are left above the signature line.
            dUbicY = dUbicY + (dAltoTexto * 2)
            Dim LapizRec As XPen = New XPen(XColors.Black, 0.5)
            ' The signature line is half of dAnchoMax long and centred (from 1/4 to 3/4 of the
            ' width). It is drawn a tenth of a line step above the "Firma:" text, which gives the
            ' recipient name from the RECEPTOR section.
            If telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "PDF", "FirmaPagare", "") = "Si" Then
                dTmp = dUbicY - (dAltoTexto * 0.1)
                dUbicIzq = dIniIzq + (dAnchoMax / 4)
                gfx.DrawLine(LapizRec, New XPoint(dUbicIzq, dTmp), New XPoint(dUbicIzq + (dAnchoMax / 2), dTmp))
                dUbicIzq = dIniIzq + (0.01 * dAnchoMax)
                sTxt = "Firma: " + telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "RECEPTOR", "nombre", "")
                dTmp = pfPDF_Impresion(sTxt, dUbicIzq, dUbicY, dAnchoLogo, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresion, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                If dTmp > dUbicY Then
                    dUbicY = dTmp + (fuImpresion.Height * dMulLetra)
                End If
            End If
            ' The box runs from dUbicYEnca down to the current dUbicY with 12 pt corner radii, so
            ' it encloses the text and any signature.
            gfx.DrawRoundedRectangle(LapizRec, New XRect(dIniIzq, dUbicYEnca, dAnchoMax, (dUbicY - dUbicYEnca)), New XSize(12, 12))
            ' The next position is taken from the bottom of the box.
            dUbicY = dUbicY + fuImpresion.Height


            '
        Else
            ' Without a promissory text, or for "NC" documents, a box with a signature line is
            ' still drawn when FirmaPagare is "Si". It leaves three scaled font heights above the
            ' line for signing.
            If telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "PDF", "FirmaPagare", "") = "Si" Then
                If dUbicY + (dAltoTexto * 4) > dAltoPag Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                End If
                dUbicYEnca = dUbicY
                dUbicY = dUbicY + (fuImpresion.Height * dMulLetra * 3)
                dTmp = dUbicY - (dAltoTexto * 0.1)
                dUbicIzq = dIniIzq + (dAnchoMax / 4)
                Dim LapizRec As XPen = New XPen(XColors.Black, 0.5)
                gfx.DrawLine(LapizRec, New XPoint(dUbicIzq, dTmp), New XPoint(dUbicIzq + (dAnchoMax / 2), dTmp))
                dUbicIzq = dIniIzq + (0.01 * dAnchoMax)
                sTxt = "Firma: " + telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "RECEPTOR", "nombre", "")
                dTmp = pfPDF_Impresion(sTxt, dUbicIzq, dUbicY, dAnchoMax * 0.98, dAltoTexto, 2, 2, gfx, gfxPrev, fuImpresion, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                If dTmp > dUbicY Then
                    dUbicY = dTmp + (fuImpresion.Height * dMulLetra)
                End If

                gfx.DrawRoundedRectangle(LapizRec, New XRect(dIniIzq, dUbicYEnca, dAnchoMax, (dUbicY - dUbicYEnca)), New XSize(12, 12))

            End If
        End If

        ' The final progress value is reported after every branch, whether or not a box was drawn.
        sError = "Error al exportar los datos de la cadena original y el sello digital"
        If boMostrarProceso Then pfaProceso(95)

    End Sub

End Module
