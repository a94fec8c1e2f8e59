' Draws the Carta de Porte 3.0 complement into a PDF invoice as a series of bold headings followed
' by four-column title/value tables, reading every group of data from the INI file in sArchivoIni.
' The order is fixed: general data, locations, merchandise with their per-item sub-details, then
' the autotransport, maritime, air and rail sections (each only when its INI flag is "Si"), and
' finally the transport figures. For each group a pfCartaPorte_* loader fills the shared
' sTitulos/sValores arrays, and pfPDF_ImprimirValores draws them at the running vertical cursor
' dUbicY using one shared set of layout values. Loaders return True on failure; for required
' groups the method stores a specific message in sError and stops, while optional groups are
' simply skipped.
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Fonts

Partial Module modPDF

    ''' <summary>
    ''' pdfPagina, gfx and dUbicY are passed ByRef, so whatever page, graphics object and vertical
    ''' position the drawing helpers leave behind are handed back to the caller, which continues
    ''' below the complement.
    ''' </summary>
    Private Sub pfPDF_Compl_CartaPorte30(pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, gfxPrev As XGraphics, ByRef dUbicY As Double, dIniIzq As Double, dAnchoMax As Double,
                                         iLetra As Long, fFact As DateTime, sManejoEM As String, brushFondo As XBrush, iFormato As Long, ByRef sError As String)

        ' A generic message is set before any drawing, and each early exit below replaces it with
        ' a message naming the group that failed to load.
        sError = "Error al exportar los datos del Complemento Carta de Porte v 3.0"

        Dim ffLetra As New XFont("Arial", iLetra, XFontStyle.Regular)
        Dim ffLetraBold As New XFont("Arial", iLetra, XFontStyle.Bold)
        ' dForYComent is the height of one text row: the font height plus half of the module-wide
        ' spacing factor dEspaciado. The other layout values are reassigned below before use.
        Dim dIniLinX As Double = dIniIzq, dForX As Double = dAnchoMax, dAltoLinea As Double = 0,
            dForYComent As Double = ffLetra.Height * (1 + dEspaciado / 2), dAltoMaxReng As Double = pdfPagina.Height, iFor As Integer
        ' Rows may use only 97% of the page height. For example, a page 792 points tall gives a
        ' limit of 768.24.
        dAltoMaxReng *= 0.97

        ' These one-slot arrays are shared by all loaders. sTitulos(0) is also reused for headings
        ' and INI flags, so whatever it holds depends on the step that ran last.
        Dim sTitulos(0) As String, sValores(0) As String, avDummy(0) As Integer
        Dim dValores As Dictionary(Of String, String)

        sTitulos(0) = "Datos del Complemento Carta de Porte Versión 3.00"

        ' Here dAltoLinea serves as a row count, not a height: space for seven rows must remain
        ' below the cursor for the heading plus the first block.
        dAltoLinea = 7

        ' If dUbicY is 700 and a row is 12, then 700 + 12 * 7 = 784, which exceeds 768.24, so
        ' pfPDF_Empresa is called before the title is drawn.
        If dUbicY + dForYComent * dAltoLinea > dAltoMaxReng Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

        dIniLinX = dIniIzq
        ' pfPDF_Impresion returns the new Y position. Only this main title uses Navy; every
        ' sub-heading below is drawn in Black.
        dUbicY = pfPDF_Impresion(sTitulos(0), dIniLinX, dUbicY, dAnchoMax, dForYComent, 2, 2, gfx, gfxPrev, ffLetraBold, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

        dIniLinX = dIniIzq
        dForYComent = ffLetra.Height * (1 + dEspaciado / 2)
        ' dAltoLinea is reused again, now as the gap between columns: 0.1% of the usable width.
        dAltoLinea = dAnchoMax * 0.001
        ' Four equal columns separated by three gaps. For example, a width of 500 gives a gap of
        ' 0.5 and a column width of (500 - 1.5) / 4 = 124.625.
        dForX = (dAnchoMax - (dAltoLinea * 3)) / 4

        ' One dictionary instance is handed to every loader in this method.
        dValores = New Dictionary(Of String, String)

        ' A True result means the general data could not be loaded. The sub exits here with
        ' nothing printed after the title.
        If pfCartaPorte_DatosGenerales(sArchivoIni, sTitulos, sValores, dValores, True, 3) Then
            sError = "Error al cargar los Datos Generales de la Carta de Porte"
            Exit Sub
        End If

        ' Every call to pfPDF_ImprimirValores gets the same column width, gap, row height and
        ' height limit, so all tables in the complement line up.
        pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

        ' Number of entries in the Ubicaciones group. When it is zero, the heading and the loop
        ' are both skipped.
        Dim iConcep As Integer = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Ubicaciones", "Ubicaciones")

        If iConcep > 0 Then

            dIniLinX = dIniIzq

            sTitulos(0) = "Carta de Porte Ubicaciones"
            dUbicY = pfPDF_Impresion(sTitulos(0), dIniLinX, dUbicY, dAnchoMax, dForYComent, 2, 2, gfx, gfxPrev, ffLetraBold, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            For iFor = 1 To iConcep

                ' Any location that fails to load aborts the whole complement, including the
                ' groups that have not been drawn yet.
                If pfCartaPorte_Ubicaciones(sArchivoIni, iFor, sTitulos, sValores, dValores, True) Then
                    sError = "Error al cargar las Ubicaciones de la Carta de Porte"
                    Exit Sub
                End If

                pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

                ' The address is optional: False means it loaded and is printed, while True just
                ' leaves it out and moves on to the next location.
                If Not pfCartaPorte_Ubicaciones_Domicilio(sArchivoIni, iFor, sTitulos, sValores, dValores, True) Then
                    pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)
                End If

            Next iFor

        End If

        dIniLinX = dIniIzq

        ' Unlike the locations heading, this heading is drawn even when there are no merchandise
        ' entries.
        sTitulos(0) = "Carta de Porte Mercancías"
        dUbicY = pfPDF_Impresion(sTitulos(0), dIniLinX, dUbicY, dAnchoMax, dForYComent, 2, 2, gfx, gfxPrev, ffLetraBold, XBrushes.Black, brushFondo, True, False, 1, False, 1)

        ' The totals must load, or the sub ends before any merchandise item is printed.
        If pfCartaPorte_MarcanciasTotales(sArchivoIni, sTitulos, sValores, dValores, True, 3) Then
            sError = "Error al cargar los Totales de Mercancías de la Carta de Porte"
            Exit Sub
        End If

        pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

        Dim iConcep1 As Integer = 0
        ' iConcep is reused as the merchandise count. When it is zero, the loop body never runs.
        iConcep = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Mercancias")

        For iFor = 1 To iConcep

            If pfCartaPorte_Mercancias(sArchivoIni, iFor, sTitulos, sValores, dValores, True, 3) Then
                sError = String.Format("Error al cargar las Mercancías ({0}) de la Carta de Porte", iFor)
                Exit Sub
            End If

            pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

            ' Each item's sub-groups are keyed by its index padded to three digits, so item 7
            ' reads the group "Pedimentos_007". The same pattern is used below for guides,
            ' transport quantities and details.
            iConcep1 = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "Pedimentos_" & Format(iFor, "000"))

            For iCtro = 1 To iConcep1

                ' A failure reports both indices, for example "(2-3)" for the third pedimento of
                ' the second item.
                If pfCartaPorte_Mercancias_Pedimentos(sArchivoIni, iFor, iCtro, sTitulos, sValores, dValores, True, 3) Then
                    sError = String.Format("Error al cargar las Mercancías Pedimentos ({0}-{1}) de la Carta de Porte", iFor, iCtro)
                    Exit Sub
                End If

                pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

            Next iCtro

            ' iConcep1 is overwritten for each kind of sub-group, so every inner loop runs on its
            ' own count.
            iConcep1 = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "GuiasIdentificacion_" & Format(iFor, "000"))

            For iCtro = 1 To iConcep1

                If pfCartaPorte_Mercancias_GuiasIdentificacion(sArchivoIni, iFor, iCtro, sTitulos, sValores, dValores, True) Then
                    sError = String.Format("Error al cargar las Mercancías Guias de Identificación ({0}-{1}) de la Carta de Porte", iFor, iCtro)
                    Exit Sub
                End If

                pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

            Next iCtro

            iConcep1 = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "CantTrans_" & Format(iFor, "000"))

            For iCtro = 1 To iConcep1

                If pfCartaPorte_Mercancias_CantTrans(sArchivoIni, iFor, iCtro, sTitulos, sValores, dValores, True) Then
                    sError = String.Format("Error al cargar las Mercancías Cantidad Transporte ({0}-{1}) de la Carta de Porte", iFor, iCtro)
                    Exit Sub
                End If

                pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

            Next iCtro

            iConcep1 = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_Mercancias", "DetalleMercancia_" & Format(iFor, "000"))

            For iCtro = 1 To iConcep1

                If pfCartaPorte_Mercancias_DetalleMercancia(sArchivoIni, iFor, iCtro, sTitulos, sValores, dValores, True) Then
                    sError = String.Format("Error al cargar las Mercancías Detalle Mercancías ({0}-{1}) de la Carta de Porte", iFor, iCtro)
                    Exit Sub
                End If

                pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

            Next iCtro

        Next iFor

        ' The flag defaults to "0" when the key is absent, so the section is printed only when the
        ' value read is "Si".
        sTitulos(0) = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "AutotransporteFederal", "0")

        If sTitulos(0) = "Si" Then

            ' The data is loaded before the heading is drawn, so a load failure leaves no orphan
            ' "Autotransporte" heading on the page.
            If pfCartaPorte_AutotransporteFederal(sArchivoIni, sTitulos, sValores, dValores, True) Then
                sError = "Error al cargar Autotransporte Federal de la Carta de Porte"
                Exit Sub
            End If

            dIniLinX = dIniIzq

            ' sTitulos(0) is reused for the flag and the loaded titles. Its content depends on
            ' which step ran last.
            dUbicY = pfPDF_Impresion("Carta de Porte Autotransporte", dIniLinX, dUbicY, dAnchoMax, dForYComent, 2, 2, gfx, gfxPrev, ffLetraBold, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

            ' Vehicle identification and insurance are optional blocks: each is printed only when
            ' its loader returns False.
            If Not pfCartaPorte_AutotransporteFederal_IdentificacionVehicular(sArchivoIni, sTitulos, sValores, dValores, True, 3) Then
                pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)
            End If

            If Not pfCartaPorte_AutotransporteFederal_Seguros(sArchivoIni, sTitulos, sValores, dValores, True) Then
                pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)
            End If

            ' Trailers are counted within the autotransport group. A count of zero prints nothing
            ' more for this section.
            iConcep = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "Remolque")

            If iConcep > 0 Then

                For iFor = 1 To iConcep

                    ' A failing trailer aborts the sub, and the message does not say which trailer
                    ' failed.
                    If pfCartaPorte_AutotransporteFederal_Remolque(sArchivoIni, iFor, sTitulos, sValores, dValores, True) Then
                        sError = "Error al cargar Autotransporte Federal Remolque de la Carta de Porte"
                        Exit Sub
                    End If

                    pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

                Next iFor

            End If

        End If

        ' The same "Si" gate as the autotransport section, read from the maritime group.
        sTitulos(0) = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "TransporteMaritimo", "0")

        If sTitulos(0) = "Si" Then

            ' As with autotransport, the data loads before the heading, so a failure exits with no
            ' heading drawn.
            If pfCartaPorte_TransporteMaritimo(sArchivoIni, sTitulos, sValores, dValores, True, 3) Then
                sError = "Error al cargar Transporte Marítimo de la Carta de Porte"
                Exit Sub
            End If

            dIniLinX = dIniIzq

            dUbicY = pfPDF_Impresion("Carta de Porte Transporte Marítimo", dIniLinX, dUbicY, dAnchoMax, dForYComent, 2, 2, gfx, gfxPrev, ffLetraBold, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

            ' Containers are counted inside the maritime group and printed one block per entry
            ' after the vessel data.
            iConcep = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "Contenedor")

            If iConcep > 0 Then

                For iFor = 1 To iConcep

                    If pfCartaPorte_TransporteMaritimo_Contenedor(sArchivoIni, iFor, sTitulos, sValores, dValores, True, 3) Then
                        sError = "Error al cargar Transporte Marítimo Remolque de la Carta de Porte"
                        Exit Sub
                    End If

                    pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

                Next iFor

            End If

        End If

        ' The air section follows the same "Si" gate.
        sTitulos(0) = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteAereo", "TransporteAereo", "0")

        If sTitulos(0) = "Si" Then

            If pfCartaPorte_TransporteAereo(sArchivoIni, sTitulos, sValores, dValores, True) Then
                sError = "Error al cargar Transporte Aéreo de la Carta de Porte"
                Exit Sub
            End If

            ' No heading is drawn for this section, so its table appears directly below whatever
            ' was printed last.
            pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

        End If

        ' The rail section is gated the same way.
        sTitulos(0) = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "TransporteFerroviario", "0")

        If sTitulos(0) = "Si" Then

            If pfCartaPorte_TransporteFerroviario(sArchivoIni, sTitulos, sValores, dValores, True) Then
                sError = "Error al cargar Transporte Ferroviario de la Carta de Porte"
                Exit Sub
            End If

            dIniLinX = dIniIzq

            dUbicY = pfPDF_Impresion("Carta de Porte Transporte Ferroviario", dIniLinX, dUbicY, dAnchoMax, dForYComent, 2, 2, gfx, gfxPrev, ffLetraBold, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

            ' Rights of way and cars are counted separately. Either can be zero while the other
            ' still prints.
            iConcep = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "DerechosDePaso")

            If iConcep > 0 Then
                For iFor = 1 To iConcep
                    If pfCartaPorte_TransporteFerroviario_DerechosDePaso(sArchivoIni, iFor, sTitulos, sValores, dValores, True) Then
                        sError = "Error al cargar Transporte Ferroviario Derechos de Paso de la Carta de Porte"
                        Exit Sub
                    End If

                    pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

                Next iFor
            End If

            iConcep = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Carro")

            If iConcep > 0 Then

                For iFor = 1 To iConcep

                    If pfCartaPorte_TransporteFerroviario_Carro(sArchivoIni, iFor, sTitulos, sValores, dValores, True) Then
                        sError = "Error al cargar Transporte Ferroviario Carro de la Carta de Porte"
                        Exit Sub
                    End If

                    pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

                    ' Containers belong to a car and are keyed by that car's padded index, so car
                    ' 2 reads "Contenedor_002".
                    iConcep1 = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Contenedor_" & Format(iFor, "000"))

                    If iConcep1 > 0 Then

                        For iCtro = 1 To iConcep1

                            ' A container failure aborts the sub and does not report the car or
                            ' container index.
                            If pfCartaPorte_TransporteFerroviario_Carro_Contenedor(sArchivoIni, iFor, iCtro, sTitulos, sValores, dValores, True) Then
                                sError = "Error al cargar Transporte Ferroviario Contenedor de la Carta de Porte"
                                Exit Sub
                            End If

                            pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

                        Next iCtro

                    End If

                Next iFor

            End If

        End If

        ' Transport figures are not gated by a flag; their count alone decides whether the heading
        ' is drawn.
        iConcep = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "FiguraTransporte")

        If iConcep > 0 Then

            dIniLinX = dIniIzq

            sTitulos(0) = "Carta de Porte Figuras Transporte"
            dUbicY = pfPDF_Impresion(sTitulos(0), dIniLinX, dUbicY, dAnchoMax, dForYComent, 2, 2, gfx, gfxPrev, ffLetraBold, XBrushes.Black, brushFondo, True, False, 1, False, 1)

            For iFor = 1 To iConcep

                ' A figure that fails to load is skipped silently instead of aborting, and its
                ' parts and address are still looked up.
                If Not pfCartaPorte_FiguraTransporte(sArchivoIni, iFor, sTitulos, sValores, dValores, True) Then
                    pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)
                End If

                'Partes de Transporte
                iConcep1 = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "PartesTransporte_" & Format(iFor, "000"))

                ' Parts use the same silent skip: only parts that load (False) are printed.
                If iConcep1 > 0 Then

                    For iCtro = 1 To iConcep1

                        If Not pfCartaPorte_FiguraTransporte_ParteTransporte(sArchivoIni, iFor, iCtro, sTitulos, sValores, dValores, True) Then
                            pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)
                        End If

                    Next iCtro

                End If

                'Domicilios
                iConcep1 = CVGrupoCantidad(sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "Domicilio_" & Format(iFor, "000"))

                ' Here the count only tests whether an address exists. One address per figure is
                ' loaded using iFor alone, and unlike parts, a failure aborts the sub.
                If iConcep1 > 0 Then
                    If pfCartaPorte_FiguraTransporte_Domicilio(sArchivoIni, iFor, sTitulos, sValores, dValores, True) Then
                        sError = "Error al cargar Figuras Transporte Domicilio de la Carta de Porte"
                        Exit Sub
                    End If

                    pfPDF_ImprimirValores(sValores, sTitulos, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dForX, dAltoLinea, dForYComent, dAltoMaxReng)

                End If

            Next iFor
        End If

        ' Leaves a gap of twice the spacing factor in font heights below the complement, so the
        ' next section starts clear of it.
        dUbicY += (ffLetra.Height * dEspaciado * 2)

    End Sub

End Module
