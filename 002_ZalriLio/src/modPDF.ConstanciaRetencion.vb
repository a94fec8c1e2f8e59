' Builds a withholding certificate PDF from values in the INI file sArchivoIni, saves it, and can
' open it afterwards. The function first settles the output path and clears any old file. It then
' draws down a Letter page in this order: the header through pfPDF_Empresa, a receptor block
' beside a document-data column, the period row, the totals row, one row per withheld tax, and the
' chain and seal through pfPDF_Cadenas. Last, it stamps page numbers. A running vertical position,
' dTop, passes through every section. sError is reset at each stage, so it names the stage last
' entered.
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout

Partial Module modPDF

#Region "Constancia de Retención"

    ''' <summary>
    ''' Returns True only when an existing output file cannot be removed, with sError naming the
    ''' path; it returns False after a normal save.
    ''' </summary>
    Function pfPDF_ConstanciaRetencion(ByRef sError As String) As Boolean
        sError = "Error al crear el documento PDF de la Constacia de Retención"
        Dim docPDF As New PdfDocument
        ' docPDF2 is never saved. Its page graphics, gfxs, go with gfx into every drawing helper,
        ' and it is closed and disposed before docPDF is saved.
        Dim docPDF2 As New PdfDocument

        ' sNomArchivo is shared module state. A non-empty PDF/NomArchivo gives the full path.
        ' Otherwise the path is built from the name, so "CR01" becomes gsPathApp & "CR01.pdf".
        sNomArchivo = pfwIni_Leer(sArchivoIni, "ACE", "NomArchivo", "")
        Dim sArchivo = pfwIni_Leer(sArchivoIni, "PDF", "NomArchivo", "")
        If sArchivo = "" Then
            sArchivo = gsPathApp & sNomArchivo
            sArchivo &= ".pdf"
        End If

        sError = "Error al cargar los datos iniciales de la exportación"

        Dim sFolio = pfwIni_Leer(sArchivoIni, "DatosConstanciaRetenciones", "FolioInt", "")
        ' A numeric folio is zero-padded to three digits, so "7" becomes "007" and "1234" stays
        ' "1234". Anything else leaves the title with an empty number.
        If sFolio = "" Or Not IsNumeric(sFolio) Then
            sFolio = ""
        Else
            Dim lsFolio As Long = CLng(sFolio)
            sFolio = Format(lsFolio, "000")
        End If

        Dim sTDoc As String = "Constacia de Retención"
        Dim slNombre As String = sTDoc & " No. " & sFolio

        docPDF.Info.Title = slNombre

        ' Preview is on only when the value is exactly "Si". Preview output goes to the name plus
        ' "p.pdf", for example "CR01p.pdf", and ignores the PDF/NomArchivo override.
        Dim boPrevisualizar = (pfwIni_Leer(sArchivoIni, "PDF", "Prever", "") = "Si")
        If boPrevisualizar Then
            sArchivo = gsPathApp & sNomArchivo & "p.pdf"
        End If

        ' An IOException is swallowed here, so a locked file falls through to the user prompt
        ' below instead of aborting.
        If System.IO.File.Exists(sArchivo) Then
            Try
                System.IO.File.Delete(sArchivo)
            Catch exDel As System.IO.IOException
            End Try
        End If

        If System.IO.File.Exists(sArchivo) Then
            ' The user gets a single retry, and only after answering Yes. Another failure is again
            ' swallowed.
            If MsgBox("El archivo de " & IIf(boPrevisualizar, "previsualización", slNombre) & " ya existe y no ha sido posible eliminarlo, es probable que se encuentre abierto, ¿ Desea reinitentar la eliminación del archivo ?", MsgBoxStyle.Critical Or MsgBoxStyle.YesNo, "Exportación a PDF") = MsgBoxResult.Yes Then
                Try
                    System.IO.File.Delete(sArchivo)
                Catch exDel2 As System.IO.IOException
                End Try
            End If
        End If

        ' If the file still exists, nothing has been drawn and the function stops with True.
        If System.IO.File.Exists(sArchivo) Then
            sError = "El archivo: """ & sArchivo & """ ya existe"
            Return True
        End If

        If boMostrarProceso Then pfaProceso("Exportación de " & slNombre & " a PDF", "Exportación de " & slNombre & " a PDF", 0, True)

        Dim page = docPDF.AddPage()
        Dim pages = docPDF2.AddPage()
        page.Size = PdfSharp.PageSize.Letter
        pages.Size = PdfSharp.PageSize.Letter
        Dim gfx As XGraphics = XGraphics.FromPdfPage(page)
        Dim gfxs As XGraphics = XGraphics.FromPdfPage(pages)
        Dim dAnchoPag As Double = page.Width
        ' The margin is 2.5% of the page width. Letter is 612 pt wide, which gives 15.3 pt on each
        ' side.
        Dim dLeft0 As Double = dAnchoPag * 0.025
        Dim dLeft As Double = dLeft0
        Dim dTop As Double = dLeft0
        Dim dAncho As Double, dAlto As Double
        Dim dAncho2 As Double, dAlto2 As Double

        Dim sManejoEM = pfwIni_Leer(sArchivoIni, "PDF", "ManejoEM", "")

        sFolio = pfwIni_Leer(sArchivoIni, "DatosConstanciaRetenciones", "FechaExp", "")
        Dim dFecha As Date = CVFechaT(sFolio)

        sFolio = pfwIni_Leer(sArchivoIni, "PDF", "ColorImp", "")
        ' Any value that is not a seven-character "#RRGGBB" falls back to #99CCFF. That value,
        ' whether from the fallback or configured, is then replaced by #FFCC99, which fills every
        ' header cell.
        If sFolio = "" Or sFolio = "-1" Or sFolio.Length <> 7 Or Mid(sFolio, 1, 1) <> "#" Then
            sFolio = "#99CCFF"
        End If
        If sFolio = "#99CCFF" Or sFolio = "99CCFF" Then
            If sFolio = "99CCFF" Then sFolio = "#99CCFF"
            sFolio = "#FFCC99"
        End If
        Dim gBrush As XBrush = ConvertToRbg(sFolio)

        sFolio = pfwIni_Leer(sArchivoIni, "PDF", "Letra", "")
        ' The font size comes from PDF/Letra. It is passed truncated to Long to pfPDF_Empresa and
        ' pfPDF_Cadenas.
        Dim dTam As Double = CDbl(sFolio)
        Dim font = New XFont("Arial", dTam, XFontStyle.Regular)

        Dim rect = New XRect(dLeft, dTop, dAncho2, dAlto)
        Dim tf As New XTextFormatter(gfx)

        ' The usable width is 95% of the page, for example 581.4 pt. Content spans dLeft0 to
        ' dLeft0 + dAnchoPag, leaving equal side margins.
        dAnchoPag = dAnchoPag * 0.95

        Dim sFormato As String = pfwIni_Leer(sArchivoIni, "PDF", "Formato", "")
        ' Formato is limited to 0 or 1; any other number, or none, becomes 1.
        Dim lnAux As Long = If(IsNumeric(sFormato), CLng(sFormato), 1)
        If lnAux < 0 Or lnAux > 1 Then
            lnAux = 1
        End If

        pfPDF_Empresa(docPDF, page, gfx, gfxs, dTop, dLeft0, dAnchoPag, CLng(dTam), dFecha, sManejoEM, lnAux, True, True, sError)

        sError = "Error al exportar los datos del Cliente"
        If boMostrarProceso Then pfaProceso("Exportando los datos del cliente", 10)

        Dim dAltoD As Double
        ' The left column takes 19/30 of the width and the right column 10/30, leaving a 1/30 gap.
        ' With 581.4 pt that is 368.22 and 193.8 pt, with a gap of 19.38 pt.
        dAncho = dAnchoPag * 19 / 30
        dAncho2 = dAnchoPag * 10 / 30
        ' dTopO saves where the receptor block starts, so the document-data column on the right
        ' begins at the same height.
        Dim dTopO As Double = dTop
        Dim fontn = New XFont("Arial", dTam, XFontStyle.Bold)
        dAlto = font.Height * (1 + dEspaciado)
        rect = New XRect(dLeft0, dTop, dAncho, dAlto)
        ' The title bar is drawn one line plus spacing tall, but dTop advances one more spacing
        ' unit, which leaves a gap under the bar.
        dAlto += font.Height * dEspaciado
        gfx.DrawRectangle(gBrush, rect)
        sFolio = "Datos del Receptor :"
        gfx.DrawString(sFolio, fontn, XBrushes.Black, rect, XStringFormats.Center)
        dTop += dAlto

        Dim liReceptor As Long = 0
        Dim sReceptor As String = "Receptor"
        sFolio = pfwIni_Leer(sArchivoIni, sReceptor, "nombre", "")
        sFolio += vbCrLf & pfrEF_Domicilio(sArchivoIni, 8, True, liReceptor)
        Dim sAuxR1 = pfwIni_Leer(sArchivoIni, sReceptor, "Nacionalidad", "")
        ' For anyone not marked "Extranjero", the RFC is always printed. CURP is added only when
        ' the RFC has 13 characters. Foreign receptors show only their tax registration number,
        ' and only if it is present.
        If sAuxR1 <> "Extranjero" Then
            sAuxR1 = pfwIni_Leer(sArchivoIni, sReceptor, "RFCRecep", "")
            If sAuxR1.Length = 13 Then
                sFolio &= vbCrLf & "R.F.C. : " & sAuxR1
                sAuxR1 = pfwIni_Leer(sArchivoIni, sReceptor, "CURPR", "")
                If sAuxR1 <> "" Then
                    sFolio &= "    CURP: " & sAuxR1
                End If
            Else
                sFolio &= vbCrLf & "R.F.C. : " & sAuxR1
            End If
            ' liReceptor is passed as the last argument of pfPDF_Impresion below. It is one higher
            ' for domestic receptors than for foreign ones.
            liReceptor += 1
        Else
            sAuxR1 = pfwIni_Leer(sArchivoIni, sReceptor, "NumRegIdTrib", "")
            If sAuxR1 <> "" Then
                sFolio &= vbCrLf & "Número de registro de identificación fiscal : " & sAuxR1
            End If
        End If

        dLeft = dLeft0
        dAltoD = pfPDF_Impresion(sFolio, dLeft, dTop, dAncho, dAlto, 1, 1, gfx, gfxs, font, XBrushes.Black, gBrush, False, False, 15, False, liReceptor)
        ' pfPDF_Impresion returns a bottom coordinate. dTop only moves down, and the result is
        ' then kept in dAltoD as the left column's bottom for the leveling check.
        If dAltoD > dTop Then dTop = dAltoD
        dTop += font.Height * (dEspaciado * 1.5)

        dAltoD = dTop

        sError = "Error al exportar los datos del documento"
        If boMostrarProceso Then pfaProceso("Exportando los datos del documento", 15)

        dTop = dTopO

        ' The right column is anchored to the right margin. With Letter, 612 − 15.3 − 193.8 =
        ' 402.9 pt.
        dLeft = page.Width.Point - dLeft0 - dAncho2
        dAlto = font.Height * (1 + dEspaciado)
        rect = New XRect(dLeft, dTop, dAncho2, dAlto)
        gfx.DrawRectangle(gBrush, rect)
        sFolio = "UUID - Folio Fiscal"
        gfx.DrawString(sFolio, fontn, XBrushes.Black, rect, XStringFormats.Center)
        dTop += dAlto
        rect = New XRect(dLeft, dTop, dAncho2, dAlto)
        ' Preview shows placeholder text instead of the stamped UUID and certificate number.
        If boPrevisualizar = False Then
            sFolio = pfwIni_Leer(sArchivoIni, "CFDI", "UUID", "")
        Else
            sFolio = "XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX"
        End If
        gfx.DrawString(sFolio, font, XBrushes.Black, rect, XStringFormats.Center)
        dTop += dAlto

        rect = New XRect(dLeft, dTop, dAncho2, dAlto)
        gfx.DrawRectangle(gBrush, rect)
        sFolio = "Número de serie del CSD del emisor"
        gfx.DrawString(sFolio, fontn, XBrushes.Black, rect, XStringFormats.Center)
        dTop += dAlto
        rect = New XRect(dLeft, dTop, dAncho2, dAlto)
        If boPrevisualizar = False Then
            sFolio = pfwIni_Leer(sArchivoIni, "CFDI", "noCertificado", "")
        Else
            sFolio = "00000000000000000000"
        End If
        gfx.DrawString(sFolio, font, XBrushes.Black, rect, XStringFormats.Center)
        dTop += dAlto

        ' The stamping date is read here but is used only by pfPDF_Cadenas. The emission date
        ' shown in this column comes from FechaExp.
        sFolio = pfwIni_Leer(sArchivoIni, "CFDI", "FechaTimbrado", "")
        Dim dFechaTim As Date = CVFechaT(sFolio)
        sFolio = "Fecha y Hora de Emisión"
        Dim sFecha = pffFecha(dFecha, "FSLHL-", True)
        rect = New XRect(dLeft, dTop, dAncho2, dAlto)
        gfx.DrawRectangle(gBrush, rect)
        gfx.DrawString(sFolio, fontn, XBrushes.Black, rect, XStringFormats.Center)
        dTop += dAlto
        rect = New XRect(dLeft, dTop, dAncho2, dAlto)
        gfx.DrawString(sFecha, font, XBrushes.Black, rect, XStringFormats.Center)
        dTop += dAlto

        sFolio = "Folio de Control Interno"
        sFecha = sTDoc
        ' FolioInt is read again because sFolio has been reused. A non-numeric value shows only
        ' the document type.
        sReceptor = pfwIni_Leer(sArchivoIni, "DatosConstanciaRetenciones", "FolioInt", "")
        If IsNumeric(sReceptor) Then sFecha &= "  " & Format(CLng(sReceptor), "000")
        rect = New XRect(dLeft, dTop, dAncho2, dAlto)
        gfx.DrawRectangle(gBrush, rect)
        gfx.DrawString(sFolio, fontn, XBrushes.Black, rect, XStringFormats.Center)
        dTop += dAlto
        rect = New XRect(dLeft, dTop, dAncho2, dAlto)
        gfx.DrawString(sFecha, font, XBrushes.Black, rect, XStringFormats.Center)
        dTop += dAlto

        sFolio = "Tipo de comprobante: Constacia de Retención"
        rect = New XRect(dLeft, dTop, dAncho2, dAlto)
        gfx.DrawRectangle(gBrush, rect)
        gfx.DrawString(sFolio, fontn, XBrushes.Black, rect, XStringFormats.Center)
        dTop += dAlto

        ' When both columns end level (within 0.01 pt), two spacing units are added before the
        ' next section; otherwise one, below the lower of the two columns.
        If Math.Abs(dAltoD - dTop) < 0.01 Then
            dTop = dAltoD + font.Height * dEspaciado * 2
        Else
            dTop = Math.Max(dAltoD, dTop) + font.Height * dEspaciado
        End If

        ' One more line of space is added before the period row.
        dTop += font.Height

        sError = "Error al exportar los datos de los movimientos del documento"
        If boMostrarProceso Then pfaProceso("Exportando los datos de los movimientos del documento", 25)

        ' There are four cells and three gaps of 0.1/3 of a cell, which makes exactly 4.1 cells.
        ' For example, 581.4/4.1 = 141.8 pt per cell, with gaps of 4.73 pt.
        dAncho = dAnchoPag / 4.1
        dAncho2 = dAncho * 0.1 / 3
        dAlto = font.Height * (1 + dEspaciado)

        sFolio = pfwIni_Leer(sArchivoIni, "Periodo", "Ejerc", "")
        sFecha = pfwIni_Leer(sArchivoIni, "Periodo", "MesIni", "")
        ' The month strings are converted to Long implicitly. DateSerial uses a fixed year only to
        ' get the month name, so "3" becomes "3 - " followed by that month's name.
        Dim ln1 As Long = sFecha
        sFecha = ln1 & " - " & pffFecha(DateSerial(2015, ln1, 1), "MES", True)
        sReceptor = pfwIni_Leer(sArchivoIni, "Periodo", "MesFin", "")
        ln1 = sReceptor
        sReceptor = ln1 & " - " & pffFecha(DateSerial(2015, ln1, 1), "MES", True)
        ln1 = 2 + IIf(sFecha <> "", 1, 0)

        dLeft = dLeft0
        dAltoD = dTop
        ' Each cell helper returns its bottom edge. dAltoD keeps the tallest one, and the next row
        ' starts one font height below it.
        dAlto2 = pfPDF_Impresion_CamposAbajo("Ejercicio fiscal", sFolio, dLeft, dTop, dAncho, dAlto, 2, 2, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
        If dAlto2 > dAltoD Then dAltoD = dAlto2
        dLeft = dLeft0 + dAncho + dAncho2
        dAlto2 = pfPDF_Impresion_CamposAbajo("Mes inicial", sFecha, dLeft, dTop, dAncho, dAlto, 2, 2, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
        If dAlto2 > dAltoD Then dAltoD = dAlto2
        dLeft = dLeft0 + ((dAncho + dAncho2) * 2)
        dAlto2 = pfPDF_Impresion_CamposAbajo("Mes final", sReceptor, dLeft, dTop, dAncho, dAlto, 2, 2, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
        If dAlto2 > dAltoD Then dAltoD = dAlto2
        dTop = dAltoD + font.Height

        sFolio = pfwIni_Leer(sArchivoIni, "Totales", "montoTotOperacion", "")
        ' An empty total prints as zero rather than failing in CDbl.
        If sFolio = "" Then sFolio = "0"
        sFolio = pffNum(CDbl(sFolio), sMilesF & "6", 0)
        sFecha = pfwIni_Leer(sArchivoIni, "Totales", "montoTotGrav", "")
        If sFecha = "" Then sFecha = "0"
        sFecha = pffNum(CDbl(sFecha), sMilesF & "6", 0)
        sReceptor = pfwIni_Leer(sArchivoIni, "Totales", "montoTotExent", "")
        If sReceptor = "" Then sReceptor = "0"
        sReceptor = pffNum(CDbl(sReceptor), sMilesF & "6", 0)
        sAuxR1 = pfwIni_Leer(sArchivoIni, "Totales", "montoTotRet", "")
        If sAuxR1 = "" Then sAuxR1 = "0"
        sAuxR1 = pffNum(CDbl(sAuxR1), sMilesF & "6", 0)


        dLeft = dLeft0
        dAltoD = dTop
        ' The totals cells are two lines plus spacing tall, which gives room for their longer
        ' labels.
        dAlto = font.Height * (2 + dEspaciado)
        dAlto2 = pfPDF_Impresion_CamposAbajo("Total del monto de la operación", sFolio, dLeft, dTop, dAncho, dAlto, 2, 3, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
        If dAlto2 > dAltoD Then dAltoD = dAlto2
        dLeft = dLeft0 + dAncho + dAncho2
        dAlto2 = pfPDF_Impresion_CamposAbajo("Total del monto gravado de la operación", sFecha, dLeft, dTop, dAncho, dAlto, 2, 3, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
        If dAlto2 > dAltoD Then dAltoD = dAlto2
        dLeft = dLeft0 + ((dAncho + dAncho2) * 2)
        dAlto2 = pfPDF_Impresion_CamposAbajo("Total del monto exento de la operación", sReceptor, dLeft, dTop, dAncho, dAlto, 2, 3, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
        If dAlto2 > dAltoD Then dAltoD = dAlto2
        dLeft = dLeft0 + ((dAncho + dAncho2) * 3)
        dAlto2 = pfPDF_Impresion_CamposAbajo("Monto total de las retenciones", sAuxR1, dLeft, dTop, dAncho, dAlto, 2, 3, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
        If dAlto2 > dAltoD Then dAltoD = dAlto2

        ' The height goes back to a single line for the withheld-tax rows.
        dAlto = font.Height * (1 + dEspaciado)
        dTop = dAltoD + font.Height

        ' The row count defaults to 1 when Cantidad is missing or not numeric. A value of 0 skips
        ' the loop entirely.
        Dim lnImpR As Long = 1
        sFolio = pfwIni_Leer(sArchivoIni, "ImpRetenidos", "Cantidad", "")
        If IsNumeric(sFolio) Then lnImpR = sFolio

        For Li As Long = 1 To lnImpR
            ' Keys are numbered from 1, such as BaseRet1 and Impuesto1, with one row of four cells
            ' per withheld tax.
            sFolio = pfwIni_Leer(sArchivoIni, "ImpRetenidos", "BaseRet" & Format(Li, "0"), "")
            If sFolio = "" Then sFolio = "0"
            sFolio = pffNum(CDbl(sFolio), sMilesF & "6", 0)
            sFecha = pfwIni_Leer(sArchivoIni, "ImpRetenidos", "Impuesto" & Format(Li, "0"), "")
            sReceptor = pfwIni_Leer(sArchivoIni, "ImpRetenidos", "montoRet" & Format(Li, "0"), "")
            If sReceptor = "" Then sReceptor = "0"
            sReceptor = pffNum(CDbl(sReceptor), sMilesF & "6", 0)
            sAuxR1 = pfwIni_Leer(sArchivoIni, "ImpRetenidos", "TipoPagoRet" & Format(Li, "0"), "")

            dLeft = dLeft0
            dAltoD = dTop
            dAlto2 = pfPDF_Impresion_CamposAbajo("Base del impuesto", sFolio, dLeft, dTop, dAncho, dAlto, 2, 3, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
            If dAlto2 > dAltoD Then dAltoD = dAlto2
            dLeft = dLeft0 + dAncho + dAncho2
            dAlto2 = pfPDF_Impresion_CamposAbajo("Tipo de impuesto retenido", sFecha, dLeft, dTop, dAncho, dAlto, 2, 2, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
            If dAlto2 > dAltoD Then dAltoD = dAlto2
            dLeft = dLeft0 + ((dAncho + dAncho2) * 2)
            dAlto2 = pfPDF_Impresion_CamposAbajo("Importe del impuesto retenido", sReceptor, dLeft, dTop, dAncho, dAlto, 2, 3, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
            If dAlto2 > dAltoD Then dAltoD = dAlto2
            dLeft = dLeft0 + ((dAncho + dAncho2) * 3)
            dAlto2 = pfPDF_Impresion_CamposAbajo("Tipo de pago retenido", sAuxR1, dLeft, dTop, dAncho, dAlto, 2, 2, 2, gfx, gfxs, fontn, font, XBrushes.Black, XBrushes.Black, gBrush, True, False, False, 2, False)
            If dAlto2 > dAltoD Then dAltoD = dAlto2
            dTop = dAltoD + font.Height
        Next
        dTop += font.Height


        sError = "Error al exportar los datos de la cadena original y el sello digital"
        If boMostrarProceso Then pfaProceso("Exportando los datos de la cadena original y el sello digital", 80)

        pfPDF_Cadenas(docPDF, page, gfx, gfxs, dTop, dLeft0, dAnchoPag, CLng(dTam), "TR", sTDoc, "CFDI", dFecha, dFechaTim, sManejoEM, lnAux, gBrush, boPrevisualizar, sArchivo, sError)

        ' After the content is drawn, the value "PDF" is recorded under ACE/PDF in the INI file.
        pfwIni_Guardar(sArchivoIni, "ACE", "PDF", "PDF", False)

        sError = "Error en la numeración de las páginas"

        ' The page labels sit at 97% of the page height. Every page here is Letter size.
        dTop = page.Height
        dTop *= 0.97

        Dim dAncho9 As Double = dAnchoPag * 0.2
        ' The label box is right-aligned to the content edge. With Letter, 15.3 + 581.4 − 116.28 =
        ' 480.42 pt.
        dLeft = dLeft0 + dAnchoPag - dAncho9
        font = New XFont("Arial", 7, XFontStyle.Regular)
        dAlto = font.Height * (1 + dEspaciado)
        ' iPagina is shared state holding the page count. This label, "n de n", is drawn through
        ' gfx as it stands after the section helpers.
        sFolio = "Página " & Format(iPagina, "0") & " de " & Format(iPagina, "0")
        dAlto2 = pfPDF_Impresion(sFolio, dLeft, dTop, dAncho9, dAlto, 3, 1, gfx, gfxs, font, XBrushes.Black, XBrushes.White, False, False, 1, False, 1)

        ' Earlier pages are revisited by zero-based index, so page Li is Pages(Li − 1).
        For Li As Long = 1 To iPagina - 1
            page = docPDF.Pages(Li - 1)
            ' The previous page's XGraphics is disposed before a new one is opened on another
            ' page.
            gfx.Dispose()
            gfx = XGraphics.FromPdfPage(page)
            sFolio = "Página " & Format(Li, "0") & " de " & Format(iPagina, "0")
            dLeft = dLeft0 + dAnchoPag - dAncho9
            dAlto2 = pfPDF_Impresion(sFolio, dLeft, dTop, dAncho9, dAlto, 3, 1, gfx, gfxs, font, XBrushes.Black, XBrushes.White, False, False, 1, False, 1)
        Next

        docPDF2.Close()
        docPDF2.Dispose()

        sError = "Error al guardar el documento"
        If boMostrarProceso Then pfaProceso("Guardando archivo PDF", 96)
        ' The PDF is saved to sArchivo, the path settled above, which is the preview name when
        ' preview is on.
        docPDF.Save(sArchivo)
        docPDF.Close()
        docPDF.Dispose()

        sError = "Error al abrir el documento"
        If boMostrarProceso Then pfaProceso("Abriendo archivo PDF", 99)
        sFecha = pfwIni_Leer(sArchivoIni, "PDF", "AbrirPDF", "")
        ' The file is opened unless AbrirPDF is exactly "No", so an empty value still opens it.
        If sFecha <> "No" Then
            pfw_Archivo_Abrir(sArchivo)
        End If

        If boMostrarProceso Then pfaProceso("Proceso terminado", 100)
        Return False
    End Function
#End Region

End Module
