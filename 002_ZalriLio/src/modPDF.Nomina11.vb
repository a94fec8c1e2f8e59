' Renders the payroll complement section of an invoice PDF from payroll data kept in the INI file
' sArchivoIni. It reads how many payroll groups exist, then reads each group as one "||"-separated
' record whose fields are addressed by position. For each group it draws, in order: an optional
' period sub-heading, a grid of labelled employee fields, perceptions and deductions side by side,
' incapacity data and overtime rows. The vertical cursor dUbicY is shared by reference with the
' caller and with pfPDF_Empresa, which is called whenever the next block would pass 97% of the
' page height. Because that call also receives gfx by reference, the XTextFormatter is rebuilt
' after every call made inside the loop. Each block finds its starting index from the record
' counts consumed before it, so field order in the INI data must match exactly.
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing.Layout

Partial Module modPDF
    
    ' Bloque de variables y constantes
    
    Private Sub pfPDF_Nomina_11(ByVal pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, ByVal gfxPrev As XGraphics,
                               ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double, ByVal iLetra As Long, ByVal fFact As Date,
                               ByVal sManejoEM As String,
                               ByVal font As XFont, ByVal fontB As XFont, ByVal brushFondo As XBrush, ByVal iFormato As Long, ByRef sError As String)
        
        ' The "Mov" key gives how many payroll groups to render. A blank or non-numeric value
        ' leaves iMovs at 0, so only the section title is drawn and the per-group loop never runs.
        Dim sCampo As String = pfwIni_Leer(sArchivoIni, "Nomina", "Mov", "")
        Dim iMovs As Long = 0
        
        If sCampo <> "" And IsNumeric(sCampo) = True Then
            iMovs = CLng(sCampo)
        End If
        
        ' Only the first group is read here, and only its field 0 is used, as the version shown in
        ' the title. Each group, including this one, is read again inside the loop.
        sCampo = pfwIni_LeerGrupo(sArchivoIni, "Nomina", "Nomina1", "")
        
        Dim sInfo() As String = Split(sCampo, "||", -1, CompareMethod.Text)
        
        Dim sLey As String = "Datos del Complemento de Nóminas Versión " & sInfo(0)
        ' More than one group marks the section as a monthly CFDI, and each group then gets its
        ' own period sub-heading below.
        If iMovs > 1 Then
            sLey = sLey & " - CFDI Mensual"
        End If
        
        
        Dim dXReal As Double = dIniIzq
        Dim dAncho As Double = dAnchoMax
        Dim dAltoEnc As Double = 0
        ' One text line plus the module-level spacing factor dEspaciado. The room checks below are
        ' measured in multiples of this height.
        Dim dAlto As Double = font.Height * (1 + dEspaciado)
        
        ' The usable page bottom is 97% of the page height, so a 792-point page gives 768.24. Any
        ' block that would end below this goes through pfPDF_Empresa first.
        Dim dAltoCaja As Double = pdfPagina.Height
        dAltoCaja = dAltoCaja * 0.97
        
        ' The title needs three lines of room. tf is created after this check, so there is no
        ' formatter to rebuild here.
        If dUbicY + (dAlto * 3) > dAltoCaja Then
            pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
        End If
        
        ' The message is assigned before any drawing and is not cleared later in the routine.
        sError = "Error al exportar los datos del complemento de nóminas"
        
        Dim rect As XRect = New XRect(dXReal, dUbicY, dAncho, dAlto)
        Dim tf As XTextFormatter = New XTextFormatter(gfx)
        
        tf.Alignment = XParagraphAlignment.Center
        
        gfx.DrawRectangle(brushFondo, rect)
        
        Dim dAltoReal As Double
        
        ' The value returned by DrawString is used as the Y the text reached. The cursor moves
        ' only when that value lies below the current position, and after the title it adds two
        ' spacing units.
        dAltoReal = tf.DrawString(sLey, fontB, XBrushes.Navy, rect)
        
        If dAltoReal > dUbicY Then
            dUbicY = dAltoReal + (font.Height * (dEspaciado * 2))
        End If
        
        Dim dMiles As Double
        
        Dim fTempo As Date
        
        Dim iNum As Long
        
        Dim boCR As Boolean
        
        Dim iCol As Long
        
        ' Holds label/value pairs for the employee grid. The 21 possible fields give 42 entries,
        ' which fit in slots 0 to 41.
        Dim sDatos(0 To 42) As String
        
        Dim iDato As Long
        
        Dim dAnchoTempo() As Double
        
        ReDim dAnchoTempo(0 To 5)
        
        Dim dAnchoCol As Double
        
        ' The unit is 1/20 of 99% of the width. The four table columns take 2.6 + 4.4 + 1.5 + 1.5
        ' = 10 units, about 49.5% of the width, so the perception and deduction tables fit side by
        ' side. For example, a width of 500 gives a unit of 24.75 and columns of 64.35, 108.9,
        ' 37.125 and 37.125, which total 247.5.
        dAnchoCol = dAnchoMax * 0.99 / 20
        
        ' Choose is 1-based. Running L from 2 to 5 skips the leading 0 and fills slots 2 to 5,
        ' which match the L2 indexes of the table loops.
        For L = 2 To 5
            dAnchoTempo(L) = Choose(L, 0, (dAnchoCol * 2.6), (dAnchoCol * 4.4), (dAnchoCol * 1.5), (dAnchoCol * 1.5))
        Next L
        
        ' The table fonts are one point smaller than iLetra. The grid and incapacity blocks use
        ' the caller's fonts instead.
        Dim fFont As New XFont("Arial", iLetra - 1, XFontStyle.Regular)
        Dim fFontB As New XFont("Arial", iLetra - 1, XFontStyle.Bold)
        
        Dim dTotalGen As Double
        Dim dDebe As Double
        
        For M = 1 To iMovs
            
            If boMostrarProceso = True Then
                ' Progress runs from 21 to 41 across the groups, because "/" divides as floating
                ' point. For example, with iMovs = 4, M = 1 reports 26 and M = 4 reports 41.
                pfaProceso((21 + ((M / iMovs) * 20)))
            End If
            
            ' Groups are named "Nomina1", "Nomina2" and so on. From here on, sInfo holds the
            ' current group's fields.
            sLey = pfwIni_LeerGrupo(sArchivoIni, "Nomina", "Nomina" & Format(M, "0"), "")
            sInfo = Split(sLey, "||", -1, CompareMethod.Text)
            
            ' boCR is reset for each group, so the three-column layout of one employee does not
            ' carry over to the next.
            boCR = False
            
            If iMovs > 1 Then
                
                ' The sub-heading needs four lines of room. The formatter is rebuilt because the
                ' call may replace gfx.
                If dUbicY + (dAlto * 4) > dAltoCaja Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    tf = New XTextFormatter(gfx)
                End If
                
                ' dAlto is reset because the previous group's grid and tables left it at a smaller
                ' height.
                dAlto = font.Height * (1 + dEspaciado)
                
                ' Dates are read by fixed positions as yyyy-mm-dd: characters 1–4 are the year,
                ' 6–7 the month and 9–10 the day. Fields 7 and 8 are the period start and end, and
                ' field 18 is the periodicity shown before them.
                fTempo = DateSerial(CInt(Mid(sInfo(7), 1, 4)), CInt(Mid(sInfo(7), 6, 2)), CInt(Mid(sInfo(7), 9, 2)))
                
                ' pffPeriodo turns the two dates into one range text joined by " al ".
                sLey = "Nómina " & sInfo(18) & " del " & pffPeriodo(fTempo, DateSerial(CInt(Mid(sInfo(8), 1, 4)), CInt(Mid(sInfo(8), 6, 2)), CInt(Mid(sInfo(8), 9, 2))), "FSL", 6, " al ")
                
                rect = New XRect(dIniIzq, dUbicY, dAnchoMax, dAlto)
                gfx.DrawRectangle(brushFondo, rect)
                tf.Alignment = XParagraphAlignment.Center
                
                dAltoReal = tf.DrawString(sLey, fontB, XBrushes.Navy, rect)
                
                If dAltoReal > dUbicY Then
                    dUbicY = dAltoReal + (font.Height * dEspaciado)
                End If
                
            End If
            
            iNum = 0
            
            ' Field L pairs with entry L+1 of the label list, so "Versión" is never used here. For
            ' example, L = 1 gives "Registro Patronal" and L = 21 gives "Salario Diario
            ' Integrado".
            For L = 1 To 21
                
                sLey = Choose(L + 1, "Versión", "Registro Patronal", "Número de Empleado", "CURP", "Tipo de Régimen", "Número de Seguridad Social", "Fecha de Pago", "Fecha Inicial de Pago", "Fecha Final de Pago", _
                        "Número de Días Pagados", "Departamento", "CLABE", "Banco", "Fecha Inicio Rel. Laboral", "Antigüedad", "Puesto", "Tipo de Contrato", "Tipo de Jornada", _
                        "Periodicidad de Pago", "Salario Base Cot. Apor.", "Riesgo de Puesto", "Salario Diario Integrado")
                
                ' For fields 1 and 5, a value made only of zeros, such as "00000", is emptied. The
                ' next test then skips it like a blank field.
                If (L = 1 Or L = 5) And sInfo(L) <> "" Then
                    If Replace(sInfo(L), "0", "", 1, -1, CompareMethod.Text) = "" Then
                        sInfo(L) = ""
                    End If
                End If
                
                ' Blank and "-" fields are left out of sDatos, so the later cells shift left and
                ' the grid has no empty slots.
                If sInfo(L) <> "" And sInfo(L) <> "-" Then
                    
                    Select Case L
                        
                        Case 2
                            ' The employee number is padded to three digits, so "7" becomes "007"
                            ' and longer numbers stay unchanged. CLng raises an error on
                            ' non-numeric text.
                            sInfo(L) = Format(CLng(sInfo(L)), "000")
                            
                        Case 4
                            ' A regime code of 5 or more sets boCR. This turns the grid into three
                            ' columns and draws the regime text smaller and left-aligned. The
                            ' label gains the code plus " - Asimilados a salarios", which is why
                            ' the later label test compares only the prefix.
                            boCR = (CLng(sInfo(L)) >= 5)
                            
                            If boCR = True Then
                                sLey &= ": " & sInfo(L) & " - Asimilados a salarios"
                            End If
                            
                            ' Matching is on text. Codes "2" to "4" keep the code with a
                            ' description appended, "5" to "10" are replaced by a description, and
                            ' any other text, such as "05" or "11", stays as given.
                            Select Case sInfo(L)
                                
                                Case "2" : sInfo(L) &= " - Sueldos y salarios"
                                Case "3" : sInfo(L) &= " - Jubilados"
                                Case "4" : sInfo(L) &= " - Pensionados"
                                Case "5" : sInfo(L) = "Miembros de las Sociedades Cooperativas de Producción."
                                Case "6" : sInfo(L) = "Integrantes de Sociedades y Asociaciones Civiles"
                                Case "7" : sInfo(L) = "Miembros de consejos directivos, de vigilancia, consultivos, honorarios a administradores, comisarios y gerentes generales."
                                Case "8" : sInfo(L) = "Actividad empresarial (comisionistas)"
                                Case "9" : sInfo(L) = "Honorarios asimilados a salarios "
                                Case "10" : sInfo(L) = "Ingresos acciones o títulos valor "
                            End Select
                            
                        Case 5
                            If sInfo(L) <> "" Then
                                ' The social security number is shown as returned by CS_IMSS.
                                sInfo(L) = CS_IMSS(sInfo(L))
                            End If
                            
                        Case 6 To 8, 13
                            ' Payment date, period start, period end and employment start share
                            ' the same fixed-position date parse, and pffFecha with "FC" produces
                            ' the displayed text.
                            fTempo = DateSerial(CInt(Mid(sInfo(L), 1, 4)), CInt(Mid(sInfo(L), 6, 2)), CInt(Mid(sInfo(L), 9, 2)))
                            sInfo(L) = pffFecha(fTempo, "FC", True)
                            
                        Case 11
                            sInfo(L) = sInfo(L)
                            
                        Case 14
                            ' Seniority gets " semanas" appended, so "52" becomes "52 semanas".
                            sInfo(L) = sInfo(L) & " semanas"
                            
                        Case 20
                            ' dMiles is reused as scratch space. Values 1 to 5 become a Roman
                            ' class, so "3" becomes "Clase III"; any other value keeps its
                            ' original text.
                            dMiles = CLng(sInfo(L))
                            
                            If dMiles >= 1 And dMiles <= 5 Then
                                sInfo(L) = "Clase " & Choose(dMiles, "I", "II", "III", "IV", "V")
                            End If
                            
                        Case 21
                            dMiles = CDbl(sInfo(L))
                            ' The integrated daily salary is formatted by pffNum using the
                            ' module-level sMilesF prefix followed by "6".
                            sInfo(L) = pffNum(dMiles, sMilesF & "6", 0)
                            
                    End Select
                    
                    ' Each label sits at an even index and its value at the next odd one.
                    sDatos(iNum) = sLey
                    sDatos(iNum + 1) = sInfo(L)
                    
                    iNum += 2
                    
                End If
            Next L
            
            ' Grid rows use half spacing. dAnchoCol is reused as a 1% gap between cells.
            dAlto = font.Height * (1 + (dEspaciado / 2))
            dAnchoCol = dAnchoMax * 0.01
            
            ' There is one gap fewer than columns, so a row fills the full width. With a width of
            ' 500, the gap is 5; three columns are (500 − 10) / 3 ≈ 163.33 wide and four are (500
            ' − 15) / 4 = 121.25 wide.
            If boCR = True Then
                dAncho = (dAnchoMax - (dAnchoCol * 2)) / 3
            Else
                dAncho = (dAnchoMax - (dAnchoCol * 3)) / 4
            End If
            
            iCol = 0
            
            ' Step 2 visits each label; its value sits at L + 1.
            For L = 0 To (iNum - 1) Step 2
                
                If iCol = 0 Then
                    
                    dXReal = dIniIzq
                    
                    ' At the start of every row except the first, the cursor moves down to
                    ' dAltoReal, which is where the last value of the previous row ended.
                    If L <> 0 Then
                        If dAltoReal > dUbicY Then
                            dUbicY = dAltoReal
                        End If
                    End If
                    
                    ' 2.1 lines leave room for a label and its value, so a page break falls
                    ' between rows and never inside a cell.
                    If dUbicY + (dAlto * 2.1) > dAltoCaja Then
                        pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                        tf = New XTextFormatter(gfx)
                    End If
                    
                Else
                    
                    dXReal += dAncho + dAnchoCol
                    
                End If
                
                rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                
                tf.Alignment = XParagraphAlignment.Center
                gfx.DrawRectangle(brushFondo, rect)
                
                ' The bold label goes on the filled box. The value is then drawn below it,
                ' starting 1.5 spacing units under the Y returned for the label.
                dAltoReal = tf.DrawString(sDatos(L), fontB, XBrushes.Black, rect)
                
                If dAltoReal > dUbicY Then
                    dAltoReal += font.Height * (dEspaciado * 1.5)
                End If
                
                rect = New XRect(dXReal, dAltoReal, dAncho, dAlto)
                
                ' Only the prefix is compared because the regime label may carry the appended code
                ' text.
                If Mid(sDatos(L), 1, Len("Tipo de Régimen")) = "Tipo de Régimen" And boCR = True Then
                    tf.Alignment = XParagraphAlignment.Left
                    dAltoReal = tf.DrawString(sDatos(L + 1), New XFont("Arial", font.Size - 1, XFontStyle.Regular), XBrushes.Black, rect)
                Else
                    tf.Alignment = XParagraphAlignment.Center
                    dAltoReal = tf.DrawString(sDatos(L + 1), font, XBrushes.Black, rect)
                End If
                
                If dAltoReal > dUbicY Then
                    dAltoReal += font.Height * (dEspaciado * 1.5)
                End If
                
                ' iCol wraps to 0 after three cells when boCR is set, otherwise after four, and
                ' the next cell starts a new row at dIniIzq.
                iCol += 1
                
                If iCol >= 3 And boCR = True Then
                    iCol = 0
                ElseIf iCol >= 4 Then
                    iCol = 0
                End If
            Next L
            
            ' Moves the cursor below the last value even when the final row is not full.
            If dAltoReal > dUbicY Then
                dUbicY = dAltoReal
            End If
            
            ' By position, fields 22 and 23 are the perception totals (taxed and exempt) and field
            ' 24 is the number of perception records.
            iCol = 24
            iNum = CLng(sInfo(iCol))
            ' dDebe keeps the top Y of the perception table so that deductions on the right half
            ' can start at the same height. It moves to the new position if a page break happens
            ' before or during the perceptions.
            dDebe = dUbicY
            
            dAlto = fFont.Height * (1 + (dEspaciado / 2))
            
            If iNum > 0 Then
                
                sLey = "Nómina Percepciones"
                
                ' Four lines leave room for the header, at least one record and the total row.
                If dUbicY + (dAlto * 4) > dAltoCaja Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    tf = New XTextFormatter(gfx)
                    dDebe = dUbicY
                End If
                
                dXReal = dIniIzq
                
                ' The header cells sit next to each other with no gaps, using the dAnchoTempo
                ' widths.
                For L = 2 To 5
                    
                    sLey = Choose(L, "", "Tipo Percepción", "Concepto", "Gravado", "Exento")
                    
                    dAncho = dAnchoTempo(L)
                    
                    rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                    tf.Alignment = XParagraphAlignment.Center
                    gfx.DrawRectangle(brushFondo, rect)
                    
                    dAltoReal = tf.DrawString(sLey, fFontB, XBrushes.Black, rect)
                    
                    If dAltoReal > dUbicY Then
                        dAltoReal += font.Height * (dEspaciado * 1.5)
                    End If
                    
                    dXReal += dAncho
                Next L
                
                If dAltoReal > dUbicY Then
                    dUbicY = dAltoReal
                End If
                
                iDato = iCol + 1
                
                ' Each record is five consecutive fields starting right after the count. For
                ' example, with the count at 24 and two records, L takes the values 25 and 30.
                For L = iDato To (iCol + (iNum * 5)) Step 5
                    
                    If dUbicY + (dAlto * 1.1) > dAltoCaja Then
                        pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                        tf = New XTextFormatter(gfx)
                        dDebe = dUbicY
                    End If
                    
                    dXReal = dIniIzq
                    
                    ' In a record starting at L, the first two fields are joined with " - " in the
                    ' type column, the third is the concept, and the fourth and fifth are amounts.
                    ' For L = 25, that is "f25 - f26", f27, f28 and f29.
                    For L2 = 2 To 5
                        If L2 < 3 Then
                            tf.Alignment = XParagraphAlignment.Left
                            sLey = sInfo(L + L2 - 2) & " - " & sInfo(L + L2 - 1)
                        ElseIf L2 = 4 Or L2 = 5 Then
                            dMiles = CDbl(sInfo(L + L2 - 1))
                            sLey = pffNum(dMiles, sMilesF & "6", 0)
                            
                            ' When pffNum yields "-", it is centred; every other amount is
                            ' right-aligned.
                            If sLey = "-" Then
                                tf.Alignment = XParagraphAlignment.Center
                            Else
                                tf.Alignment = XParagraphAlignment.Right
                            End If
                        Else
                            tf.Alignment = XParagraphAlignment.Left
                            sLey = sInfo(L + L2 - 1)
                        End If
                        
                        dAncho = dAnchoTempo(L2)
                        
                        ' The type text gets 95% of its column width so it stays clear of the
                        ' concept column. The full width is restored before advancing, so the next
                        ' column lines up with its header.
                        If L2 = 2 Then
                            dAncho = dAncho * 0.95
                        End If
                        
                        rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                        
                        dAltoReal = tf.DrawString(sLey, fFont, XBrushes.Black, rect)
                        
                        If dAltoReal > dUbicY Then
                            dAltoReal += font.Height * (dEspaciado * 1.5)
                        End If
                        
                        If L2 = 2 Then
                            dAncho = dAnchoTempo(L2)
                        End If
                        
                        dXReal += dAncho
                    Next L2
                    
                    ' The row height is taken from the Y returned by the last column drawn.
                    If dAltoReal > dUbicY Then
                        dUbicY = dAltoReal
                    End If
                Next L
                
                dXReal = dIniIzq
                ' The total row starts under the concept column, leaving the type column empty.
                dXReal += dAnchoTempo(2)
                
                For L = 3 To 5
                    
                    ' With L from 3 to 5, Choose picks the label followed by the two totals, which
                    ' sit two fields and one field before the count (fields 22 and 23 for
                    ' perceptions).
                    sLey = Choose(L, "", "", "Total de Percepciones", pffNum(CDbl(sInfo(iCol - 2)), sMilesF & "6", 0), pffNum(CDbl(sInfo(iCol - 1)), sMilesF & "6", 0))
                    
                    dAncho = dAnchoTempo(L)
                    
                    rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                    
                    If L < 4 Or sLey = "-" Then
                        tf.Alignment = XParagraphAlignment.Center
                    Else
                        tf.Alignment = XParagraphAlignment.Right
                    End If
                    
                    gfx.DrawRectangle(brushFondo, rect)
                    
                    dAltoReal = tf.DrawString(sLey, fFontB, XBrushes.Black, rect)
                    
                    If dAltoReal > dUbicY Then
                        dAltoReal += font.Height * (dEspaciado * 1.5)
                    End If
                    
                    dXReal += dAncho
                Next L
                
                If dAltoReal > dUbicY Then
                    dUbicY = dAltoReal
                End If
                
                ' Adds a quarter-line gap after the table.
                dUbicY += dAlto / 4
                
                ' iCol moves to the last field of the last record; for example, 24 with two
                ' records gives 34. With no perceptions, iCol stays at 24.
                iCol = iCol + (iNum * 5)
                
            End If
            
            ' dTotalGen records where the perceptions end, so the cursor can later continue below
            ' whichever table is longer.
            dTotalGen = dUbicY
            ' The deduction block begins three fields on: two totals and then the count. For
            ' example, iCol = 34 puts the totals at 35 and 36 and the count at 37.
            iCol += 3
            iNum = CLng(sInfo(iCol))
            
            If iNum > 0 Then
                
                ' Deductions go back up to dDebe and are drawn beside the perceptions, on the
                ' right half.
                dUbicY = dDebe
                
                sLey = "Nómina Deducciones"
                
                ' The right half starts at half the width plus a 0.5% gap. With a width of 500,
                ' that is an offset of 252.5, and the 247.5-wide table then ends exactly at 500.
                dXReal = dIniIzq + (dAnchoMax / 2) + (dAnchoMax * 0.005)
                
                For L = 2 To 5
                    
                    sLey = Choose(L, "", "Tipo Deducción", "Concepto", "Gravado", "Exento")
                    
                    dAncho = dAnchoTempo(L)
                    
                    rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                    tf.Alignment = XParagraphAlignment.Center
                    gfx.DrawRectangle(brushFondo, rect)
                    
                    dAltoReal = tf.DrawString(sLey, fFontB, XBrushes.Black, rect)
                    
                    If dAltoReal > dUbicY Then
                        dAltoReal += font.Height * (dEspaciado * 1.5)
                    End If
                    
                    dXReal += dAncho
                Next L
                
                If dAltoReal > dUbicY Then
                    dUbicY = dAltoReal
                End If
                
                iDato = iCol + 1
                
                For L = iDato To (iCol + (iNum * 5)) Step 5
                    
                    If dUbicY + (dAlto * 1.1) > dAltoCaja Then
                        pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                        tf = New XTextFormatter(gfx)
                        ' A page break inside the deductions resets dTotalGen to the new position,
                        ' so where the perceptions ended on the earlier page no longer affects the
                        ' cursor.
                        dTotalGen = dUbicY
                    End If
                    
                    dXReal = dIniIzq + (dAnchoMax / 2) + (dAnchoMax * 0.005)
                    
                    For L2 = 2 To 5
                        If L2 < 3 Then
                            sLey = sInfo(L + L2 - 2) & " - " & sInfo(L + L2 - 1)
                            tf.Alignment = XParagraphAlignment.Left
                        ElseIf L2 = 4 Or L2 = 5 Then
                            dMiles = CDbl(sInfo(L + L2 - 1))
                            sLey = pffNum(dMiles, sMilesF & "6", 0)
                            
                            If sLey = "-" Then
                                tf.Alignment = XParagraphAlignment.Center
                            Else
                                tf.Alignment = XParagraphAlignment.Right
                            End If
                        Else
                            sLey = sInfo(L + L2 - 1)
                            tf.Alignment = XParagraphAlignment.Left
                        End If
                        
                        dAncho = dAnchoTempo(L2)
                        
                        If L2 = 2 Then
                            dAncho = dAncho * 0.95
                        End If
                        
                        rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                        
                        dAltoReal = tf.DrawString(sLey, fFont, XBrushes.Black, rect)
                        
                        If dAltoReal > dUbicY Then
                            dAltoReal += font.Height * (dEspaciado * 1.5)
                        End If
                        If L2 = 2 Then
                            dAncho = dAnchoTempo(L2)
                        End If
                        
                        dXReal += dAncho
                    Next L2
                    
                    If dAltoReal > dUbicY Then
                        dUbicY = dAltoReal
                    End If
                Next L
                
                dXReal = dIniIzq + (dAnchoMax / 2) + (dAnchoMax * 0.005)
                dXReal += dAnchoTempo(2)
                
                For L = 3 To 5
                    
                    sLey = Choose(L, "", "", "Total de Deducciones", pffNum(CDbl(sInfo(iCol - 2)), sMilesF & "6", 0), pffNum(CDbl(sInfo(iCol - 1)), sMilesF & "6", 0))
                    
                    dAncho = dAnchoTempo(L)
                    
                    rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                    
                    If L < 4 Or sLey = "-" Then
                        tf.Alignment = XParagraphAlignment.Center
                    Else
                        tf.Alignment = XParagraphAlignment.Right
                    End If
                    
                    gfx.DrawRectangle(brushFondo, rect)
                    
                    dAltoReal = tf.DrawString(sLey, fFontB, XBrushes.Black, rect)
                    
                    If dAltoReal > dUbicY Then
                        dAltoReal += font.Height * (dEspaciado * 1.5)
                    End If
                    
                    dXReal += dAncho
                Next L
                
                If dAltoReal > dUbicY Then
                    dUbicY = dAltoReal
                End If
                
                dUbicY += dAlto / 4
                
                iCol = iCol + (iNum * 5)
                
                ' The cursor continues below whichever of the two tables reached further down.
                If dTotalGen > dUbicY Then
                    dUbicY = dTotalGen
                End If
            End If
            
            ' The next field holds the incapacity days. A value above zero draws a block of three
            ' fields: days, type and discount. CDbl raises an error on non-numeric text.
            iCol += 1
            
            dAlto = font.Height * (1 + (dEspaciado / 2))
            
            If CDbl(sInfo(iCol)) > 0 Then
                
                ' Three columns of 9/29 plus two gaps of 1/29 make exactly the full width.
                dAncho = dAnchoMax * 9 / 29
                dAnchoCol = dAnchoMax / 29
                
                If dUbicY + (dAlto * 2.1) > dAltoCaja Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    tf = New XTextFormatter(gfx)
                End If
                
                dXReal = dIniIzq
                
                For L = 1 To 3
                    
                    sLey = Choose(L, "Días de Incapacidad", "Tipo de Incapacidad", "Descuento")
                    
                    rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                    tf.Alignment = XParagraphAlignment.Center
                    gfx.DrawRectangle(brushFondo, rect)
                    
                    dAltoReal = tf.DrawString(sLey, fontB, XBrushes.Black, rect)
                    
                    If dAltoReal > dUbicY Then
                        dAltoReal += font.Height * (dEspaciado * 1.5)
                    End If
                    
                    dXReal += dAncho + dAnchoCol
                Next L
                
                If dAltoReal > dUbicY Then
                    dUbicY = dAltoReal
                End If
                
                dXReal = dIniIzq
                
                For L = 1 To 3
                    
                    ' The three incapacity fields are drawn as stored, with no formatting.
                    sLey = Choose(L, sInfo(iCol), sInfo(iCol + 1), sInfo(iCol + 2))
                    
                    rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                    tf.Alignment = XParagraphAlignment.Center
                    
                    dAltoReal = tf.DrawString(sLey, font, XBrushes.Black, rect)
                    
                    If dAltoReal > dUbicY Then
                        dAltoReal += font.Height * (dEspaciado * 1.5)
                    End If
                    
                    dXReal += dAncho + dAnchoCol
                Next L
                
                If dAltoReal > dUbicY Then
                    dUbicY = dAltoReal
                End If
                
            End If
            
            ' The three incapacity fields are skipped whether or not they were drawn, so iCol now
            ' points to the first field after them.
            iCol += 3
            
            ' The overtime block is drawn only when the record extends past this index.
            If UBound(sInfo) > iCol Then
                
                ' Four columns of 9/39 plus three gaps of 1/39 make exactly the full width.
                dAncho = dAnchoMax * 9 / 39
                dAnchoCol = dAnchoMax / 39
                
                If dUbicY + (dAlto * 2.1) > dAltoCaja Then
                    pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                    tf = New XTextFormatter(gfx)
                End If
                
                dXReal = dIniIzq
                
                For L = 1 To 4
                    
                    sLey = Choose(L, "Dias", "Tipo de Horas", "Horas Extra", "Importe Pagado")
                    
                    rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                    tf.Alignment = XParagraphAlignment.Center
                    gfx.DrawRectangle(brushFondo, rect)
                    
                    dAltoReal = tf.DrawString(sLey, fontB, XBrushes.Black, rect)
                    
                    If dAltoReal > dUbicY Then
                        dAltoReal += font.Height * (dEspaciado * 1.5)
                    End If
                    
                    dXReal += dAncho + dAnchoCol
                Next L
                
                If dAltoReal > dUbicY Then
                    dUbicY = dAltoReal
                End If
                
                ' Each overtime row is four consecutive fields: days, hour type, hours and amount.
                ' Reading J + 3 needs the record to end on a complete set of four.
                For J = iCol To UBound(sInfo) Step 4
                    
                    If dUbicY + (dAlto * 1.1) > dAltoCaja Then
                        pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
                        tf = New XTextFormatter(gfx)
                    End If
                    
                    dXReal = dIniIzq
                    
                    For L = 1 To 4
                        
                        sLey = sInfo(J + L - 1)
                        
                        rect = New XRect(dXReal, dUbicY, dAncho, dAlto)
                        tf.Alignment = XParagraphAlignment.Center
                        
                        dAltoReal = tf.DrawString(sLey, font, XBrushes.Black, rect)
                        
                        If dAltoReal > dUbicY Then
                            dAltoReal += font.Height * (dEspaciado * 1.5)
                        End If
                        
                        dXReal += dAncho + dAnchoCol
                    Next L
                    
                    If dAltoReal > dUbicY Then
                        dUbicY = dAltoReal
                    End If
                Next J
                
                If dAltoReal > dUbicY Then
                    dUbicY = dAltoReal
                End If
            End If
        Next M
        
        ' After all groups, two spacing units separate this section from whatever the caller draws
        ' next.
        dUbicY += (font.Height * dEspaciado * 2)
        
    End Sub
 
End Module
