' Draws the Carta de Porte 2.0 complement block of a PDF with PdfSharp, reading each group of
' values from the ini file named by modCFD.sArchivoIni. Control runs top to bottom: a title,
' general data, locations, goods with their nested records, then the transport modes switched on
' by a "Si" flag, then transport figures, then a trailing gap. Every group goes through the same
' two steps: a modCFD loader fills the shared Valores, Valores_Id and dicValores, and
' pfPDF_ImprimirValores lays those values out. The running vertical position dUbicY is threaded
' through every call and handed back to the caller.
Option Strict Off
Option Explicit On

Imports System.Web

Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing

Partial Module modPDF

    ''' <summary>
    ''' The page, the graphics object and dUbicY are ByRef, so the helpers called here can hand back
    ''' a different page, graphics or position. On return dUbicY marks where the next block may
    ''' start, and the caller must read sError when the routine exits early.
    ''' </summary>
    Private Sub pfPDF_Compl_CartaPorte20(ByVal pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, ByVal gfxPrev As XGraphics, _
        ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double, ByVal iLetra As Long, ByVal fFact As DateTime, ByVal sManejoEM As String, _
        ByVal brushFondo As XBrush, ByVal iFormato As Long, ByRef sError As String)

        ' Generic message set first, so it is already in place if anything below fails; each
        ' failed loader replaces it with a message naming its group before exiting.
        sError = "Error al exportar los datos del Complemento Carta de Porte 2.0"

        ' Regular and bold faces share the iLetra size: bold for the section titles, regular for
        ' measuring rows.
        Dim fontN As XFont = New XFont("Arial", iLetra, XFontStyle.Regular)
        Dim fontNB As XFont = New XFont("Arial", iLetra, XFontStyle.Bold)

        Dim dUbicX As Double = dIniIzq
        Dim dAnchoCampos As Double = dAnchoMax
        Dim dEspacio As Double = 0
        ' Row height is the font height plus half of the module-wide dEspaciado factor; for
        ' example, a font height of 10 with dEspaciado 0.5 gives 10 * 1.25 = 12.5.
        Dim dAltoRenglon As Double = fontN.Height * (1 + dEspaciado / 2)
        Dim dLimitY As Double = CDbl(pdfPagina.Height)
        ' Only 97% of the page height is usable before a break; on a page 792 high the limit is
        ' 768.24.
        dLimitY = dLimitY * 0.97

        ' Valores(0) also serves as the raw flag read from the ini file.
        ' Each loader call refills both arrays before they are printed, so the order
        ' load-then-print must be kept.
        Dim Valores(0) As String
        Dim Valores_Id(0) As String
        Dim Valores_Len(0) As Integer

        ' The first use of Valores(0) is as the text of the main title.
        Valores(0) = "Datos del Complemento Carta de Porte Versión 2.00"

        ' Reserves the title plus about seven rows; with dUbicY 700 and a row of 12.5, 700 + 87.5
        ' = 787.5 exceeds 768.24, so pfPDF_Empresa is called before the title is drawn.
        dEspacio = 7
        If dUbicY + dAltoRenglon * dEspacio > dLimitY Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

        dUbicX = dIniIzq

        Dim dicValores As Dictionary(Of String, String)

        ' pfPDF_Impresion returns the Y below what it drew, and that becomes the new cursor; the
        ' main title uses Navy, while the subsection titles below use Black.
        Dim dHigh As Double = pfPDF_Impresion(Valores(0), dUbicX, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontNB, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
        dUbicY = dHigh

        dUbicX = dIniIzq
        ' Recomputed with the same formula as above, so the row height is unchanged.
        dAltoRenglon = fontN.Height * (1 + dEspaciado / 2)
        ' Fields are laid out in four columns separated by three gaps of 0.1% of the width; with
        ' dAnchoMax 540 each gap is 0.54 and each column is (540 - 1.62) / 4 = 134.595.
        dEspacio = dAnchoMax * 0.001
        dAnchoCampos = (dAnchoMax - dEspacio * 3) / 4

        ' One dictionary is created here and passed to every loader for the rest of the routine.
        dicValores = New Dictionary(Of String, String)

        ' Loaders return True on failure; the routine then stops with a specific sError, and
        ' whatever was already drawn stays on the page.
        If modCFD.pfCartaPorte_DatosGenerales(modCFD.sArchivoIni, Valores, Valores_Id, dicValores, True, 2) Then
            sError = "Error al cargar los Datos Generales de la Carta de Porte"
            Exit Sub
        End If
        ' pfPDF_ImprimirValores gets the column widths, row height, limit and page objects, so
        ' wrapping and any page change are decided inside it.
        pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)

        ' The count of location entries kept in the ini section drives the loop below; the heading
        ' is printed only if at least one entry exists.
        Dim iNumReg As Integer = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_Ubicaciones", "Ubicaciones"))
        Dim iNumSub As Integer

        If iNumReg > 0 Then
            dUbicX = dIniIzq
            Valores(0) = "Carta de Porte Ubicaciones"
            dHigh = pfPDF_Impresion(Valores(0), dUbicX, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontNB, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            dUbicY = dHigh

            For iCont As Integer = 1 To iNumReg
                ' Entries are indexed from 1 up to the count.
                If modCFD.pfCartaPorte_Ubicaciones(modCFD.sArchivoIni, iCont, Valores, Valores_Id, dicValores, True) Then
                    sError = "Error al cargar las Ubicaciones de la Carta de Porte"
                    Exit Sub
                End If
                pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)

                ' The address is optional: a failed load here is skipped silently instead of
                ' aborting, which is why the test is negated.
                If Not modCFD.pfCartaPorte_Ubicaciones_Domicilio(modCFD.sArchivoIni, iCont, Valores, Valores_Id, dicValores, True) Then
                    pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
                End If
            Next
        End If

        dUbicX = dIniIzq
        ' Unlike locations, the goods heading and totals are printed even when the goods count is
        ' zero.
        Valores(0) = "Carta de Porte Mercancías"
        dHigh = pfPDF_Impresion(Valores(0), dUbicX, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontNB, XBrushes.Black, brushFondo, True, False, 1, False, 1)
        dUbicY = dHigh

        ' Totals are loaded and printed once before the individual goods.
        If modCFD.pfCartaPorte_MarcanciasTotales(modCFD.sArchivoIni, Valores, Valores_Id, dicValores, True, 2) Then
            sError = "Error al cargar los Totales de Mercancías de la Carta de Porte"
            Exit Sub
        End If
        pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)

        iNumSub = 0
        ' Each good (1..iNumReg) is followed by four nested groups, each counted under its own
        ' per-good key.
        iNumReg = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_Mercancias", "Mercancias"))
        For iCont As Integer = 1 To iNumReg
            If modCFD.pfCartaPorte_Mercancias(modCFD.sArchivoIni, iCont, Valores, Valores_Id, dicValores, True, 2) Then
                sError = String.Format("Error al cargar las Mercancías ({0}) de la Carta de Porte", iCont)
                Exit Sub
            End If
            pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)

            ' Nested counts are keyed by the good's index padded to three digits, so good 7 reads
            ' "Pedimentos_007"; the same pattern is used for the guides, transport quantities and
            ' detail below.
            iNumSub = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_Mercancias", "Pedimentos_" & Format(iCont, "000")))
            For iCont2 As Integer = 1 To iNumSub
                ' Sub-records are addressed by the pair (good index, sub index), and any failure
                ' aborts the whole routine with both numbers in the message.
                If modCFD.pfCartaPorte_Mercancias_Pedimentos(modCFD.sArchivoIni, iCont, iCont2, Valores, Valores_Id, dicValores, True, 2) Then
                    sError = String.Format("Error al cargar las Mercancías Pedimentos ({0}-{1}) de la Carta de Porte", iCont, iCont2)
                    Exit Sub
                End If
                pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
            Next

            iNumSub = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_Mercancias", "GuiasIdentificacion_" & Format(iCont, "000")))
            For iCont2 As Integer = 1 To iNumSub
                If modCFD.pfCartaPorte_Mercancias_GuiasIdentificacion(modCFD.sArchivoIni, iCont, iCont2, Valores, Valores_Id, dicValores, True) Then
                    sError = String.Format("Error al cargar las Mercancías Guias de Identificación ({0}-{1}) de la Carta de Porte", iCont, iCont2)
                    Exit Sub
                End If
                pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
            Next

            iNumSub = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_Mercancias", "CantTrans_" & Format(iCont, "000")))
            For iCont2 As Integer = 1 To iNumSub
                If modCFD.pfCartaPorte_Mercancias_CantTrans(modCFD.sArchivoIni, iCont, iCont2, Valores, Valores_Id, dicValores, True) Then
                    sError = String.Format("Error al cargar las Mercancías Cantidad Transporte ({0}-{1}) de la Carta de Porte", iCont, iCont2)
                    Exit Sub
                End If
                pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
            Next

            iNumSub = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_Mercancias", "DetalleMercancia_" & Format(iCont, "000")))
            For iCont2 As Integer = 1 To iNumSub
                If modCFD.pfCartaPorte_Mercancias_DetalleMercancia(modCFD.sArchivoIni, iCont, iCont2, Valores, Valores_Id, dicValores, True) Then
                    sError = String.Format("Error al cargar las Mercancías Detalle Mercancías ({0}-{1}) de la Carta de Porte", iCont, iCont2)
                    Exit Sub
                End If
                pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
            Next
        Next

        ' Valores(0) temporarily holds the mode flag, which defaults to "0" when absent; only the
        ' exact string "Si" enables the section.
        Valores(0) = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "AutotransporteFederal", "0")
        If Valores(0) = "Si" Then
            ' Data is loaded before the heading is drawn, so a load failure exits without leaving
            ' an orphan heading.
            If modCFD.pfCartaPorte_AutotransporteFederal(modCFD.sArchivoIni, Valores, Valores_Id, dicValores, True) Then
                sError = "Error al cargar Autotransporte Federal de la Carta de Porte"
                Exit Sub
            End If

            dUbicX = dIniIzq
            dHigh = pfPDF_Impresion("Carta de Porte Autotransporte", dUbicX, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontNB, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            dUbicY = dHigh

            pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)

            ' Vehicle identification and insurance are optional groups: a failed load skips
            ' printing rather than aborting.
            If Not modCFD.pfCartaPorte_AutotransporteFederal_IdentificacionVehicular(modCFD.sArchivoIni, Valores, Valores_Id, dicValores, True, 2) Then
                pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
            End If

            If Not modCFD.pfCartaPorte_AutotransporteFederal_Seguros(modCFD.sArchivoIni, Valores, Valores_Id, dicValores, True) Then
                pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
            End If

            ' Trailers repeat by index, and a failure on any of them aborts.
            iNumReg = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_AutotransporteFederal", "Remolque"))
            If iNumReg > 0 Then
                For iCont As Integer = 1 To iNumReg
                    If modCFD.pfCartaPorte_AutotransporteFederal_Remolque(modCFD.sArchivoIni, iCont, Valores, Valores_Id, dicValores, True) Then
                        sError = "Error al cargar Autotransporte Federal Remolque de la Carta de Porte"
                        Exit Sub
                    End If
                    pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
                Next
            End If
        End If

        ' Maritime transport follows the same flag, load, heading, print pattern, with a counted
        ' list of containers after it.
        Valores(0) = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "TransporteMaritimo", "0")
        If Valores(0) = "Si" Then
            If modCFD.pfCartaPorte_TransporteMaritimo(modCFD.sArchivoIni, Valores, Valores_Id, dicValores, True, 2) Then
                sError = "Error al cargar Transporte Marítimo de la Carta de Porte"
                Exit Sub
            End If

            dUbicX = dIniIzq
            dHigh = pfPDF_Impresion("Carta de Porte Transporte Marítimo", dUbicX, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontNB, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            dUbicY = dHigh

            pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)

            ' Containers are indexed 1..iNumReg, and a failure on any of them aborts.
            iNumReg = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_TransporteMaritimo", "Contenedor"))
            If iNumReg > 0 Then
                For iCont As Integer = 1 To iNumReg
                    If modCFD.pfCartaPorte_TransporteMaritimo_Contenedor(modCFD.sArchivoIni, iCont, Valores, Valores_Id, dicValores, True, 2) Then
                        sError = "Error al cargar Transporte Marítimo Remolque de la Carta de Porte"
                        Exit Sub
                    End If
                    pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
                Next
            End If
        End If

        ' Air transport has no heading of its own; its values are printed straight below the
        ' previous block.
        Valores(0) = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "Compl_CartaPorte_TransporteAereo", "TransporteAereo", "0")
        If Valores(0) = "Si" Then
            If modCFD.pfCartaPorte_TransporteAereo(modCFD.sArchivoIni, Valores, Valores_Id, dicValores, True) Then
                sError = "Error al cargar Transporte Aéreo de la Carta de Porte"
                Exit Sub
            End If
            pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
        End If

        ' Rail transport prints its own values, then rights of way, then each car with its nested
        ' containers.
        Valores(0) = telviRex_Comun.pfwIni_Leer(modCFD.sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "TransporteFerroviario", "0")
        If Valores(0) = "Si" Then
            If modCFD.pfCartaPorte_TransporteFerroviario(modCFD.sArchivoIni, Valores, Valores_Id, dicValores, True) Then
                sError = "Error al cargar Transporte Ferroviario de la Carta de Porte"
                Exit Sub
            End If

            dUbicX = dIniIzq
            dHigh = pfPDF_Impresion("Carta de Porte Transporte Ferroviario", dUbicX, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontNB, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            dUbicY = dHigh

            pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)

            iNumReg = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "DerechosDePaso"))
            If iNumReg > 0 Then
                For iCont As Integer = 1 To iNumReg
                    If modCFD.pfCartaPorte_TransporteFerroviario_DerechosDePaso(modCFD.sArchivoIni, iCont, Valores, Valores_Id, dicValores, True) Then
                        sError = "Error al cargar Transporte Ferroviario Derechos de Paso de la Carta de Porte"
                        Exit Sub
                    End If
                    pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
                Next
            End If

            iNumReg = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Carro"))
            If iNumReg > 0 Then
                For iCont As Integer = 1 To iNumReg
                    If modCFD.pfCartaPorte_TransporteFerroviario_Carro(modCFD.sArchivoIni, iCont, Valores, Valores_Id, dicValores, True) Then
                        sError = "Error al cargar Transporte Ferroviario Carro de la Carta de Porte"
                        Exit Sub
                    End If
                    pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)

                    ' Containers are counted per car using the car index padded to three digits,
                    ' for example "Contenedor_002" for car 2.
                    iNumSub = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_TransporteFerroviario", "Contenedor_" & Format(iCont, "000")))
                    If iNumSub > 0 Then
                        For iCont2 As Integer = 1 To iNumSub
                            If modCFD.pfCartaPorte_TransporteFerroviario_Carro_Contenedor(modCFD.sArchivoIni, iCont, iCont2, Valores, Valores_Id, dicValores, True) Then
                                sError = "Error al cargar Transporte Ferroviario Contenedor de la Carta de Porte"
                                Exit Sub
                            End If
                            pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
                        Next
                    End If
                Next
            End If
        End If

        ' The transport figures heading is printed only when at least one figure exists.
        iNumReg = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "FiguraTransporte"))
        If iNumReg > 0 Then
            dUbicX = dIniIzq
            Valores(0) = "Carta de Porte Figuras Transporte"
            dHigh = pfPDF_Impresion(Valores(0), dUbicX, dUbicY, dAnchoMax, dAltoRenglon, 2, 2, gfx, gfxPrev, fontNB, XBrushes.Black, brushFondo, True, False, 1, False, 1)
            dUbicY = dHigh

            For iCont As Integer = 1 To iNumReg
                ' A figure whose load fails is skipped silently, but its parts and address are
                ' still looked up.
                If Not modCFD.pfCartaPorte_FiguraTransporte(modCFD.sArchivoIni, iCont, Valores, Valores_Id, dicValores, True) Then
                    pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
                End If

                ' Parts are counted per figure; failed part loads are skipped without aborting.
                iNumSub = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "PartesTransporte_" & Format(iCont, "000")))
                If iNumSub > 0 Then
                    For iCont2 As Integer = 1 To iNumSub
                        If Not modCFD.pfCartaPorte_FiguraTransporte_ParteTransporte(modCFD.sArchivoIni, iCont, iCont2, Valores, Valores_Id, dicValores, True) Then
                            pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
                        End If
                    Next
                End If

                ' The address count is used only as a presence test: when it is positive, one
                ' address is loaded per figure, and a failure aborts.
                iNumSub = CInt(modCFD.CVGrupoCantidad(modCFD.sArchivoIni, "Compl_CartaPorte_FiguraTransporte", "Domicilio_" & Format(iCont, "000")))
                If iNumSub > 0 Then
                    If modCFD.pfCartaPorte_FiguraTransporte_Domicilio(modCFD.sArchivoIni, iCont, Valores, Valores_Id, dicValores, True) Then
                        sError = "Error al cargar Figuras Transporte Domicilio de la Carta de Porte"
                        Exit Sub
                    End If
                    pfPDF_ImprimirValores(Valores_Id, Valores, pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, brushFondo, iFormato, sError, dAnchoCampos, dEspacio, dAltoRenglon, dLimitY)
                End If
            Next
        End If

        ' Leaves a gap of twice dEspaciado font heights after the block; with a height of 10 and
        ' dEspaciado 0.5 that is 10 units.
        dUbicY = dUbicY + fontN.Height * dEspaciado * 2

    End Sub

End Module
