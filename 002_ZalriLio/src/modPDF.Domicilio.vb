' Builds the address text printed on PDF invoices and helps with other layout pieces. Three
' address builders take their data from different places: twelve INI keys chosen by a party code,
' a ten-entry block inside a flat array, or suffixed keys in an INI group read from the
' module-level sArchivoIni. Each returns the text and sets the ByRef line counter to the number of
' lines it produced, so the caller can reserve vertical space. The rest converts a hex colour into
' a PdfSharp brush, writes numbered grids into an Excel sheet through late-bound automation, and
' spreads a commission concept's amount over the other concepts of a nine-field-per-record array.
Imports EVVOLIO.CatalogosSAT
Imports EVVOLIO.ModuloCFDI33
Imports System.Security.Cryptography.X509Certificates
Imports EVVOLIO.Complementos.TimbreFiscalDigital
Imports EVVOLIO.Complementos.Pagos10
Imports System.Drawing
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Partial Module modPDF

    'Domicilio Emisor
    Public Function pfrEF_Domicilio(sArchivoIni As String, iCliente As Long, boTotalDatos As Boolean, ByRef iRenglones As Long) As String
        'Domicilio Emisor
        Dim sDom As String
        Dim sClie As String
        Dim aDom(11) As String
        Dim x As Long
        Dim sCampo As String

        iRenglones = 1
        ' Choose maps codes 1 to 8 to an INI section: 1 and 2 both read EMISOR, 6 gives an empty
        ' section name, and 7 and 8 are the capitalised Emisor and Receptor; outside 1 to 8 Choose
        ' returns Nothing.
        sClie = Choose(iCliente, "EMISOR", "EMISOR", "RECEPTOR", "REMITENTE", "DESTINATARIO", "", "Emisor", "Receptor")
        For x = 0 To 11
            ' The order of this list fixes the aDom indices used below: 0 street, 1 outer number,
            ' 2 inner number, 3 colonia, 4 localidad, 5 referencia, 6 municipio, 7 estado, 8 pais,
            ' 9 postal code, 10 phone, 11 email.
            sCampo = Choose(x + 1, "calle", "noExterior", "noInterior", "colonia", "localidad", "referencia", "municipio", "estado", "pais", "codigoPostal", "telefono", "correo")
            ' Code 2 reads the same EMISOR section under keys with an "e" prefix, such as
            ' "ecalle".
            If iCliente = 2 Then
                sCampo = "e" & sCampo
            End If
            aDom(x) = pfwIni_Leer(sArchivoIni, sClie, sCampo, "")
        Next

        ' Codes 7 and 8 are folded into 1 and 3 only after the loop, because the section name had
        ' to come from the original code; from here on the layout treats them alike.
        If iCliente = 7 Then iCliente = 1
        If iCliente = 8 Then iCliente = 3

        sDom = aDom(0)
        ' An outer number starting with "Km" is joined with a plain space and any other with " #
        ' ", so "Juarez" and "12" give "Juarez # 12".
        sDom &= IIf(aDom(1) <> "", IIf(Mid(aDom(1), 1, 2) <> "Km", " # ", " ") & aDom(1), "")
        sDom &= IIf(Trim(aDom(2)) <> "", " - " & aDom(2), "")
        sDom &= IIf(aDom(3) <> "", ", " & IIf(iCliente = 5, "Col. ", "") & aDom(3), "")
        ' Codes 3, 4 and 5 end the first line with the municipio and start the second with the
        ' localidad; every other code uses the opposite order.
        If iCliente = 3 Or iCliente = 4 Or iCliente = 5 Then
            sDom &= IIf(aDom(6) <> "", ", " & aDom(6), "")
        Else
            sDom &= IIf(aDom(4) <> "", ", " & aDom(4), "")
        End If
        ' The counter starts at 1 and grows by one for each line break; an empty first line adds
        ' no break.
        If sDom <> "" Then
            iRenglones += 1
            sDom &= vbCrLf
        End If

        If iCliente = 3 Or iCliente = 4 Or iCliente = 5 Then
            sDom &= IIf(aDom(4) <> "", aDom(4) & ", ", "")
        Else
            sDom &= IIf(aDom(6) <> "", aDom(6) & ", ", "")
        End If

        sDom &= IIf(aDom(7) <> "", aDom(7) & ", ", "")
        sDom &= IIf(aDom(8) <> "", aDom(8), "")
        sDom &= IIf(aDom(9) <> "", "  C. P. " & aDom(9), "")
        ' Trim plus removing one trailing comma handles a missing country and postal code:
        ' "Jalisco, " becomes "Jalisco".
        sDom = Trim(sDom)
        If sDom <> "" Then
            If Mid(sDom, Len(sDom), 1) = "," Then
                sDom = Mid(sDom, 1, Len(sDom) - 1)
            End If
        End If


        ' Phone and email are added only for code 1 (7 included) when boTotalDatos is set.
        If iCliente <> 2 Then
            If (aDom(10) <> "" Or aDom(11) <> "") And boTotalDatos And iCliente = 1 Then
                If aDom(10) <> "" Then
                    iRenglones += 1
                    sDom &= vbCrLf & "Tel.: " & aDom(10)
                End If
                If aDom(11) <> "" Then
                    iRenglones += 1
                    ' Inside this branch the IIf condition is already true, so the email follows
                    ' the phone on the same line after ten spaces.
                    sDom &= IIf(aDom(11) <> "", "          ", vbCrLf) & "Correo: " & aDom(11)
                End If
            End If
        End If

        sDom &= IIf(aDom(5) <> "", vbCrLf & "Referencia: " & aDom(5), "")

        pfrEF_Domicilio = sDom
    End Function


    'Domicilio del cliente ponerFTO
    Public Function pfrEF_Domicilio2(iClie As Long, aDatosDom() As String, ByRef iRenglones As Integer, boSaltosLinea As Boolean) As String
        'Domicilio del cliente ponerFTO
        Dim sDom As String
        iRenglones = 1
        ' iClie is the offset of one address block in aDatosDom, with the same field order as aDom
        ' above from 0 to 9; at least ten entries must exist from that offset on.
        sDom = aDatosDom(iClie + 0)
        sDom &= IIf(aDatosDom(iClie + 1) <> "", IIf(Mid(aDatosDom(iClie + 1), 1, 2) <> "Km", " # ", " ") & aDatosDom(iClie + 1), "")
        sDom &= IIf(Trim(aDatosDom(iClie + 2)) <> "", " - " & aDatosDom(iClie + 2), "")
        sDom &= IIf(aDatosDom(iClie + 3) <> "", ", " & aDatosDom(iClie + 3), "")
        sDom &= IIf(aDatosDom(iClie + 4) <> "", ", " & aDatosDom(iClie + 4), "")

        If sDom <> "" Then
            ' boSaltosLinea chooses between two counted lines and a single line joined with ", ".
            If boSaltosLinea Then
                iRenglones += 1
                sDom &= vbCrLf
            Else
                sDom &= ", "
            End If
        End If

        sDom &= IIf(aDatosDom(iClie + 6) <> "", aDatosDom(iClie + 6) & ", ", "")
        sDom &= IIf(aDatosDom(iClie + 7) <> "", aDatosDom(iClie + 7) & ", ", "")
        sDom &= IIf(aDatosDom(iClie + 8) <> "", aDatosDom(iClie + 8), "")
        sDom &= IIf(aDatosDom(iClie + 9) <> "", "  C. P. " & aDatosDom(iClie + 9), "")
        sDom = Trim(sDom)
        If sDom <> "" Then
            If Mid(sDom, Len(sDom), 1) = "," Then
                sDom = Mid(sDom, 1, Len(sDom) - 1)
            End If
        End If
        ' The reference goes after the trailing-comma cleanup, on its own counted line or appended
        ' with ", ".
        sDom &= IIf(aDatosDom(iClie + 5) <> "", IIf(boSaltosLinea, vbCrLf, ", ") & "Referencia: " & aDatosDom(iClie + 5), "")
        If aDatosDom(iClie + 5) <> "" And boSaltosLinea Then
            iRenglones += 1
        End If


        pfrEF_Domicilio2 = sDom

    End Function


    'Domicilio del cliente renda local
    Public Function pfrEF_Domicilio3(sGrupo As String, ByRef iRenglones As Integer, boSaltosLinea As Boolean, sDatoAdd As String) As String
        Dim sDom As String
        Dim sCampo As String
        Dim sDato As String
        Dim iCampo As Integer
        iRenglones = 1
        ' Every key carries the sDatoAdd suffix, so one INI group can hold several addresses, such
        ' as "Calle2". A value of "-" is treated like an empty one.
        sDom = pfwIni_Leer(sArchivoIni, sGrupo, "Calle" & sDatoAdd, "")

        sDato = pfwIni_Leer(sArchivoIni, sGrupo, "NumeroExterior" & sDatoAdd, "")
        If Not String.IsNullOrEmpty(sDato) And sDato <> "-" Then
            sDom &= IIf(Mid(sDato, 1, 2) <> "Km", " # ", " ") & sDato
        End If

        sDato = pfwIni_Leer(sArchivoIni, sGrupo, "NumeroInterior" & sDatoAdd, "")
        If Not String.IsNullOrEmpty(sDato) And sDato <> "-" Then
            sDom &= " - " & sDato
        End If

        ' Colonia, localidad, estado and pais get a ", " prefix; municipio gets none because it
        ' opens the second line; the postal code gets " C. P. ".
        For iCampo = 1 To 6
            sCampo = Choose(iCampo, "Colonia", "Localidad", "Municipio", "Estado", "Pais", "CodigoPostal") & sDatoAdd
            sDato = pfwIni_Leer(sArchivoIni, sGrupo, sCampo, "")
            If Not String.IsNullOrEmpty(sDato) And sDato <> "-" Then
                If iCampo = 6 Then
                    sDom &= " C. P. " & sDato
                Else
                    sDom &= IIf(iCampo <> 3, ", ", "") & sDato
                End If
            End If
            ' The break comes after the localidad. For street "A", colonia "B", empty localidad
            ' and municipio "C", the result is "A, B" then a line break and then "C".
            If iCampo = 2 And sDom <> "" Then
                If boSaltosLinea Then
                    iRenglones += 1
                    sDom &= vbCrLf
                Else
                    sDom &= ", "
                End If
            End If
        Next

        ' The reference is read here but appended only after the trim, so the comma cleanup does
        ' not touch it.
        sDato = pfwIni_Leer(sArchivoIni, sGrupo, "Referencia" & sDatoAdd, "")

        ' Trim also removes the space of a trailing ", " left when the single-line joiner had
        ' nothing after it, so the comma check can find the comma.
        sDom = Trim(sDom)
        If sDom <> "" Then
            If Mid(sDom, Len(sDom), 1) = "," Then
                sDom = Mid(sDom, 1, Len(sDom) - 1)
            End If
        End If

        If Not String.IsNullOrEmpty(sDato) And sDato <> "-" Then
            sDom &= IIf(boSaltosLinea, vbCrLf, ", ") & "Referencia: " & sDato
            If boSaltosLinea Then iRenglones += 1
        End If

        pfrEF_Domicilio3 = sDom

    End Function

    Public Function ConvertToRbg(HexColor As String) As XBrush
        ' Accepts "#RRGGBB" or "RRGGBB". Each two-character pair is read as a hex literal, so
        ' "#FF8000" gives 255, 128 and 0.
        HexColor = Replace(HexColor, "#", "")
        Dim Blue As String
        Dim Green As String
        Dim Red As String

        Red = Val("&H" & Mid(HexColor, 1, 2))
        Green = Val("&H" & Mid(HexColor, 3, 2))
        Blue = Val("&H" & Mid(HexColor, 5, 2))

        Dim oBrush As XBrush
        oBrush = New XSolidBrush(XColor.FromArgb(CInt(Blue), CInt(Green), CInt(Red)))

        ConvertToRbg = oBrush

    End Function

#Region "Excel"
    ''' <summary>
    ''' Writes two numbered grids. Entries starting with "A-" fill a grid whose header numbers are 1
    ''' to 8, and entries starting with "N-" fill one headed 17 to 21. Each grid gets a header row
    ''' with a bottom border, then one row per entry.
    ''' </summary>
    Private Sub pfrEF_XLS_PDF_Vinetta(xlsAplic As Object, boDatosAddVinetta As Boolean, aDatosAdd1() As String, lRenglon As Long)

        Dim aDatos() As String
        Dim lColumna As Long
        Dim x As Object
        Dim i As Long
        Dim sNumero As String

        lRenglon += 4
        sNumero = ""

        boDatosAddVinetta = False
        ' The loop starts at index 1, so aDatosAdd1(0) is never examined.
        For i = 1 To UBound(aDatosAdd1)
            If Mid(aDatosAdd1(i), 1, 2) = "A-" Then
                'Vinetta
                If Not boDatosAddVinetta Then
                    boDatosAddVinetta = True

                    'Agregar el número seguido de un guión
                    For lColumna = 1 To 8
                        ' The column is 2*lColumna+6, so the numbers land in columns 8, 10, up to
                        ' 22 and each dash in the column after its number.
                        xlsAplic.Cells(lRenglon, lColumna + 7 + (lColumna - 1)).Value = lColumna
                        xlsAplic.Cells(lRenglon, lColumna + 8 + (lColumna - 1)).Value = "-"
                    Next
                    ' The header row just written, columns 8 (H) to 23 (W).
                    sNumero = "H" & lRenglon & ":W" & lRenglon
                    xlsAplic.Range(sNumero).Select
                    ' In Excel, Borders(9) is the bottom edge; line style 1 is continuous, weight
                    ' 2 is thin and colour index -4105 is automatic.
                    With xlsAplic.Selection.Borders(9)
                        .LineStyle = 1
                        .Weight = 2
                        .ColorIndex = -4105
                    End With

                    lRenglon += 1
                End If


                'Obtener los números hasta 2 dígitos
                aDatos = Split(aDatosAdd1(i), "-", -1, CompareMethod.Text)
                For lColumna = 1 To UBound(aDatos)
                    If aDatos(lColumna) <> "0" Then
                        xlsAplic.Cells(lRenglon, lColumna + 7).Value = aDatos(lColumna)
                    End If
                    If lColumna >= 16 Then Exit For
                Next
                lRenglon += 1
            End If
        Next

        ' Two spare rows follow the block only when at least one "A-" entry was written.
        If boDatosAddVinetta Then
            lRenglon += 2
        End If

        boDatosAddVinetta = False
        For i = 1 To UBound(aDatosAdd1)
            If Mid(aDatosAdd1(i), 1, 2) = "N-" Then
                'Vinetta
                If Not boDatosAddVinetta Then
                    boDatosAddVinetta = True

                    'Agregar el número seguido de un guión
                    For lColumna = 1 To 5
                        ' Here the column is 2*lColumna+8, so the numbers 17 to 21 land in columns
                        ' J, L, N, P and R and the dashes in K to S.
                        xlsAplic.Cells(lRenglon, lColumna + 9 + (lColumna - 1)).Value = lColumna + 16
                        xlsAplic.Cells(lRenglon, lColumna + 10 + (lColumna - 1)).Value = "-"
                    Next
                    ' The header row just written, columns 10 (J) to 19 (S).
                    sNumero = "J" & lRenglon & ":S" & lRenglon
                    xlsAplic.Range(sNumero).Select
                    With xlsAplic.Selection.Borders(9)
                        .LineStyle = 1
                        .Weight = 2
                        .ColorIndex = -4105
                    End With

                    lRenglon += 1
                End If


                'Obtener los números hasta 2 dígitos
                aDatos = Split(aDatosAdd1(i), "-", -1, CompareMethod.Text)
                ' "N-" values start at column J and at most 10 are written.
                For lColumna = 1 To UBound(aDatos)
                    If aDatos(lColumna) <> "0" Then
                        xlsAplic.Cells(lRenglon, lColumna + 9).Value = aDatos(lColumna)
                    End If
                    If lColumna >= 10 Then Exit For
                Next
                lRenglon += 1
            End If
        Next


        If boDatosAddVinetta Then
            lRenglon += 2
        End If


    End Sub

    'Sumar la comisión para que vaya en concepto pero no en la misma columna
    Private Sub pfPDF_Comision(ByRef aConceptos() As String)
        Dim x As Long
        Dim iConcepto As Long
        Dim dTotComision As Double
        Dim lConcepto As Long
        Dim aConcepto() As String
        Dim dImporte As Double
        Dim lIndex As Long
        Dim lTotConcep As Long

        ' Records hold 9 fields each, field k of record i at k + 9*i (as the caller loads them).
        ' Fewer than two full lines leaves nothing to spread onto.
        If UBound(aConceptos) < 18 Then Exit Sub
        ' Each search looks for an exact element match anywhere in the flat array, trying four
        ' spellings in turn.
        iConcepto = Array.IndexOf(aConceptos, "COMISION")
        If iConcepto = -1 Then
            iConcepto = Array.IndexOf(aConceptos, "COMISIÓN")
            If iConcepto = -1 Then
                iConcepto = Array.IndexOf(aConceptos, "Comision")
                If iConcepto = -1 Then
                    iConcepto = Array.IndexOf(aConceptos, "Comisión")
                End If
            End If
        End If

        If iConcepto = -1 Then Exit Sub

        'Registro en que se encuentra
        ReDim aConcepto(UBound(aConceptos) - 9)
        aConcepto(0) = aConceptos(0)
        ' Integer division turns the matched element's index into its record number. Index 13
        ' (record 1, field 4) gives 13 \ 9 = 1. This holds for a match in fields 1 to 8; index 9k+9
        ' would map to record k+1.
        lIndex = iConcepto \ 9
        iConcepto = lIndex

        lConcepto = 0
        lTotConcep = UBound(aConceptos) \ 9

        dTotComision = 0
        ' The amounts (field 6) of every other record are added up and used as weights.
        For x = 0 To lTotConcep - 1
            If iConcepto = x Then
            Else
                dTotComision += aConceptos(6 + (9 * x))
            End If
        Next

        For x = 0 To lTotConcep - 1
            If iConcepto = x Then
            Else
                aConcepto(1 + (lConcepto * 9)) = aConceptos(1 + (x * 9))
                aConcepto(2 + (lConcepto * 9)) = aConceptos(2 + (x * 9))
                aConcepto(3 + (lConcepto * 9)) = aConceptos(3 + (x * 9))
                aConcepto(4 + (lConcepto * 9)) = aConceptos(4 + (x * 9))
                aConcepto(7 + (lConcepto * 9)) = aConceptos(7 + (x * 9))
                aConcepto(8 + (lConcepto * 9)) = aConceptos(8 + (x * 9))
                aConcepto(9 + (lConcepto * 9)) = aConceptos(9 + (x * 9))

                ' Each record gets a share of the commission in proportion to its amount. With
                ' amounts 100 and 300 and a commission of 40, the shares are 10 and 30, so the
                ' amounts become 110 and 330.
                dImporte = aConceptos(6 + (x * 9)) / dTotComision
                dImporte = dImporte * aConceptos(6 + (iConcepto * 9))

                aConcepto(6 + (lConcepto * 9)) = Math.Round(aConceptos(6 + (x * 9)) + dImporte, 6)

                ' The same share divided by the quantity (field 1) is added to the unit price
                ' (field 5). A share of 10 on quantity 2 adds 5.
                dImporte = dImporte / aConceptos(1 + (x * 9))
                aConcepto(5 + (lConcepto * 9)) = Math.Round(aConceptos(5 + (x * 9)) + dImporte, 6)
                lConcepto += 1
            End If
        Next

        ' Because the parameter is ByRef, the caller's array is replaced by the shortened list
        ' without the commission record.
        aConceptos = Nothing
        aConceptos = aConcepto
        aConcepto = Nothing

        Exit Sub


    End Sub
#End Region

End Module
