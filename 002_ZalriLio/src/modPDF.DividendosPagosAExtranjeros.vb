Imports Newtonsoft.Json
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Partial Module modPDF

    ''' <summary>
    ''' Prints the progress-billing block: adjusted subtotal, IVA and total when the amortization
    ''' amount is positive, then the deductions and the net amount. aDatAmotrA holds text that is
    ''' converted to Double where it is compared or added, so every numeric slot read (10, 12, 14
    ''' upward in steps of 2, and 40) must parse as a number. Slot 1 is the subtotal label, slot 2
    ''' the amortization label, and slots 3 onward the deduction labels.
    ''' </summary>
    Private Sub pfPDF_FL_Desc(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, font1 As XFont, fontb As XFont, brushFondo As XBrush, iLetra As Long, fFact As System.DateTime, dSubTotal As Double, dTotal As Double, sManejoEM As String, aDatAmotrA As String(), iFormato As Long, ByRef sError As String)

        'ejemplo de arreglo aDatAmotrA
        'EMPRESA ANTERIOR |TOTAL DE GASTOS INDIRECTOS|PENDIENTE DE TERMINACION|75000|
        'DEDUCCIONES|
        'DESCUENTOS Y REBAJAS|-1230,45|
        'SEGURO DE RESPONSABILIDAD CIVIL|-79,23|
        'SEGURO DE ACCIDENTES|0|
        'FONACOT|-832|
        'IMSS|0|
        'INFONAVIT|-891,05|
        'REACOMODO 1|0|
        'REACOMODO 2|0|
        'AMORTIZACION DE ANTICIPO|-15000|
        'TOTAL|75000|

        sError = "Error al generar los datos especiales de amortización de anticipos"

        Dim dAnchoCampo As Double, dAnchoImp As Double, dIniDer As Double, dAltoEncab As Double, dAltoMax As Double
        Dim dAnchoCampoM As Double
        Dim sRes As String, dRes As Double

        ' Label cells are half the usable width and amount cells one sixth; both start one sixth
        ' in. Example: dAnchoMax 540 gives 270, 90 and dIniDer = dIniIzq + 90.
        dAnchoCampo = dAnchoMax * 15 / 30
        dAnchoCampoM = dAnchoMax * 5 / 30
        dIniDer = dIniIzq + dAnchoCampoM

        ' Row height is the font height plus the dEspaciado fraction of it. The usable bottom is
        ' 97% of the page height, e.g. 768.24 on a 792-point page.
        dAltoEncab = font1.Height * (1 + dEspaciado)
        dAltoMax = pdfPagina.Height
        dAltoMax *= 0.97

        dUbicY += dAltoEncab

        'Lo que corresponde a la amortizacion, antes del subtotal
        dRes = aDatAmotrA(10)

        ' Needs room for five rows before starting. pfPDF_Empresa gets the page, graphics and Y by
        ' reference, so every later draw uses whatever it hands back.
        If dUbicY + dAltoEncab * 5 > dAltoMax Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax _
                          , iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

        ' A zero or negative amortization in slot 10 skips the subtotal, IVA and total lines
        ' entirely.
        If dRes > 0 Then

            'Muestra el SubTotal ajustado
            sRes = aDatAmotrA(1)
            dIniDer = dIniIzq + dAnchoCampoM
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            ' Without a registered amortization IVA (slot 12 equal to 0), the amortization is
            ' added back to the subtotal. Example: 60000 + 15000 prints 75000. With slot 12 set,
            ' the subtotal prints unchanged.
            sRes = pffNum(dSubTotal + IIf(aDatAmotrA(12) = 0, dRes, 0), sMilesF & "2", 0)
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            dUbicY += dAltoEncab + font1.Height * dEspaciado


            If aDatAmotrA(12) = 0 Then
                'Si el IVA de amortizacion no esta registrado, le sacado y mostrar el IVA
                sRes = aDatAmotrA(2)
                dIniDer = dIniIzq + dAnchoCampoM
                pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
                    gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                sRes = pffNum(dRes, sMilesF & "2", 0)
                pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
                    gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                dUbicY += dAltoEncab + font1.Height * dEspaciado

                sRes = "SubTotal"
                dIniDer = dIniIzq + dAnchoCampoM
                pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
                    gfxPrev, font1, XBrushes.Black, brushFondo, True, False, 1, False, 1)
                sRes = pffNum(dSubTotal, sMilesF & "2", 0)
                pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
                    gfxPrev, font1, XBrushes.Black, brushFondo, True, False, 1, False, 1)
                dUbicY += dAltoEncab + font1.Height * dEspaciado

            End If

            ' Rechecks for two rows before the IVA and total lines.
            If dUbicY + dAltoEncab * 2 > dAltoMax Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax _
                              , iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            End If

            Dim sRef As String
            sRef = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "Tasa", "")
            sRes = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "NomIVA", "")
            ' "Exento" is printed without a percent sign; any other rate gets " %", so a rate of
            ' 16 prints "... 16 % I.V.A.".
            sRes = sRes & " " & IIf(sRef = "Exento", sRef, sRef & " %") & " I.V.A."
            dIniDer = dIniIzq + dAnchoCampoM
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            dRes = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "IVA", "")
            If aDatAmotrA(12) = 0 Then
                ' Rescales the stored IVA to the subtotal with the amortization added back.
                ' Example: IVA 9600 on a subtotal of 60000 with amortization 15000 gives 9600 /
                ' 60000 * 75000 = 12000. This is Double division, so a zero subtotal gives
                ' Infinity or NaN instead of an exception.
                dRes = dRes / dSubTotal * (dSubTotal + aDatAmotrA(10))
            End If
            sRes = pffNum(dRes, sMilesF & "2", 0)
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            dUbicY += dAltoEncab + font1.Height * dEspaciado

            ' The total label is derived from slot 1. A label containing "Importe" (any case) has
            ' it replaced by "IMPORTE TOTAL"; otherwise "TOTAL DE " is prefixed. Then "DE
            ' ESTIMACION" becomes "DE LA ESTIMACION", so "Importe de estimacion" ends as "IMPORTE
            ' TOTAL DE LA ESTIMACION".
            If InStr(1, aDatAmotrA(1), "Importe", CompareMethod.Text) > 0 Then
                sRes = UCase(Replace(aDatAmotrA(1), "IMPORTE", "IMPORTE TOTAL", , , CompareMethod.Text))
            Else
                sRes = "TOTAL DE " & UCase(aDatAmotrA(1))
            End If
            sRes = UCase(Replace(sRes, "DE ESTIMACION", "DE LA ESTIMACION", , , CompareMethod.Text))
            dIniDer = dIniIzq + dAnchoCampoM
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            ' Re-reads the unscaled IVA, so the total below is the plain subtotal plus the stored
            ' IVA, whatever the IVA line showed. This value also stays in dRes for the
            ' amortization check further down.
            dRes = pfwIni_Leer(sArchivoIni, "IMPUESTOS", "IVA", "")

            sRes = pffNum(dSubTotal + dRes, sMilesF & "2", 0)
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            dUbicY += (dAltoEncab + font1.Height * dEspaciado) * 1.5


        End If

        ' Same two-row check before the deductions heading, whether or not the block above ran.
        If dUbicY + dAltoEncab * 2 > dAltoMax Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax _
                          , iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

        'Muestra las deducciones
        sRes = "DEDUCCIONES"
        dIniDer = dIniIzq + dAnchoCampoM
        pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
            gfxPrev, font1, XBrushes.Black, brushFondo, True, False, 1, False, 1)
        dUbicY += dAltoEncab + font1.Height * dEspaciado

        'Amortizacion de anticipo
        If dRes > 0 And aDatAmotrA(12) > 0 Then

            ' dRes here holds the IVA read from the ini just above when the positive-amortization
            ' block ran. Otherwise it is still aDatAmotrA(10), which is not positive, so this
            ' section is skipped. When slot 12 is also positive, it prints slot 10 as the
            ' amortization, then slot 12 as its IVA, then their sum.
            Dim dTotalD As Double
            dRes = aDatAmotrA(10)
            sRes = aDatAmotrA(2)
            dIniDer = dIniIzq + dAnchoCampoM
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            sRes = pffNum(dRes, sMilesF & "2", 0)
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            dUbicY += dAltoEncab + font1.Height * dEspaciado

            'Aqui el IVA de amortizacion
            sRes = "IVA DE AMORTIZACION"
            dIniDer = dIniIzq + dAnchoCampoM
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            sRes = pffNum(aDatAmotrA(12), sMilesF & "2", 0)
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            dUbicY += dAltoEncab + font1.Height * dEspaciado

            sRes = "TOTAL AMORTIZACION"
            dIniDer = dIniIzq + dAnchoCampoM
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            dRes = dRes + aDatAmotrA(12)
            sRes = pffNum(dRes, sMilesF & "2", 0)
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            dUbicY += dAltoEncab + font1.Height * dEspaciado

        End If

        'Resto de las deducciones
        dRes = 0
        Dim i As Double
        ' The deduction count comes from slot 40; zero or less draws no rows. Row i takes its
        ' label from slot 2 + i and its amount from slot 14 + 2(i - 1), so i = 1 reads slots 3 and
        ' 14, and i = 3 reads slots 5 and 18. Amounts are summed into dRes for the total row.
        For i = 1 To aDatAmotrA(40)

            sRes = aDatAmotrA(2 + i)
            dRes = dRes + aDatAmotrA(14 + (i - 1) * 2)
            dIniDer = dIniIzq + dAnchoCampoM
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            sRes = pffNum(aDatAmotrA(14 + (i - 1) * 2), sMilesF & "2", 0)
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            dUbicY += dAltoEncab + font1.Height * dEspaciado

        Next i

        ' The total row is printed only for two or more deductions; a single deduction shows no
        ' total.
        If aDatAmotrA(40) > 0 And aDatAmotrA(40) > 1 Then
            sRes = "TOTAL DEDUCCIONES"
            dIniDer = dIniIzq + dAnchoCampoM
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            sRes = pffNum(dRes, sMilesF & "2", 0)
            pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
                gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
            dUbicY += (dAltoEncab + font1.Height * dEspaciado) * 1.5

        End If

        ' Half a row is added after the last deduction or the total row, before the net amount.
        dUbicY += (dAltoEncab + font1.Height * dEspaciado) * 0.5
        'Importe Total a Pagar
        sRes = "IMPORTE LIQUIDO"
        dIniDer = dIniIzq + dAnchoCampoM
        pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampo, dAltoEncab, 2, 2, gfx,
            gfxPrev, font1, XBrushes.Black, brushFondo, True, False, 1, False, 1)
        ' The net amount is the dTotal passed in, not a sum of the rows drawn above.
        sRes = pffNum(dTotal, sMilesF & "2", 0)
        pfPDF_Impresion(sRes, dIniDer, dUbicY, dAnchoCampoM, dAltoEncab, 2, 2, gfx,
            gfxPrev, font1, XBrushes.Black, brushFondo, True, False, 1, False, 1)
        dUbicY += (dAltoEncab + font1.Height * dEspaciado) * 1.5

    End Sub

    ''' <summary>
    ''' Prints the Dividendos complement, deserialized from JSON stored in the ini under
    ''' Compl_Dividendos.
    ''' </summary>
    Private Sub pfPDF_Compl_Dividendos(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics _
              , gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double _
              , iLetra As Long, fFact As System.DateTime, sManejoEM As String _
              , brushFondo As XBrush, iFormato As Long, ByRef sError As String)

        ' Set first so a failure anywhere in this block is reported with this message unless a
        ' routine it calls replaces it.
        sError = "Error al exportar los datos del Complemento Dividendos"
        'Cargamos todos los datos del complemento Dividendos
        Dim sCIni As String, cDv As Dividendos
        sCIni = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_Dividendos", "-")
        cDv = New Dividendos()
        cDv = JsonConvert.DeserializeObject(Of Dividendos)(sCIni)

        'Inicializamos la fuente a utilizar
        Dim font As XFont, fontb As XFont
        font = New XFont("Arial", iLetra, XFontStyle.Regular)
        fontb = New XFont("Arial", iLetra, XFontStyle.Bold)

        Dim dIniIzqA As Double, dAnchoMaxA As Double
        Dim dAnchoImp As Double, dIniDer As Double
        Dim dLim As Double, dDivisor As Double
        Dim dFactor As Double, dAjuste As Double
        Dim dAltoEncab As Double, dAltoMax As Double
        Dim sRes As String
        Dim dUbicYRes As Double 'Posicion vertical devuelta por la ultima impresion de campos

        dIniIzqA = dIniIzq
        dAnchoMaxA = dAnchoMax
        dAnchoImp = 0
        ' Rows here use half of dEspaciado, tighter than the invoice block.
        dAltoEncab = font.Height * (1 + dEspaciado / 2)
        dAltoMax = pdfPagina.Height
        dAltoMax *= 0.97

        sRes = "Datos del Complemento Dividendos Versión 1.00"

        ' dFactor first reserves seven rows for the page-break test; from the first line on it is
        ' reused as the horizontal gap of 1% of the width.
        dFactor = 7

        'Si no existe espacio para imprimir el total de elementos
        If dUbicY + dAltoEncab * dFactor > dAltoMax Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax _
                    , iLetra, fFact, sManejoEM, iFormato, False, False, sError)

        End If

        'Imprimimos el Encabezado del complemento
        dIniIzq = dIniIzqA
        dUbicY = pfPDF_Impresion(sRes, dIniIzq, dUbicY, dAnchoMaxA, dAltoEncab, 2, 2, gfx,
            gfxPrev, fontb, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

        'Obtenemos los elementos del complemento Dividendos

        dIniIzq = dIniIzqA
        'Ajustamos la altura a la de la fuente utilizada para calcular las dimensiones
        dAltoEncab = font.Height * (1 + dEspaciado / 2)

        'PRIMERA LINEA

        'Campos de un tercio de la anchura total

        dFactor = dAnchoMaxA * 0.01
        ' Three columns and three gaps. A width of 540 gives a gap of 5.4 and columns of (540 -
        ' 16.2) / 3 = 174.6.
        dAnchoImp = ((dAnchoMaxA - (dFactor * 3)) / 3)

        'Impresión
        dIniIzq = dIniIzqA
        sRes = "Tipo de Dividendo o" & vbCrLf & "Utilidad distribuida"
        Dim sDato As String
        Select Case cDv.DividOUtil.CveTipDivOUtil
            Case c_TipoDividendoOUtilidadDistribuida._01____Proviene_de_CUFIN
                sDato = "01  - Proviene de CUFIN"
            Case c_TipoDividendoOUtilidadDistribuida._02____No_proviene_de_CUFIN
                sDato = "02  - No proviene de CUFIN"
            Case c_TipoDividendoOUtilidadDistribuida._03____Reembolso_o_reducción_de_capital
                sDato = "03  - Reembolso o reducción de capital"
            Case c_TipoDividendoOUtilidadDistribuida._04____Liquidación_de_la_persona_moral
                sDato = "04  - Liquidación de la persona moral"
            Case c_TipoDividendoOUtilidadDistribuida._05____CUFINRE
                sDato = "05  - CUFINRE"
            Case c_TipoDividendoOUtilidadDistribuida._06____Proviene_de_CUFIN_al_31_de_diciembre_2013
                sDato = "06  - Proviene de CUFIN al 31 de diciembre 2013."
            Case Else
                ' Any value not listed prints as its numeric enum value plus one.
                sDato = cDv.DividOUtil.CveTipDivOUtil + 1

        End Select

        dUbicYRes = pfPDF_Impresion_CamposAbajo(sRes, sDato, dIniIzq, dUbicY, dAnchoImp, _
                                    dAltoEncab, 2, 1, 2, gfx, gfxPrev, fontb, font, _
                                    XBrushes.Black, XBrushes.Black, brushFondo, _
                                    True, False, False, 5, False)

        ' dUbicYRes is the Y returned by the last field; the next row starts 1.5 spacings below
        ' it.
        dUbicY = dUbicYRes + (font.Height * dEspaciado * 1.5)

        'SEGUNDA LINEA (Con posible lleda hasta la cuarta linea si todos los valores son mayores a cero)

        Dim dLinea As Double 'Variable que se utiliza para almacenar el valor más grande de los conceptos promedio del bloque

        dLinea = dUbicY
        dIniIzq = dIniIzqA

        'Solo agregamos los conceptos que tengan informacion (distinto de cero en los valores numericos
        'En el caso de los valores opcionales, simplemente la presencia de los mismos)

        Dim i As Integer
        Dim dImporte As Double
        Dim bExiste As Boolean

        For i = 1 To 3

            ' Choose evaluates all of its arguments on every pass, so every property named must be
            ' readable even when only one is used. The first two amounts always print because
            ' their flag is True; the third prints only when positive or specified.
            dImporte = Choose(i, cDv.DividOUtil.MontISRAcredRetMexico, _
                              cDv.DividOUtil.MontISRAcredRetExtranjero,
                              cDv.DividOUtil.MontRetExtDivExt)

            bExiste = Choose(i, True, True, cDv.DividOUtil.MontRetExtDivExtSpecified)

            If dImporte > 0 Or bExiste Then

                'Elemento existe, agregar
                'Pasamos el texto del concepto
                sRes = Choose(i, "Importe o retención del dividendo o" & vbCrLf &
                                 "utilidad en territorio nacional",
                                 "Importe o retención del dividendo o" & vbCrLf &
                                 "utilidad en territorio extranjero",
                                 "Importe o retención del dividendo o" & vbCrLf &
                                 "utilidad en territorio extranjero")

                'Pasamos el dato contenido en el mismo
                sDato = pffNum(dImporte, sMilesF & "6", 0)
                dUbicYRes = pfPDF_Impresion_CamposAbajo(sRes, sDato, dIniIzq, dUbicY,
                                         dAnchoImp, dAltoEncab, 2, 2, 2, gfx, gfxPrev, fontb, font,
                                         XBrushes.Black, XBrushes.Black, brushFondo,
                                         True, False, False, 5, False)

                If dLinea < dUbicYRes Then dLinea = dUbicYRes
                dIniIzq += dFactor
            End If
        Next

        'TERCERA LINEA (Posiblemente cuarta y quinta simultanemante)

        'Nuevo renglon

        dUbicY = dLinea + (font.Height * dEspaciado * 1.5)

        'Solo agregamos los conceptos que tengan informacion (distinto de cero en los valores numericos
        'En el caso de los valores opcionales, simplemente la presencia de los mismos)

        dIniIzq = dIniIzqA


        sRes = "Dividendo es distribuido" & vbCrLf & "por sociedades nacionales o extranjeras"
        'Pasamos el dato contenido en el mismo
        Select Case cDv.DividOUtil.TipoSocDistrDiv
            ' Values other than 0 and 1 print as the raw number.
            Case 0
                sDato = "Sociedad Nacional"
            Case 1
                sDato = "Sociedad Extranjera"
            Case Else
                sDato = cDv.DividOUtil.TipoSocDistrDiv
        End Select

        dUbicYRes = pfPDF_Impresion_CamposAbajo(sRes, sDato, dIniIzq, dUbicY, dAnchoImp,
                              dAltoEncab, 2, 2, 2, gfx, gfxPrev, fontb, font,
                              XBrushes.Black, XBrushes.Black, brushFondo,
                              True, False, False, 5, False)

        dUbicY = dUbicYRes + (font.Height * dEspaciado * 1.5)

        Dim iExpAdd As Integer 'Linea adicional para expansion de los reglones
        iExpAdd = 0
        dIniIzq = dIniIzqA
        dLinea = dUbicYRes

        For i = 1 To 4

            ' cDv.Remanente is read on every pass, since Choose evaluates all arguments, so its
            ' entries are guarded against Nothing.
            dImporte = Choose(i, cDv.DividOUtil.MontISRAcredNal,
                              cDv.DividOUtil.MontDivAcumNal,
                              cDv.DividOUtil.MontDivAcumExt,
                              If(cDv.Remanente IsNot Nothing, cDv.Remanente.ProporcionRem, 0))

            bExiste = Choose(i, cDv.DividOUtil.MontISRAcredNalSpecified,
                             cDv.DividOUtil.MontDivAcumNalSpecified,
                             cDv.DividOUtil.MontDivAcumExtSpecified,
                             cDv.Remanente IsNot Nothing AndAlso cDv.Remanente.ProporcionRemSpecified)

            'Checamos que exista algun valor distinto de 0 o que simplemente exista el dato
            If dImporte > 0 Or bExiste Then

                'Elemento existe, agregar
                'Pasamos el encabezado del concepto
                'Sólo se da el cambio si el bloque anterior tuvo informacion
                If iExpAdd = 3 Then
                    ' After three fields the row wraps: x returns to the left margin and y drops
                    ' below the last field. Four entries therefore need at most two rows.
                    dIniIzq = dIniIzqA
                    dUbicY = dLinea + (font.Height * dEspaciado * 1.5)
                    iExpAdd = 0
                End If

                sRes = Choose(i, "Monto del ISR" & vbCrLf & "acreditable nacional",
                              "Monto del dividendo" & vbCrLf & "acumulable nacional",
                              "Monto del dividendo" & vbCrLf & "acumulable extranjero",
                              "Porcentaje de participación" & vbCrLf & "de sus integrantes o accionistas")

                'Pasamos el dato contenido en el mismo
                sDato = pffNum(dImporte, sMilesF & "6", 0)
                dUbicYRes = pfPDF_Impresion_CamposAbajo(sRes, sDato, dIniIzq, dUbicY,
                                                     dAnchoImp, dAltoEncab, 2, 2, 2, gfx,
                                                     gfxPrev, fontb, font,
                                                     XBrushes.Black, XBrushes.Black, brushFondo,
                                                     True, False, False, 5, False)
                If dLinea < dUbicYRes Then dLinea = dUbicYRes
                dIniIzq += dFactor
                iExpAdd += 1
            End If

        Next i

        ' Ends 2 spacings below the tallest field of the last row drawn, which is the company-type
        ' field when none of the four entries exist.
        dUbicY = dLinea + (font.Height * dEspaciado * 2)



    End Sub

    ''' <summary>
    ''' Prints the Pagos a Extranjeros complement from JSON in the ini: a first line, then the
    ''' foreign resident section when NoBeneficiario exists and the representative section when
    ''' Beneficiario exists.
    ''' </summary>
    Private Sub pfPDF_Compl_PagosAExtranjeros(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics _
              , gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double _
              , iLetra As Long, fFact As System.DateTime, sManejoEM As String _
              , brushFondo As XBrush, iFormato As Long, ByRef sError As String)

        ' Set first so a failure anywhere in this block is reported with this message unless a
        ' routine it calls replaces it.
        sError = "Error al exportar los datos del Complemento Pago a Extranjeros"

        'Cargamos todos los datos del complemento
        Dim sCIni As String, cPe As Pagosaextranjeros
        sCIni = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_PagoExtranjero", "-")
        cPe = New Pagosaextranjeros()
        cPe = JsonConvert.DeserializeObject(Of Pagosaextranjeros)(sCIni)

        'Inicializamos la fuente a utilizar
        Dim font As XFont, fontb As XFont
        font = New XFont("Arial", iLetra, XFontStyle.Regular)
        fontb = New XFont("Arial", iLetra, XFontStyle.Bold)

        Dim dIniIzqA As Double, dAnchoMaxA As Double
        Dim dAnchoImp As Double, dIniDer As Double
        Dim dLim As Double, dDivisor As Double
        Dim dFactor As Double, dAjuste As Double
        Dim dAltoEncab As Double, dAltoMax As Double
        Dim sRes As String
        Dim dUbicYRes As Double 'Posicion vertical devuelta por la ultima impresion de campos

        dIniIzqA = dIniIzq
        dAnchoMaxA = dAnchoMax
        dAnchoImp = 0
        dAltoEncab = font.Height * (1 + dEspaciado / 2)
        dAltoMax = pdfPagina.Height
        dAltoMax *= 0.97

        sRes = "Datos del Complemento Pago a Extranjeros Versión 1.00"

        dFactor = 7

        'Si no existe espacio para imprimir el total de elementos
        If dUbicY + dAltoEncab * dFactor > dAltoMax Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax _
                    , iLetra, fFact, sManejoEM, iFormato, False, False, sError)

        End If

        'Imprimimos el Encabezado del complemento
        dIniIzq = dIniIzqA
        dUbicY = pfPDF_Impresion(sRes, dIniIzq, dUbicY, dAnchoMaxA, dAltoEncab, 2, 2, gfx,
            gfxPrev, fontb, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

        dIniIzq = dIniIzqA
        'Ajustamos la altura a la de la fuente utilizada para calcular las dimensiones
        dAltoEncab = font.Height * (1 + dEspaciado / 2)

        'PRIMERA LINEA

        dAnchoImp = dAnchoMaxA
        dFactor = dAnchoMaxA * 0.01
        dAnchoImp = ((dAnchoMaxA - (dFactor * 3)) / 3)

        'Impresión
        dIniIzq = dIniIzqA
        sRes = "El beneficiario del pago es la misma persona que retiene"
        Dim sDato As String
        sDato = If(cPe.EsBenefEfectDelCobro = PagosaextranjerosEsBenefEfectDelCobro._1__No, "    No", "    Si")

        ' This field spans two columns and the gap between them: 174.6 * 2 + 5.4 = 354.6 for a
        ' width of 540.
        dUbicYRes = pfPDF_Impresion_CamposDer(sRes, sDato, dIniIzq, dUbicY, dAnchoImp * 2 + dFactor, dAltoEncab _
                                   , 2, 1, 2, gfx, gfxPrev, fontb, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 5, False, False, False)

        dUbicY = dUbicYRes + (font.Height * dEspaciado * 1.5)

        'SEGUNDA LINEA
        'Datos del residente en el extranjero para efectos fiscales (2,3,4)

        Dim dLinea As Double 'Variable que se utiliza para almacenar el valor más grande de los conceptos promedio del bloque
        Dim i As Integer

        dLinea = dUbicY
        'Casos donde el beneficiario es persona extranjera
        If cPe.NoBeneficiario IsNot Nothing Then
            sRes = "Información del residente extranjero efectivo del cobro"
            dIniIzq = dIniIzqA
            dUbicY = pfPDF_Impresion(sRes, dIniIzq, dUbicY, dAnchoMaxA, dAltoEncab, 2, 2, gfx,
            gfxPrev, fontb, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

            dIniIzq = dIniIzqA

            For i = 1 To 3

                ' Choose evaluates all three properties each pass, so all of NoBeneficiario's
                ' fields are read even though the first two are replaced below.
                sDato = Choose(i, cPe.NoBeneficiario.PaisDeResidParaEfecFisc, _
                           cPe.NoBeneficiario.ConceptoPago, _
                           cPe.NoBeneficiario.DescripcionConcepto)

                If i = 1 Then 'Pais
                    ' The displayed country comes from the ini, looked up with the raw code passed
                    ' as the last argument.
                    sDato = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_PagoExtranjero_Pais", cPe.NoBeneficiario.PaisDeResidParaEfecFisc)
                End If

                If i = 2 Then 'Tipo contribuyente
                    ' The enum value plus one selects catalogue text 1 to 9; anything outside that
                    ' range keeps the value returned by Choose.
                    Select Case cPe.NoBeneficiario.ConceptoPago + 1
                        Case 1
                            sDato = "1 - Artistas, deportistas y espectáculos públicos"
                        Case 2
                            sDato = "2 - Otras personas físicas"
                        Case 3
                            sDato = "3 - Persona moral"
                        Case 4
                            sDato = "4 - Fideicomiso"
                        Case 5
                            sDato = "5 - Asociación en participación"
                        Case 6
                            sDato = "6 - Organizaciones Internacionales o de gobierno"
                        Case 7
                            sDato = "7 - Organizaciones exentas"
                        Case 8
                            sDato = "8 - Agentes pagadores"
                        Case 9
                            sDato = "9 - Otros"

                    End Select
                End If

                dUbicYRes = pfPDF_Impresion_CamposAbajo(Choose(i, "Clave del país" & vbCrLf & "de residencia", "Tipo contribuyente sujeto a la" & vbCrLf & "retención, conforme al catálogo", _
                                                     "Descripción de la definición de" & vbCrLf & "pago del residente en el extranjero"), sDato, dIniIzq, dUbicY, dAnchoImp, dAltoEncab _
                                           , 2, 2, 2, gfx, gfxPrev, fontb, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 5, False)

                If dLinea < dUbicYRes Then dLinea = dUbicYRes
                dIniIzq += dFactor

            Next

            ' Starts the next part 1.5 spacings below the tallest of the three fields.
            dUbicYRes = dLinea
            dUbicY = dUbicYRes + (font.Height * dEspaciado * 1.5)

        End If


        'TERCERA LINEA SI APLICA (2,3)
        'Datos del representante para efecto fiscal en México

        If cPe.Beneficiario IsNot Nothing Then
            sRes = "Información del representante para efectos fiscales en México"
            dIniIzq = dIniIzqA
            dUbicY = pfPDF_Impresion(sRes, dIniIzq, dUbicY, dAnchoMaxA, dAltoEncab, 2, 2, gfx,
            gfxPrev, fontb, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

            dIniIzq = dIniIzqA

            For i = 1 To 5

                sDato = Choose(i, cPe.Beneficiario.RFC, _
                           cPe.Beneficiario.CURP, _
                           cPe.Beneficiario.NomDenRazSocB, _
                           cPe.Beneficiario.ConceptoPago, _
                           cPe.Beneficiario.DescripcionConcepto)

                ' RFC /(Optativo)  Si el contribuyente cuenta con él

                If i = 4 Then 'Tipo contribuyente
                    ' Same mapping for the representative; fields 1 to 3 and 5 print as read.
                    Select Case cPe.Beneficiario.ConceptoPago + 1
                        Case 1
                            sDato = "1 - Artistas, deportistas y espectáculos públicos"
                        Case 2
                            sDato = "2 - Otras personas físicas"
                        Case 3
                            sDato = "3 - Persona moral"
                        Case 4
                            sDato = "4 - Fideicomiso"
                        Case 5
                            sDato = "5 - Asociación en participación"
                        Case 6
                            sDato = "6 - Organizaciones Internacionales o de gobierno"
                        Case 7
                            sDato = "7 - Organizaciones exentas"
                        Case 8
                            sDato = "8 - Agentes pagadores"
                        Case 9
                            sDato = "9 - Otros"


                    End Select
                End If


                dUbicYRes = pfPDF_Impresion_CamposAbajo(Choose(i, "Registro federal de contribuyentes" & vbCrLf & "del representante legal en México", " CURP del" & vbCrLf & "representante legal",
                                                     "Nombre, denominación o razón" & vbCrLf & "social del contribuyente en México", "Tipo contribuyente sujeto a la" & vbCrLf & "retención, conforme al catálogo",
                                                     "Descripción de la definición de" & vbCrLf & "pago del residente en el extranjero"), sDato, dIniIzq, dUbicY, dAnchoImp, dAltoEncab _
                                           , 2, 2, 2, gfx, gfxPrev, fontb, font, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 5, False)

                If dLinea < dUbicYRes Then dLinea = dUbicYRes
                dIniIzq += dFactor

                ' After the third field the row wraps with no extra gap: y moves to the bottom of
                ' the tallest field and x back to the left, so fields 4 and 5 form a second row.
                If i = 3 Then
                    dUbicY = dLinea
                    dIniIzq = dIniIzqA
                End If

            Next

            dUbicYRes = dLinea
            dUbicY = dUbicYRes + (font.Height * dEspaciado * 1.5)

        End If

        ' This replaces the position set inside either section. dUbicYRes is the bottom of the
        ' tallest field of the last row drawn, which is the first-line field when neither section
        ' exists.
        dUbicY = dUbicYRes + (font.Height * dEspaciado * 2)


    End Sub


End Module
