Imports Newtonsoft.Json
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Math


Partial Module modPDF
    'Mayo 10 2016

    ''' <summary>
    ''' Bloque de impresión del objeto de COMPLEMENTO DE COMERCIO EXTERIOR.
    ''' Mayo 27 2020
    ''' </summary>
    Private Sub pfPDF_Compl_CE20(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics,
                                 ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As Date, sManejoEM As String,
                                 brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        ' Draws the foreign-trade block in this order: general fields in three columns,
        ' Observaciones, issuer, receiver, each recipient and then each good. dUbicY is ByRef, so
        ' the caller continues from wherever this leaves it. gfx and pdfPagina are also ByRef
        ' because the page-break routine may replace them.
        Dim sNomGrupo As String
        Dim sTitulo, sCampo, sValor, sDatos As String
        Dim fontBold, fontTexto As XFont
        Dim dEspRenglon, dUbicFin As Double
        Dim dPosIzq, dTamRec1, dTamRec2 As Double
        Dim dUbicInfRenglon As Double
        Dim iRenglones, iDest, iMerc As Long
        Dim i, iCols As Integer
        Dim aNodos() As String
        Dim dUlt As Double

        sError = "Error al exportar los datos del complemento de Vehículos Usados"

        sNomGrupo = pfwIni_LeerGrupo(sArchivoIni, "Complementos", "Compl_CE20", "")

        'Inicializa las fuentes a utilizar.
        fontTexto = New XFont("Arial", iLetra, XFontStyle.Regular)
        fontBold = New XFont("Arial", iLetra, XFontStyle.Bold)
        'Inicializa el ancho de las columnas.
        dTamRec1 = 0 : dTamRec2 = 0
        'Obtiene el espaciado entre renglones de texto considerando la configuración de espaciado y el interlineado.
        dEspRenglon = fontTexto.Height * (1 + dEspaciado / 2)
        ' Bottom limit for drawing. Example: a 792 pt page gives 792 * 0.97 = 768.24. With a font
        ' height of 10 and dEspaciado 1, dEspRenglon is 10 * 1.5 = 15.
        dUlt = pdfPagina.Height
        dUbicInfRenglon = dUbicY
        'Le da un margen del 3% abajo del documento.
        dUlt = dUlt * 0.97

        '**********************************************
        '************** Datos del complemento *********
        '**********************************************
        sNomGrupo = "Datos del Complemento Comercio Exterior Versión 2.0"
        'Calcula el número de renglones para poder rectangulo.
        dTamRec2 = 8
        'Titulo, 3 renglones de campos y Observaciones son 9 renglones, mas 1 para dejar espacio.
        dTamRec2 = dTamRec2 + 1
        'Agrega el renglon del RFC.
        If dTamRec2 > 2 Then
            ' The condition is always true here, so the estimate is always 10 rows. With
            ' dEspRenglon 15, the header needs 150 pt of free space.
            dTamRec2 = dTamRec2 + 1
        End If
        'Comprueba si el espacio en dUbicy más los renglones calculados hacia abajo, se pasan de
        'la hoja
        If dUbicY + (dEspRenglon * dTamRec2) > dUlt Then
            ' Called only when the estimated rows would cross dUlt. Everything after it draws at
            ' the dUbicY it leaves.
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        'Prepara el grupo para los datos obtenidos
        dPosIzq = dIniIzq
        dUbicFin = pfPDF_Impresion(sNomGrupo, dPosIzq, dUbicY, dAnchoMax, dEspRenglon, 2, 2, gfx, gfxPrev, fontBold, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
        ' The title block's bottom becomes the top of the first field row.
        dUbicY = dUbicFin
        dPosIzq = dIniIzq
        dUbicInfRenglon = dUbicY

        ' The gap between columns is 1% of the width, and three columns share the rest. Example:
        ' 540 wide gives a 5.4 gap and columns of (540 - 10.8) / 3 = 176.4.
        dTamRec1 = dAnchoMax * 0.01
        'Divide el espacio en 3 porque se manejan 3 columnas.
        dTamRec2 = (dAnchoMax - (dTamRec1 * 2)) / 3
        sNomGrupo = "Compl_CE20"
        aNodos = {"Version", "MotivoTraslado", "ClaveDePedimento", "CertificadoOrigen", "NumCertificadoOrigen",
                  "NumeroExportadorConfiable", "Incoterm", "TipoCambioUSD", "TotalUSD"}
        iCols = 0
        ' The upper bound must match the nine entries of aNodos. Adding a node means changing 8 as
        ' well.
        For i = 0 To 8
            sCampo = aNodos(i)
            If sCampo = "" Or sCampo = "-" Then Continue For
            sValor = pfwIni_Leer(sArchivoIni, sNomGrupo, sCampo, "")
            ' An empty value or "-" counts as absent. It takes no column, so the remaining fields
            ' close up to the left.
            If sValor = "" Or sValor = "-" Then Continue For
            ' Codes not listed keep their raw value, and an unlisted key such as Version uses the
            ' key itself as its title.
            Select Case sCampo
                Case "ClaveDePedimento"
                    Select Case sValor
                        Case "A1"
                            sValor = "A1 - Importación o exportación definitiva"
                        Case "V1"
                            sValor = "V1 - Exportación virtual"
                    End Select
                    sTitulo = "Clave de Pedimento"
                Case "CertificadoOrigen"
                    Select Case sValor
                        Case "0"
                            sValor = "0 - No Funge como certificado de origen"
                        Case "1"
                            sValor = "1 - Funge como certificado de origen"
                    End Select
                    sTitulo = "Certificado de Origen"
                Case "Incoterm"
                    Select Case sValor
                        Case "CFR"
                            sValor = "CFR - Coste y flete (puerto de destino convenido)."
                        Case "CIF"
                            sValor = "CIF - Coste, seguro y flete (puerto de destino convenido)."
                        Case "CPT"
                            sValor = "CPT - Transporte pagado hasta (el lugar de destino convenido)."
                        Case "CIP"
                            sValor = "CIP - Transporte y seguro pagados hasta (lugar de destino convenido)."
                        Case "DAF"
                            sValor = "DAF - Entregada en frontera (lugar convenido)."
                        Case "DAP"
                            sValor = "DAP - Entregada en lugar."
                        Case "DAT"
                            sValor = "DAT - Entregada en terminal."
                        Case "DES"
                            sValor = "DES - Entregada sobre buque (puerto de destino convenido)."
                        Case "DEQ"
                            sValor = "DEQ - Entregada en muelle (puerto de destino convenido)."
                        Case "DDU"
                            sValor = "DDU - Entregada derechos no pagados (lugar de destino convenido)."
                        Case "DDP"
                            sValor = "DDP - Entregada derechos pagados (lugar de destino convenido)."
                        Case "EXW"
                            sValor = "EXW - En fabrica (lugar convenido)."
                        Case "FCA"
                            sValor = "FCA - Franco transportista (lugar designado)."
                        Case "FAS"
                            sValor = "FAS - Franco al costado del buque (puerto de carga convenido)."
                        Case "FOB"
                            sValor = "FOB - Franco a bordo (puerto de carga convenido)."
                    End Select
                    sTitulo = "Incoterm"
                Case "MotivoTraslado"
                    Select Case sValor
                        Case "01"
                            sValor = "01 - Envío de mercancias facturadas con anterioridad"
                        Case "02"
                            sValor = "02 - Reubicación de mercancías propias"
                        Case "03"
                            sValor = "03 - Envío de mercancías objeto de contrato de consignación"
                        Case "04"
                            sValor = "04 - Envío de mercancías para posterior enajenación"
                        Case "05"
                            sValor = "05 - Envío de mercancías propiedad de terceros"
                        Case "99"
                            sValor = "99 - Otros"
                    End Select
                    sTitulo = "Motivo Traslado"
                Case "NumCertificadoOrigen"
                    sTitulo = "Num. Certificado Origen"
                Case "NumeroExportadorConfiable"
                    sTitulo = "Numero Exportador Confiable"
                Case "TipoCambioUSD"
                    sTitulo = "Tipo Cambio USD"
                Case "TotalUSD"
                    sTitulo = "Total USD"
                Case Else
                    sTitulo = sCampo
            End Select
            'Imprime el campo y valor obtenido.
            dUbicFin = pfPDF_Impresion_CamposAbajo(sTitulo, sValor, dPosIzq, dUbicY, dTamRec2, dEspRenglon, 2, CLng(IIf(i = 7, 1, 2)), 2,
                                                                gfx, gfxPrev, fontBold, fontTexto, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
            ' Tracks the lowest bottom of the current row, so a wrapped value in one cell pushes
            ' the whole next row down.
            If dUbicFin > dUbicInfRenglon Then dUbicInfRenglon = dUbicFin
            dPosIzq += dTamRec1
            iCols = iCols + 1
            'Salta de línea cuando se llegó a las tres columnas.
            If iCols >= 3 Then
                dUbicY = dUbicInfRenglon
                dPosIzq = dIniIzq
                iCols = 0
            End If
        Next
        sTitulo = "Observaciones"
        sValor = pfwIni_Leer(sArchivoIni, sNomGrupo, sTitulo, "")
        If sValor <> "" And sValor <> "-" Then
            ' With 0 or 2 fields on the current row, Observaciones gets a full-width row of its
            ' own. With 2, the third column is left empty.
            If iCols = 2 Or iCols = 0 Then
                If iCols = 2 Then dUbicY = dUbicInfRenglon
                dPosIzq = dIniIzq
                dTamRec2 = dAnchoMax
            Else
                ' With one field on the row, it spans the two free columns plus the gap between
                ' them. Example: 176.4 * 2 + 5.4 = 358.2.
                dTamRec2 = (dTamRec2 * 2) + (dAnchoMax * 0.01)
            End If
            'Imprime el campo y valor obtenido.
            dUbicFin = pfPDF_Impresion_CamposAbajo(sTitulo, sValor, dPosIzq, dUbicY, dTamRec2, dEspRenglon, 2, 1, 2,
                                                                gfx, gfxPrev, fontBold, fontTexto, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 2, False)
            If dUbicFin > dUbicInfRenglon Then dUbicInfRenglon = dUbicFin
            dUbicY = dUbicInfRenglon
            'Calcula el ancho aproximado que se utilizará para cada rectángulo a imprimir.
            'Toma el 1% del ancho total.
            dTamRec1 = dAnchoMax * 0.01
            'Divide el espacio en 3 porque se manejan 3 columnas.
            dTamRec2 = (dAnchoMax - (dTamRec1 * 2)) / 3
        ElseIf iCols <> 0 Then
            ' A partly filled row still has to be closed before the next block.
            dUbicY = dUbicInfRenglon
        End If
        'Da espacio entre los domicilios y consigantarios.
        dUbicY = dUbicY + (dEspRenglon * 0.2)
        ' Column widths are reset because the Observaciones branch may have widened dTamRec2.
        dTamRec1 = dAnchoMax * 0.01
        'Divide el espacio en 3 porque se manejan 3 columnas.
        dTamRec2 = (dAnchoMax - (dTamRec1 * 2)) / 3

        '**********************************************
        '************** Emisor y receptor *************
        '**********************************************
        'Revisa el espacio en UbicY para ver si se alcanza a poner el encabezado,
        'NO, Salta a la siguiente página.
        If dUbicY + (dEspRenglon * 4) > dUlt Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            dUbicInfRenglon = dUbicY
        End If
        dPosIzq = dIniIzq
        dUbicY = dUbicInfRenglon
        'Imprime el Emisor
        sNomGrupo = "Compl_CE20_Emisor"
        sDatos = pfrEF_Domicilio3(sNomGrupo, 0, False, "")
        sTitulo = "Datos del Emisor"
        sValor = pfwIni_Leer(sArchivoIni, sNomGrupo, "Curp", "")
        If sValor <> "" And sValor <> "-" Then
            ' The CURP is placed as the first line above the address text.
            sDatos = $"Curp: {sValor}" & vbCrLf & sDatos
        End If
        'Imprime el valor obtenido debajo del titulo.
        dUbicFin = pfPDF_Impresion_CamposAbajo(sTitulo, sDatos, dPosIzq, dUbicY, dAnchoMax, dEspRenglon, 2, 1, 2,
                                                            gfx, gfxPrev, fontBold, fontTexto, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
        ' The next block starts 0.2 rows below this one. If the print returned no advance, dUbicY
        ' is left as it was.
        If dUbicFin > dUbicY Then dUbicY = dUbicFin + (dEspRenglon * 0.2)
        dUbicInfRenglon = dUbicY

        'Revisa el espacio en UbicY para ver si se alcanza a poner el encabezado,
        'NO, Salta a la siguiente página.
        If dUbicY + (dEspRenglon * 4) > dUlt Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        dPosIzq = dIniIzq
        'Imprime el Receptor
        sNomGrupo = "Compl_CE20_Receptor"
        sDatos = pfrEF_Domicilio3(sNomGrupo, 0, False, "")
        sTitulo = "Datos del Receptor"
        sValor = pfwIni_Leer(sArchivoIni, sNomGrupo, "NumRegIdTrib", "")
        If sValor <> "" And sValor <> "-" Then
            ' The tax registration id is placed as the first line above the receiver's address.
            sDatos = $"Id registro fiscal: {sValor}" & vbCrLf & sDatos
        End If
        'Imprime el valor obtenido debajo del titulo.
        dUbicFin = pfPDF_Impresion_CamposAbajo(sTitulo, sDatos, dPosIzq, dUbicY, dAnchoMax, dEspRenglon, 2, 1, 2,
                                                            gfx, gfxPrev, fontBold, fontTexto, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
        If dUbicFin > dUbicY Then dUbicY = dUbicFin + (dEspRenglon * 0.2)
        dUbicInfRenglon = dUbicY

        'Revisa el espacio en UbicY para ver si se alcanza a poner el encabezado,
        'NO, Salta a la siguiente página.
        If dUbicY + (dEspRenglon * 4) > dUlt Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        dPosIzq = dIniIzq
        'Imprime los destinatarios
        sNomGrupo = "Compl_CE20"
        sValor = pfwIni_Leer(sArchivoIni, sNomGrupo, "Destinatarios", "")
        ' Destinatarios holds a count. Each recipient reads its own group, numbered from 00 with
        ' two digits. For example, the third recipient is Compl_CE20_Destinatario_02 and the
        ' address suffix is "_02".
        For iDest = 0 To CLng(CVDoble(sValor)) - 1
            sNomGrupo = String.Format("Compl_CE20_Destinatario_{0:00}", iDest)
            sDatos = pfrEF_Domicilio3(sNomGrupo, 0, False, String.Format("_{0:00}", iDest))
            sTitulo = "Datos del Destinatario"
            sValor = pfwIni_Leer(sArchivoIni, sNomGrupo, "NumRegIdTrib", "")
            If sValor <> "" And sValor <> "-" Then
                sDatos = $"Id registro fiscal: {sValor}" & vbCrLf & sDatos
            End If
            'Imprime el valor obtenido debajo del titulo.
            dUbicFin = pfPDF_Impresion_CamposAbajo(sTitulo, sDatos, dPosIzq, dUbicY, dAnchoMax, dEspRenglon, 2, 1, 2,
                                                                gfx, gfxPrev, fontBold, fontTexto, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
            If dUbicFin > dUbicY Then dUbicY = dUbicFin + (dEspRenglon * 0.2)
            dUbicInfRenglon = dUbicY

            'Revisa el espacio en UbicY para ver si se alcanza a poner el encabezado,
            'NO, Salta a la siguiente página.
            If dUbicY + (dEspRenglon * 4) > dUlt Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            End If
        Next iDest

        '**********************************************
        '************** Impresión de las mercancías ***
        '**********************************************
        dPosIzq = dIniIzq
        dTamRec1 = dAnchoMax * 0.01
        'Divide el espacio en 3 porque se manejan 3 columnas.
        dTamRec2 = (dAnchoMax - (dTamRec1 * 2)) / 3
        'Carga el número de mercancías.
        sNomGrupo = "Compl_CE20"
        sValor = pfwIni_Leer(sArchivoIni, sNomGrupo, "Mercancias", "")
        ' The goods loop runs zero times when this count is 0 or less.
        iRenglones = CLng(CVDoble(sValor))

        iCols = -1 : dUbicInfRenglon = dUbicY
        'Recorre las mercancías a través de la variable iMerc.
        For iMerc = 0 To iRenglones - 1
            'Comprueba si el espacio en dUbicy más 6 renglones hacia abajo, se pasan de
            'la hoja
            If dUbicY + (dEspRenglon * 6) > dUlt Then
                pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                ' After a page break, the row bottom restarts at the new page position so that
                ' cell heights are measured from there.
                dUbicInfRenglon = dUbicY
            End If
            'Imprime la Mercancia.
            sNomGrupo = String.Format("Compl_CE20_Mercancia_{0:00}", iMerc)
            ' Missing Clave or Nombre still leave the " - " separator in the header.
            sDatos = "Datos de la Mercancia: " & pfwIni_Leer(sArchivoIni, sNomGrupo, "Clave", "") & " - " & pfwIni_Leer(sArchivoIni, sNomGrupo, "Nombre", "")
            dPosIzq = dIniIzq
            ' dTamRec1 holds the full width only for the header call. It goes back to the 1% gap
            ' right after, and the column loops rely on that.
            dTamRec1 = dAnchoMax
            'Imprime el grupo.
            dUbicFin = pfPDF_Impresion(sDatos, dPosIzq, dUbicY, dTamRec1, dEspRenglon, 2, 2, gfx, gfxPrev, fontBold, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
            'Toma el 1% del ancho total.
            dTamRec1 = dAnchoMax * 0.01
            'Si la ubicación final es mayor que la incial.
            If dUbicFin > dUbicInfRenglon Then
                'Entonces se guarda un nuevo límite inferior.
                dUbicInfRenglon = dUbicFin
            End If
            'Reinicia los renglones a entregar.
            dUbicY = dUbicInfRenglon : iCols = 0
            dPosIzq = dIniIzq
            'Carga el error para el cargado de los datos
            sError = "Error al cargar los datos del complemento ComercioExterior - Mercancia"
            'Guarda los atributos a pasar.
            aNodos = {"NoIdentificacion", "FraccionArancelaria", "CantidadAduana", "UnidadAduana",
                      "ValorUnitarioAduana", "ValorDolares", "Descripciones"}
            ' Only the first six names are printed as fields. Index 6, Descripciones, is read
            ' afterwards as a count.
            For j As Integer = 0 To 5
                ' iCols is not reset when the row wraps, so the wrap happens once, before the
                ' fourth printed field. With at most six fields, the second row holds fields four
                ' to six.
                If iCols = 3 Then dUbicY = dUbicInfRenglon : dPosIzq = dIniIzq
                sValor = pfwIni_Leer(sArchivoIni, sNomGrupo, aNodos(j), "")
                If sValor <> "" And sValor <> "-" Then

                    ' The titles are chosen by position and must stay in the same order as aNodos.
                    sTitulo = CStr(Choose(j + 1, "No. de Identificación", "Fracción Arancelaria", "Cantidad Aduana", "Unidad Aduana", "Valor Unitario Aduana", "Valor Dolares"))
                    'Imprime los valores obtenidos debajo del titulo.
                    dUbicFin = pfPDF_Impresion_CamposAbajo(sTitulo, sValor, dPosIzq, dUbicY, dTamRec2, dEspRenglon, 2, 2, 2,
                                                                        gfx, gfxPrev, fontBold, fontTexto, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                    'Compara contra el valor inferior para tomar valor más bajo, en caso de ser mayor, será este el valor
                    'que se utilice para hacer el rectángulo que encierra a las series.
                    If dUbicFin > dUbicInfRenglon Then dUbicInfRenglon = dUbicFin
                    'Suma 1 a iCols para manejar las tres columnas.
                    iCols = iCols + 1
                    'De aquí en adelante, dPosIzq se va sumando la separación entre columnas.
                    dPosIzq += dTamRec1
                End If
            Next

            'Reinicia las columnas.
            iCols = 0
            'Si la ubicación final es mayor que la incial.
            If dUbicFin > dUbicInfRenglon Then
                'Entonces se guarda un nuevo límite inferior.
                dUbicInfRenglon = dUbicFin
            End If
            ' The vehicle-type fields always start on a new row at the left margin.
            dUbicY = dUbicInfRenglon
            dPosIzq = dIniIzq
            'Guarda los atributos a pasar.
            sValor = pfwIni_Leer(sArchivoIni, sNomGrupo, aNodos(6), "")
            ' The Marca, Modelo, SubModelo and NumeroSerie fields are printed only when the
            ' Descripciones count is above zero.
            If CLng(CVDoble(sValor)) > 0 Then
                aNodos = {"Marca", "Modelo", "SubModelo", "NumeroSerie"}
                For j As Integer = 0 To 3
                    If iCols = 3 Then dUbicY = dUbicInfRenglon : dPosIzq = dIniIzq
                    ' The keys carry the good's index inside that good's own group. For example,
                    ' the third good reads Marca_02 from Compl_CE20_Mercancia_02.
                    sValor = pfwIni_Leer(sArchivoIni, sNomGrupo, String.Format("{0}_{1:00}", aNodos(j), iMerc), "")
                    If sValor <> "" And sValor <> "-" Then

                        sTitulo = CStr(Choose(j + 1, "Marca", "Modelo", "SubModelo", "Numero de Serie"))
                        'Imprime los valores obtenidos debajo del titulo.
                        dUbicFin = pfPDF_Impresion_CamposAbajo(sTitulo, sValor, dPosIzq, dUbicY, dTamRec2, dEspRenglon, 2, 2, 2,
                                                                            gfx, gfxPrev, fontBold, fontTexto, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                        'Compara contra el valor inferior para tomar valor más bajo, en caso de ser mayor, será este el valor
                        'que se utilice para hacer el rectángulo que encierra a las series.
                        If dUbicFin > dUbicInfRenglon Then dUbicInfRenglon = dUbicFin
                        'Suma 1 a iCols para manejar las tres columnas.
                        iCols = iCols + 1
                        'De aquí en adelante, dPosIzq se va sumando la separación entre columnas.
                        dPosIzq += dTamRec1
                    End If
                Next
            End If
            'Si la ubicación final es mayor que la incial.
            If dUbicFin > dUbicInfRenglon Then
                'Entonces se guarda un nuevo límite inferior.
                dUbicInfRenglon = dUbicFin
            End If
            dUbicY = dUbicInfRenglon
            'Pasa a la siguiente mercancía hasta llegar a iRenglones.
        Next

        ' Leaves one spaced line after the section. A page break happens only if that position
        ' itself is past dUlt.
        dUbicY = dUbicY + fontTexto.Height * dEspaciado
        If dUbicY > dUlt Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
    End Sub

    ''' <summary>
    ''' Bloque de impresión del objeto de Complemento Parcial de Construcción
    ''' </summary>
    Private Sub pfPDF_Compl_COC(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics,
                                 ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double, iLetra As Long, fFact As Date, sManejoEM As String,
                                 brushFondo As XBrush, iFormato As Long, ByRef sError As String)
        ' Draws the construction-services block: a title, the permit number and the property
        ' address, both laid out as a label on the left with the value on the right.
        Dim sNomGrupo As String
        Dim sTitulo, sValor, sDatos As String
        Dim fontBold, fontTexto As XFont
        Dim dEspRenglon, dUbicFin As Double
        Dim dAnchoTexto As Double
        Dim dPosIzq, dTamRec2 As Double
        Dim dUbicInfRenglon As Double
        Dim iNodos() As String
        Dim dUlt As Double

        ' ByRef, so the caller gets this text if a later step stops the drawing.
        sError = "Error al exportar los datos del complemento de Complemento Servicio Parciales de Construcción"

        sNomGrupo = pfwIni_LeerGrupo(sArchivoIni, "Complementos", "Compl_COC", "")
        ' The code uses part 1 as the version and part 2 as the permit number, and reads parts up
        ' to 11. A list with fewer than 12 parts makes the indexing fail.
        iNodos = Split(sNomGrupo, "||", -1, CompareMethod.Text)   'El primer nodo trae la versión.

        'Inicializa las fuentes a utilizar.
        fontTexto = New XFont("Arial", iLetra, XFontStyle.Regular)
        fontBold = New XFont("Arial", iLetra, XFontStyle.Bold)
        'Toma el ancho de texto dado por el parámetro.
        dAnchoTexto = dAnchoMax
        dTamRec2 = 0
        'Obtiene el espaciado entre renglones de texto considerando la configuración de espaciado y el interlineado.
        dEspRenglon = fontTexto.Height * (1 + dEspaciado / 2)
        dUlt = pdfPagina.Height
        dUbicInfRenglon = dUbicY
        'Le da un margen del 3% abajo del documento.
        dUlt = dUlt * 0.97


        sNomGrupo = "Datos del Complemento Servicio Parciales de Construcción Versión " & iNodos(1)

        ' Row estimate from the part count. Example: 12 parts give Fix(4) + 2 = 6 rows.
        dTamRec2 = Fix(iNodos.Length / 3)
        'Calcula el número de renglones para poder rectangulo.
        dTamRec2 = dTamRec2 + 2

        'Comprueba si el espacio en dUbicy más los renglones calculados hacia abajo, se pasan de
        'la hoja
        If dUbicY + (dEspRenglon * dTamRec2) > dUlt Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        'Prepara el grupo para los datos obtenidos
        dPosIzq = dIniIzq
        dUbicFin = pfPDF_Impresion(sNomGrupo, dPosIzq, dUbicY, dAnchoMax, dEspRenglon, 2, 2, gfx, gfxPrev, fontBold, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
        dUbicY = dUbicFin
        dPosIzq = dIniIzq
        dUbicInfRenglon = dUbicY

        Dim dMargen As Double
        Dim dAnchoTitulo As Double

        dMargen = dAnchoMax * 0.01
        dAnchoTitulo = (dAnchoMax - dTamRec2) * 2 / 7
        dAnchoTexto = dAnchoMax - dAnchoTitulo - dMargen

        sTitulo = "Número de permiso, licencia o autorización de construcción"
        sValor = iNodos(2)
        dUbicFin = pfPDF_Impresion_CamposDer2(sTitulo, sValor, dPosIzq, dUbicY, dAnchoTitulo, dAnchoTexto, dMargen, dEspRenglon, 2, 1, 2,
                                                            gfx, gfxPrev, fontBold, fontTexto, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 3)
        If dUbicFin > dUbicInfRenglon Then dUbicInfRenglon = dUbicFin

        dPosIzq = dIniIzq
        dUbicY = dUbicInfRenglon

        sDatos = "Datos del Inmueble"

        ' The array grows to 13 elements. Part 11 moves to slot 12, slot 11 is blanked, and part
        ' 10 becomes the code followed by " - " and whatever pfc_ClaveEstado returns for it,
        ' before the address is built.
        ReDim Preserve iNodos(12)
        iNodos(12) = iNodos(11)
        iNodos(11) = ""
        iNodos(10) = iNodos(10) & " - " & pfc_ClaveEstado(iNodos(10), "Completo")
        sValor = pfrEF_Domicilio2(3, iNodos, 0, False)
        dUbicFin = pfPDF_Impresion_CamposDer2(sDatos, sValor, dPosIzq, dUbicY, dAnchoTitulo, dAnchoTexto, dMargen, dEspRenglon, 2, 1, 2,
                                                            gfx, gfxPrev, fontBold, fontTexto, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 4)
        If dUbicFin > dUbicInfRenglon Then dUbicInfRenglon = dUbicFin

        ' Leaves two spaced lines after the block. A page break happens only if that position
        ' itself is past dUlt.
        dUbicY = dUbicInfRenglon + (fontTexto.Height * dEspaciado * 2)

        If dUbicY > dUlt Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
    End Sub

End Module
