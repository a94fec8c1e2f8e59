' Draws the foreign trade complement of an invoice into a PdfSharp document, reading its values
' from a "||"-separated string stored in the INI file. Fields are laid out as label-over-value
' cells in a grid of three columns (two for the owner row), with a cursor that moves down the
' page. dUbicY is the top of the current row, dUbicLimX is the x of the next cell, and dUbicLimY
' is the lowest bottom reached by any cell in the row. Before each block the remaining height is
' checked against 97% of the page, and pfPDF_Empresa is called to continue on another page when
' the block will not fit. The final cursor is handed back to the caller through dUbicY.
Option Strict Off
Option Explicit On

Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports System.Drawing.Printing
Imports System.Security.Cryptography
Imports System.IO.Compression

Partial Module modPDF
   ''' <summary>
   ''' pdfPagina, gfx and dUbicY are ByRef and are passed on to pfPDF_Empresa, so any page, graphics
   ''' object or cursor set during a page break reaches the caller. Values are read by fixed
   ''' position: 2-11 for the header, 13 for the CURP, 16-17 for the owner, 23 and 27-39 for the
   ''' recipient, and 38 onward for the goods records. Indexes up to 39 are read without a length
   ''' check, so the INI entry must split into at least 40 elements.
   ''' </summary>
   Private Sub pfPDF_Compl_CE(ByVal pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, ByVal gfxPrev As XGraphics, ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double, ByVal iLetra As Long, ByVal fFact As Date, ByVal sManejoEM As String, ByVal brushFondo As XBrush, ByVal iFormato As Long, ByRef sError As String)
      Dim iAux, iFil, iElem, iCol As Integer
      ' dAncho is reused. It first holds an estimated row count and later the 1% gap between
      ' columns. dUbicLimY starts at the current cursor and only grows as cells are drawn.
      Dim dAncho, dAltoFila, dAltoMax, dUbicLimY, dUbicLimX, dUbicYIni, dAltoFin, dAnchoCol As Double
      Dim sLeyenda, sTextoFinal, sDomicilio As String
      Dim pArrData() As String
      Dim pFontDato, pFontCampo As XFont

      sError = "Error al exportar los datos del complemento de Vehículos Usados"
      ' The value is read with an empty default. An empty entry splits into a single element, so
      ' the fixed index reads below would fail on it.
      sLeyenda = pfwIni_LeerGrupo(sArchivoIni, "Complementos", "Compl_CE", "")
      ' A limit of -1 keeps every piece, including empty ones between consecutive separators, so
      ' positions stay aligned with the expected layout.
      pArrData = Split(sLeyenda, "||", -1, CompareMethod.Text)

      'Fuentes a usar en la impresión
      pFontCampo = New XFont("Arial", iLetra, XFontStyle.Regular)
      pFontDato = New XFont("Arial", iLetra, XFontStyle.Bold)

      dUbicLimX = dIniIzq
      dAnchoCol = dAnchoMax
      dAncho = 0
      ' Row height is the font height enlarged by half the module spacing factor. For example, a
      ' height of 10 with dEspaciado 0.5 gives 10 × 1.25 = 12.5.
      dAltoFila = pFontCampo.Height * (1.0 + (dEspaciado / 2))
      dAltoMax = pdfPagina.Height
      dUbicLimY = dUbicY

      'El limite vertical para impresión de la plantilla
      dAltoMax = dAltoMax * 0.97

      'El dato de uso interno
      sLeyenda = "Datos del Complemento Comercio Exterior Versión 1.0"

      ' Rough count of rows this complement needs: one per three elements, plus one, plus one more
      ' when the result exceeds 2. For example, 60 elements give 20 + 1 + 1 = 22 rows, and at 12.5
      ' per row that is 275 points of space needed before drawing starts.
      dAncho = Fix(pArrData.Length / 3)
      dAncho = dAncho + 1
      If dAncho > 2 Then
         dAncho = dAncho + 1
      End If
      If dUbicY + (dAltoFila * dAncho) > dAltoMax Then
         'Empezar en la siguiente hoja
         pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
      End If

      dUbicLimX = dIniIzq
      ' The navy title spans the full width, and the value returned is the y below it, which
      ' becomes the new cursor.
      dAltoFin = pfPDF_Impresion(sLeyenda, dUbicLimX, dUbicY, dAnchoMax, dAltoFila, 2, 2, gfx, gfxPrev, pFontDato, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
      dUbicY = dAltoFin

      dUbicLimX = dIniIzq
      dUbicLimY = dUbicY

      dAncho = dAnchoMax * 0.01
      ' Three equal columns separated by two gaps of 1% of the width. For example, a width of 500
      ' gives gaps of 5 and columns of (500 − 10) / 3 ≈ 163.33.
      dAnchoCol = (dAnchoMax - (dAncho * 2)) / 3

      iFil = 0
      ' Header elements 2 through 10 are walked in order. Empty or "-" values produce no cell, so
      ' later cells move left to fill the gap.
      For iAux = 2 To 10
         sLeyenda = pArrData(iAux)
         If Not (sLeyenda <> "" And sLeyenda <> "-") Then Continue For

         sTextoFinal = sLeyenda
         ' Codes in elements 2, 3, 4, 7 and 8 are turned into descriptive text. An unrecognised
         ' code in 3, 4, 7 or 8 becomes empty and is dropped by the check after the label is
         ' chosen. Element 2 shows "2 - Exportación" for any value other than "A".
         If iAux = 2 Then
            If sLeyenda = "A" Then
               sTextoFinal = "A - Exportación de servicios"
            Else
               sTextoFinal = "2 - Exportación"
            End If
         ElseIf iAux = 3 Then
            If sLeyenda = "A1" Then
               sTextoFinal = "A1 - Importación o exportación definitiva"
            ElseIf sLeyenda = "V1" Then
               sTextoFinal = "V1 - Exportación virtual"
            Else
               sTextoFinal = ""
            End If
         ElseIf iAux = 4 Then
            If sLeyenda = "0" Then
               sTextoFinal = "0 - No Funge como certificado de origen"
            Else
               If sLeyenda = "1" Then
                  sTextoFinal = "1 - Funge como certificado de origen"
               Else
                  sTextoFinal = ""
               End If
            End If
         ElseIf iAux = 7 Then
            Select Case sLeyenda
               Case "CFR"
                  sTextoFinal = "CFR - Coste y flete (puerto de destino convenido)."
               Case "CIF"
                  sTextoFinal = "CIF - Coste, seguro y flete (puerto de destino convenido)."
               Case "CPT"
                  sTextoFinal = "CPT - Transporte pagado hasta (el lugar de destino convenido)."
               Case "CIP"
                  sTextoFinal = "CIP - Transporte y seguro pagados hasta (lugar de destino convenido)."
               Case "DAF"
                  sTextoFinal = "DAF - Entregada en frontera (lugar convenido)."
               Case "DAP"
                  sTextoFinal = "DAP - Entregada en lugar."
               Case "DAT"
                  sTextoFinal = "DAT - Entregada en terminal."
               Case "DES"
                  sTextoFinal = "DES - Entregada sobre buque (puerto de destino convenido)."
               Case "DEQ"
                  sTextoFinal = "DEQ - Entregada en muelle (puerto de destino convenido)."
               Case "DDU"
                  sTextoFinal = "DDU - Entregada derechos no pagados (lugar de destino convenido)."
               Case "DDP"
                  sTextoFinal = "DDP - Entregada derechos pagados (lugar de destino convenido)."
               Case "EXW"
                  sTextoFinal = "EXW - En fabrica (lugar convenido)."
               Case "FCA"
                  sTextoFinal = "FCA - Franco transportista (lugar designado)."
               Case "FAS"
                  sTextoFinal = "FAS - Franco al costado del buque (puerto de carga convenido)."
               Case "FOB"
                  sTextoFinal = "FOB - Franco a bordo (puerto de carga convenido)."
               Case Else
                  sTextoFinal = ""
            End Select
         ElseIf iAux = 8 Then
            If sLeyenda = "0" Then
               sTextoFinal = "0 - No tiene subdivisión"
            Else
               If sLeyenda = "1" Then
                  sTextoFinal = "1 - Si tiene subdivisión"
               Else
                  sTextoFinal = ""
               End If
            End If
         Else
            If sTextoFinal = "-" Then sTextoFinal = ""
         End If

         ' Choose is 1-based, so the label is picked with iAux − 1. For example, element 7 gives
         ' Choose(6), which is "Incoterm". Element 11 never reaches this point, because it is
         ' handled separately below.
         sLeyenda = Choose(iAux - 1, "Tipo de Operacion", "Clave de Pedimento", "Certificado de Origen", "Num. Certificado Origen", "Numero Exportador Confiable", "Incoterm", "Subdivision", "Tipo Cambio USD", "Total USD", "Observaciones")
         If Not (sTextoFinal <> "" And sTextoFinal <> "-") Then Continue For

         dAltoFin = pfPDF_Impresion_CamposAbajo(sLeyenda, sTextoFinal, dUbicLimX, dUbicY, dAnchoCol, dAltoFila, 2, IIf(iAux = 7, 1, 2), 2, gfx, gfxPrev, pFontDato, pFontCampo, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
         ' The tallest cell of the row decides where the next row starts, since values can wrap to
         ' several lines.
         If dAltoFin > dUbicLimY Then dUbicLimY = dAltoFin
         dUbicLimX = dUbicLimX + dAncho
         iFil = iFil + 1
         ' After the third cell in a row, the cursor drops to the row's lowest bottom and x
         ' returns to the left margin.
         If iFil >= 3 Then
            dUbicY = dUbicLimY
            dUbicLimX = dIniIzq
            iFil = 0
         End If
      Next

      'El asunto de las Observaciones
      sTextoFinal = pArrData(11)
      ' Where the observations go depends on how full the last header row is. If it is empty (iFil
      ' 0) or has only one column left (iFil 2), they take a new full-width row. If one cell is
      ' used, they fill the remaining two columns plus the gap between them, for example 2 ×
      ' 163.33 + 5 ≈ 331.67.
      If sTextoFinal <> "" And sTextoFinal <> "-" Then
         If iFil = 2 Or iFil = 0 Then
            If iFil = 2 Then
               dUbicY = dUbicLimY
            End If
            dUbicLimX = dIniIzq
            dAnchoCol = dAnchoMax
         Else
            dAnchoCol = (dAnchoCol * 2) + (dAnchoMax * 0.01)
         End If
         sLeyenda = "Observaciones"
         dAltoFin = pfPDF_Impresion_CamposAbajo(sLeyenda, sTextoFinal, dUbicLimX, dUbicY, dAnchoCol, dAltoFila, 2, 1, 2, gfx, gfxPrev, pFontDato, pFontCampo, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 2, False)
         If dAltoFin > dUbicLimY Then dUbicLimY = dAltoFin
         dUbicY = dUbicLimY
         dAncho = dAnchoMax * 0.01
         ' The three-column widths are restored because dAnchoCol may have been widened for the
         ' observations.
         dAnchoCol = (dAnchoMax - (dAncho * 2)) / 3
      Else
         ' A partly filled row has not moved the cursor yet, so it is moved below that row here.
         If iFil <> 0 Then dUbicY = dUbicLimY
      End If
      ' A gap of a fifth of a row separates sections.
      dUbicY = dUbicY + (dAltoFila * 0.2)

      iElem = 15
      'Si trae el RFC
      dAncho = dAnchoMax * 0.01
      ' Owner data uses two columns with one 1% gap. For example, a width of 500 gives (500 − 5) /
      ' 2 = 247.5. This half width is also used by the recipient block that follows.
      dAnchoCol = (dAnchoMax - (dAncho * 1)) / 2
      ' This block is drawn only when element 16 (identification number) or element 17 (fiscal
      ' residence) has a value. It needs 2.1 rows of space.
      If pArrData(iElem + 1) <> "" And pArrData(iElem + 1) <> "-" Or _
         pArrData(iElem + 2) <> "" And pArrData(iElem + 2) <> "-" Then
         'Empezar en la siguiente hoja
         If dUbicY + (dAltoFila * 2.1) > dAltoMax Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
            dUbicLimY = dUbicY
         End If

         dUbicLimX = dIniIzq
         If pArrData(iElem + 1) <> "" And pArrData(iElem + 1) <> "-" Then
            sLeyenda = "Datos del Propietario No. de identificación o registro fiscal"
            sTextoFinal = pArrData(iElem + 1)
            dAltoFin = pfPDF_Impresion_CamposAbajo(sLeyenda, sTextoFinal, dUbicLimX, dUbicY, dAnchoCol, dAltoFila, 2, 2, 2, gfx, gfxPrev, pFontDato, pFontCampo, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
            If dAltoFin > dUbicLimY Then dUbicLimY = dAltoFin
            dUbicLimX = dUbicLimX + dAncho
         End If
         ' When the identification number is absent, the residence label carries the "Datos del
         ' Propietario" prefix so the section still has a heading.
         If pArrData(iElem + 2) <> "" And pArrData(iElem + 2) <> "-" Then
            If pArrData(iElem + 1) <> "" And pArrData(iElem + 1) <> "-" Then
               sLeyenda = "Residencia Fiscal"
            Else
               sLeyenda = "Datos del Propietario Residencia Fiscal"
            End If
            sTextoFinal = pArrData(iElem + 2)
            dAltoFin = pfPDF_Impresion_CamposAbajo(sLeyenda, sTextoFinal, dUbicLimX, dUbicY, dAnchoCol, dAltoFila, 2, 2, 2, gfx, gfxPrev, pFontDato, pFontCampo, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
            If dAltoFin > dUbicLimY Then dUbicLimY = dAltoFin
            dUbicLimX = dUbicLimX + dAncho
         End If
         dUbicY = dUbicLimY
         dUbicY = dUbicY + (dAltoFila * 0.2)
      End If

      'Datos del Destinatario
      iElem = 13
      ' The top of the recipient block is remembered so the CURP can be drawn beside it in the
      ' second column at the same height.
      dUbicYIni = dUbicY
      ' The recipient block reserves 6.2 rows, enough for the title, name, address lines and
      ' spacing.
      If dUbicY + (dAltoFila * 6.2) > dAltoMax Then
         'Empezar en la siguiente hoja
         pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
         dUbicLimY = dUbicY
         dUbicYIni = dUbicY
      End If

      sLeyenda = "Datos del Destinatario"
      dUbicLimX = dIniIzq
      dAltoFin = pfPDF_Impresion(sLeyenda, dUbicLimX, dUbicY, dAnchoCol, dAltoFila, 2, 2, gfx, gfxPrev, pFontDato, XBrushes.Black, brushFondo, True, False, 1, False, 1)
      If dAltoFin > dUbicLimY Then dUbicLimY = dAltoFin

      dUbicY = dUbicLimY

      'Numero de Identificacion
      iElem = 20
      ' Element 23 is the recipient's name. iFil now counts the text lines of the block: one for
      ' the name, plus one if the registration number in element 39 is present.
      sTextoFinal = pArrData(iElem + 3)

      sLeyenda = ""
      iFil = 1
      If pArrData(iElem + 19) <> "" And pArrData(iElem + 19) <> "-" Then
         sTextoFinal = sTextoFinal & vbNewLine & "No. de identificación o registro fiscal: " & pArrData(iElem + 19)
         iFil = iFil + 1
      End If

      iElem = 26
      For iAux = iElem + 1 To iElem + 9
         ' Elements 27-35 are normalised in the array itself, turning "-" into empty, so the IIf
         ' tests below only need to compare against "".
         If pArrData(iAux) = "-" Then pArrData(iAux) = ""
      Next
      sDomicilio = pArrData(iElem + 1)
      ' Builds the first address line from elements 27-31. The number is preceded by " # " unless
      ' it starts with "Km". For example, "Reforma", "10", "", "Centro" gives "Reforma # 10, Col.
      ' Centro", while "Km 5" gives "Reforma Km 5".
      sDomicilio = sDomicilio & IIf(pArrData(iElem + 2) <> "", IIf(Mid(pArrData(iElem + 2), 1, 2) <> "Km", " # ", " ") & pArrData(iElem + 2), "")
      sDomicilio = sDomicilio & IIf(Trim(pArrData(iElem + 3)) <> "", " - " & pArrData(iElem + 3), "")
      sDomicilio = sDomicilio & IIf(pArrData(iElem + 4) <> "", ", Col. " & pArrData(iElem + 4), "")
      sDomicilio = sDomicilio & IIf(pArrData(iElem + 5) <> "", ", " & pArrData(iElem + 5), "")
      iFil = iFil + 1
      sDomicilio = sDomicilio & vbNewLine
      ' The second line joins elements 32, 33 and 35 with trailing commas and ends with element 34
      ' as the postal code.
      sDomicilio = sDomicilio & IIf(pArrData(iElem + 6) <> "", pArrData(iElem + 6) & ", ", "")
      sDomicilio = sDomicilio & IIf(pArrData(iElem + 7) <> "", pArrData(iElem + 7) & ", ", "")
      sDomicilio = sDomicilio & IIf(pArrData(iElem + 9) <> "", pArrData(iElem + 9) & ", ", "")
      sDomicilio = sDomicilio & IIf(pArrData(iElem + 8) <> "", "  C. P. " & pArrData(iElem + 8), "")
      iFil = iFil + 1
      ' Element 38 is an optional reference line that adds one more counted line.
      If pArrData(iElem + 12) <> "" And pArrData(iElem + 12) <> "-" Then
         sDomicilio = sDomicilio & vbNewLine
         sDomicilio = sDomicilio & "Referencia: " & pArrData(iElem + 12)
         iFil = iFil + 1
      End If
      sTextoFinal = sTextoFinal & vbNewLine & sDomicilio

      'Imprime el nombre y el domicilio del destinatario
      dUbicLimX = dIniIzq
      ' iFil + 1 is passed in the position where single-line calls pass 1, so the multi-line name
      ' and address text is given the number of lines built above.
      dAltoFin = pfPDF_Impresion(sTextoFinal, dUbicLimX, dUbicY, dAnchoCol, dAltoFila, 1, 2, gfx, gfxPrev, pFontCampo, XBrushes.Black, brushFondo, False, False, iFil + 1, False, 1)
      If dAltoFin > dUbicLimY Then dUbicLimY = dAltoFin

      'La CURP
      iElem = 12
      sTextoFinal = pArrData(iElem + 1)
      If sTextoFinal <> "" And sTextoFinal <> "-" Then
         dUbicY = dUbicYIni
         ' The CURP goes in the second half-width column, shifted by 2% of a column. For example,
         ' a column of 247.5 puts it at the left margin + 252.45, level with the top of the
         ' recipient block.
         dUbicLimX = dIniIzq + dAnchoCol + (dAnchoCol * 0.02)
         sLeyenda = "Datos del Emisor CURP"
         dAltoFin = pfPDF_Impresion_CamposAbajo(sLeyenda, sTextoFinal, dUbicLimX, dUbicY, dAnchoCol, dAltoFila, 2, 2, 2, gfx, gfxPrev, pFontDato, pFontCampo, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
         If dAltoFin > dUbicLimY Then dUbicLimY = dAltoFin
      End If

      ' The cursor continues below whichever of the two recipient columns ended lower.
      dUbicY = dUbicLimY
      dUbicY = dUbicY + (dAltoFila * 0.2)

      ' The goods section runs only when there are elements past index 40. At least two rows must
      ' fit before it starts.
      If pArrData.Length > 40 Then
         iFil = 0
         iFil = iFil + 2
         If dUbicY + (dAltoFila * iFil) > dAltoMax Then
            'Empezar en la siguiente hoja
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
         End If

         sLeyenda = "Datos de las Mercancias"
         dUbicLimX = dIniIzq
         dAncho = dAnchoMax * 0.01
         dAnchoCol = (dAnchoMax - (dAncho * 2)) / 3

         Dim sClave As String = ""
         iFil = -1
         dUbicLimY = dUbicY
         iElem = 38
         ' The array is scanned for record markers starting at element 38. Each iteration first
         ' requires six free rows, and elements that are not "DM_PR" or "DE_PR" are stepped over
         ' one at a time.
         For iAux = iElem To pArrData.Length - 1
            If dUbicY + dAltoFila * 6 > dAltoMax Then
               'Empezar en la siguiente hoja
               pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
               dUbicLimY = dUbicY
            End If
            'Datos de la Mercancia:
            If pArrData(iAux) = "DM_PR" Then
               ' Elements 2-4 after a "DM_PR" marker form a key. The "Datos de la Mercancia"
               ' heading is printed only when the key changes, so consecutive records with the
               ' same key share one heading.
               If sClave <> pArrData(iAux + 2) & "-" & pArrData(iAux + 3) & "-" & pArrData(iAux + 4) Then
                  sClave = pArrData(iAux + 2) & "-" & pArrData(iAux + 3) & "-" & pArrData(iAux + 4)
                  sLeyenda = "Datos de la Mercancia: " & pArrData(iAux + 4)
                  dUbicLimX = dIniIzq
                  dAncho = dAnchoMax
                  dAltoFin = pfPDF_Impresion(sLeyenda, dUbicLimX, dUbicY, dAncho, dAltoFila, 2, 2, gfx, gfxPrev, pFontDato, XBrushes.Navy, brushFondo, True, False, 1, False, 1)
                  dAncho = dAnchoMax * 0.01
                  If dAltoFin > dUbicLimY Then dUbicLimY = dAltoFin
                  dUbicY = dUbicLimY
               End If

               iFil = 0
               dUbicLimX = dIniIzq
               sError = "Error al cargar los datos del complemento ComercioExterior - Mercancia"
               ' The six values after the key elements (offsets 5-10) are placed three per row.
               ' iFil counts only cells actually drawn, so reaching 3 starts a new row.
               For iCol = iAux + 5 To iAux + 10
                  If iFil = 3 Then
                     dUbicY = dUbicLimY
                     dUbicLimX = dIniIzq
                  End If
                  sLeyenda = Choose(iCol - iAux - 4, "No. de Identificación", "Fraccion Arancelaria", "Cantidad Aduana", "Unidad Aduana", "Valor Unitario Aduana", "Valor Dolares")
                  If pArrData(iCol) <> "" And pArrData(iCol) <> "-" Then
                     sTextoFinal = pArrData(iCol)
                     dAltoFin = pfPDF_Impresion_CamposAbajo(sLeyenda, sTextoFinal, dUbicLimX, dUbicY, dAnchoCol, dAltoFila, 2, 2, 2, gfx, gfxPrev, pFontDato, pFontCampo, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                     If dAltoFin > dUbicLimY Then dUbicLimY = dAltoFin
                     dUbicLimX = dUbicLimX + dAncho
                     iFil = iFil + 1
                  End If
               Next
               iFil = 0
               dUbicY = dUbicLimY
               ' This skips the ten elements the record consumed, and the loop's Next adds one
               ' more. For example, a marker at 40 reads 45-50 and the scan resumes at 51. Each
               ' marker must be followed by at least ten elements.
               iAux = iAux + 10
            ElseIf pArrData(iAux) = "DE_PR" Then
               sError = "Error al cargar los datos del complemento ComercioExterior - DescripcionesEspecificas"
               iFil = 0
               dUbicLimX = dIniIzq
               ' A "DE_PR" record holds four descriptive values at offsets 5-8, laid out like the
               ' goods fields. A page break is considered only before the first cell of a record
               ' and needs four rows.
               For iCol = iAux + 5 To iAux + 8
                  If iFil = 3 Then
                     dUbicY = dUbicLimY
                     dUbicLimX = dIniIzq
                  End If
                  sLeyenda = Choose(iCol - iAux - 4, "Marca", "Modelo", "SubModelo", "Numero de Serie")
                  If pArrData(iCol) <> "" And pArrData(iCol) <> "-" Then
                     If dUbicY + (dAltoFila * 4) > dAltoMax And iFil = 0 Then
                        'Empezar en la siguiente hoja
                        pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                        dUbicLimY = dUbicY
                     End If
                     sTextoFinal = pArrData(iCol)
                     dAltoFin = pfPDF_Impresion_CamposAbajo(sLeyenda, sTextoFinal, dUbicLimX, dUbicY, dAnchoCol, dAltoFila, 2, 2, 2, gfx, gfxPrev, pFontDato, pFontCampo, XBrushes.Black, XBrushes.Black, brushFondo, True, False, False, 1, False)
                     If dAltoFin > dUbicLimY Then dUbicLimY = dAltoFin
                     dUbicLimX = dUbicLimX + dAncho
                     iFil = iFil + 1
                  End If
               Next
               iFil = 0
               dUbicY = dUbicLimY
               ' This skips the eight consumed elements, and Next moves to the element after them.
               iAux = iAux + 8
            End If
         Next
      End If
      ' Trailing space after the complement is one font height times dEspaciado. If that runs past
      ' the limit, a new page is started so the caller's next block does not begin below the
      ' printable area.
      dUbicY = dUbicY + (pFontCampo.Height * dEspaciado)
      If dUbicY > dAltoMax Then
         'Empezar en la siguiente hoja
         pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
      End If

   End Sub

End Module
