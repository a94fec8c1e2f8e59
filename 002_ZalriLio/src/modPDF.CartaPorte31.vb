' Renders the Carta de Porte 3.1 complement and an addenda into a PdfSharp document as headed
' grids of label-over-value cells. The complement routine walks the complement's sections in a
' fixed order. For each section it asks a loader to fill the shared xCampo/xValor arrays, then
' hands them to pfPDF_ImprimirValores, which lays them out and moves the vertical cursor dUbicY.
' The cursor, page and graphics context are passed ByRef throughout, because pfPDF_Empresa may
' start a new page and every later draw must use the replaced objects. A loader returning True is
' treated as failure and stops rendering with a section-specific sError.
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Partial Module modPDF

    Private Sub pfPDF_Compl_CartaPorte31(ByVal pdfDoc As PdfDocument, _
                                        ByRef pdfPagina As PdfPage, _
                                        ByRef gfx As XGraphics, _
                                        ByVal gfxPrev As XGraphics, _
                                        ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double, _
                                        ByVal iLetra As Long, ByVal fFact As Date, ByVal sManejoEM As String, _
                                        ByVal brushFondo As XBrush, ByVal iFormato As Long, _
                                        ByRef sError As String)

        ' Preset so the caller gets a generic message unless a later step replaces it with a more
        ' specific one before exiting.
        sError = "Error al exportar los datos del Complemento Carta de Porte v 3.1"

        Dim ftTit As New XFont("Arial", iLetra, XFontStyle.Regular)
        Dim ftTitN As New XFont("Arial", iLetra, XFontStyle.Bold)

        Dim dIniTit As Double = dIniIzq
        Dim dAnchoMaxT As Double = dAnchoMax

        Dim dAncho As Double = 0

        ' Row height is the font height stretched by half the shared spacing factor dEspaciado;
        ' for example, a height of 10 and dEspaciado of 0.5 gives 10 × 1.25 = 12.5.
        Dim xAltoV As Double = ftTit.Height * (1 + (dEspaciado / 2))

        ' Usable bottom is 97% of the page height, so 792 becomes 768.24; pfPDF_ImprimirValores
        ' compares against this limit for its page-break test.
        Dim dAltoCampos2 As Double = pdfPagina.Height
        dAltoCampos2 *= 0.97

        Dim xCampo(), xValor() As String

        ReDim xCampo(0)
        ReDim xValor(0)

        xCampo(0) = "Datos del Complemento Carta de Porte Versión 3.1"

        dAncho = 7

        ' Seven row heights must fit below the cursor before the heading is drawn, so the heading
        ' is not stranded at the bottom of a page; with 12.5-high rows that is 87.5 units.
        If dUbicY + (xAltoV * dAncho) > dAltoCampos2 Then
            'Se salta de página
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

        'Titulo 
        dIniTit = dIniIzq
        ' pfPDF_Impresion returns the new cursor position below the heading, which becomes the
        ' starting Y for the first grid.
        dUbicY = pfPDF_Impresion(xCampo(0), dIniTit, dUbicY, dAnchoMax, xAltoV, 2, 2, gfx, gfxPrev, ftTitN, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

        dIniTit = dIniIzq
        xAltoV = ftTit.Height * (1 + (dEspaciado / 2))

        ' With a width of 560, dAncho1 is 0.56 and dAncho2 is (560 − 1.68) / 4 = 139.58.
        ' dAnchoMaxT takes dAncho2 and is passed as the cell width, while dAncho1 is passed as the
        ' horizontal step between cells.
        Dim dAncho1 As Double = dAnchoMaxT * 0.001
        Dim dAncho2 As Double = (dAnchoMaxT - (dAncho1 * 3)) / 4
        dAnchoMaxT = dAncho2

        Dim dicDets As New Dictionary(Of String, String)

        ' The loaders fill xCampo and xValor as parallel label/value arrays, and each call
        ' overwrites what the previous section left there.
        If pfCartaPorte_DatosGenerales(sArchivoIni, xCampo, xValor, dicDets, True, 3) Then
            sError = "Error al cargar los Datos Generales de la Carta de Porte"
            Exit Sub
        End If

        ' This call and every later one pass dUbicY ByRef, so each grid starts where the previous
        ' one ended.
        Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)

        ' Only the first entry of each regime's arrays is kept. Collecting them into
        ' xCampos2/xValores2 prints all regimes as one grid under a single heading instead of one
        ' grid per regime.
        Dim iNumRegimen As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_RegimenAduanero", "RegimenAduanero")
        If iNumRegimen > 0 Then

            dIniTit = dIniIzq
            xCampo(0) = "Carta de Porte Regimen Aduanero"

            dUbicY = pfPDF_Impresion(xCampo(0), dIniTit, dUbicY, dAnchoMax, xAltoV, 2, 2, gfx, gfxPrev, ftTitN, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            ' The arrays are sized from the number of regimes, and each regime fills slot iC - 1.
            Dim xCampos2(iNumRegimen - 1), xValores2(iNumRegimen - 1) As String

            For iC As Integer = 1 To iNumRegimen
                If pfCartaPorte_RegimenAduanero(sArchivoIni, iC, xCampo, xValor, dicDets, True) Then
                    sError = "Error al cargar las Regimen Aduanero de la Carta de Porte"
                    Exit Sub
                End If

                xValores2(iC - 1) = xValor(0)
                xCampos2(iC - 1) = xCampo(0)
            Next

            Call pfPDF_ImprimirValores(xValores2, xCampos2, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)

        End If

        ' Each location gets its own grid. Its address grid follows only when the address loader
        ' returns False; an address load failure is skipped silently, unlike the location itself.
        Dim iNumUbic As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Ubicaciones", "Ubicaciones")
        If iNumUbic > 0 Then

            dIniTit = dIniIzq
            xCampo(0) = "Carta de Porte Ubicaciones"

            dUbicY = pfPDF_Impresion(xCampo(0), dIniTit, dUbicY, dAnchoMax, xAltoV, 2, 2, gfx, gfxPrev, ftTitN, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            For iC As Integer = 1 To iNumUbic
                If pfCartaPorte_Ubicaciones(sArchivoIni, iC, xCampo, xValor, dicDets, True) Then
                    sError = "Error al cargar las Ubicaciones de la Carta de Porte"
                    Exit Sub
                End If

                Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)

                'Domicilio
                If Not pfCartaPorte_Ubicaciones_Domicilio(sArchivoIni, iC, xCampo, xValor, dicDets, True) Then
                    Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
                End If
            Next

        End If

        ' The goods heading and totals are printed unconditionally, unlike the other sections,
        ' which depend on a count or a "Si" flag.
        dIniTit = dIniIzq
        xCampo(0) = "Carta de Porte Mercancías"
        dUbicY = pfPDF_Impresion(xCampo(0), dIniTit, dUbicY, dAnchoMax, xAltoV, 2, 2, gfx, gfxPrev, ftTitN, XBrushes.Black, brushFondo, True, False, 1, False, 1)

        If pfCartaPorte_MarcanciasTotales(sArchivoIni, xCampo, xValor, dicDets, True, 3) Then
            sError = "Error al cargar los Totales de Mercancías de la Carta de Porte"
            Exit Sub
        End If

        Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)

        Dim iNumPedim As Integer = 0
        ' iNumUbic is reused here as the goods count, and iNumPedim is reused below for each goods
        ' item's four child groups.
        iNumUbic = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Mercancias")
        For iP As Integer = 1 To iNumUbic

            If pfCartaPorte_Mercancias(sArchivoIni, iP, xCampo, xValor, dicDets, True, 3) Then
                sError = String.Format("Error al cargar las Mercancías ({0}) de la Carta de Porte", iP)
                Exit Sub
            End If

            Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)


            ' Child group keys carry the goods index padded to three digits, so item 7 reads
            ' "Pedimentos_007"; the same suffix scheme applies to the three groups that follow.
            iNumPedim = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Pedimentos_" & Format(iP, "000"))
            For iC As Integer = 1 To iNumPedim
                If pfCartaPorte_Mercancias_Pedimentos(sArchivoIni, iP, iC, xCampo, xValor, dicDets, True, 3) Then
                    sError = String.Format("Error al cargar las Mercancías Pedimentos ({0}-{1}) de la Carta de Porte", iP, iC)
                    Exit Sub
                End If

                Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
            Next

            iNumPedim = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "GuiasIdentificacion_" & Format(iP, "000"))
            For iC As Integer = 1 To iNumPedim
                If pfCartaPorte_Mercancias_GuiasIdentificacion(sArchivoIni, iP, iC, xCampo, xValor, dicDets, True) Then
                    sError = String.Format("Error al cargar las Mercancías Guias de Identificación ({0}-{1}) de la Carta de Porte", iP, iC)
                    Exit Sub
                End If

                Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
            Next

            iNumPedim = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "CantTrans_" & Format(iP, "000"))
            For iC As Integer = 1 To iNumPedim
                If pfCartaPorte_Mercancias_CantTrans(sArchivoIni, iP, iC, xCampo, xValor, dicDets, True) Then
                    sError = String.Format("Error al cargar las Mercancías Cantidad Transporte ({0}-{1}) de la Carta de Porte", iP, iC)
                    Exit Sub
                End If

                Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
            Next


            iNumPedim = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "DetalleMercancia_" & Format(iP, "000"))
            For iC As Integer = 1 To iNumPedim
                If pfCartaPorte_Mercancias_DetalleMercancia(sArchivoIni, iP, iC, xCampo, xValor, dicDets, True) Then
                    sError = String.Format("Error al cargar las Mercancías Detalle Mercancías ({0}-{1}) de la Carta de Porte", iP, iC)
                    Exit Sub
                End If

                Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
            Next
        Next


        ' xCampo(0) holds the flag text only until the loader refills the array; only the exact
        ' text "Si" enables the section, so the "0" fallback leaves it off.
        xCampo(0) = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "AutotransporteFederal", "0")
        If xCampo(0) = "Si" Then

            ' The loader runs before the heading, so a failure exits without drawing an orphan
            ' heading.
            If pfCartaPorte_AutotransporteFederal(sArchivoIni, xCampo, xValor, dicDets, True) Then
                sError = "Error al cargar Autotransporte Federal de la Carta de Porte"
                Exit Sub
            End If

            dIniTit = dIniIzq
            dUbicY = pfPDF_Impresion("Carta de Porte Autotransporte", dIniTit, dUbicY, dAnchoMax, xAltoV, 2, 2, gfx, gfxPrev, ftTitN, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)


            'Identificacion Vehicular
            If Not pfCartaPorte_AutotransporteFederal_IdentificacionVehicular(sArchivoIni, xCampo, xValor, dicDets, True, 3) Then
                Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
            End If

            'Seguros
            If Not pfCartaPorte_AutotransporteFederal_Seguros(sArchivoIni, xCampo, xValor, dicDets, True) Then
                Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
            End If

            ' Each trailer is a separate grid, and any trailer load failure aborts the whole
            ' complement.
            iNumUbic = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "Remolque")
            If iNumUbic > 0 Then
                For iC As Integer = 1 To iNumUbic
                    If pfCartaPorte_AutotransporteFederal_Remolque(sArchivoIni, iC, xCampo, xValor, dicDets, True) Then
                        sError = "Error al cargar Autotransporte Federal Remolque de la Carta de Porte"
                        Exit Sub
                    End If

                    Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
                Next
            End If

        End If

        ' Maritime transport follows the same flag, load, heading, grid pattern, with one grid per
        ' container when the container count is positive.
        xCampo(0) = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "TransporteMaritimo", "0")
        If xCampo(0) = "Si" Then

            If pfCartaPorte_TransporteMaritimo(sArchivoIni, xCampo, xValor, dicDets, True, 3) Then
                sError = "Error al cargar Transporte Marítimo de la Carta de Porte"
                Exit Sub
            End If

            dIniTit = dIniIzq
            dUbicY = pfPDF_Impresion("Carta de Porte Transporte Marítimo", dIniTit, dUbicY, dAnchoMax, xAltoV, 2, 2, gfx, gfxPrev, ftTitN, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)

            iNumUbic = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "Contenedor")
            If iNumUbic > 0 Then
                For iC As Integer = 1 To iNumUbic
                    If pfCartaPorte_TransporteMaritimo_Contenedor(sArchivoIni, iC, xCampo, xValor, dicDets, True, 3) Then
                        sError = "Error al cargar Transporte Marítimo Remolque de la Carta de Porte"
                        Exit Sub
                    End If

                    Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
                Next
            End If

        End If

        ' The air section prints its grid directly after the previous content with no heading of
        ' its own.
        xCampo(0) = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteAereo", "TransporteAereo", "0")
        If xCampo(0) = "Si" Then

            If pfCartaPorte_TransporteAereo(sArchivoIni, xCampo, xValor, dicDets, True) Then
                sError = "Error al cargar Transporte Aéreo de la Carta de Porte"
                Exit Sub
            End If

            Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)

        End If

        ' Rail transport prints the base grid, then rights-of-way, then cars. Each car is followed
        ' by its own containers.
        xCampo(0) = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "TransporteFerroviario", "0")
        If xCampo(0) = "Si" Then

            If pfCartaPorte_TransporteFerroviario(sArchivoIni, xCampo, xValor, dicDets, True) Then
                sError = "Error al cargar Transporte Ferroviario de la Carta de Porte"
                Exit Sub
            End If

            dIniTit = dIniIzq
            dUbicY = pfPDF_Impresion("Carta de Porte Transporte Ferroviario", dIniTit, dUbicY, dAnchoMax, xAltoV, 2, 2, gfx, gfxPrev, ftTitN, XBrushes.Black, brushFondo, True, False, 1, False, 1)


            Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)

            iNumUbic = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "DerechosDePaso")
            If iNumUbic > 0 Then
                For iC As Integer = 1 To iNumUbic
                    If pfCartaPorte_TransporteFerroviario_DerechosDePaso(sArchivoIni, iC, xCampo, xValor, dicDets, True) Then
                        sError = "Error al cargar Transporte Ferroviario Derechos de Paso de la Carta de Porte"
                        Exit Sub
                    End If

                    Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
                Next
            End If

            iNumUbic = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Carro")
            If iNumUbic > 0 Then
                For iC As Integer = 1 To iNumUbic
                    If pfCartaPorte_TransporteFerroviario_Carro(sArchivoIni, iC, xCampo, xValor, dicDets, True) Then
                        sError = "Error al cargar Transporte Ferroviario Carro de la Carta de Porte"
                        Exit Sub
                    End If

                    Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)

                    ' Container keys are suffixed with the car index, so car 2's containers are
                    ' counted under "Contenedor_002" and loaded with both indexes.
                    iNumPedim = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Contenedor_" & Format(iC, "000"))
                    If iNumPedim > 0 Then
                        For iD As Integer = 1 To iNumPedim
                            If pfCartaPorte_TransporteFerroviario_Carro_Contenedor(sArchivoIni, iC, iD, xCampo, xValor, dicDets, True) Then
                                sError = "Error al cargar Transporte Ferroviario Contenedor de la Carta de Porte"
                                Exit Sub
                            End If

                            Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
                        Next
                    End If
                Next
            End If

        End If


        ' A figure whose loader fails is skipped, but its parts and address are still attempted.
        ' Only an address load failure aborts the routine.
        iNumUbic = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "FiguraTransporte")
        If iNumUbic > 0 Then

            dIniTit = dIniIzq
            xCampo(0) = "Carta de Porte Figuras Transporte"

            dUbicY = pfPDF_Impresion(xCampo(0), dIniTit, dUbicY, dAnchoMax, xAltoV, 2, 2, gfx, gfxPrev, ftTitN, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            For iC As Integer = 1 To iNumUbic
                If Not pfCartaPorte_FiguraTransporte(sArchivoIni, iC, xCampo, xValor, dicDets, True) Then
                    Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
                End If

                iNumPedim = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "PartesTransporte_" & Format(iC, "000"))
                If iNumPedim > 0 Then
                    For iP As Integer = 1 To iNumPedim
                        If Not pfCartaPorte_FiguraTransporte_ParteTransporte(sArchivoIni, iC, iP, xCampo, xValor, dicDets, True) Then
                            Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
                        End If
                    Next
                End If

                ' The address is a single record, so the count only decides whether to load it and
                ' is not used as a loop bound.
                iNumPedim = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "Domicilio_" & Format(iC, "000"))
                If iNumPedim > 0 Then
                    If pfCartaPorte_FiguraTransporte_Domicilio(sArchivoIni, iC, xCampo, xValor, dicDets, True) Then
                        sError = "Error al cargar Figuras Transporte Domicilio de la Carta de Porte"
                        Exit Sub
                    Else
                        Call pfPDF_ImprimirValores(xValor, xCampo, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoMaxT, dAncho1, xAltoV, dAltoCampos2)
                    End If
                End If

            Next
        End If

        ' Leaves two spacing units below the complement before whatever the caller draws next.
        dUbicY += (ftTit.Height * dEspaciado * 2)

    End Sub

    ''' <summary>
    ''' Draws the parallel arrays as cells with the label above the value, four cells per row. Each
    ''' cell is dAncho wide and the next cell starts dAncho2 further right. The routine then leaves
    ''' dUbicY below the tallest cell and starts a new page when fewer than five rows of height
    ''' dAlto remain above dAltoMax. Iteration is bounded by aValores, so aCampos must have at least
    ''' as many entries.
    ''' </summary>
    Private Sub pfPDF_ImprimirValores(ByVal aValores() As String,
                                        ByVal aCampos() As String,
                                        ByVal pdfDoc As PdfDocument, _
                                       ByRef pdfPagina As PdfPage, _
                                       ByRef gfx As XGraphics, _
                                       ByVal gfxPrev As XGraphics, _
                                       ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double, _
                                       ByVal iLetra As Long, ByVal fFact As Date, ByVal sManejoEM As String, _
                                       ByVal brushFondo As XBrush, ByVal iFormato As Long, _
                                       ByRef sError As String, _
                                       ByVal dAncho As Double, ByVal dAncho2 As Double, ByVal dAlto As Double, _
                                       ByVal dAltoMax As Double)

        Dim ftValores As New XFont("Arial", iLetra, XFontStyle.Regular)
        Dim ftTit As New XFont("Arial", iLetra, XFontStyle.Bold)

        Dim iContador As Integer = 0

        'Campos
        Dim dIniCamps As Double = dIniIzq
        ' dUbicYT keeps the lowest bottom edge seen so far across all cells, so rows with uneven
        ' heights still end below their tallest cell.
        Dim dUbicYT As Double = dUbicY
        Dim dUbicYC As Double = dUbicYT

        ' Every cell in a row is drawn at the same dUbicY, which changes only at a row break.
        For iCic As Integer = 0 To aValores.GetUpperBound(0)

            'Columna 1
            dUbicYC = pfPDF_Impresion_CamposAbajo(aCampos(iCic), aValores(iCic), dIniCamps, dUbicY, dAncho, dAlto, 2, 2, 2, gfx, gfxPrev, _
                ftTit, ftValores, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 5, False)
            If dUbicYT < dUbicYC Then
                dUbicYT = dUbicYC
            End If

            dIniCamps += dAncho2

            iContador += 1

            ' After the fourth cell the cursor drops to the tallest bottom plus half a spacing
            ' unit, and x resets to the left margin. With six values, cells 0–3 form the first row
            ' and cells 4–5 the second.
            If iContador >= 4 Then
                dUbicY = dUbicYT + (ftValores.Height * dEspaciado * 0.5)

                dIniCamps = dIniIzq
                iContador = 0
            End If

        Next iCic

        ' The final position is measured from the tallest cell, with a wider 1.5-unit gap than
        ' between rows.
        dUbicY = dUbicYT + (ftValores.Height * dEspaciado * 1.5)

        'validamos que quepa al menos uno aqui, de lo contrario se va a pagina nueva
        If dUbicY + (dAlto * 5) > dAltoMax Then
            ' With dAlto of 12.5, the routine breaks to a new page when the cursor is within 62.5
            ' units of the limit, so the next grid is less likely to begin with a cramped row.
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

    End Sub

    ''' <summary>
    ''' Prints the MELVONOR-SCI addenda as a three-column grid of label/value pairs read from one INI
    ''' value.
    ''' </summary>
    Private Sub pfPDF_Addenda_SANMINA(ByVal pdfDoc As PdfDocument, _
                                        ByRef pdfPagina As PdfPage, _
                                        ByRef gfx As XGraphics, _
                                        ByVal gfxPrev As XGraphics, _
                                        ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double, _
                                        ByVal iLetra As Long, ByVal fFact As Date, ByVal sManejoEM As String, _
                                        ByVal brushFondo As XBrush, ByVal iFormato As Long, _
                                        ByRef sError As String)

        sError = "Error al exportar los datos de la Addenda MELVONOR-SCI"

        ' The stored value is split on "|". The loop below reads indexes 2 through 15, so the
        ' value needs at least sixteen parts.
        Dim aValores() As String = Split(pfwIni_Leer(sArchivoIni, "Addenda", "Addenda", "-"), "|")

        Dim ftTit As New XFont("Arial", iLetra, XFontStyle.Regular)
        Dim ftTitN As New XFont("Arial", iLetra, XFontStyle.Bold)

        Dim dIniTit As Double = dIniIzq
        Dim dAnchoMaxT As Double = dAnchoMax

        Dim dAncho As Double = 0

        Dim xAltoV As Double = ftTit.Height * (1 + (dEspaciado / 2))

        Dim dAltoCampos2 As Double = pdfPagina.Height
        dAltoCampos2 *= 0.97

        Dim sTituloV As String = "Datos de la Addenda MELVONOR-SCI Versión 1.00"

        dAncho = 7

        ' Uses the same seven-row reservation before the heading as the complement routine.
        If dUbicY + (xAltoV * dAncho) > dAltoCampos2 Then
            'Se salta de página
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

        'Titulo 
        dIniTit = dIniIzq
        dUbicY = pfPDF_Impresion(sTituloV, dIniTit, dUbicY, dAnchoMax, xAltoV, 2, 2, gfx, gfxPrev, ftTitN, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

        dIniTit = dIniIzq
        xAltoV = ftTit.Height * (1 + (dEspaciado / 2))

        ' The grid has three columns. With a width of 600, dAncho1 is 6 and each cell is (600 −
        ' 18) / 3 = 194 wide; x advances by dAncho1 after each cell.
        Dim dAncho1 As Double = dAnchoMaxT * 0.01
        Dim dAncho2 As Double = (dAnchoMaxT - (dAncho1 * 3)) / 3
        dAnchoMaxT = dAncho2

        Dim dUbicY2 As Double = dUbicY
        ' Odd/even pairs form label/value: iC takes 2, 4, …, 14, giving seven cells that read
        ' parts 2/3 through 14/15.
        For iC As Integer = 2 To 15 Step 2
            Dim sCampo As String = aValores(iC)
            Dim sValor As String = aValores(iC + 1)

            Dim dUbicYC As Double = pfPDF_Impresion_CamposAbajo(sCampo, sValor, dIniTit, dUbicY, dAnchoMaxT, xAltoV, 2, 2, 2, gfx, gfxPrev, _
                       ftTitN, ftTit, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 5, False)

            ' dUbicY2 tracks the lowest cell bottom, so a row break and the final spacing clear
            ' the tallest cell.
            If dUbicY2 < dUbicYC Then
                dUbicY2 = dUbicYC
            End If

            dIniTit += dAncho1

            ' Rows break after the pairs starting at 6 and 12, giving rows of three, three and one
            ' cell. The final position adds two spacing units below the tallest cell.
            If iC = 6 Or iC = 12 Then
                dUbicY = dUbicY2 + (ftTit.Height * dEspaciado * 1.5)
                dIniTit = dIniIzq
            End If

        Next iC

        'Agregamos una deja al Final del 
        dUbicY = dUbicY2 + (ftTit.Height * dEspaciado * 2)

    End Sub

End Module
