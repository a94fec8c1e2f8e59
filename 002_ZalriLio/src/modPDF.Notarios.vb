' Renders two invoice PDF sections with PdfSharp: a notary-public complement, whose notary,
' property, seller and buyer data it reads from INI groups, and a Vinetta complement, built from
' rows the caller passes in. Both routines write downward from the ByRef cursor dUbicY. Before
' each block they compare the cursor plus an estimated block height with 97% of the page height.
' When the block won't fit, they call pfPDF_Empresa with the page, graphics and cursor passed by
' reference, then keep drawing wherever that call leaves them. Fields sit side by side in
' equal-width columns. The next row starts below the tallest column printed so far.
Option Strict Off
Option Explicit On

Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Partial Module modPDF

    '******************************************************************
    '*  Exporta los datos especiales para el complemento de Notarios  *
    '******************************************************************
    Private Sub pfPDF_Notarios(ByVal pdfDoc As PdfSharp.Pdf.PdfDocument, ByRef pdfPagina As PdfSharp.Pdf.PdfPage, ByRef gfx As PdfSharp.Drawing.XGraphics, ByVal gfxPrev As PdfSharp.Drawing.XGraphics, ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double, ByVal iLetra As Long, ByVal fFact As DateTime, ByVal sManejoEM As String, ByVal brushFondo As PdfSharp.Drawing.XBrush, ByVal iFormato As Long, ByRef sError As String)

        ' The failure message is set before any drawing so a caller sees this section's text if
        ' something throws. It is not cleared here on success.
        sError = "Error al exportar los datos del complemento de Notarios Públicos"
        ' The notary group is one pipe-separated string. Fields 1 to 4 are shown as CURP, notary
        ' number, state and adscription.
        Dim sDatos As String = telviRex_Comun.pfwIni_LeerGrupo(modCFD.sArchivoIni, "Notarios", "Notario", "")
        ' Prefixing "0|" shifts the first real field to index 1, which matches the 1-based loops
        ' below. For example, "A|B|C|D" splits into "0","A","B","C","D".
        sDatos = "0" & "|" & sDatos
        Dim aDatosAdd1() As String = Split(sDatos, "|", -1, CompareMethod.Text)
        Dim font1 As New XFont("Arial", iLetra, XFontStyle.Regular)
        Dim font1B As New XFont("Arial", iLetra, XFontStyle.Bold)
        Dim sTextoPDF As String = "Datos del Complemento de Notarios Públicos " & "Versión 1.0 - Datos del Notario"

        Dim dInicio As Double = dIniIzq
        Dim dFin As Double = dAnchoMax
        Dim dTamMiles As Double = 0
        ' Row height adds half the module spacing factor to the font height. For example, a font
        ' height of 10 with dEspaciado = 1 gives 15.
        Dim dTamRenglon = font1.Height * (1 + (dEspaciado / 2))
        Dim dUbicFinal As Double = pdfPagina.Height

        ' Only the top 97% of the page is usable; every overflow check below compares against this
        ' limit.
        dUbicFinal = dUbicFinal * 0.97
        ' Reserves three row heights (6/2) for the title and the first row of fields before
        ' deciding to call pfPDF_Empresa.
        If dUbicY + (6 / 2) * dTamRenglon > dUbicFinal Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        '*****  Enviar a la PDF el Título de las Secciones  *****
        dUbicY = pfPDF_Impresion(sTextoPDF, dInicio, dUbicY, dFin, dTamRenglon, 2, 2, gfx, gfxPrev, font1B, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

        ' The gap between columns is 1% of the usable width. Four columns share the rest: with
        ' dAnchoMax = 500 the gap is 5 and each column is (500 - 15) / 4 = 121.25.
        dTamMiles = dAnchoMax * 0.01
        dFin = (dAnchoMax - (dTamMiles * 3)) / 4
        Dim dUbicYAux As Double = 0
        Dim dUbicYMax As Double = dUbicY
        dInicio = dIniIzq

        ' All four notary fields print at the same dUbicY, so they sit side by side. dUbicYMax
        ' keeps the lowest bottom among them.
        For ind1 = 1 To 4
            If ind1 = 3 Then
                ' The state key is expanded in place to "key - full name" before printing.
                aDatosAdd1(ind1) = aDatosAdd1(ind1) & " - " & telviRex_Comun.pfc_ClaveEstado(aDatosAdd1(ind1), "Completo")
            End If
            sTextoPDF = Choose(ind1, "CURP", "Número de Notaria", "Entidad Federativa", "Adscripcion")
            sDatos = aDatosAdd1(ind1)

            dUbicYAux = pfPDF_Impresion_CamposAbajo(sTextoPDF, sDatos, dInicio, dUbicY, dFin, dTamRenglon, 2, IIf(ind1 <> 3, 2, 1), 2, gfx, gfxPrev, font1B, font1, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
            If dUbicYAux > dUbicYMax Then
                dUbicYMax = dUbicYAux
            End If
            ' The loop adds only the inter-column gap to dInicio. Nothing else here moves it by
            ' the column width, so the printing call is what carries it past each column.
            dInicio = dInicio + dTamMiles
        Next

        ' The next section starts one spacing below the tallest notary column, not below the last
        ' one printed.
        dUbicY = dUbicYMax + (font1.Height * dEspaciado)
        ' Reserves seven row heights for the property title and its first rows.
        If dUbicY + (14 / 2) * dTamRenglon > dUbicFinal Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

        '*****  Enviar a la PDF el Título de las Secciones  *****
        sTextoPDF = "Datos del Complemento de Notarios Públicos " & "Versión 1.0 - Datos del Inmueble"
        dInicio = dIniIzq
        dUbicY = pfPDF_Impresion(sTextoPDF, dInicio, dUbicY, dAnchoMax, dTamRenglon, 2, 2, gfx, gfxPrev, font1B, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

        Dim i As Double = 0
        dInicio = dIniIzq
        ' The property group carries 16 fields: 1 to 11 are the address and type, and 12 to 16 are
        ' the instrument and amounts used further down.
        sDatos = telviRex_Comun.pfwIni_LeerGrupo(modCFD.sArchivoIni, "Notarios", "Inmueble", "")
        sDatos = "0" & "|" & sDatos
        aDatosAdd1 = Split(sDatos, "|", -1, CompareMethod.Text)
        dUbicYMax = dUbicY
        ' Empty fields are skipped entirely. i counts only the fields actually printed, so the
        ' columns close up with no holes.
        For ind1 = 1 To 11
            sTextoPDF = Choose(ind1, "Tipo de Inmueble", "Calle", "Número Exterior", "Número Interior", "Colonia", "Localidad ", "Referencia", "Municipio", "Estado", "País", "Código Postal")
            If aDatosAdd1(ind1) <> "" Then
                ' A new row starts when the previous row has filled its four columns (i wrapped to
                ' 0). The first field is excluded because it already starts at the title's cursor.
                ' For example, with fields 1 to 6 all filled, 1 to 4 form row one and 5 to 6 start
                ' row two.
                If i = 0 And ind1 <> 1 Then
                    dInicio = dIniIzq
                    dUbicY = dUbicYMax + ((font1.Height * dEspaciado) / 2)
                    If dUbicY + dTamRenglon + ((font1.Height * dEspaciado) / 2) > dUbicFinal Then
                        pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                        ' After a page change, the old page's tallest bottom no longer applies, so
                        ' the maximum restarts at the new cursor.
                        dUbicYMax = dUbicY
                    End If
                End If
                Select Case ind1
                    Case 1
                        ' Known property-type codes "01" to "05" gain a text description. Any
                        ' other value prints unchanged.
                        Select Case aDatosAdd1(ind1)
                            Case "01"
                                aDatosAdd1(ind1) = aDatosAdd1(ind1) & " - Terreno"
                            Case "02"
                                aDatosAdd1(ind1) = aDatosAdd1(ind1) & " - Terreno uso comercial"
                            Case "03"
                                aDatosAdd1(ind1) = aDatosAdd1(ind1) & " - Construcción habitacional"
                            Case "04"
                                aDatosAdd1(ind1) = aDatosAdd1(ind1) & " - Construcción uso comercial"
                            Case "05"
                                aDatosAdd1(ind1) = aDatosAdd1(ind1) & " - Uso mixto"
                        End Select
                    Case 9
                        aDatosAdd1(ind1) = aDatosAdd1(ind1) & " - " & telviRex_Comun.pfc_ClaveEstado(aDatosAdd1(ind1), "Completo")
                End Select
                sDatos = aDatosAdd1(ind1)

                ' dFin still holds the four-column width from the notary section, which matches
                ' the four fields per row that i enforces.
                dUbicYAux = pfPDF_Impresion_CamposAbajo(sTextoPDF, sDatos, dInicio, dUbicY, dFin, dTamRenglon, 2, IIf(ind1 <> 2 And ind1 <> 3 And ind1 <> 11, 1, 2), 2, gfx, gfxPrev, font1B, font1, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                If dUbicYAux > dUbicYMax Then
                    dUbicYMax = dUbicYAux
                End If
                dInicio = dInicio + dTamMiles
                i += 1
                ' Wrapping i at 4 makes the next non-empty field open a new row.
                If i >= 4 Then
                    i = 0
                End If
            End If
        Next

        dTamMiles = dAnchoMax * 0.01
        ' The instrument row has five columns and four gaps: with dAnchoMax = 500, (500 - 20) / 5
        ' = 96 each.
        dFin = (dAnchoMax - (dTamMiles * 4)) / 5
        dInicio = dIniIzq
        ' Moves below the tallest property column, in case the last row was shorter than an
        ' earlier one.
        If dUbicYMax > dUbicY Then dUbicY = dUbicYMax
        dUbicY = dUbicY + (font1.Height * dEspaciado)
        If dUbicY + (4.2 / 2) * dTamRenglon > dUbicFinal Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            dUbicYMax = dUbicY
        End If

        ' Fields 12 to 16 of the property array are repacked behind a "0" so the next loop can
        ' address them as 1 to 5.
        sDatos = "0"
        For ind1 = 12 To 16
            sDatos = sDatos & "|" & aDatosAdd1(ind1)
        Next
        aDatosAdd1 = Split(sDatos, "|", -1, CompareMethod.Text)

        dInicio = dIniIzq
        For ind1 = 1 To 5
            sTextoPDF = Choose(ind1, "No Instrumento Notarial", "Firma del instrumento ", "Monto Operacion", "Subtotal", "IVA")

            Select Case ind1
                Case 2
                    ' The signing date is expected as "yyyy-mm-dd": year from characters 1 to 4,
                    ' month from 6 to 7, day from 9 to 10. The result is then reformatted by
                    ' pffFecha.
                    aDatosAdd1(ind1) = telviRex_Comun.pffFecha(DateSerial(Mid(aDatosAdd1(ind1), 1, 4), Mid(aDatosAdd1(ind1), 6, 2), Mid(aDatosAdd1(ind1), 9, 2)), "FSL", True)
                Case Is >= 3
                    ' Operation amount, subtotal and tax are reformatted with pffNum, using
                    ' sMilesF followed by "2" as the format argument.
                    aDatosAdd1(ind1) = telviRex_Comun.pffNum(aDatosAdd1(ind1), sMilesF & "2", 0)
            End Select

            sDatos = aDatosAdd1(ind1)
            dUbicYAux = pfPDF_Impresion_CamposAbajo(sTextoPDF, sDatos, dInicio, dUbicY, dFin, dTamRenglon, 2, IIf(ind1 > 2, 3, 2), 2, gfx, gfxPrev, font1B, font1, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
            If dUbicYAux > dUbicYMax Then
                dUbicYMax = dUbicYAux
            End If
            dInicio = dInicio + dTamMiles
        Next

        dInicio = dIniIzq
        If dUbicYMax > dUbicY Then dUbicY = dUbicYMax
        dUbicY = dUbicY + (font1.Height * dEspaciado)
        ' Reserves about five row heights (10.2/2) for the seller title and at least one row of
        ' seller data.
        If dUbicY + (10.2 / 2) * dTamRenglon > dUbicFinal Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            dUbicYMax = dUbicY
        End If

        '*****  Enviar a la PDF el Título de las Secciones  *****
        sTextoPDF = "Datos del Complemento de Notarios Públicos " & "Versión 1.0 - Datos del Enajenante"
        dUbicY = pfPDF_Impresion(sTextoPDF, dInicio, dUbicY, dAnchoMax, dTamRenglon, 2, 2, gfx, gfxPrev, font1B, XBrushes.Navy, brushFondo, True, False, 1, False, 1)

        dTamMiles = dAnchoMax * 0.01
        dFin = (dAnchoMax - (dTamMiles * 2)) / 3

        sDatos = telviRex_Comun.pfwIni_LeerGrupo(modCFD.sArchivoIni, "Notarios", "Enajenante", "")
        ' The seller group has no "0" prefix. Element 0 is a flag, and the data starts at index 1.
        aDatosAdd1 = Split(sDatos, "|", -1, CompareMethod.Text)
        ' With the flag "No", there is a single seller: fields 1 to 3 form the name, and 4 and 5
        ' are RFC and CURP, shown in three columns.
        If aDatosAdd1(0) = "No" Then
            dInicio = dIniIzq
            For ind1 = 3 To 5
                sTextoPDF = Choose(ind1 - 2, "Nombre del Enajenante", "RFC", "CURP")
                If ind1 = 3 Then
                    sDatos = aDatosAdd1(2)
                    ' The name prints as "field2 field3, field1". For example, "X","Y","Z" gives
                    ' "Y Z, X", and an empty field 3 gives "Y, X".
                    If aDatosAdd1(3) <> "" Then sDatos = sDatos & If(sDatos <> "", " ", "") & aDatosAdd1(3)
                    sDatos = sDatos & ", " & aDatosAdd1(1)
                Else
                    sDatos = aDatosAdd1(ind1)
                End If
                dUbicYAux = pfPDF_Impresion_CamposAbajo(sTextoPDF, sDatos, dInicio, dUbicY, dFin, dTamRenglon, 2, IIf(ind1 = 3, 1, 2), 2, gfx, gfxPrev, font1B, font1, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 3, False)
                If dUbicYAux > dUbicYMax Then
                    dUbicYMax = dUbicYAux
                End If
                dInicio = dInicio + dTamMiles
            Next
            dUbicY = dUbicYMax + (font1.Height * dEspaciado)
        Else
            ' Any other flag means a list of sellers. Each record takes six consecutive slots:
            ' three name parts, RFC, CURP and ownership share, shown in four columns.
            dTamMiles = dAnchoMax * 0.01
            dFin = (dAnchoMax - (dTamMiles * 3)) / 4
            ' Records start at indices 1, 7, 13 and so on. For the record at i, the name comes
            ' from i+1, i+2 and i, and the other columns from i+3 to i+5.
            For i = 1 To UBound(aDatosAdd1) Step 6
                ' The first record is covered by the overflow check made before the title. Only
                ' later records are checked here, each needing one row plus half a spacing.
                If i > 1 And dUbicY + dTamRenglon + ((font1.Height * dEspaciado) / 2) > dUbicFinal Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    dUbicYMax = dUbicY
                End If
                dInicio = dIniIzq
                For i2 = i + 2 To i + 5
                    sTextoPDF = Choose((i2 - i - 1), "Nombre del Enajenante", "RFC", "CURP", "Copropiedad")
                    If i2 = i + 2 Then
                        sDatos = aDatosAdd1(i2 - 1)
                        If aDatosAdd1(i2) <> "" Then sDatos = sDatos & IIf(sDatos <> "", " ", "") & aDatosAdd1(i2)
                        sDatos = sDatos & ", " & aDatosAdd1(i2 - 2)
                    Else
                        sDatos = aDatosAdd1(i2)
                    End If
                    If i2 = i + 5 Then
                        ' A share of "50.00" prints as "50 %", while "33.33" prints as "33.33 %"
                        ' and "50" as "50 %".
                        If Right(sDatos, 3) = ".00" Then
                            sDatos = Mid(sDatos, 1, sDatos.Length - 3)
                        End If
                        sDatos = sDatos & " %"
                    End If
                    ' Only the first record prints column labels above its values. Later records
                    ' print bare values, so they line up under those labels.
                    If i = 1 Then
                        dUbicYAux = pfPDF_Impresion_CamposAbajo(sTextoPDF, sDatos, dInicio, dUbicY, dFin, dTamRenglon, 2, If(i2 = i + 2, 1, 2), 2, gfx, gfxPrev, font1B, font1, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 3, False)
                    Else
                        dUbicYAux = pfPDF_Impresion(sDatos, dInicio, dUbicY, dFin, dTamRenglon, If(i2 = i + 2, 1, 2), 2, gfx, gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 3, False, 1)
                    End If

                    If dUbicYAux > dUbicYMax Then
                        dUbicYMax = dUbicYAux
                    End If
                    dInicio = dInicio + dTamMiles
                Next
                ' Records are separated by half a spacing below the tallest column of the record.
                dUbicY = dUbicYMax + ((font1.Height * dEspaciado) / 2)
            Next
            dUbicY = dUbicY + ((font1.Height * dEspaciado) / 2)
        End If

        dInicio = dIniIzq
        ' Reserves about five row heights for the buyer title and its first row.
        If dUbicY + (10.2 / 2) * dTamRenglon > dUbicFinal Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            dUbicYMax = dUbicY
        End If

        dInicio = dIniIzq
        '*****  Enviar a la PDF el Título de las Secciones  *****
        sTextoPDF = "Datos del Complemento de Notarios Públicos " & "Versión 1.0 - Datos del Aquiriente"
        ' The buyer section repeats the seller layout field for field, reading the "Aquiriente"
        ' INI group instead.
        dUbicY = pfPDF_Impresion(sTextoPDF, dInicio, dUbicY, dAnchoMax, dTamRenglon, 2, 2, gfx, gfxPrev, font1B, XBrushes.Black, brushFondo, True, False, 1, False, 1)

        dTamMiles = dAnchoMax * 0.01
        dFin = (dAnchoMax - (dTamMiles * 2)) / 3

        sDatos = telviRex_Comun.pfwIni_LeerGrupo(modCFD.sArchivoIni, "Notarios", "Aquiriente", "")
        aDatosAdd1 = Split(sDatos, "|", -1, CompareMethod.Text)
        ' "No" again selects the single-party layout, with the same name composition as the
        ' seller.
        If aDatosAdd1(0) = "No" Then
            dInicio = dIniIzq
            For ind1 = 3 To 5
                sTextoPDF = Choose(ind1 - 2, "Nombre del Adquiriente", "RFC", "CURP")
                If ind1 = 3 Then
                    sDatos = aDatosAdd1(2)
                    If aDatosAdd1(3) <> "" Then sDatos = sDatos & IIf(sDatos <> "", " ", "") & aDatosAdd1(3)
                    sDatos = sDatos & ", " & aDatosAdd1(1)
                Else
                    sDatos = aDatosAdd1(ind1)
                End If
                dUbicYAux = pfPDF_Impresion_CamposAbajo(sTextoPDF, sDatos, dInicio, dUbicY, dFin, dTamRenglon, 2, IIf(ind1 = 3, 1, 2), 2, gfx, gfxPrev, font1B, font1, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 3, False)
                If dUbicYAux > dUbicYMax Then
                    dUbicYMax = dUbicYAux
                End If
                dInicio = dInicio + dTamMiles
            Next
            dUbicY = dUbicYMax + (font1.Height * dEspaciado)
        Else
            dTamMiles = dAnchoMax * 0.01
            dFin = (dAnchoMax - (dTamMiles * 3)) / 4
            ' Multiple buyers use the same six-slot records as the sellers. Only the first record
            ' prints labels, and each later record is checked for room before it is drawn.
            For i = 1 To UBound(aDatosAdd1) Step 6
                If i > 1 And dUbicY + dTamRenglon + ((font1.Height * dEspaciado) / 2) > dUbicFinal Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    dUbicYMax = dUbicY
                End If
                dInicio = dIniIzq
                For i2 = i + 2 To i + 5
                    sTextoPDF = Choose((i2 - i - 1), "Nombre del Adquiriente", "RFC", "CURP", "Copropiedad")
                    If i2 = i + 2 Then
                        sDatos = aDatosAdd1(i2 - 1)
                        If aDatosAdd1(i2) <> "" Then sDatos = sDatos & IIf(sDatos <> "", " ", "") & aDatosAdd1(i2)
                        sDatos = sDatos & ", " & aDatosAdd1(i2 - 2)
                    Else
                        sDatos = aDatosAdd1(i2)
                    End If
                    If i2 = i + 5 Then
                        ' The share is shortened and suffixed with a percent sign exactly as in
                        ' the seller section.
                        If Right(sDatos, 3) = ".00" Then
                            sDatos = Mid(sDatos, 1, sDatos.Length - 3)
                        End If
                        sDatos = sDatos & " %"
                    End If
                    If i = 1 Then
                        dUbicYAux = pfPDF_Impresion_CamposAbajo(sTextoPDF, sDatos, dInicio, dUbicY, dFin, dTamRenglon, 2, If(i2 = i + 2, 1, 2), 2, gfx, gfxPrev, font1B, font1, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 3, False)
                    Else
                        dUbicYAux = pfPDF_Impresion(sDatos, dInicio, dUbicY, dFin, dTamRenglon, IIf(i2 = i + 2, 1, 2), 2, gfx, gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 3, False, 1)
                    End If

                    If dUbicYAux > dUbicYMax Then
                        dUbicYMax = dUbicYAux
                    End If
                    dInicio = dInicio + dTamMiles
                Next
                dUbicY = dUbicYMax + ((font1.Height * dEspaciado) / 2)
            Next
            dUbicY = dUbicY + ((font1.Height * dEspaciado) / 2)
        End If

        ' Leaves two spacings after the whole complement, and calls pfPDF_Empresa if that alone
        ' passes the usable height.
        dUbicY = dUbicY + (font1.Height * dEspaciado * 2)
        If dUbicY > dUbicFinal Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
    End Sub

    '****************************************************************
    '*  Exporta los datos especiales para el complemento de Vinetta  *
    '****************************************************************
    Private Sub pfPDF_Vinetta(ByVal pdfDoc As PdfSharp.Pdf.PdfDocument, ByRef pdfPagina As PdfSharp.Pdf.PdfPage, ByRef gfx As PdfSharp.Drawing.XGraphics, ByVal gfxPrev As PdfSharp.Drawing.XGraphics, ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double, ByVal font1 As XFont, ByVal fontb As XFont, ByVal brushFondo As PdfSharp.Drawing.XBrush, ByVal iLetra As Long, ByVal fFact As DateTime, ByVal sManejoEM As String, ByVal aDatosAdd1() As String, ByVal iFormato As Long, ByRef sError As String)

        ' Set on entry so a failure anywhere below reports this section.
        sError = "Error al generar los datos especiales Vinetta"

        Dim dInicio As Double = dIniIzq

        ' The "A-" table splits the width inside a double left margin into 16 equal columns. For
        ' example, dAnchoMax = 500 and dIniIzq = 20 give (500 - 40) / 16 = 28.75.
        Dim dTamMiles As Double = (dAnchoMax - (dIniIzq * 2)) / 16
        ' Here the row height adds the full spacing factor, unlike the notary section's half.
        Dim dTamRenglon = font1.Height * (1 + dEspaciado)
        Dim dUbicFinal As Double = pdfPagina.Height

        dUbicFinal = dUbicFinal * 0.97
        ' Skips four rows before the tables, then requires five more rows of room.
        dUbicY = dUbicY + (dTamRenglon * 4)
        If dUbicY + (dTamRenglon * 5) > dUbicFinal Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

        Dim bDatos As Boolean = False
        ' Only rows whose text starts with "A-" belong to the first table. Other rows are ignored
        ' in this pass.
        For i = 1 To UBound(aDatosAdd1)
            If Mid(aDatosAdd1(i), 1, 2) = "A-" Then
                ' The header is drawn once, on the first matching row. If no row matches, neither
                ' header nor trailing gap appears.
                If bDatos = False Then
                    bDatos = True
                    dInicio = dIniIzq * 2
                    For i2 = 1 To 8
                        ' Labels 1 to 8 are printed as the column headings, each taking the
                        ' current dInicio as its left edge.
                        pfPDF_Impresion_CamposDer(i2.ToString(), "-", dInicio, dUbicY, dTamMiles, dTamRenglon, 2, 2, 2, gfx, gfxPrev, fontb, fontb, XBrushes.Black, XBrushes.Black, brushFondo, False, False, False, 1, False, False, False)
                    Next
                    dUbicY = dUbicY + (dTamRenglon / 1)
                    ' The underline runs from the table's left edge to wherever dInicio ended
                    ' after the header calls, so its length follows the header width.
                    gfx.DrawLine(XPens.Black, New XPoint(dIniIzq * 2, dUbicY), New XPoint(dInicio, dUbicY))
                    dUbicY = dUbicY + (fontb.Height * dEspaciado)
                End If
                ' Element 0 is the row's letter prefix. Elements 1 onward are the cell values.
                Dim aDatos() As String = Split(aDatosAdd1(i), "-", -1, CompareMethod.Text)
                dInicio = dIniIzq * 2
                For i2 = 1 To UBound(aDatos)
                    ' A value of "0" leaves its cell blank but still advances one column. For
                    ' example, "A-5-0-7" puts 5 in column 1 and 7 in column 3.
                    If aDatos(i2) <> "0" Then
                        pfPDF_Impresion(aDatos(i2), dInicio, dUbicY, dTamMiles, dTamRenglon, 2, 2, gfx, gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                    Else
                        dInicio = dInicio + dTamMiles
                    End If
                    ' Values beyond the sixteenth are dropped so a row cannot run past the table
                    ' width.
                    If i2 >= 16 Then Exit For
                Next
                dUbicY = dUbicY + (dTamRenglon + (font1.Height * dEspaciado))
                ' Each row must leave room for two more rows, or pfPDF_Empresa is called before
                ' the next one.
                If dUbicY + (dTamRenglon * 2) > dUbicFinal Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                End If
            End If
        Next
        ' Two blank rows follow the table only when it printed at least one row.
        If bDatos Then
            dUbicY = dUbicY + ((dTamRenglon + (font1.Height * dEspaciado)) * 2)
        End If

        If dUbicY + (dTamRenglon * 5) > dUbicFinal Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If

        ' The "N-" table uses ten equal columns over the same width.
        dTamMiles = (dAnchoMax - (dIniIzq * 2)) / 10

        bDatos = False
        For i = 1 To UBound(aDatosAdd1)
            ' A second pass over the same rows selects the ones starting with "N-". Their order
            ' within the table follows their order in the array.
            If Mid(aDatosAdd1(i), 1, 2) = "N-" Then
                If bDatos = False Then
                    bDatos = True
                    dInicio = dIniIzq * 2
                    ' Headings 17 to 21 label this table, continuing the numbering of the first
                    ' table.
                    For i2 = 17 To 21
                        pfPDF_Impresion_CamposDer(i2.ToString(), "-", dInicio, dUbicY, dTamMiles, dTamRenglon, 2, 2, 2, gfx, gfxPrev, fontb, fontb, XBrushes.Black, XBrushes.Black, brushFondo, False, False, False, 1, False, False, False)
                    Next
                    dUbicY = dUbicY + (dTamRenglon / 1)
                    gfx.DrawLine(XPens.Black, New XPoint(dIniIzq * 2, dUbicY), New XPoint(dInicio, dUbicY))
                    dUbicY = dUbicY + (fontb.Height * dEspaciado)
                End If
                Dim aDatos() As String = Split(aDatosAdd1(i), "-", -1, CompareMethod.Text)
                dInicio = dIniIzq * 2
                For i2 = 1 To UBound(aDatos)
                    If aDatos(i2) <> "0" Then
                        pfPDF_Impresion(aDatos(i2), dInicio, dUbicY, dTamMiles, dTamRenglon, 2, 2, gfx, gfxPrev, font1, XBrushes.Black, brushFondo, False, False, 1, False, 1)
                    Else
                        dInicio = dInicio + dTamMiles
                    End If
                    ' Values beyond the tenth are dropped to fit the ten-column width.
                    If i2 >= 10 Then Exit For
                Next
                dUbicY = dUbicY + (dTamRenglon + (font1.Height * dEspaciado))
                If dUbicY + (dTamRenglon * 2) > dUbicFinal Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                End If
            End If
        Next
        If bDatos Then
            dUbicY = dUbicY + ((dTamRenglon + (font1.Height * dEspaciado)) * 2)
        End If
    End Sub

End Module
