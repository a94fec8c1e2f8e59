' Draws the payroll complement of a PDF document. For each movement counted under the "Mov" key,
' it reads "||"-separated groups from sArchivoIni under "Nomina_12", turns codes into labelled
' text, and draws headed blocks: general data, issuer, receiver, subcontracting, a side-by-side
' perceptions/deductions table, other payments and the optional extra nodes. The ByRef dUbicY
' holds the vertical position, and every block reads and advances it. Before a block that would
' cross dPieY, pfPDF_Empresa is called with the same page objects and tf is rebuilt on gfx. Most
' blocks pack alternating label and value entries into aDG, count them in iNumDG, and hand them to
' pfPDF_Nomina_Impresion with a column count of 3 or 4.
Option Explicit On

Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout

Partial Module modPDF
	''' <summary>
	''' pdfPagina, gfx and dUbicY are ByRef so that the page, the graphics object and the current Y
	''' can be replaced or advanced here and in the helpers, with the caller seeing the result.
	''' sError is ByRef and is rewritten before each stage, so when the method stops, its value
	''' names the last stage reached.
	''' </summary>
	Private Sub pfPDF_Nomina_12(ByVal pdfDoc As PdfDocument, ByRef pdfPagina As PdfPage, ByRef gfx As XGraphics, ByVal gfxPrev As XGraphics, _
	  ByRef dUbicY As Double, ByVal dIniIzq As Double, ByVal dAnchoMax As Double, ByVal iLetra As Long, ByVal fFact As DateTime, ByVal sManejoEM As String, _
	  ByVal font As XFont, ByVal fontB As XFont, ByVal brushFondo As XBrush, ByVal iFormato As Long, ByRef sError As String)

		' This generic message holds until the first movement starts. Each later stage overwrites
		' it with the node name and the movement number.
		sError = "Error al exportar los datos del complemento de nóminas 1.2"

		' The movement count falls back to 0 when the key is empty or not numeric. With 0, the
		' loop below never runs, and only the title bar and the final spacing are drawn.
		Dim sValor As String = pfwIni_Leer(sArchivoIni, "Nomina_12", "Mov", "")
		Dim iNumNodos As Long = 0
		If sValor <> "" And IsNumeric(sValor) Then iNumNodos = CLng(sValor)

		' Only element 0 of the first movement's general group is used here, as the version text
		' in the title. The array is reused and overwritten for each movement.
		sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM1_Nomina", "")
		Dim aValores() As String = Split(sValor, "||", -1, CompareMethod.Text)

		' Declared outside the movement loop. It is reset for each movement and, once the first
		' ISR deduction row is reached, stays True for the rest of that movement.
		Dim boNoIncapacidades As Boolean = False

		' With more than one movement, the title gains a monthly suffix and each movement later
		' gets its own period bar.
		Dim sTituloNomina As String = "Datos del Complemento de Nóminas Versión " & aValores(0)
		If iNumNodos > 1 Then sTituloNomina &= " - CFDI Mensual"

		Dim dUx As Double = dIniIzq
		Dim dAx As Double = dAnchoMax
		Dim dEspaciadoLabel As Double = 0.0
		' dYRec is the height of one text row: the font height plus a dEspaciado fraction of it.
		' Several blocks below change it, so its value depends on the last block drawn.
		Dim dYRec As Double = font.Height * (1 + dEspaciado)

		' dPieY is the lowest usable Y, 97% of the page height. Every room check compares a
		' projected Y against it.
		Dim dPieY As Double = CDbl(pdfPagina.Height)
		dPieY *= 0.97

		' The title needs about three rows. If fewer remain, pfPDF_Empresa is called first so the
		' title is not split from what follows.
		If dUbicY + (dYRec * 3) > dPieY Then
			pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
		End If

		' The title bar spans the full width. Its height adds one more dEspaciado fraction so the
		' bold text has a margin.
		Dim recTabla As XRect = New XRect(dIniIzq, dUbicY, dAx, dYRec + (font.Height * dEspaciado))
		Dim tf As XTextFormatter = New XTextFormatter(gfx)
		tf.Alignment = XParagraphAlignment.Center
		gfx.DrawRectangle(brushFondo, recTabla)
		' The value DrawString returns is used as the Y reached by the text. dUbicY only moves
		' down when that Y is below the current position.
		Dim dUy As Double = tf.DrawString(sTituloNomina, fontB, XBrushes.Navy, recTabla)
		If dUy > dUbicY Then
			dUbicY = dUy + (font.Height * (dEspaciado * 2))
		End If

		Dim fFecha As DateTime
		Dim dValor As Double


		' Only indices 2 to 5 of dAnChdColumnaN are filled: type, concept and two amount columns.
		' Indices 0 and 1 stay 0 and are never read as widths.
		Const iNumColumnas As Int32 = 6
		Dim dAnChdColumnaN(iNumColumnas - 1) As Double

		' Choose is 1-based, so iNCol 2 to 5 pick the factors 2.6, 4.4, 1.5 and 1.5 of dFactorAx,
		' which total 10 twentieths of 99% of dAnchoMax. For example, dAnchoMax 500 gives widths
		' of 64.35, 108.9, 37.125 and 37.125, a table 247.5 wide. Two tables therefore fit side by
		' side in the perceptions/deductions block.
		Dim dFactorAx As Double = (dAnchoMax * 0.99) / 20
		For iNCol As Integer = 2 To iNumColumnas - 1
			dAnChdColumnaN(iNCol) = CDbl(Choose(iNCol, 0, dFactorAx * 2.6, dFactorAx * 4.4, dFactorAx * 1.5, dFactorAx * 1.5))
		Next

		' These fonts are one size below iLetra and are used for the detail tables. The headers
		' and totals use the bold one.
		Dim x10Normal As New XFont("Arial", iLetra - 1, XFontStyle.Regular)
		Dim x10Bold As New XFont("Arial", iLetra - 1, XFontStyle.Bold)

		' All sections below are drawn once per movement. Each movement's keys are built as "NM" &
		' iN & "_<node>".
		For [iN] As Long = 1 To iNumNodos

			sError = "Error al exportar los datos del complemento de nóminas 1.2, datos iniciales movimiento " & [iN]

			' The progress value runs from just above 21 to 41 across the movements. For example,
			' with 4 movements, iN 1 gives 26 and iN 4 gives 41.
			If boMostrarProceso Then pfaProceso(21 + (20 * ([iN] / iNumNodos)))

			' The general group must hold at least nine fields. Indices 1 to 8 are read below, and
			' 3 and 4 are also read here as dates.
			sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_Nomina", "")
			aValores = Split(sValor, "||", -1, CompareMethod.Text)

			If iNumNodos > 1 Then 'Datos generales del movimiento

				' The second movement always triggers the pfPDF_Empresa call, whatever room is
				' left. Other movements trigger it only when fewer than four rows remain.
				If (dUbicY + (dYRec * 4)) > dPieY Or [iN] = 2 Then
					pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
					tf = New XTextFormatter(gfx)
				End If

				dYRec = font.Height * (1 + dEspaciado)

				' Date fields are parsed by position: characters 1 to 4 are the year, 6 and 7 the
				' month, and 9 and 10 the day. The fields must keep that layout, or CInt or
				' DateSerial fails.
				fFecha = DateSerial(CInt(Mid(aValores(3), 1, 4)), CInt(Mid(aValores(3), 6, 2)), CInt(Mid(aValores(3), 9, 2)))

				sValor = pfwIni_Leer(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_TipoNomina", "")
				' The period bar joins the payroll-type key with the range from field 3 to field
				' 4, as formatted by pffPeriodo.
				sValor = "Nómina " & sValor & " del " & pffPeriodo(fFecha, DateSerial(CInt(Mid(aValores(4), 1, 4)), CInt(Mid(aValores(4), 6, 2)), CInt(Mid(aValores(4), 9, 2))), "FSL", 6, " al ")

				recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
				gfx.DrawRectangle(brushFondo, recTabla)
				tf.Alignment = XParagraphAlignment.Center
				dUy = tf.DrawString(sValor, fontB, XBrushes.Navy, recTabla)
				If dUy > dUbicY Then
					dUbicY = dUy + font.Height * dEspaciado
				End If

			End If

			' aDG holds up to 8 label/value pairs (16 entries, indices 0 to 15). iNumDG counts the
			' entries filled, which is always even.
			Dim iNumDG As Long = 0
			Dim aDG(15) As String

			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo nómina " & [iN]

			' iC indexes both aValores and the label list. Choose(iC + 1) skips the first label,
			' so the field at index 1 gets "Tipo de Nomina" and index 8 gets "Total de Otros
			' Pagos".
			For iC As Int32 = 1 To 8

				sValor = CStr(Choose(iC + 1, "Version", "Tipo de Nomina", "Fecha de Pago", "Fecha Inicial de Pago", "Fecha Final de Pago", "Número de Días Pagados", "Total de Percepciones", "Total de Deducciones", "Total de Otros Pagos"))

				' An empty field or "-" means the value is absent. It adds no pair, so the later
				' pairs move up.
				If aValores(iC) <> "" And aValores(iC) <> "-" Then

					Select Case iC
						Case 1
							' Only "O" and "E" are expanded. Any other value is shown as it is.
							Select Case aValores(iC)
								Case "O"
									aValores(iC) = "Nómina Ordinaria"
								Case "E"
									aValores(iC) = "Nómina Extraordinaria"
							End Select
						Case 2 To 4
							' Fields 2 to 4 are dates in the positional layout above. They are
							' reformatted with pffFecha in the "FC" style.
							fFecha = DateSerial(CInt(Mid(aValores(iC), 1, 4)), CInt(Mid(aValores(iC), 6, 2)), CInt(Mid(aValores(iC), 9, 2)))
							aValores(iC) = pffFecha(fFecha, "FC", True)

						Case 6 To 8
							' Fields 6 to 8 are amounts. CDbl fails if a present field is not
							' numeric.
							dValor = CDbl(aValores(iC))
							aValores(iC) = pffNum(dValor, sMilesF & "6", 0)

					End Select

					aDG(iNumDG) = sValor
					aDG(iNumDG + 1) = aValores(iC)
					iNumDG += 2

				End If

			Next

			' Label/value blocks use a tighter row, with half a dEspaciado margin instead of a
			' full one.
			dYRec = font.Height * (1 + (dEspaciado / 2))
			' The grid is four dAx columns with three 1% gaps. For dAnchoMax 500, that gives a gap
			' of 5 and dAx = (500 - 15) / 4 = 121.25.
			dEspaciadoLabel = dAnchoMax * 0.01
			dAx = (dAnchoMax - (dEspaciadoLabel * 3)) / 4

			pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
			  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 4, sError)
			' pfPDF_Nomina_Impresion may start a new page and replace gfx, so tf is rebuilt
			' after each call.
			tf = New XTextFormatter(gfx)

			' This adds a fixed gap after the general block, before the issuer block.
			dUbicY += (font.Height * dEspaciado * 1.5)

			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo Emisor " & [iN]

			' The issuer and SNCF nodes share one aDG of 12 entries. That holds 3 issuer pairs
			' plus up to 3 SNCF pairs, including the added "Complemento" pair, and they are
			' printed as one block.
			sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_Emisor", "")
			aValores = Split(sValor, "||", -1, CompareMethod.Text)
			ReDim aDG(11)
			iNumDG = 0

			For iC As Int32 = 0 To 2

				sValor = CStr(Choose(iC + 1, "CURP", "Registro Patronal", "RFC Patron Origen"))

				' A third field made only of zeros, such as "000000", becomes empty after Replace
				' and is then dropped like an absent value.
				If iC = 2 And aValores(iC) <> "" AndAlso Replace(aValores(iC), "0", "", 1, -1, CompareMethod.Text) = "" Then
					aValores(iC) = ""
				End If

				If aValores(iC) <> "" And aValores(iC) <> "-" Then
					aDG(iNumDG) = sValor
					aDG(iNumDG + 1) = aValores(iC)

					iNumDG += 2
				End If

			Next

			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo EntidadSNCF " & [iN]

			' The SNCF fields are appended after the issuer pairs because iNumDG is not reset
			' here.
			sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_EntidadSNCF", "")
			aValores = Split(sValor, "||", -1, CompareMethod.Text)

			For iC As Int32 = 0 To 1

				sValor = CStr(Choose(iC + 1, "Origen del Recurso", "Monto Recurso Propio"))

				If aValores(iC) <> "" And aValores(iC) <> "-" Then

					' When the origin field is present, an extra label/value pair naming the
					' complement goes in front of it.
					If iC = 0 Then 'Incluye la columna del complemento
						aDG(iNumDG) = "Complemento"
						aDG(iNumDG + 1) = "Nómina Entidad SNCF"
						iNumDG += 2
					End If

					aDG(iNumDG) = sValor

					Select Case iC
						Case 0
							' Only the three known origin codes get a description. Other codes are
							' shown bare.
							Select Case aValores(iC)
								Case "IP"
									aValores(iC) &= " - Ingresos propios."

								Case "IF"
									aValores(iC) &= " - Ingreso federales."

								Case "IM"
									aValores(iC) &= " - Ingresos mixtos."

							End Select

						Case 1
							' The own-resource amount must be numeric when present.
							dValor = CDbl(aValores(iC))
							aValores(iC) = pffNum(dValor, sMilesF & "6", 0)

					End Select

					aDG(iNumDG + 1) = aValores(iC)
					iNumDG += 2

				End If

			Next

			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo Emisor " & [iN] & "(2)"

			' The issuer heading and block are drawn only if at least one issuer or SNCF pair was
			' collected.
			If iNumDG > 0 Then

				sValor = "Nómina Emisor"
				' The heading check needs three rows of room: the heading plus at least a first
				' data row.
				If (dUbicY + (dYRec * 3)) > dPieY Then
					pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
					tf = New XTextFormatter(gfx)
				End If

				recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
				tf.Alignment = XParagraphAlignment.Left
				gfx.DrawRectangle(brushFondo, recTabla)
				dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)
				If dUy > dUbicY Then
					dUbicY = dUy + (font.Height * (dEspaciado * 1.5))
				End If

				pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
				  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 4, sError)
				tf = New XTextFormatter(gfx)

			End If

			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo Receptor " & [iN]

			' The receiver group is read by fixed index 0 to 17, so it must supply at least 18
			' fields. aDG(35) holds exactly 18 pairs.
			sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_Receptor", "")
			aValores = Split(sValor, "||", -1, CompareMethod.Text)
			ReDim aDG(35)
			iNumDG = 0
			' This flag is separate from boNoIncapacidades. It switches the receiver block from
			' four columns to three when a contract or regime description gets long.
			Dim boNoIncapacidad As Boolean = False

			For iC As Int32 = 0 To 17

				sValor = CStr(Choose(iC + 1, "CURP", "Número de Seguridad Social", "Fecha Inicio Rel. Laboral", "Antigüedad", "Tipo de Contrato", _
				  "Sindicalizado", "Tipo de Jornada", "Tipo de Régimen", "Número de Empleado", "Departamento", "Puesto", _
				  "Riesgo de Puesto", "Periodicidad de Pago", "Banco", "Cuenta Bancaria", "Salario Base de Cotización (SDI IMSS)", "Salario Diario Integrado (ISR)", _
				  "Clave Entidad Federativa"))

				' A social security number made only of zeros is dropped as absent.
				If iC = 1 And aValores(iC) <> "" AndAlso Replace(aValores(iC), "0", "", 1, -1, CompareMethod.Text) = "" Then
					aValores(iC) = ""
				End If

				' A salary of zero is turned into "-" so that the presence test below hides it,
				' instead of printing a zero amount.
				If iC = 15 Or iC = 16 Then
					If aValores(iC) <> "" AndAlso aValores(iC) <> "-" Then
						dValor = CDbl(aValores(iC))
						If dValor = 0 Then aValores(iC) = "-"
					End If
				End If

				If aValores(iC) <> "" And aValores(iC) <> "-" Then

					Select Case iC
						Case 2 'Fecha de inicio

							fFecha = DateSerial(CInt(Mid(aValores(iC), 1, 4)), CInt(Mid(aValores(iC), 6, 2)), CInt(Mid(aValores(iC), 9, 2)))
							aValores(iC) = pffFecha(fFecha, "FC", True)

						Case 3 'Antigüedad

							' A seniority value of the form "P52W" becomes "52 Semanas": Mid takes
							' everything between the leading P and the trailing W. Other forms are
							' shown unchanged.
							If CStr(aValores(iC)(0)) = "P" And CStr(aValores(iC)(aValores(iC).Length - 1)) = "W" Then
								aValores(iC) = Mid(aValores(iC), 2, aValores(iC).Length - 2) & " Semanas"
							End If

						Case 4 'Tipo de Contrato

							Select Case aValores(iC)
								Case "01"
									aValores(iC) &= " - Contrato de trabajo por tiempo indeterminado"

								Case "02"
									aValores(iC) &= " - Contrato de trabajo para obra determinada"

								Case "03"
									aValores(iC) &= " - Contrato de trabajo por tiempo determinado"

								Case "04"
									aValores(iC) &= " - Contrato de trabajo por temporada"

								Case "05"
									aValores(iC) &= " - Contrato de trabajo sujeto a prueba"

								Case "06"
									aValores(iC) &= " - Contrato de trabajo con capacitación inicial"

								Case "07"
									aValores(iC) &= " - Modalidad de contratación por pago de hora laborada"

								Case "08"
									aValores(iC) &= " - Modalidad de trabajo por comisión laboral"

								Case "09"
									aValores(iC) &= " - Modalidades de contratación donde no existe relación de trabajo"

								Case "10"
									aValores(iC) &= " - Jubilación, pensión, retiro."

								Case "99"
									aValores(iC) &= " - Otro contrato"

							End Select

							' A described contract type longer than 25 characters turns on the
							' three-column layout. For example, "01 - Contrato de trabajo por
							' tiempo indeterminado" does, but an unknown bare code does not.
							If aValores(iC).Length > 25 Then boNoIncapacidad = True

						Case 6 'Tipo de Jornada

							Select Case aValores(iC)
								Case "01"
									aValores(iC) &= " - Diurna"

								Case "02"
									aValores(iC) &= " - Nocturna"

								Case "03"
									aValores(iC) &= " - Mixta"

								Case "04"
									aValores(iC) &= " - Por hora"

								Case "05"
									aValores(iC) &= " - Reducida"

								Case "06"
									aValores(iC) &= " - Continuada"

								Case "07"
									aValores(iC) &= " - Partida"

								Case "08"
									aValores(iC) &= " - Por turnos"

								Case "99"
									aValores(iC) &= " - OtraJornada"

							End Select

						Case 7 'Tipo de Regimen

							Select Case aValores(iC)
								Case "02"
									aValores(iC) &= " - Sueldos"

								Case "03"
									aValores(iC) &= " - Jubilados"

								Case "04"
									aValores(iC) &= " - Pensionados"

								Case "05"
									aValores(iC) &= " - Asimilados Miembros Sociedades Cooperativas Produccion"

								Case "06"
									aValores(iC) &= " - Asimilados Integrantes Sociedades Asociaciones Civiles"

								Case "07"
									aValores(iC) &= " - Asimilados Miembros consejos"

								Case "08"
									aValores(iC) &= " - Asimilados comisionistas"

								Case "09"
									aValores(iC) &= " - Asimilados Honorarios"

								Case "10"
									aValores(iC) &= " - Asimilados acciones"

								Case "11"
									aValores(iC) &= " - Asimilados otros"

								Case "12"
									aValores(iC) &= " - Jubilados o Pensionados"

								Case "13"
									aValores(iC) &= " - Indemnización o Separación"

								Case "99"
									aValores(iC) &= " - Otro Regimen"

							End Select

							' The same 25-character test applies to the regime. "02 - Sueldos" (12
							' characters) keeps four columns, while the longer "Asimilados"
							' descriptions switch to three.
							If aValores(iC).Length > 25 Then boNoIncapacidad = True

						Case 11 'Riesgo de puesto

							Select Case aValores(iC)
								Case "1"
									aValores(iC) &= " - Clase I"

								Case "2"
									aValores(iC) &= " - Clase II"

								Case "3"
									aValores(iC) &= " - Clase III"

								Case "4"
									aValores(iC) &= " - Clase IV"

								Case "5"
									aValores(iC) &= " - Clase V"

								Case "6"
									aValores(iC) &= " - No Aplica"

							End Select

						Case 12 'Periodicidad de pago

							Select Case aValores(iC)
								Case "01"
									aValores(iC) &= " - Diario"

								Case "02"
									aValores(iC) &= " - Semanal"

								Case "03"
									aValores(iC) &= " - Catorcenal"

								Case "04"
									aValores(iC) &= " - Quincenal"

								Case "05"
									aValores(iC) &= " - Mensual"

								Case "06"
									aValores(iC) &= " - Bimestral"

								Case "07"
									aValores(iC) &= " - Unidad_obra"

								Case "08"
									aValores(iC) &= " - Comisión"

								Case "09"
									aValores(iC) &= " - Precio_alzado"

								Case "10"
									aValores(iC) &= " - Decenal"

								Case "99"
									aValores(iC) &= " - OtraPeriodicidad"

							End Select

						Case 13 'Banco

							' The bank name is looked up under the key "Banco_" plus the code. If
							' the lookup is empty, only the code is shown.
							Dim sBanco As String = pfwIni_Leer(sArchivoIni, "Nomina_12", "Banco_" & aValores(iC), "")
							If sBanco <> "" Then
								aValores(iC) &= " - " & sBanco
							End If

						Case 15, 16 'Salarios
							dValor = CDbl(aValores(iC))
							aValores(iC) = pffNum(dValor, sMilesF & "6", 0)

						Case 17 'Clave entidad federativa
							' The state text comes from pfc_ClaveEstado with "Completo" and is
							' appended after the code.
							aValores(iC) &= " - " & pfc_ClaveEstado(aValores(iC), "Completo")

					End Select

					aDG(iNumDG) = sValor
					aDG(iNumDG + 1) = aValores(iC)
					iNumDG += 2

				End If

			Next

			If iNumDG > 0 Then

				' For three columns, dAx becomes (dAnchoMax - 2 gaps) / 3. With dAnchoMax 500,
				' that is (500 - 10) / 3 ≈ 163.3. The column count passed below must match this
				' width.
				If boNoIncapacidad Then
					dEspaciadoLabel = dAnchoMax * 0.01
					dAx = (dAnchoMax - (dEspaciadoLabel * 2)) / 3
				End If

				sValor = "Nómina Receptor"
				If (dUbicY + (dYRec * 3)) > dPieY Then
					pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
					tf = New XTextFormatter(gfx)
				End If

				recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
				tf.Alignment = XParagraphAlignment.Left
				gfx.DrawRectangle(brushFondo, recTabla)
				dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)
				If dUy > dUbicY Then
					dUbicY = dUy + (font.Height * (dEspaciado * 1.5))
				End If

				pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
				dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, CInt(IIf(boNoIncapacidad, 3, 4)), sError)
				tf = New XTextFormatter(gfx)

				' The gap after the receiver block is added only when the block was drawn.
				dUbicY += (font.Height * dEspaciado * 1.5)

			End If

			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo SubContratacion " & [iN]

			' The subcontracting group is a flat list of alternating RFC and percentage fields, so
			' its length decides how many pairs appear.
			sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_SubContratacion", "")
			aValores = Split(sValor, "||", -1, CompareMethod.Text)
			' The size leaves room for one label and one value for every field read.
			ReDim aDG(aValores.Length * 2)
			iNumDG = 0

			For iC As Int32 = 0 To aValores.Length - 1

				' An even index is an RFC and an odd index is a percentage. This relies on the
				' list always keeping that alternation.
				sValor = CStr(Choose((iC Mod 2) + 1, "RfcLabora", "PorcentajeTiempo"))

				If aValores(iC) <> "" And aValores(iC) <> "-" Then

					aDG(iNumDG) = sValor

					If iC Mod 2 = 1 Then 'Porcentaje
						' The percentage is divided by 100 before being formatted with "%2E". For
						' example, "25" is passed as 0.25.
						dValor = CDbl(aValores(iC)) / 100
						aValores(iC) = pffNum(dValor, "%2E", 0)
					End If

					aDG(iNumDG + 1) = aValores(iC)

					iNumDG += 2

				End If

			Next

			If iNumDG > 0 Then

				' The column settings are reset to four columns, because the receiver block may
				' have left them at three.
				dEspaciadoLabel = dAnchoMax * 0.01
				dAx = (dAnchoMax - (dEspaciadoLabel * 3)) / 4

				sValor = "Nómina SubContratación"
				If (dUbicY + (dYRec * 3)) > dPieY Then
					pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
					tf = New XTextFormatter(gfx)
				End If

				recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
				tf.Alignment = XParagraphAlignment.Left
				gfx.DrawRectangle(brushFondo, recTabla)
				dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)
				If dUy > dUbicY Then
					dUbicY = dUy + (font.Height * (dEspaciado * 1.5))
				End If

				pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
				  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 4, sError)
				tf = New XTextFormatter(gfx)

				dUbicY += (font.Height * dEspaciado * 1.5)

			End If

			' The perceptions stage draws a summary block of perception and deduction totals, then
			' two detail tables side by side: perceptions on the left half and deductions on the
			' right.
			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo Percepciones " & [iN]

			sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_Percepciones", "")
			aValores = Split(sValor, "||", -1, CompareMethod.Text)
			iNumDG = 0

			' Here iNumDG is only a flag for whether to draw the stage. The stage is drawn when
			' there are detail records (more than 5 fields) or when any of the five leading totals
			' differs from "0.00". The pairs are rebuilt from zero below.
			If (aValores.Length > 5) OrElse (aValores(0) <> "0.00" OrElse aValores(1) <> "0.00" OrElse aValores(2) <> "0.00" OrElse aValores(3) <> "0.00" OrElse aValores(4) <> "0.00") Then

				iNumDG = 4
				If aValores(2) <> "0.00" Then iNumDG += 1

			Else

				' In this branch, the same group is read again and only the first two totals are
				' tested.
				sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_Percepciones", "")
				aValores = Split(sValor, "||", -1, CompareMethod.Text)

				If (aValores.Length > 5) OrElse (aValores(0) <> "0.00" OrElse aValores(1) <> "0.00") Then

					iNumDG = 4

				End If

				sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_Percepciones", "")
				aValores = Split(sValor, "||", -1, CompareMethod.Text)

			End If

			If iNumDG > 0 Then

				' The detail tables use rows sized to the smaller x10 font, not to font.
				dYRec = x10Normal.Height * (1 + (dEspaciado / 2))
				dEspaciadoLabel = dAnchoMax * 0.01
				dAx = (dAnchoMax - (dEspaciadoLabel * 3)) / 4

				' The summary holds at most 11 pairs (23 entries). Slots 4 to 7 are kept for the
				' two deduction totals written after this loop.
				ReDim aDG(22)
				iNumDG = 0

				For iC As Int32 = 0 To 4

					sValor = CStr(Choose(iC + 1, "Total de Sueldos", "Total Separación - Indemnización", "Total Jubilación - Pensión Retiro", _
					  "Total Gravado", "Total Exento"))

					' Only the retirement total at index 2 is optional and skipped when empty, "-"
					' or "0.00". The other four totals must be numeric, or CDbl fails.
					If Not (iC = 2 AndAlso (aValores(iC) = "" OrElse aValores(iC) = "-" OrElse aValores(iC) = "0.00")) Then

						aDG(iNumDG) = sValor
						dValor = CDbl(aValores(iC))
						aValores(iC) = pffNum(dValor, sMilesF & "6", 0)
						aDG(iNumDG + 1) = aValores(iC)

						iNumDG += 2

					End If

					' After the second perception total, four entries are skipped. This places
					' both deduction totals third and fourth in the summary order, whether or not
					' the retirement total follows.
					If iC = 1 Then iNumDG += 4

				Next

				sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_Deducciones", "")
				' A deductions group that starts with "||" has an empty first total. A "0" is put
				' in front so that CDbl of field 0 reads zero instead of failing.
				If sValor.Substring(0, 2) = "||" Then
					sValor = "0" & sValor
				End If

				aValores = Split(sValor, "||", -1, CompareMethod.Text)

				For iC As Int32 = 0 To 1

					sValor = CStr(Choose(iC + 1, "Total Otras Deducciones", "Total Impuestos Retenidos"))

					' The two deduction totals go straight into slots 4 to 7, the gap left by the
					' perception loop. iNumDG is not raised here because the loop already counted
					' the gap.
					aDG(4 + (iC * 2)) = sValor
					dValor = CDbl(aValores(iC))
					aValores(iC) = pffNum(dValor, sMilesF & "6", 0)
					aDG(4 + (iC * 2) + 1) = aValores(iC)

				Next

				' The perceptions stage needs four rows of room: the headings plus the first
				' summary row.
				sValor = "Nómina Percepciones"
				If (dUbicY + (dYRec * 4)) > dPieY Then
					pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
					tf = New XTextFormatter(gfx)
				End If

				recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
				tf.Alignment = XParagraphAlignment.Left
				gfx.DrawRectangle(brushFondo, recTabla)
				dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)

				sValor = "Nómina Deducciones"
				' The deductions heading starts after two dAx columns and two gaps and spans the
				' last two columns plus one gap, so it sits above the deduction totals. dUx is
				' restored to the left margin right after.
				dUx = dIniIzq + (dAx * 2) + (dEspaciadoLabel * 2)
				recTabla = New XRect(dUx, dUbicY, (dAx * 2) + dEspaciadoLabel, dYRec + (font.Height * (dEspaciado * 1.5)))
				tf.Alignment = XParagraphAlignment.Left
				gfx.DrawRectangle(brushFondo, recTabla)
				dUx = dIniIzq

				dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)
				If dUy > dUbicY Then
					dUbicY = dUy + (font.Height * (dEspaciado * 1.5))
				End If

				pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
				  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 4, sError)
				tf = New XTextFormatter(gfx)

				' dYRha records where the two detail tables begin. The deductions table later
				' returns to this Y so it starts level with the perceptions table.
				Dim dYRha As Double = dUbicY 'Ubicación vertical inicial de percepciones y deducciones


				' The perceptions group is read again because aValores was overwritten by the
				' deduction totals.
				sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_Percepciones", "")
				aValores = Split(sValor, "||", -1, CompareMethod.Text)

				dUx = dIniIzq

				' The header cells use column widths 2 to 5 and advance dUx by each width, so the
				' header rows of both tables line up with their data cells.
				For iC As Int32 = 2 To 5

					sValor = CStr(Choose(iC, "", "Tipo Percepción", "Concepto", "Gravado", "Exento"))

					dAx = dAnChdColumnaN(iC)

					recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
					tf.Alignment = XParagraphAlignment.Center
					gfx.DrawRectangle(brushFondo, recTabla)
					dUy = tf.DrawString(sValor, x10Bold, XBrushes.Black, recTabla)
					If dUy > dUbicY Then
						dUy += font.Height * (dEspaciado * 1.5)
					End If

					dUx += dAx

				Next

				If dUy > dUbicY Then
					dUbicY = dUy
				End If

				' Detail records start at index 6 and take 5 fields each: a type and a key shown
				' together in column 2, the concept in column 3, and two amounts in columns 4 and
				' 5. The first six fields are the totals area and are not drawn here.
				For iC As Int32 = 6 To aValores.Length - 1 Step 5

					If dUbicY + (dYRec * 1.1) > dPieY Then
						pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
						tf = New XTextFormatter(gfx)
						' After a page change, the deductions table also starts at the new page's
						' Y, not at the position from the earlier page.
						dYRha = dUbicY
					End If

					dUx = dIniIzq

					For iC2 As Int32 = 2 To 5

						If iC2 <= 2 Then

							tf.Alignment = XParagraphAlignment.Left
							' For iC2 = 2, the field pair at iC and iC + 1 is joined as "type -
							' key". Each later column reads the field at iC + iC2 - 1.
							sValor = aValores(iC + iC2 - 2) & " - " & aValores(iC + iC2 - 1)

						Else

							If iC2 = 4 Or iC2 = 5 Then

								dValor = CDbl(aValores(iC + iC2 - 1))
								sValor = pffNum(dValor, sMilesF & "6", 0)

								' The amount is centered when pffNum returns "-", and
								' right-aligned otherwise.
								If sValor = "-" Then
									tf.Alignment = XParagraphAlignment.Center
								Else
									tf.Alignment = XParagraphAlignment.Right
								End If

							Else

								tf.Alignment = XParagraphAlignment.Left
								sValor = aValores(iC + iC2 - 1)

							End If

						End If

						dAx = dAnChdColumnaN(iC2)
						' The type cell is drawn at 95% of its column width so its text stays
						' clear of the concept column. The full width is restored before dUx
						' advances, keeping the columns aligned.
						If iC2 = 2 Then dAx *= 0.95
						recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
						dUy = tf.DrawString(sValor, x10Normal, XBrushes.Black, recTabla)
						If dUy > dUbicY Then
							dUy += font.Height * (dEspaciado * 1.5)
						End If

						If iC2 = 2 Then dAx = dAnChdColumnaN(iC2)
						dUx += dAx

					Next

					If dUy > dUbicY Then
						dUbicY = dUy
					End If

				Next

				' The totals row starts after the type column. Choose indices 3 to 5 give the
				' label, then the total taxed and exempt amounts from fields 3 and 4.
				dUx = dIniIzq + dAnChdColumnaN(2)

				For iC As Int32 = 3 To 5

					sValor = CStr(Choose(iC, "", "", "Total de Percepciones", pffNum(CDbl(aValores(3)), sMilesF & "6", 0), _
					  pffNum(CDbl(aValores(4)), sMilesF & "6", 0)))

					dAx = dAnChdColumnaN(iC)

					recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
					' Label cells are centered, as are amounts that format to "-". Other amounts
					' are right-aligned.
					If iC < 4 Or sValor = "-" Then
						tf.Alignment = XParagraphAlignment.Center
					Else
						tf.Alignment = XParagraphAlignment.Right
					End If
					gfx.DrawRectangle(brushFondo, recTabla)
					dUy = tf.DrawString(sValor, x10Bold, XBrushes.Black, recTabla)
					If dUy > dUbicY Then
						dUy += font.Height * (dEspaciado * 1.5)
					End If

					dUx += dAx

				Next

				If dUy > dUbicY Then
					dUbicY = dUy
				End If

				' A quarter row separates the totals row from what follows.
				dUbicY += (dYRec / 4)

				sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo Deducciones " & [iN]
				' dYRhd keeps the Y where the perceptions table ended. The final Y of the stage is
				' the lower end of the two tables.
				Dim dYRhd As Double = dUbicY 'Ubicación vertical al terminar las percepciones


				' dUbicY moves back up to dYRha so the deductions table is drawn beside the
				' perceptions table.
				dUbicY = dYRha

				sValor = "Nómina Deducciones"
				' The deductions table starts just past the middle of the width, at half of
				' dAnchoMax plus 0.5%. That clears the perceptions table, which is 49.5% wide.
				dUx = dIniIzq + (dAnchoMax / 2) + (dAnchoMax * 0.005)

				For iC As Int32 = 2 To 5

					sValor = CStr(Choose(iC, "", "Tipo Deducción", "Concepto", "Importe", "Impuesto"))

					dAx = dAnChdColumnaN(iC)

					recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
					tf.Alignment = XParagraphAlignment.Center
					gfx.DrawRectangle(brushFondo, recTabla)
					dUy = tf.DrawString(sValor, x10Bold, XBrushes.Black, recTabla)
					If dUy > dUbicY Then
						dUy += font.Height * (dEspaciado * 1.5)
					End If

					dUx += dAx

				Next

				If dUy > dUbicY Then
					dUbicY = dUy
				End If

				sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_Deducciones", "")
				' The leading "0" fix is applied again because the group is read again.
				If sValor.Substring(0, 2) = "||" Then sValor = "0" & sValor

				aValores = Split(sValor, "||", -1, CompareMethod.Text)

				' This resets the once-per-movement guard for the ISR breakdown, described in the
				' existing comment below.
				boNoIncapacidades = False
				' Deduction records start at index 3 and take 4 fields each: a type and a key
				' shown together in column 2, the concept in column 3, and the amount. Index 2 is
				' skipped, and indices 0 and 1 are the totals.
				For iC As Int32 = 3 To aValores.Length - 1 Step 4

					If dUbicY + (dYRec * 1.1) > dPieY Then
						pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
						tf = New XTextFormatter(gfx)
						dYRhd = dUbicY
					End If

					' A record whose concept field equals "ISR" triggers the breakdown drawn above
					' it.
					If aValores(iC + 2) = "ISR" Then

						sValor = pfwIni_Leer(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_ISR_Desglose", "")

						' The breakdown group is a flat list of label/value pairs. It is drawn
						' only when its text is longer than 10 characters, and only for the first
						' ISR row of the movement.
						If sValor.Length > 10 And Not boNoIncapacidades Then

							Dim aCorres() As String = Split(sValor, "||", -1, CompareMethod.Text)

							For iC1 = 0 To aCorres.Length - 1 Step 2

								' Each breakdown label is indented into the concept column by 10%
								' of the amount-column width. The value goes in a narrower
								' right-aligned box at 65% of the last column width.
								dUx = dIniIzq + (dAnchoMax / 2) + (dAnchoMax * 0.005) + dAnChdColumnaN(2) + (dAnChdColumnaN(4) * 0.1)
								sValor = aCorres(iC1)
								tf.Alignment = XParagraphAlignment.Left

								dAx = dAnChdColumnaN(3)

								recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
								dUy = tf.DrawString(sValor, x10Normal, XBrushes.Black, recTabla)
								If dUy > dUbicY Then
									dUy += font.Height * (dEspaciado * 1.5)
								End If

								dUx += dAx + (dAnChdColumnaN(4) * 0.65)
								sValor = aCorres(iC1 + 1)
								tf.Alignment = XParagraphAlignment.Right

								dAx = dAnChdColumnaN(5) * 0.65
								recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
								dUy = tf.DrawString(sValor, x10Normal, XBrushes.Black, recTabla)
								If dUy > dUbicY Then
									dUy += font.Height * (dEspaciado * 1.5)
								End If

								If dUy > dUbicY Then dUbicY = dUy

							Next

							Dim pen As New XPen(XColors.Black, 0.5)
							' A thin rule is drawn under the breakdown values. Its start uses dUy,
							' the Y of the last value drawn, and its end uses dUbicY.
							gfx.DrawLine(pen, New XPoint(dUx, dUy), New XPoint(dUx + dAx + (dAnChdColumnaN(4) * 0.3) + (dAnChdColumnaN(5) * 0.3), dUbicY))

							' Space equal to 1.1 times the dEspaciado fraction of the font height
							' is left between the breakdown and the ISR row.
							dUy = dUbicY + (font.Height * (dEspaciado * 1.1))

							If dUy > dUbicY Then dUbicY = dUy

						End If

						' This flag is set after the first ISR deduction whether or not a
						' breakdown was drawn. It is reset before each movement's deductions, so
						' the ISR breakdown appears above at most one ISR row per movement.
						boNoIncapacidades = True
					End If

					dUx = dIniIzq + (dAnchoMax / 2) + (dAnchoMax * 0.005)

					For iC2 As Int32 = 2 To 4

						If iC2 < 3 Then

							sValor = aValores(iC + iC2 - 2) & " - " & aValores(iC + iC2 - 1)
							tf.Alignment = XParagraphAlignment.Left

						Else

							If iC2 = 4 Then

								dValor = CDbl(aValores(iC + iC2 - 1))
								sValor = pffNum(dValor, sMilesF & "6", 0)

								If sValor = "-" Then
									tf.Alignment = XParagraphAlignment.Center
								Else
									tf.Alignment = XParagraphAlignment.Right
								End If

								' An ISR amount skips the Importe column. dUx moves past column 4,
								' and iC2 is set to 5 so its width is used, so the amount lands in
								' the Impuesto column. The Next that follows then ends the loop.
								If aValores(iC + iC2 - 2) = "ISR" Then
									dUx += dAnChdColumnaN(iC2)
									iC2 = 5
								End If

							Else

								sValor = aValores(iC + iC2 - 1)
								tf.Alignment = XParagraphAlignment.Left

							End If

						End If

						dAx = dAnChdColumnaN(iC2)
						If iC2 = 2 Then dAx *= 0.95
						recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
						dUy = tf.DrawString(sValor, x10Normal, XBrushes.Black, recTabla)
						If dUy > dUbicY Then
							dUy += font.Height * (dEspaciado * 1.5)
						End If

						If iC2 = 2 Then dAx = dAnChdColumnaN(iC2)
						dUx += dAx

					Next

					If dUy > dUbicY Then
						dUbicY = dUy
					End If

				Next

				' The deduction totals row begins after the type column of the right-hand table.
				' It shows the totals from fields 0 and 1.
				dUx = dIniIzq + (dAnchoMax / 2) + (dAnchoMax * 0.005) + dAnChdColumnaN(2)

				For iC As Int32 = 3 To 5

					sValor = CStr(Choose(iC, "", "", "Total de Deducciones", pffNum(CDbl(aValores(0)), sMilesF & "6", 0), _
					  pffNum(CDbl(aValores(1)), sMilesF & "6", 0)))

					dAx = dAnChdColumnaN(iC)

					recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
					If iC < 4 Or sValor = "-" Then
						tf.Alignment = XParagraphAlignment.Center
					Else
						tf.Alignment = XParagraphAlignment.Right
					End If
					gfx.DrawRectangle(brushFondo, recTabla)
					dUy = tf.DrawString(sValor, x10Bold, XBrushes.Black, recTabla)
					If dUy > dUbicY Then
						dUy += font.Height * (dEspaciado * 1.5)
					End If

					dUx += dAx

				Next

				If dUy > dUbicY Then
					dUbicY = dUy
				End If

				dUbicY += (dYRec / 4)

				' Whichever table ended lower decides where the page continues, so neither table
				' is overdrawn by the next block.
				If dYRhd > dUbicY Then
					dUbicY = dYRhd
				End If

				dUbicY += (font.Height * dEspaciado)

			End If


			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo OtrosPagos " & [iN]

			' An empty other-payments group skips the whole table for this movement.
			sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_OtrosPagos", "")

			If sValor <> "" Then

				aValores = Split(sValor, "||", -1, CompareMethod.Text)
				dUx = dIniIzq

				For iC As Int32 = 2 To 5

					sValor = CStr(Choose(iC, "", "Tipo Otro Pago", "Concepto", "Importe", "Subsidio Causado"))

					dAx = dAnChdColumnaN(iC)

					recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
					tf.Alignment = XParagraphAlignment.Center
					gfx.DrawRectangle(brushFondo, recTabla)
					' The "Subsidio Causado" header uses a regular font two sizes below iLetra so
					' it fits the narrow last column.
					If iC = 5 Then
						Dim x8Bold As New XFont("Arial", iLetra - 2, XFontStyle.Regular)
						dUy = tf.DrawString(sValor, x8Bold, XBrushes.Black, recTabla)
					Else
						dUy = tf.DrawString(sValor, x10Bold, XBrushes.Black, recTabla)
					End If
					If dUy > dUbicY Then
						dUy += font.Height * (dEspaciado * 1.5)
					End If

					dUx += dAx

				Next

				If dUy > dUbicY Then
					dUbicY = dUy
				End If


				' The other-payments total is summed here from each row's amount, not read from
				' the group.
				Dim dTotalOtrosPagos As Double = 0.0

				' Other-payment records take 4 fields each: a type and a key shown together, the
				' concept, and the amount.
				For iC As Int32 = 0 To aValores.Length - 1 Step 4

					If dUbicY + (dYRec * 1.1) > dPieY Then
						pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
						tf = New XTextFormatter(gfx)
					End If

					' Type "002" may get the ISR breakdown above it and a subsidy figure in the
					' last column.
					If aValores(iC) = "002" Then

						sValor = pfwIni_Leer(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_ISR_Desglose", "")

						dValor = CDbl(aValores(iC + 3))

						' Here the breakdown is drawn only when its text is longer than 10
						' characters and the row's amount exceeds 0.01. It is not limited to once
						' per movement.
						If sValor.Length > 10 And dValor > 0.01 Then

							Dim aCorres() As String = Split(sValor, "||", -1, CompareMethod.Text)

							For iC1 = 0 To aCorres.Length - 1 Step 2

								' The breakdown sits in the left table, indented into the concept
								' column by 20% of the amount-column width. The label box is
								' narrowed by 65% of that width, which is given to the value box.
								dUx = dIniIzq + dAnChdColumnaN(2) + (dAnChdColumnaN(4) * 0.2)
								sValor = aCorres(iC1)
								tf.Alignment = XParagraphAlignment.Left

								dAx = dAnChdColumnaN(3) - (dAnChdColumnaN(4) * 0.65)

								recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
								dUy = tf.DrawString(sValor, x10Normal, XBrushes.Black, recTabla)
								If dUy > dUbicY Then
									dUy += font.Height * (dEspaciado * 1.5)
								End If

								dUx += dAx
								sValor = aCorres(iC1 + 1)
								tf.Alignment = XParagraphAlignment.Right

								dAx = dAnChdColumnaN(4) * 0.65
								recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
								dUy = tf.DrawString(sValor, x10Normal, XBrushes.Black, recTabla)
								If dUy > dUbicY Then
									dUy += font.Height * (dEspaciado * 1.5)
								End If

								If dUy > dUbicY Then dUbicY = dUy

							Next

							Dim pen As New XPen(XColors.Black, 0.5)
							gfx.DrawLine(pen, New XPoint(dUx, dUy), New XPoint(dUx + dAx + (dAnChdColumnaN(4) * 0.9), dUy))

							dUy = dUbicY + (font.Height * (dEspaciado * 1.1))

							If dUy > dUbicY Then dUbicY = dUy

						End If

					End If

					dUx = dIniIzq

					For iC2 As Int32 = 2 To 4

						If iC2 < 3 Then

							tf.Alignment = XParagraphAlignment.Left
							sValor = aValores(iC + iC2 - 2) & " - " & aValores(iC + iC2 - 1)

						Else

							If iC2 = 4 Or iC2 = 5 Then

								dValor = CDbl(aValores(iC + iC2 - 1))
								' Every amount drawn in column 4 is added to the running total, so
								' the total row below equals the sum of the rows shown.
								dTotalOtrosPagos += dValor
								sValor = pffNum(dValor, sMilesF & "6", 0)

								If sValor = "-" Then
									tf.Alignment = XParagraphAlignment.Center
								Else
									tf.Alignment = XParagraphAlignment.Right
								End If

							Else

								tf.Alignment = XParagraphAlignment.Left
								sValor = aValores(iC + iC2 - 1)

							End If

						End If

						dAx = dAnChdColumnaN(iC2)
						If iC2 = 2 Then dAx *= 0.95
						recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
						dUy = tf.DrawString(sValor, x10Normal, XBrushes.Black, recTabla)
						If dUy > dUbicY Then
							dUy += font.Height * (dEspaciado * 1.5)
						End If

						If iC2 = 2 Then dAx = dAnChdColumnaN(iC2)
						dUx += dAx

					Next

					If aValores(iC) = "002" Then

						' The subsidy is drawn in column 5, whose left edge is the sum of widths
						' 2, 3 and 4.
						dUx = dIniIzq + dAnChdColumnaN(2) + dAnChdColumnaN(3) + dAnChdColumnaN(4)

						' The subsidy value comes from its own group, converted with CVDoble and
						' formatted as "Miles2", not from the record fields.
						sValor = pffNum(CVDoble(pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_SubsidioAlEmpleo", "")), "Miles2", 0)

						dAx = dAnChdColumnaN(5)
						recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
						dUy = tf.DrawString(sValor, x10Normal, XBrushes.Black, recTabla)
						If dUy > dUbicY Then
							dUy += font.Height * (dEspaciado * 1.5)
						End If

					End If

					If dUy > dUbicY Then
						dUbicY = dUy
					End If

				Next

				' The totals row has only label and amount cells. No figure is shown in the
				' subsidy column.
				dUx = dIniIzq + dAnChdColumnaN(2)

				For iC As Int32 = 3 To 4

					sValor = CStr(Choose(iC, "", "", "Total de Otros Pagos", pffNum(dTotalOtrosPagos, sMilesF & "6", 0)))

					dAx = dAnChdColumnaN(iC)

					recTabla = New XRect(dUx, dUbicY, dAx, dYRec)
					If iC < 4 Or sValor = "-" Then
						tf.Alignment = XParagraphAlignment.Center
					Else
						tf.Alignment = XParagraphAlignment.Right
					End If
					gfx.DrawRectangle(brushFondo, recTabla)
					dUy = tf.DrawString(sValor, x10Bold, XBrushes.Black, recTabla)
					If dUy > dUbicY Then
						dUy += font.Height * (dEspaciado * 1.5)
					End If

					dUx += dAx

				Next

				If dUy > dUbicY Then
					dUbicY = dUy
				End If

				dUbicY = dUbicY + (font.Height * dEspaciado * 1.5)
			End If


			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo HorasExtra " & [iN]

			' The extra-data list holds the names of further groups, separated by "||". An empty
			' list becomes "-" so the tests below see a non-empty string.
			Dim sDatosExtras As String = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_DatosExtras", "")
			If sDatosExtras = "" Then sDatosExtras = "-"

			Dim aDE() As String = Split(sDatosExtras, "||", -1, CompareMethod.Text)


			' The overtime stage runs when any extra group name contains "HorasExtra". The test
			' ignores case.
			If InStr(sDatosExtras, "HorasExtra", CompareMethod.Text) > 0 Then

				dEspaciadoLabel = dAnchoMax * 0.01
				dAx = (dAnchoMax - (dEspaciadoLabel * 3)) / 4

				' boEncabezado makes sure the heading is drawn once per movement. It goes before
				' the first overtime record, and each later record is printed through
				' pfPDF_Nomina_Impresion2.
				Dim boEncabezado As Boolean = False

				For iC As Int32 = 0 To aDE.Length - 1

					If InStr(aDE(iC), "HorasExtra", CompareMethod.Text) > 0 Then

						' Here aDE(iC) is used as the full group key, not built from the movement
						' number.
						sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", aDE(iC), "")
						aValores = Split(sValor, "||", -1, CompareMethod.Text)
						' aDG is sized for the whole group, but each record refills only its first
						' 8 entries, because iNumDG is reset per record.
						ReDim aDG((aValores.Length * 2))

						' Overtime records take 4 fields each: days, hour type, hours and amount
						' paid. All four are always added as pairs.
						For iC2 As Int32 = 0 To aValores.Length - 1 Step 4

							iNumDG = 0

							For iC3 As Int32 = 0 To 3

								sValor = CStr(Choose(iC3 + 1, "Dias", "Tipo Horas", "Horas Extra", "Importe Pagado"))

								aDG(iNumDG) = sValor

								If iC3 = 1 Then
									' Hour-type codes "01" to "03" are expanded. Any other code is
									' shown as it is.
									Select Case aValores(iC3 + iC2)
										Case "01"
											aValores(iC3 + iC2) &= " - Dobles"

										Case "02"
											aValores(iC3 + iC2) &= " - Triples"

										Case "03"
											aValores(iC3 + iC2) &= " - Simples"

									End Select

								ElseIf iC3 = 3 Then
									dValor = CDbl(aValores(iC3 + iC2))
									aValores(iC3 + iC2) = pffNum(dValor, sMilesF & "6", 0)
								End If

								aDG(iNumDG + 1) = aValores(iC3 + iC2)
								iNumDG += 2

							Next

							' This test always passes, because each record adds four pairs.
							If iNumDG > 0 Then

								sValor = "Nómina Horas Extra"
								If (dUbicY + (dYRec * 3)) > dPieY Then
									pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
									tf = New XTextFormatter(gfx)
								End If

								If Not boEncabezado Then

									recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
									tf.Alignment = XParagraphAlignment.Left
									gfx.DrawRectangle(brushFondo, recTabla)
									dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)
									If dUy > dUbicY Then
										dUbicY = dUy + (font.Height * (dEspaciado * 1.5))
									End If

									boEncabezado = True

									pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
									  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 4, sError)
									tf = New XTextFormatter(gfx)

								Else

									pfPDF_Nomina_Impresion2(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
									  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 4, sError)
									tf = New XTextFormatter(gfx)
								End If

							End If

						Next

					End If

				Next

				' A trailing gap is added only if at least one overtime record was printed.
				If boEncabezado Then
					dUbicY += (font.Height * dEspaciado * 1.5)
				End If

			End If


			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo AccionesOTitulos " & [iN]

			' Share or title groups are found the same way, by name in the extra-data list. Each
			' one prints its own heading and a block of two amounts.
			If InStr(sDatosExtras, "AccionesOTitulos", CompareMethod.Text) > 0 Then

				dEspaciadoLabel = dAnchoMax * 0.01
				dAx = (dAnchoMax - (dEspaciadoLabel * 3)) / 4

				For iC As Int32 = 0 To aDE.Length - 1

					If InStr(aDE(iC), "AccionesOTitulos", CompareMethod.Text) > 0 Then

						ReDim aDG(20)
						iNumDG = 0

						sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", aDE(iC), "")
						aValores = Split(sValor, "||", -1, CompareMethod.Text)

						For iC3 As Int32 = 0 To 1

							sValor = CStr(Choose(iC3 + 1, "Valor Mercado", "Precio al Otorgarse"))

							aDG(iNumDG) = sValor
							' Both amounts must be numeric, or CDbl fails.
							dValor = CDbl(aValores(iC3))
							aValores(iC3) = pffNum(dValor, sMilesF & "6", 0)
							aDG(iNumDG + 1) = aValores(iC3)

							iNumDG += 2

						Next

						If iNumDG > 0 Then

							sValor = "Nómina Acciones O Titulos"
							If (dUbicY + (dYRec * 3)) > dPieY Then
								pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
								tf = New XTextFormatter(gfx)
							End If

							recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
							tf.Alignment = XParagraphAlignment.Left
							gfx.DrawRectangle(brushFondo, recTabla)
							dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)
							If dUy > dUbicY Then
								dUbicY = dUy + (font.Height * (dEspaciado * 1.5))
							End If

							pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
							  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 4, sError)
							tf = New XTextFormatter(gfx)

						End If

					End If

				Next

				' This gap is added whenever the name test passes, even if nothing matched in the
				' loop.
				dUbicY += (font.Height * dEspaciado * 1.5)
			End If

			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo JubilacionPensionRetiro " & [iN]

			' The retirement group gives up to five amounts, in the order of the labels below.
			' aDG(9) holds exactly five pairs.
			sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_JubilacionPensionRetiro", "")
			aValores = Split(sValor, "||", -1, CompareMethod.Text)
			ReDim aDG(9)
			iNumDG = 0

			For iC As Int32 = 0 To aValores.Length - 1

				sValor = CStr(Choose(iC + 1, "Total una Exhibición", "Total Parcialidad", "Monto Diario", _
				  "Ingreso Acumulable", "Ingreso No Acumulable"))

				' The first three amounts are shown only when present and not "0.00". The two
				' income amounts from index 3 on are always shown, so they must be numeric.
				If iC >= 3 OrElse (aValores(iC) <> "0.00" And aValores(iC) <> "" And aValores(iC) <> "-") Then

					aDG(iNumDG) = sValor
					dValor = CDbl(aValores(iC))
					aValores(iC) = pffNum(dValor, sMilesF & "6", 0)
					aDG(iNumDG + 1) = aValores(iC)

					iNumDG += 2
				End If

			Next

			If iNumDG > 0 Then

				dEspaciadoLabel = dAnchoMax * 0.01
				dAx = (dAnchoMax - (dEspaciadoLabel * 3)) / 4

				sValor = "Nómina Jubilación - Pensión Retiro"
				If (dUbicY + (dYRec * 3)) > dPieY Then
					pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
					tf = New XTextFormatter(gfx)
				End If

				recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
				tf.Alignment = XParagraphAlignment.Left
				gfx.DrawRectangle(brushFondo, recTabla)
				dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)
				If dUy > dUbicY Then
					dUbicY = dUy + (font.Height * (dEspaciado * 1.5))
				End If

				pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
				  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 4, sError)
				tf = New XTextFormatter(gfx)

				dUbicY += (font.Height * dEspaciado * 1.5)

			End If

			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo SeparacionIndemnizacion " & [iN]

			sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_SeparacionIndemnizacion", "")
			' The severance group has up to five fields, in the order of the labels below, and
			' they fill the three-column block.
			aValores = Split(sValor, "||", -1, CompareMethod.Text)
			ReDim aDG(10)
			iNumDG = 0

			For iC As Int32 = 0 To aValores.Length - 1

				sValor = CStr(Choose(iC + 1, "Total Pagado", "Num. Años Servicio", "Ultimo Sueldo Mens. Ord.", _
				  "Ingreso Acumulable", "Ingreso No Acumulable"))

				If aValores(iC) <> "" And aValores(iC) <> "-" Then

					aDG(iNumDG) = sValor
					' Index 1 is a count of years and is shown as read. The other fields are
					' formatted as amounts.
					If iC <> 1 Then
						dValor = CDbl(aValores(iC))
						aValores(iC) = pffNum(dValor, sMilesF & "6", 0)
					End If
					aDG(iNumDG + 1) = aValores(iC)
					iNumDG += 2
				End If

			Next

			If iNumDG > 0 Then

				dEspaciadoLabel = dAnchoMax * 0.01
				' Severance, compensation and disability blocks use three columns, matching the 3
				' passed to the printer.
				dAx = (dAnchoMax - (dEspaciadoLabel * 2)) / 3

				sValor = "Nómina Separación - Indemnización"
				If (dUbicY + (dYRec * 3)) > dPieY Then
					pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
					tf = New XTextFormatter(gfx)
				End If

				recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
				tf.Alignment = XParagraphAlignment.Left
				gfx.DrawRectangle(brushFondo, recTabla)
				dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)
				If dUy > dUbicY Then
					dUbicY = dUy + (font.Height * (dEspaciado * 1.5))
				End If

				pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
				  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 3, sError)
				tf = New XTextFormatter(gfx)

				dUbicY += (font.Height * dEspaciado * 1.5)

			End If


			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo CompensacionSaldosAFavor " & [iN]

			' The compensation block runs only when the extra-data list names it. Its values,
			' balance, year and remainder, are shown unformatted.
			If InStr(sDatosExtras, "CompensacionSaldosAFavor", CompareMethod.Text) > 0 Then

				sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_CompensacionSaldosAFavor", "")
				aValores = Split(sValor, "||", -1, CompareMethod.Text)
				ReDim aDG(8)
				iNumDG = 0

				For iC As Int32 = 0 To aValores.Length - 1

					sValor = CStr(Choose(iC + 1, "Saldo A Favor", "Año", "Remanente Saldo a Favor"))

					If aValores(iC) <> "" And aValores(iC) <> "-" Then
						aDG(iNumDG) = sValor
						aDG(iNumDG + 1) = aValores(iC)
						iNumDG += 2
					End If

				Next

				If iNumDG > 0 Then

					dEspaciadoLabel = dAnchoMax * 0.01
					dAx = (dAnchoMax - (dEspaciadoLabel * 2)) / 3

					sValor = "Nómina Compensación de Saldos a Favor"
					If (dUbicY + (dYRec * 3)) > dPieY Then
						pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
						tf = New XTextFormatter(gfx)
					End If

					recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
					tf.Alignment = XParagraphAlignment.Left
					gfx.DrawRectangle(brushFondo, recTabla)
					dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)
					If dUy > dUbicY Then
						dUbicY = dUy + (font.Height * (dEspaciado * 1.5))
					End If

					pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
					  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 3, sError)
					tf = New XTextFormatter(gfx)

					dUbicY += (font.Height * dEspaciado * 1.5)

				End If

			End If



			sError = "Error al exportar los datos del complemento de nóminas 1.2, nodo Incapacidades " & [iN]

			sValor = pfwIni_LeerGrupo(sArchivoIni, "Nomina_12", "NM" & Format([iN], "0") & "_Incapacidades", "")
			aValores = Split(sValor, "||", -1, CompareMethod.Text)
			' The record count is the field count divided by 3, rounded by CLng. An empty group
			' still splits into one element, giving 0.
			iNumDG = CLng(aValores.Length / 3)

			' The text test prevents an empty group from being treated as a record.
			If sValor <> "" AndAlso iNumDG > 0 Then

				' Each disability record can add 3 pairs (6 entries). The array is sized from that
				' count, and iNumDG is then reset to count what is actually added.
				iNumDG = iNumDG * 6
				ReDim aDG(iNumDG)
				iNumDG = 0

				For iC As Int32 = 0 To aValores.Length - 1 Step 3

					For iC2 As Int32 = 0 To 2

						sValor = CStr(Choose(iC2 + 1, "Dias de Incapacidad", "Tipo de Incapacidad", "Importe Monetario"))

						' Fields that are empty or "-" are skipped inside a record, so pairs from
						' different records can run together in the block.
						If aValores(iC2 + iC) <> "" And aValores(iC2 + iC) <> "-" Then

							aDG(iNumDG) = sValor

							If iC2 = 1 Then 'Tipo Incapacidad
								Select Case aValores(iC2 + iC)
									Case "01"
										aValores(iC2 + iC) &= " - Riesgo de trabajo."

									Case "02"
										aValores(iC2 + iC) &= " - Enfermedad en general."

									Case "03"
										aValores(iC2 + iC) &= " - Maternidad."

								End Select

							ElseIf iC2 = 2 Then

								dValor = CDbl(aValores(iC2 + iC))
								aValores(iC2 + iC) = pffNum(dValor, sMilesF & "6", 0)

							End If

							aDG(iNumDG + 1) = aValores(iC2 + iC)
							iNumDG += 2

						End If

					Next


				Next

			End If


			' iNumDG stays 0 when the group was empty, so the disability block is skipped.
			If iNumDG > 0 Then

				dEspaciadoLabel = dAnchoMax * 0.01
				dAx = (dAnchoMax - (dEspaciadoLabel * 2)) / 3

				sValor = "Nómina Incapacidades"
				If (dUbicY + (dYRec * 3)) > dPieY Then
					pfPDF_Empresa(pdfDoc, pdfPagina, gfx, gfxPrev, dUbicY, dIniIzq, dAnchoMax, iLetra, fFact, sManejoEM, iFormato, False, False, sError)
					tf = New XTextFormatter(gfx)
				End If

				recTabla = New XRect(dIniIzq, dUbicY, dAnchoMax, dYRec + (font.Height * (dEspaciado * 1.5)))
				tf.Alignment = XParagraphAlignment.Left
				gfx.DrawRectangle(brushFondo, recTabla)
				dUy = tf.DrawString(sValor, fontB, XBrushes.Black, recTabla)
				If dUy > dUbicY Then
					dUbicY = dUy + (font.Height * (dEspaciado * 1.5))
				End If

				pfPDF_Nomina_Impresion(aDG, iNumDG, pdfDoc, pdfPagina, gfx, gfxPrev, brushFondo, font, fontB, _
				  dUx, dUbicY, dIniIzq, dYRec, dPieY, dAnchoMax, dAx, dEspaciadoLabel, iLetra, fFact, sManejoEM, iFormato, 3, sError)
				tf = New XTextFormatter(gfx)

				dUbicY += (font.Height * dEspaciado * 1.5)

			End If

		Next

		sError = "Error al exportar los datos del complemento de nóminas 1.2, finalizando"
		' After the last movement, four dEspaciado fractions of the font height are added so the
		' next section of the caller starts below a clear gap.
		dUbicY = dUbicY + (font.Height * dEspaciado * 4)


	End Sub

End Module
