' Renders, with PdfSharp, the payment complement and retention tables of a CFDI into a PDF,
' reading every value from the INI file named by sArchivoIni through pfwIni_Leer and
' pfwIni_LeerGrupo. Each routine receives the shared vertical cursor dUbicY by reference, draws
' below it and leaves it past its own block, so the routines can be chained down the page. Before
' a block or a row, each routine compares the cursor with 97% of the page height and calls
' pfPDF_Empresa when the content would overflow, then continues from the cursor left after that
' call. Cells are drawn through pfPDF_Impresion and its variants, and the Y each call returns is
' used to find the tallest cell of a row.
Imports EVVOLIO.cCFDI_33
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf


Partial Module modPDF
   

    ''' <summary>
    ''' Draws the table of documents paid by a payment complement: a shaded header row of ten
    ''' columns, then one row per document read from sections CFDI_Pago_00, CFDI_Pago_01 and so on.
    ''' The number of documents comes from key CFDI_Pago of section CFDI_Pago, and dImporte is
    ''' returned with that section's Monto value. On exit dUbicY sits two spaced lines below the
    ''' last row.
    ''' </summary>
    Private Sub pfPDF_PagoCFDIs(ByVal pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, ByVal gfxPrev As XGraphics, _
                                ByRef dUbicY As Double, _
                                ByVal dIniIzq As Double, _
                                ByVal dAnchoMax As Double, _
                                ByVal brushFondo As XBrush, _
                                ByVal iLetra As Long, _
                                ByVal fFact As Date, _
                                ByVal sManejoEM As String, _
                                ByVal aDatosAdd1() As String, _
                                ByVal iFormato As Long, _
                                ByRef dImporte As Double, _
                                ByRef sError As String)


        Dim fueLetra As XFont = New XFont("Arial", iLetra - 1, XFontStyle.Regular)
        Dim fueLetra2 As XFont = New XFont("Arial", iLetra - 1, XFontStyle.Bold)
        sError = "Error al generar los datos de los Pagos de CFDIs"

        Dim dLeft As Double = dIniIzq
        Dim dAnchoCol As Double = (dAnchoMax - (dIniIzq * 2)) / 16
        Dim dRenglon As Double = fueLetra.Height * (1 + dEspaciado)
        Dim dAlturaPagina As Double = pdfPagina.Height
        Dim dYMax As Double = dAlturaPagina * 0.97

        Dim dAltura As Double = 0
        dUbicY += dRenglon * 1.5

        Dim sNumReg As String = "CFDI_Pago"
        ' A missing or non-numeric count leaves lPagos at 0, so only the header row is drawn.
        Dim sReg As String = pfwIni_Leer(sArchivoIni, sNumReg, sNumReg, "")
        Dim lPagos As Long = 0
        If sReg <> "" And IsNumeric(sReg) Then
            lPagos = sReg
        End If
        dImporte = CVDoble(pfwIni_Leer(sArchivoIni, sNumReg, "Monto", ""))

        ' Checks room for the header, one spare line and every document row at single height; for
        ' example, 5 documents need 7 lines below the cursor.
        If dUbicY + (dRenglon * (lPagos + 2)) > dYMax Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, _
                        iFormato, False, False, sError)
        End If
        ' Column widths are relative weights whose sum, 1160, is accumulated in lTotLins; each
        ' column gets dAnchoMax times weight/1160, so the first column takes 300/1160, about 26%
        ' of the width.
        Dim lTotCols As Integer = 10
        Dim lCols(lTotCols) As Integer
        Dim lTotLins As Integer = 0
        Dim iCol As Integer
        For iCol = 1 To lTotCols
            Select Case iCol
                Case 1
                    lCols(iCol) = 300
                Case 2
                    lCols(iCol) = 75
                Case 3
                    lCols(iCol) = 80
                Case 4
                    lCols(iCol) = 60
                Case 5
                    lCols(iCol) = 100
                Case 6
                    lCols(iCol) = 100
                Case 7
                    lCols(iCol) = 85
                Case 8, 9, 10
                    lCols(iCol) = 120

            End Select
            lTotLins += lCols(iCol)
        Next

        dLeft = dIniIzq

        Dim dTemp As Double
        Dim dTempY As Double = dUbicY

        Dim sAux As String
        Dim sAux2 As String
        'Datos de la Información de Pago.
        Dim sDatosPago(lTotCols) As String
        For iCol = 1 To lTotCols
            Select Case iCol
                Case 1
                    sDatosPago(iCol) = "Id Documento"
                Case 2
                    sDatosPago(iCol) = "Serie"
                Case 3
                    sDatosPago(iCol) = "Folio"
                Case 4
                    sDatosPago(iCol) = "Moneda"
                Case 5
                    sDatosPago(iCol) = "Tipo de Cambio"
                Case 6
                    sDatosPago(iCol) = "Método de Pago"
                Case 7
                    sDatosPago(iCol) = "Número de Parcialidad"
                Case 8
                    sDatosPago(iCol) = "Saldo Anterior"
                Case 9
                    sDatosPago(iCol) = "Importe Pagado"
                Case 10
                    sDatosPago(iCol) = "Saldo Insoluto"
            End Select
            dAnchoCol = dAnchoMax * (lCols(iCol) / lTotLins)
            ' Measuring pass: the headers go only to gfxPrev, in white, so that the tallest
            ' wrapped header sets dTempY before anything visible is drawn.
            dTemp = pfPDF_Impresion(sDatosPago(iCol), dLeft, dUbicY, dAnchoCol, dRenglon, 2, 2, gfxPrev, gfxPrev, fueLetra2, XBrushes.White, XBrushes.White, True, False, 3, False, 1)
            If dTemp > dTempY Then
                dTempY = dTemp
            End If
        Next

        ' A wrapping header widens the header row to the tallest measured height; otherwise the
        ' row keeps one line and dTempY is set to its bottom.
        If dTempY - dUbicY > dRenglon Then
            dRenglon = dTempY - dUbicY
        Else
            dTempY = dUbicY + dRenglon
        End If
        ' dLeft is reset so that the visible pass starts again at the left margin.
        dLeft = dIniIzq
        ' The background is painted across the full width at the final header height before the
        ' text, so the white fill and brushFondo sit under the labels printed next.
        gfx.DrawRectangle(XBrushes.White, New XRect(dLeft, dUbicY, dAnchoMax, dRenglon))
        gfx.DrawRectangle(brushFondo, New XRect(dLeft, dUbicY, dAnchoMax, dRenglon))

        For iCol = 1 To lTotCols
            dAnchoCol = dAnchoMax * (lCols(iCol) / lTotLins)
            dTemp = pfPDF_Impresion(sDatosPago(iCol), dLeft, dUbicY, dAnchoCol, dRenglon, 2, 2, gfx, gfxPrev, fueLetra2, XBrushes.Black, brushFondo, True, False, 3, False, 1)
        Next
        dUbicY = dTempY
        ' Data rows go back to the normal single line height, not the possibly taller header
        ' height.
        dRenglon = fueLetra.Height * (1 + dEspaciado)

        'Detalle de Documentos CFDI...
        dUbicY = dTempY
        Dim sReg2 As String
        Dim sReg3 As String
        ' The loop counter reuses lPagos; the upper bound is taken once from the count read above,
        ' so the loop runs that many times with indices 0, 1, 2 and so on.
        For lPagos = 0 To lPagos - 1
            ' For example, index 3 gives section CFDI_Pago_03.
            sNumReg = "CFDI_Pago_" & Format(lPagos, "00")
            dLeft = dIniIzq
            For iCol = 1 To 10
                sReg2 = Choose(iCol, "IdDocumento", "Serie", "Folio", "MonedaDR", "TipoCambioDR", "MetodoDePagoDR", "NumParcialidad", "ImpSaldoAnt", "ImpPagado", "ImpSaldoInsoluto")
                ' Alignment code per column: 1 for the document id, 3 for the exchange rate and
                ' the three amount columns, and 2 for the rest.
                Dim lCol As Integer = Choose(iCol, 1, 2, 2, 2, 3, 2, 2, 3, 3, 3)
                sDatosPago(iCol) = pfwIni_Leer(sArchivoIni, sNumReg, sReg2, "")
                Dim dNumero As Double = 0
                ' Previous balance, amount paid and outstanding balance are parsed and reformatted
                ' with the sMilesF pattern followed by "2" before drawing.
                If iCol >= 8 And iCol <= 10 Then
                    dNumero = CVDoble(sDatosPago(iCol))
                    sDatosPago(iCol) = pffNum(dNumero, sMilesF & "2", 0)

                End If
                dAnchoCol = dAnchoMax * (lCols(iCol) / lTotLins)
                ' An empty value is not drawn, so dLeft is moved by the column width here to keep
                ' the later columns aligned.
                If sDatosPago(iCol) <> "" Then
                    dTemp = pfPDF_Impresion(sDatosPago(iCol), dLeft, dUbicY, dAnchoCol, dRenglon, lCol, 2,
                    gfx, gfxPrev, fueLetra, XBrushes.Black, brushFondo, False, True, 10, False, 1)


                    If dTemp > dTempY Then
                        dTempY = dTemp
                    End If
                Else
                    dLeft += dAnchoCol
                End If
            Next
            ' The row ends at its tallest cell, so a wrapped value pushes the next row down.
            dUbicY = dTempY
            If dUbicY + (dRenglon * 2) > dYMax Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, _
                            iFormato, False, False, sError)
                ' dTempY is moved to the new cursor so that the next row's height is measured from
                ' there and not from the bottom of the previous page.
                dTempY = dUbicY
            End If

        Next lPagos

        ' Leaves two lines plus two extra spacing gaps after the table.
        dUbicY = dUbicY + ((dRenglon + (fueLetra.Height * dEspaciado)) * 2)


    End Sub
    ''' <summary>
    ''' Prints the general payment data of the complement: a bold title carrying the version, then
    ''' the remaining non-empty fields of group CFDI_Pago as label-over-value cells, four to a row.
    ''' </summary>
    Private Sub pfPDF_Datos_PagoCFDIs(ByVal pdfDoc As PdfDocument,
                              ByRef pdfPagina As PdfPage,
                              ByRef gfx As XGraphics,
                              ByVal gfxPrev As XGraphics,
                              ByRef dUbicY As Double,
                              ByVal dIniIzq As Double,
                              ByVal dAnchoMax As Double,
                              ByVal brushFondo As XBrush,
                              ByVal iLetra As Long,
                              ByVal fFact As Date,
                              ByVal sManejoEM As String,
                              ByVal iFormato As Long,
                              ByRef sError As String)

        sError = "Error al exportar los datos del complemento de Pagos de CFDI"
        Dim sReg As String
        Dim sReg2 As String
        Dim aDatos(15) As String
        Dim aTitulos(15) As String
        Dim iReg As Integer = 0
        Dim x As Integer = 0
        ' Reads 15 keys in a fixed order and keeps only the non-empty ones, packed from index 1
        ' upward in aTitulos and aDatos, so iReg ends as the count kept and the arrays have no
        ' gaps.
        Do While x < 15
            sReg = Choose(x + 1, "Version", "FechaPago", "FormaDePagoP", "MonedaP", "Monto", "NumOperacion", "RfcEmisorCtaOrd", _
                          "NomBancoOrdExt", "CtaOrdenante", "RfcEmisorCtaBen", "CtaBeneficiario", "TipoCadPago", "CertPago", "CadPago", "SelloPago")
            sReg2 = pfwIni_LeerGrupo(sArchivoIni, "CFDI_Pago", sReg, "")
            If sReg2 <> "" And Not (sReg = "TipoCambioP" And sReg2 = "1") Then
                Select Case sReg
                    Case "FechaPago"
                        ' The payment date is parsed with CVFechaT and rewritten through pffFecha.
                        sReg2 = pffFecha(CVFechaT(sReg2), "FSLHC", True)
                    Case "TipoCadPago"
                        If sReg2 = "01" Then sReg2 = "01 - Cadena de Pago SPEI"
                    Case "FormaDePagoP"
                        ' The payment form code is replaced by the text that pfcSAT_FormaPago
                        ' returns.
                        sReg2 = pfcSAT_FormaPago(sReg2)
                    Case "MonedaP"
                        ' sReg is borrowed to read TipoCambioP; a rate other than empty or "1" is
                        ' appended to the currency with the sMilesF pattern plus "8", and the
                        ' label assignment below then overwrites sReg.
                        sReg = pfwIni_LeerGrupo(sArchivoIni, "CFDI_Pago", "TipoCambioP", "")
                        If sReg <> "" AndAlso sReg <> "1" Then
                            sReg2 = sReg2 & " - Tipo de Cambio: " & pffNum(CVDoble(sReg), sMilesF & "8", 0)
                        End If
                End Select
                ' The labels match the keys position by position, so any new key needs a label at
                ' the same position.
                sReg = Choose(x + 1, "Versión", "Fecha de Pago", "Forma de Pago", "Moneda", "Monto", "Num. de Operación", "RFC Emisor Cuenta Ord.", _
                              "Nombre Banco Ordenante", "Cuenta Ordenante", "RFC Emisor Cuenta Benef.", "Cuenta Beneficiario", "Tipo Cadena de Pago", _
                              "Certificado de Pago", "Cadena de Pago", "Sello de Pago")
                iReg += 1
                aTitulos(iReg) = sReg
                aDatos(iReg) = sReg2
            End If
            x += 1
        Loop
        Dim fueTit As XFont = New XFont("Arial", iLetra, XFontStyle.Regular)
        Dim fueTit2 As XFont = New XFont("Arial", iLetra, XFontStyle.Bold)

        Dim dLeft As Double = dIniIzq
        Dim dAnchoCol As Double = dAnchoMax
        Dim dAltura As Double = 0
        Dim dRenglon As Double = fueTit.Height * (1 + (dEspaciado / 2))
        Dim dAlturaPagina As Double = pdfPagina.Height
        Dim dTemp As Double
        Dim dTempY As Double = dUbicY
        Dim sAux As String
        Dim dYMax As Double = dAlturaPagina * 0.97
        ' aDatos(1) holds the version only when Version is non-empty, because kept values are
        ' packed from index 1.
        sReg = "Datos de la Información de Pago v " & aDatos(1)
        ' Rows needed: one for every four fields, plus two; for example, iReg = 9 gives Fix(2.25)
        ' + 2 = 4 lines checked against dYMax.
        dAltura = Fix(iReg / 4)
        dAltura += 2
        If dUbicY + (dRenglon * dAltura) > dYMax Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM,
                iFormato, False, False, sError)
        End If

        dLeft = dIniIzq
        dTemp = pfPDF_Impresion(sReg, dLeft, dUbicY, dAnchoMax, dRenglon, 2, 2,
                gfx, gfxPrev, fueTit2, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
        dUbicY = dTemp
        dLeft = dIniIzq
        dTempY = dUbicY
        ' dAltura is reused as the gap between cells, 1% of the width, and the four columns share
        ' what remains; for example, a width of 500 gives a gap of 5 and columns of (500 - 15) / 4
        ' = 121.25.
        dAltura = dAnchoMax * 0.01
        dAnchoCol = (dAnchoMax - (dAltura * 3)) / 4

        ' Starts at entry 2 because entry 1 is printed in the title; each pass draws up to four
        ' entries and stops early on the last row once iReg is reached.
        For x = 2 To iReg Step 4
            dLeft = dIniIzq
            For y As Integer = 0 To 3
                If x + y > iReg Then Exit For
                dTemp = pfPDF_Impresion_CamposAbajo(aTitulos(x + y), aDatos(x + y), dLeft, dUbicY, dAnchoCol, dRenglon, 2, 2, 2, gfx, gfxPrev, fueTit2, fueTit, XBrushes.Black,
                            XBrushes.Black, brushFondo, True, False, False, 1, False)
                If dTemp > dTempY Then
                    dTempY = dTemp
                End If
                ' Only the gap between cells is added to dLeft here.
                dLeft += dAltura
            Next
            ' Each row's height is that of its tallest cell.
            dUbicY = dTempY
        Next

        ' Adds one and a half spacing gaps after the block and calls pfPDF_Empresa if the cursor
        ' has already passed dYMax.
        dUbicY = dUbicY + (fueTit.Height * dEspaciado * 1.5)
        If dUbicY > dYMax Then
            'Generar hoja nueva...
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM,
                    iFormato, False, False, sError)
        End If
    End Sub
    ''' <summary>
    ''' Prints the retention concepts table and the retention totals, only when the Conceptos count
    ''' of group Concepto is positive; an empty value or "-" counts as 0.
    ''' </summary>
    Private Sub pfPDF_Datos_Retenciones(ByVal pdfDoc As PdfDocument,
                              ByRef pdfPagina As PdfPage,
                              ByRef gfx As XGraphics,
                              ByVal gfxPrev As XGraphics,
                              ByRef dUbicY As Double,
                              ByVal dIniIzq As Double,
                              ByVal dAnchoMax As Double,
                              ByVal brushFondo As XBrush,
                              ByVal iLetra As Long,
                              ByVal fFact As Date,
                              ByVal sManejoEM As String,
                              ByVal iFormato As Long,
                              ByRef sError As String)

        sError = "Error al exportar los datos del complemento de Pagos de CFDI"
        Dim sReg As String
        Dim sRegistro As String

        sRegistro = pfwIni_LeerGrupo(sArchivoIni, "Concepto", "Conceptos", "")
        If sRegistro = "" Or sRegistro = "-" Then sRegistro = "0"
        ' CInt throws on any other non-numeric count.
        Dim lConceptos As Integer = CInt(sRegistro)
        If lConceptos > 0 Then
            Dim fueTit As XFont = New XFont("Arial", iLetra, XFontStyle.Regular)
            Dim fueTit2 As XFont = New XFont("Arial", iLetra, XFontStyle.Bold)

            Dim dLeft As Double = dIniIzq
            ' Column widths are 3/10, 2/10, 2/10 and 3/10 of dAnchoMax, so the four columns fill
            ' the full width.
            Dim dAnchoCol As Double = dAnchoMax * 3 / 10
            Dim dAnchoCol2 As Double = dAnchoMax * 2 / 10
            Dim dRenglon As Double = fueTit.Height * (1 + (dEspaciado / 2))
            Dim dAltura As Double = 0
            Dim dAlturaPagina As Double = pdfPagina.Height
            Dim dTemp As Double
            Dim dTempY As Double = dUbicY
            If dUbicY + (dRenglon * 2) > dAlturaPagina * 0.97 Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM,
                    iFormato, False, False, sError)
            End If
            dLeft = dIniIzq
            dTemp = pfPDF_Impresion("Tipo de Impuesto", dLeft, dUbicY, dAnchoCol, dRenglon, 2, 2,
                gfx, gfxPrev, fueTit2, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            ' dTempY2 tracks the bottom of the tallest header cell; dLeft is not reset between
            ' these calls, so each header continues from where the previous cell left it.
            Dim dTempY2 As Double = dTemp
            dTemp = pfPDF_Impresion("Base del impuesto", dLeft, dUbicY, dAnchoCol2, dRenglon, 2, 2,
                gfx, gfxPrev, fueTit2, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            If dTempY2 < dTemp Then dTempY2 = dTemp
            dTemp = pfPDF_Impresion("Impuesto retenido", dLeft, dUbicY, dAnchoCol2, dRenglon, 2, 2,
                gfx, gfxPrev, fueTit2, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            If dTempY2 < dTemp Then dTempY2 = dTemp
            dTemp = pfPDF_Impresion("Tipo del impuesto retenido", dLeft, dUbicY, dAnchoCol, dRenglon, 2, 2,
                gfx, gfxPrev, fueTit2, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            If dTempY2 < dTemp Then dTempY2 = dTemp
            dUbicY = dTempY2
            ' Reuses lConceptos as the counter with its bound fixed at loop start; keys take the
            ' index as a suffix, so concept 2 reads ImpuestoRet2, BaseRet2, montoRet2 and
            ' TipoPagoRet2.
            For lConceptos = 0 To lConceptos - 1
                dLeft = dIniIzq
                For x As Integer = 1 To 4
                    sReg = Choose(x, "ImpuestoRet", "BaseRet", "montoRet", "TipoPagoRet") & Format(lConceptos, "0")
                    sRegistro = pfwIni_LeerGrupo(sArchivoIni, "Concepto", sReg, "")

                    Dim dAncho As Double
                    ' Tax codes 1, 2 and 3 get their names appended, and any other code is printed
                    ' as read.
                    If x = 1 Then
                        If sRegistro = "1" Then
                            sRegistro = "1 - ISR"
                        ElseIf sRegistro = "2" Then
                            sRegistro = "2 - IVA"
                        ElseIf sRegistro = "3" Then
                            sRegistro = "3 - IEPS"
                        End If
                    End If
                    dAncho = If((x = 2 Or x = 3), dAnchoCol2, dAnchoCol)
                    ' An empty cell is skipped by advancing dLeft by its width, which keeps the
                    ' later columns aligned.
                    If sRegistro = "" Then
                        dLeft = dLeft + dAncho
                    Else
                        If x = 2 Or x = 3 Then
                            sRegistro = pffNum(CVDoble(sRegistro), sMilesF & "6", 0)
                        End If
                        If x = 4 Then
                            ' A payment type of "0" prints as definitive, and any other non-empty
                            ' value prints as provisional.
                            sRegistro = If(sRegistro = "0", "Pago definitivo", "Pago provisional")
                        End If
                        ' The amount columns are passed alignment code 3 and the text columns code
                        ' 2.
                        dTemp = pfPDF_Impresion(sRegistro, dLeft, dUbicY, dAncho, dRenglon, If(x = 2 Or x = 3, 3, 2), 2,
                                            gfx, gfxPrev, fueTit, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                        If dTempY2 < dTemp Then dTempY2 = dTemp
                    End If
                Next
                dUbicY = dTempY2
                If dUbicY + (dRenglon * 2) > dAlturaPagina * 0.97 Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM,
                        iFormato, False, False, sError)
                    ' Resets the row tracker to the new cursor after pfPDF_Empresa, so the next
                    ' row is measured from there.
                    dTempY2 = dUbicY
                End If
            Next
            dUbicY = dUbicY + (fueTit.Height * dEspaciado * 3.5)
            ' Reserves four lines so that the totals block is not split.
            If dUbicY + (dRenglon * 4) > dAlturaPagina * 0.97 Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM,
                    iFormato, False, False, sError)
            End If

            'Totales del impuesto
            dAnchoCol = (dAnchoMax * 0.14) * 4 / 3
            ' Each totals column is 0.14 * 4/3 of the width, and the label/value pair is placed
            ' against the right edge; for example, a width of 500 gives columns of about 93.33
            ' starting 313.33 after the left margin.
            Dim dColDer As Double = dIniIzq + dAnchoMax - (dAnchoCol * 2)
            dLeft = dColDer
            sReg = "Monto de la operación"
            ' Two trailing spaces are appended to each total; the operation amount and the total
            ' retentions use the bold font, while the taxed and exempt amounts use the regular
            ' one.
            sRegistro = pffNum(CVDoble(pfwIni_LeerGrupo(sArchivoIni, "Totales", "montoTotOperacion", "")), sMilesF & "6", 0) & "  "
            dTemp = pfPDF_Impresion_CamposDer(sReg, sRegistro, dLeft, dUbicY, dAnchoCol, dRenglon, 2, 3, 2, gfx, gfxPrev, fueTit2, fueTit2,
                XBrushes.Black, XBrushes.Black, brushFondo, True, True, True, 1, False, True, False)
            ' Each totals line advances by one fixed line, without using the height returned by
            ' the call.
            dUbicY += dRenglon
            dLeft = dColDer
            sReg = "Monto gravado"
            sRegistro = pffNum(CVDoble(pfwIni_LeerGrupo(sArchivoIni, "Totales", "montoTotGrav", "")), sMilesF & "6", 0) & "  "
            dTemp = pfPDF_Impresion_CamposDer(sReg, sRegistro, dLeft, dUbicY, dAnchoCol, dRenglon, 2, 3, 2, gfx, gfxPrev, fueTit, fueTit,
                XBrushes.Black, XBrushes.Black, brushFondo, False, False, True, 1, False, True, False)
            dUbicY += dRenglon
            dLeft = dColDer
            sReg = "Monto exento"
            sRegistro = pffNum(CVDoble(pfwIni_LeerGrupo(sArchivoIni, "Totales", "montoTotExent", "")), sMilesF & "6", 0) & "  "
            dTemp = pfPDF_Impresion_CamposDer(sReg, sRegistro, dLeft, dUbicY, dAnchoCol, dRenglon, 2, 3, 2, gfx, gfxPrev, fueTit, fueTit,
                XBrushes.Black, XBrushes.Black, brushFondo, False, False, True, 1, False, True, False)
            dUbicY += dRenglon
            dLeft = dColDer
            sReg = "Total de las retenciones"
            sRegistro = pffNum(CVDoble(pfwIni_LeerGrupo(sArchivoIni, "Totales", "montoTotRet", "")), sMilesF & "6", 0) & "  "
            dTemp = pfPDF_Impresion_CamposDer(sReg, sRegistro, dLeft, dUbicY, dAnchoCol, dRenglon, 2, 3, 2, gfx, gfxPrev, fueTit2, fueTit2,
                XBrushes.Black, XBrushes.Black, brushFondo, True, True, True, 1, False, True, False)
            dUbicY += dRenglon

            dUbicY = dUbicY + (fueTit.Height * dEspaciado * 3.5)
        End If
    End Sub
End Module
