' Builds the PDF of a fiscal document from values in an INI file: CFDI 3.3/4.0, retenciones, or
' the older CFD/CBB layouts. It records each stage under ACE/Avance in that same file. The header
' is laid out in up to three columns: party data on the left, comprobante data in the middle and
' fiscal data on the right. A running vertical position y tracks the lowest point drawn. That
' position is then handed to the routines for payments, retenciones, references, complements,
' concepts and sealed strings, which all draw on the same page and graphics objects. Format 61
' draws a two-copy receipt instead; every run then numbers the pages, saves with fallback folders,
' copies to the final and target paths, and may open the result.
Imports PdfSharp.Drawing.Layout '<-- Para el texto justificado
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports System.IO '<--- StreamWriter
Imports IO = System.IO
Imports ACE_CFDI

Partial Module modPDF


    ''' <summary>
    ''' sError is ByRef and is set to a stage message before each step, so after any exit it names
    ''' the last stage begun, not only failures. The function returns True without drawing when the
    ''' INI asks for no PDF, or when an old output file cannot be removed. A run that reaches the
    ''' end returns False, including runs where a caught save error was written to ACE/ERR.
    ''' </summary>
    Public Function pfPDF_CreaFactura(ByRef sError As String) As Boolean
        sError = "Error al crear el documento PDF"

        '> Validamos si el proceso es el indicado, en caso de que no sea enviamos un VERDADERO que se interpretará que el proceso fué OK
        If pfwIni_Leer(sArchivoIni, "ACE", "PDF", "") <> "Crea" Then
            If pfwIni_Leer(sArchivoIni, "ACE", "Operacion", "") <> "PDF" Then
                Return True
            End If
        End If

        '> Verificamos el tipo de CFDI que se va a crear
        sCFDI_Version = telviRex_Comun.pfwIni_Leer(sArchivoIni, "ACE", "VersionCFDI", "")

        '> Guardamos el Avance en el Ini
        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Crea", True)

        ' Every drawing helper receives both the main graphics and the copy's graphics. In this
        ' function only documento is saved; documentoCopia is closed and disposed right after page
        ' numbering.
        Dim documento As New PdfDocument '<- Creamos el documento PDF que se va a exportar
        Dim documentoCopia As New PdfDocument '<- Creamos una copia del documento PDF que se va a exportar
        Dim pagina As PdfPage '<- Página del documento PDF
        Dim paginaCopia As PdfPage '<- Página de la copia del documento PDF
        Dim xgrafico As XGraphics
        Dim xgraficoCopia As XGraphics
        Dim ancho As Double
        Dim anchoCampo As Double '<- Ancho de los recuadros y textos de despligue en los datos del documento
        Dim anchoDatos As Double '<- Ancho de los recuadros de los datos fiscales
        Dim alto As Double
        Dim x As Double, y As Double '<- Posición de las secciones de impresión de las sub-secciones
        ' ya receives the bottom returned by each helper and replaces y only when it lies lower on
        ' the page, so blocks do not overlap. yr, ytd, yt and yta remember section tops and
        ' bottoms used to line up the header columns.
        Dim xa As Double, ya As Double
        Dim xt As Double, yt As Double, yr As Double, xtd As Double, ytd As Double
        Dim xta As Double, yta As Double, xtd2 As Double, t As Double
        Dim rectangulo As XRect '<- Área de impresión del texto
        Dim i As Long '<- Contable
        Dim lFolio_Fact As Long, lFolio As Long, iAux As Long, iCampo As Long, iFolio2 As Long
        Dim iAux_40 As Short
        ' s and s_40 are scratch strings reused for almost every INI read. sFolio_Fact and
        ' sSerie_Fact are also reused for unrelated field texts once the folio has been formatted,
        ' so their values change meaning along the way.
        Dim s, sc, sSerie_Fact, sFolio_Fact, sClaves, sDoc, s_40, sTipoDoc, sTipoCFD, sNombre As String
        Dim TituloDoc As String
        Dim bColor As XBrush
        Dim lFormato As Long '<- Formato su uso y valores en el archivo INI son = 50 al 62
        Dim lTamLetra As Double
        Dim fuente As XFont
        Dim oFuenteFecha As XFont
        Dim oFuente As XFont
        Dim dFechaT As Date, dFechaC As Date, dPeriodoIni As Date, dPeriodoFin As Date
        Dim iCfdiRelacionados As Integer
        Dim lLinBlanco As Long
        Dim bLPuntoExtrangero As Boolean
        Dim bAnchoReferencia As Boolean
        Dim sFAV As String

        Dim sArchivoPDF As String '<- Cadena que almacena el nombre del archivo PDF resultante
        Dim bCFDI_Prevision As Boolean '<- Usado para saber si se está previsualizando el CFDI
        Dim bVerificaPDF As String '<- Almacena el estado para verificar el PDF una vez exportado = Si / No
        Dim bLog As Boolean
        Dim bCopiasPDF As Boolean
        Dim sNomArchivoLOG As String
        Dim iIntento As Integer
        Dim sPath_Temp As String
        Dim sNombreArchivoPDF As String

        '> Nombre del archivo
        sNomArchivo = pfwIni_Leer(sArchivoIni, "ACE", "NomArchivo", "")

        '> Definimos la ubicación del archivo
        sArchivoPDF = pfwIni_Leer(sArchivoIni, "PDF", "NomArchivo", "")
        ' An empty PDF/NomArchivo builds the target from gsPathApp, the ACE/NomArchivo base name
        ' and ".pdf"; otherwise the configured value is used as the full path.
        If sArchivoPDF = "" Then
            sArchivoPDF = gsPathApp & sNomArchivo
            sArchivoPDF = sArchivoPDF & ".pdf"
        End If

        '> Verificamos si se va a realizar la exportación a PDF con opción para verificar el documento o no y el log
        bVerificaPDF = pfwIni_Leer(sArchivoIni, "PDF", "VerificaPDF", "").ToLower
        ' The VerificaPDF value is lower-cased and searched for substrings, so a single value such
        ' as "log copia" turns on both the log and the extra copy.
        bLog = bVerificaPDF.IndexOf("log") >= 0
        bCopiasPDF = bVerificaPDF.IndexOf("copia") >= 0
        ' The log is one file per day, named log_ plus the date as yyyyMMdd, in a log folder under
        ' gsPathApp. The folder is created only when logging is on. Turning logging on also forces
        ' boMostrarProceso, so progress messages are emitted and written to that file.
        sNomArchivoLOG = IO.Path.Combine(gsPathApp, "log", String.Format("log_{0}.txt", Today.ToString("yyyyMMdd")))
        If bLog Then
            boMostrarProceso = True
            If Not IO.Directory.Exists(IO.Path.Combine(gsPathApp, "log")) Then
                IO.Directory.CreateDirectory(IO.Path.Combine(gsPathApp, "log"))
            End If
        End If

        sError = "Error al cargar los datos iniciales de la exportación"

        '> Determinamos si el cliente pide que no se pongan 0's a la izquierda de la parte entera
        s = pfwIni_Leer(sArchivoIni, "PDF", "ManejaCeros", "")
        ' sMilesF is module-level state used by number formatting elsewhere; the exchange-rate
        ' text below appends "8" to it. Only the exact value "ceros" picks the MilesF0 variant.
        If s = "ceros" Then sMilesF = "MilesF0" Else sMilesF = "MilesF"

        '> Serie y Folio del documento
        sSerie_Fact = pfwIni_Leer(sArchivoIni, "EMISOR", "serie", "")
        ' The serie gets its hyphen here so later concatenation yields, for example, "A-007"; an
        ' empty serie adds nothing.
        If sSerie_Fact <> "" Then sSerie_Fact = sSerie_Fact & "-"

        sFolio_Fact = pfwIni_Leer(sArchivoIni, "EMISOR", "folio", "")
        ' A missing or non-numeric folio falls back to 1, and the number is then padded to at
        ' least three digits: "7" becomes "007", while "1234" stays "1234". lFolio_Fact keeps the
        ' numeric value for the folio boxes of the older layouts.
        If sFolio_Fact = "" Or Not IsNumeric(sFolio_Fact) Then sFolio_Fact = "1"
        lFolio_Fact = CLng(sFolio_Fact)
        sFolio_Fact = Format(lFolio_Fact, "000")

        '> Tipo de documento
        TituloDoc = telviRex_Comun.pfwIni_Leer(sArchivoIni, "ACE", "TipoDocTxt", "")
        If TituloDoc = "" Then TituloDoc = "Factura"
        ' At this point s is the title plus folio, e.g. "Factura No. 007". It feeds the PDF Title
        ' metadata and the messages below until s is reused for INI reads.
        s = TituloDoc + " No. " + sFolio_Fact

        s_40 = telviRex_Comun.pfwIni_Leer(sArchivoIni, "ACE", "VersionCFDI", "")
        ' Both 3.3 and 4.0 set boCFDI33, which selects the newer layout throughout. boCFDI40 adds
        ' the 4.0-only fields: global information, exportación and the receptor's postal code. Any
        ' other value, empty included, leaves both flags False and uses the older layout.
        boCFDI33 = s_40 = "3.3" Or s_40 = "4.0"
        boCFDI40 = s_40 = "4.0"

        '> Asignación del título del documento
        documento.Info.Title = s

        ' Only the exact value "Si" enables preview. The preview path ignores PDF/NomArchivo and
        ' is always gsPathApp plus the base name plus "p.pdf".
        bCFDI_Prevision = telviRex_Comun.pfwIni_Leer(sArchivoIni, "PDF", "Prever", "") = "Si"
        If bCFDI_Prevision Then
            '> Si se desea previsualizar se agrega un caracter de previsualización al nombre del archivo PDF
            '  con la finalidad de buscar que pueda ser eliminado despues
            sArchivoPDF = gsPathApp & sNomArchivo & "p.pdf"
        End If

        ' An IOException from the delete, as raised for a file held open, is swallowed so the user
        ' can be asked to retry. Other exception types are not caught here.
        If IO.File.Exists(sArchivoPDF) Then
            Try
                IO.File.Delete(sArchivoPDF)
            Catch exDel As IO.IOException
            End Try
        End If

        If File.Exists(sArchivoPDF) Then
            ' The user gets one retry prompt. Declining, or a second failed delete, leads to the
            ' early return below, with sError naming the file.
            If MsgBox("El archivo de " & If(bCFDI_Prevision, "previsualización", s) & " ya existe y no ha sido posible eliminarlo, es probable que se encuentre abierto, ¿ Desea reintentar la eliminación del archivo ?", vbCritical + vbYesNo, "Exportación a PDF") = vbYes Then
                Try
                    File.Delete(sArchivoPDF)
                Catch exDel2 As IO.IOException
                End Try
            End If
        End If

        If File.Exists(sArchivoPDF) Then
            sError = "El archivo: """ + sArchivoPDF + """ ya existe"
            ' This returns True although nothing was drawn; only sError tells the caller that the
            ' existing file was left in place.
            Return True
        End If

        If boMostrarProceso Then
            pfaProceso("Exportación de " + s + " a PDF", 0, False, bLog, sNomArchivoLOG)
        End If

        telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Inicializando", True)

        '> Crea la página en el documento y en la copia
        pagina = documento.AddPage
        ' Both documents start with one Letter page, 612 x 792 points in PdfSharp units. Each page
        ' gets its own XGraphics for drawing.
        paginaCopia = documentoCopia.AddPage
        pagina.Size = PdfSharp.PageSize.Letter
        paginaCopia.Size = PdfSharp.PageSize.Letter
        xgrafico = XGraphics.FromPdfPage(pagina)
        xgraficoCopia = XGraphics.FromPdfPage(paginaCopia)

        '> Imprime en el documento
        ancho = pagina.Width
        ' anchoCampo is 2.5% of the page width, 15.3 points on Letter, and serves as the left
        ' margin and first x position. The usable width ancho becomes 95% of the page (581.4) a
        ' few lines below, and format 61 subtracts one more margin (566.1).
        anchoCampo = ancho * 0.025
        xa = anchoCampo
        y = anchoCampo

        s = pfwIni_Leer(sArchivoIni, "Comprobante", "TipoDeComprobante", "")
        ' P marks a payment document and R or RE a retenciones document. These flags select the
        ' payment and retenciones sections after the header and change several header fields.
        boPA_CFDI = s = "P"
        boRE_CFDI = (s = "R" Or s = "RE")

        sc = pfwIni_Leer(sArchivoIni, "PDF", "ManejoEM", "")
        ' The issue date is read from the Comprobante section for 3.3/4.0 and retenciones, and
        ' from EMISOR for older formats. sc holds the ManejoEM option string, whose fixed
        ' character positions are tested later.
        s = pfwIni_Leer(sArchivoIni, If(boCFDI33 Or boRE_CFDI, "Comprobante", "EMISOR"), "FechaT", "")
        dFechaT = CVFechaT(s)

        s = pfwIni_Leer(sArchivoIni, "PDF", "ColorImp", "")
        ' Any value that is not seven characters starting with "#" falls back to "#99CCFF", and
        ' that value is then swapped for "#FFCC99". So both a bad setting and an explicit
        ' "#99CCFF" fill the boxes with #FFCC99, while a value such as "#336699" passes through
        ' unchanged.
        If s = "" Or s = "-1" Or s.Length <> 7 Or Mid(s, 1, 1) <> "#" Then s = "#99CCFF"
        If s = "#99CCFF" Or s = "99CCFF" Then
            If s = "99CCFF" Then s = "#99CCFF"
            s = "#FFCC99" '<- Maneja el color "#FFCC99"
        End If

        ' bColor is the fill brush for the labelled boxes drawn in the header, the references and
        ' the section routines.
        bColor = ConvertToRbg(s)

        s = pfwIni_Leer(sArchivoIni, "PDF", "Letra", "")
        ' The font size defaults to 8 when empty. A non-numeric value makes CDbl raise, and sError
        ' then still holds the loading message.
        If String.IsNullOrEmpty(s) Then s = "8"

        lTamLetra = CDbl(s)

        fuente = New XFont("Arial", lTamLetra, XFontStyle.Regular)

        rectangulo = New XRect(xa, y, anchoDatos, alto)
        Dim xlayout As New XTextFormatter(xgrafico)

        ancho = ancho * 0.95

        s = pfwIni_Leer(sArchivoIni, "PDF", "Formato", "")
        ' Formats outside 50..62, empty or non-numeric all become 50. Of these, only 61 changes
        ' anything here: it narrows ancho by one margin and later switches to the two-copy
        ' receipt.
        If s = "" Or Not IsNumeric(s) Then s = "50"
        lFormato = CLng(s)

        If lFormato < 50 Or lFormato > 62 Then lFormato = 50
        If lFormato = 61 Then
            ancho = ancho - anchoCampo
        End If

        s = pfwIni_Leer(sArchivoIni, "CFDI", "Nomina_1.2", "")
        ' boNomina_12 is module state. Besides the payroll routine, it suppresses the party
        ' address and the older payment-method boxes.
        If s = "NM" Then boNomina_12 = True

        '> Emisor
        telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Emisor", True)
        ' The issuer block is drawn first, from y = anchoCampo. y is handed to it, and the
        ' following blocks start from the value y holds afterwards.
        pfPDF_Empresa(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, lFormato, True, False, sError)

        sError = "Error al exportar los datos del Cliente"

        telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Receptor", True)

        If boMostrarProceso Then
            pfaProceso("Exportando los datos del cliente", 10, False, bLog, sNomArchivoLOG)
        End If

        '> Datos del cliente

        If lFormato = 61 Then
            ' Format 61 splits the width into two halves, one per copy of the receipt.
            x = ancho / 2
        Else '<- Así es como se percibe en pantalla (Aproximadamente)
            ' The newer and retenciones layouts use three columns: party data 13/30 of ancho, the
            ' comprobante column xt 7.5/30, and fiscal data 9/30. With ancho 581.4 these are
            ' 251.94, 145.35 and 174.42 points. Older layouts use two columns of 19/30 and 10/30.
            If boCFDI33 Or boRE_CFDI Then
                x = (ancho * 13 / 30)
                anchoDatos = (ancho * 9 / 30)
                xt = (ancho * 7.5 / 30)
            Else
                x = (ancho * 19 / 30)
                anchoDatos = (ancho * 10 / 30)
            End If
        End If
        ' yr keeps the top of the header data, so the comprobante and fiscal columns can restart
        ' level with the party block.
        yr = y
        ytd = 0

        oFuenteFecha = New XFont("Arial", lTamLetra, XFontStyle.Bold)

        ' alto is one text line plus spacing, and the older layout adds one more spacing unit. For
        ' example, with a 10-point line height and dEspaciado 0.2 the box is 14 points, against 11
        ' for 3.3/4.0, where only half a unit is added.
        If Not boCFDI33 Then
            alto = fuente.Height * (1.0 + dEspaciado)
            rectangulo = New XRect(anchoCampo, y, x, alto)
            alto = alto + (fuente.Height * dEspaciado)
        Else
            alto = fuente.Height * (1.0 + (dEspaciado * 0.5))
        End If

        sTipoDoc = telviRex_Comun.pfwIni_Leer(sArchivoIni, "ACE", "TipoDoc", "")
        If boCFDI33 Then
            ' Related CFDIs are counted only for 3.3/4.0. An empty or non-numeric count becomes 0,
            ' and the related block is then skipped.
            sClaves = telviRex_Comun.pfwIni_Leer(sArchivoIni, "Comprobante", "CfdiRelacionados", "")
            If sClaves = "" OrElse Not IsNumeric(sClaves) Then
                sClaves = "0"
            End If
        Else
            sClaves = "0"
        End If
        iCfdiRelacionados = CInt(sClaves)

        '> Leemos el parámetro de Remitente
        sClaves = telviRex_Comun.pfwIni_Leer(sArchivoIni, "RECEPTOR", "Facturar", "")

        ' Every format except 61 takes this full header path; format 61 goes to the receipt layout
        ' in the Else branch near the end.
        If lFormato <> 61 Then
            lLinBlanco = 0
            sDoc = If(sClaves <> "", "REMITENTE", If(boCFDI33, "Receptor", "RECEPTOR"))

            s = telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "nombre", "")
            s_40 = telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "IncDom", "")
            ' Precedence is (Not 3.3 And Not payroll 1.2) Or IncDom. Older non-payroll documents
            ' always show the address; newer ones show it only when the party has IncDom set, and
            ' otherwise 4.0 prints the receptor's postal code as fiscal residence. lLinBlanco
            ' counts the added lines and is passed on to the printing helper.
            If Not boCFDI33 And Not boNomina_12 Or s_40 = "IncDom" Then
                s = s & vbNewLine & pfrEF_Domicilio(sArchivoIni, If(sClaves <> "", 4, 3), telviRex_Comun.pfwIni_Leer(sArchivoIni, "RECEPTOR", "DatosAdd", "") = "Si", lLinBlanco)
            ElseIf boCFDI40 Then
                s = s & vbNewLine & "Residencia fiscal: " & telviRex_Comun.pfwIni_Leer(sArchivoIni, "RECEPTOR", "codigoPostal", "")
            End If
            lLinBlanco = lLinBlanco + 1

            s_40 = telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "rfc", "")
            ' bLPuntoExtrangero is True when the RFC is empty or equals one of the two fixed RFC
            ' strings listed; it is later passed to the concepts routine.
            bLPuntoExtrangero = s_40 = "" Or s_40 = "XAXX010101000" Or s_40 = "XEXX010101000"

            If s_40 <> "" Then
                ' Only a 13-character RFC gets the CURP appended on the same line; shorter RFCs
                ' print alone.
                If s_40.Length = 13 Then
                    s = s + vbNewLine + "R.F.C. : " + s_40
                    s_40 = (telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "curp", ""))
                    If s_40 <> "" Then s = s + "    CURP: " + s_40
                Else
                    s = s + vbNewLine + "R.F.C. : " + s_40
                End If
                lLinBlanco = lLinBlanco + 1
            End If

            '> Residencia fiscal
            s_40 = (telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "ResidenciaFiscalTxt", ""))
            If s_40 <> "" Then
                s = s + vbNewLine + "Residencia Fiscal : " + s_40
                lLinBlanco = lLinBlanco + 1
            End If

            '> Número de Registro de Identidad Fiscal
            s_40 = (telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "NumRegIdTrib", ""))
            If s_40 <> "" Then
                s = s + vbNewLine + "Número de registro de identidad fiscal : " + s_40
                lLinBlanco = lLinBlanco + 1
            End If

            '> Cuenta Predial
            s_40 = (telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "CuentaPredial", ""))
            If s_40 <> "" And boCFDI33 Then
                s = s + vbNewLine + "Cuenta Predial : " + s_40
                lLinBlanco = lLinBlanco + 1
            End If

            '> Régimen Fiscal
            s_40 = (telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "RegimenFiscal", ""))
            If s_40 <> "" Then
                s = s & vbNewLine & "Regimen Fiscal : " & pfcSAT_RegimenFiscal(s_40)
                lLinBlanco = lLinBlanco + 1
            End If

            ' Payroll documents label the box "Datos del Receptor :", documents with a remitente
            ' use "Remitente :", and all others use "Cliente".
            sFAV = If(sTipoDoc = "NM", "Datos del Receptor :", If(sClaves <> "", "Remitente :", "Cliente"))

            xa = anchoCampo
            ' The party box is drawn with its label. The returned ya is the bottom of what was
            ' drawn, and it replaces y only if it lies lower.
            ya = pfPDF_Impresion_CamposAbajo(sFAV, s, xa, y, x, alto,
                                                2, 1, 2,
                                                xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                XBrushes.Black, XBrushes.Black, bColor, True, False, False, lLinBlanco + 1, False)

            If ya > y Then y = ya

            ' One and a half spacing units separate the party block from whatever follows it in
            ' the left column.
            y = y + (fuente.Height * (dEspaciado * 1.5))
            xtd = 0

            '> Receptor si es diferente a Remitente
            If sClaves <> "" Then
                ' The Destinatario label gets its own filled box, one line high, drawn directly
                ' here; its data is then printed below it with the generic helper.
                alto = fuente.Height * (1.0 + dEspaciado)
                rectangulo = New XRect(anchoCampo, y, x, alto)
                xgrafico.DrawRectangle(bColor, rectangulo)
                s = "Destinatario :"
                sDoc = "DESTINATARIO"

                xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
                y = y + alto
                xa = anchoCampo
                s = telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "nombre", "")
                s_40 = telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "IncDom", "")
                If Not boCFDI33 And Not boNomina_12 Or s_40 = "IncDom" Then
                    s = s + vbNewLine + pfrEF_Domicilio(sArchivoIni, 5, telviRex_Comun.pfwIni_Leer(sArchivoIni, "RECEPTOR", "DatosAdd", "") = "Si", lLinBlanco)
                End If
                s_40 = telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "rfc", "")
                ' When Facturar names DESTINATARIO, that party is the CFDI receiver. Its RFC is
                ' labelled as such, and the foreign/public flag is recomputed from it, replacing
                ' the value taken from the remitente.
                If sClaves = sDoc Then
                    s = s & vbNewLine + "R.F.C. receptor del CFDI: " + s_40
                    bLPuntoExtrangero = s_40 = "" Or s_40 = "XAXX010101000" Or s_40 = "XEXX010101000"
                    lLinBlanco = lLinBlanco + 1
                ElseIf s_40 <> "" Then
                    s = s & vbNewLine & "R.F.C. : " & s_40
                    lLinBlanco = lLinBlanco + 1
                End If
                ' A CURP is appended whenever an RFC exists; its length is not checked here.
                If s_40 <> "" Then
                    s_40 = (telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "curp", ""))
                    If s_40 <> "" Then s = s + "    CURP: " + s_40
                End If

                ya = pfPDF_Impresion(s, xa, y, x, alto, 1, 1, xgrafico, xgraficoCopia, fuente, XBrushes.Black, bColor, False, False, 15, False, lLinBlanco)
                If ya > y Then y = ya

                y = y + (fuente.Height * (dEspaciado * 1.5))

            End If

            If iCfdiRelacionados > 0 Then
                sDoc = "CFDIs relacionados"
                s_40 = pfcSAT_CfdiRelacionados(telviRex_Comun.pfwIni_Leer(sArchivoIni, "CfdiRelacionados", "TipoRelacion00", ""))
                xa = anchoCampo : ya = y
                Dim fuente2 As XFont = fuente
                ' Two or three related CFDIs shrink the font by one point. More than three also
                ' switch the font to Arial Narrow.
                If iCfdiRelacionados > 1 And iCfdiRelacionados <= 3 Then
                    fuente2 = New XFont("Arial", lTamLetra - 1, XFontStyle.Regular)
                ElseIf iCfdiRelacionados > 3 Then
                    fuente2 = New XFont("Arial Narrow", lTamLetra - 1, XFontStyle.Regular)
                End If
                s_40 = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "Comprobante", "CFDIs_Relacionados", ""))
                ya = pfPDF_Impresion_CamposAbajo(sDoc, s_40, xa, ya, x, alto,
                                                    2, 2, 2,
                                                    xgrafico, xgraficoCopia, oFuenteFecha, fuente2,
                                                    XBrushes.Black, XBrushes.Black, bColor, True, False, False, 2, True)
                If ya > y Then y = ya
                iCfdiRelacionados = 0 '<- Limpiamos la variable de relacionados
            End If
            ' ytd records the bottom of the whole left column. The fiscal column code compares
            ' against it to decide where the extra fields go.
            ya = y
            ytd = y

            sError = "Error al exportar los datos del documento"

            If boMostrarProceso Then
                pfaProceso("Exportando los datos del documento", 15, False, bLog, sNomArchivoLOG)
            End If

            telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Datos del documento", True)

            '> Comprobante
            '-------------

            If boCFDI33 Or boRE_CFDI Then
                ' The comprobante column starts back at yr, level with the party block, and its
                ' left edge is measured from the right. On Letter: 612 - 15.3 - 174.42 - 145.35 -
                ' 4.845 = 272.085. That leaves a 4.845-point gap (0.25/30 of ancho) before the
                ' fiscal column at 422.28.
                y = yr
                xtd = pagina.Width.Point - anchoCampo - anchoDatos - xt - ((ancho * 0.25) / 30)
                xa = xtd
                alto = fuente.Height * (1.0 + dEspaciado)

                sDoc = "Tipo de comprobante"
                ' The confirmation code is read first, because its presence decides how the first
                ' row of this column is split.
                s_40 = (pfwIni_Leer(sArchivoIni, "Comprobante", "Confirmacion", ""))
                s = pfwIni_Leer(sArchivoIni, "Comprobante", "TipoDeComprobante", "")
                ' Known type codes get a description appended, and retenciones replace the code
                ' with "Retenciones". Any other code prints as read.
                Select Case s
                    Case "I" : s = s + " - Ingreso"
                    Case "E" : s = s + " - Egreso"
                    Case "N" : s = s + " - Nómina"
                    Case "P" : s = s + " - Pago"
                    Case "T" : s = s + " - Traslado"
                    Case "RE", "R" : s = "Retenciones"
                End Select

                ' With a confirmation code other than "-", the type takes 60% of xt and the
                ' confirmation the rest minus a 1.5% gap: 87.21, 2.18 and 55.96 for xt 145.35.
                ' Without one, the type takes 65% (94.48) and the version the remainder (48.69).
                If s_40 <> "" And s_40 <> "-" Then
                    Dim xt2 As Double = xt * 0.6
                    ya = pfPDF_Impresion_CamposAbajo(sDoc, s, xa, y, xt2, alto, 2, 2, 2, xgrafico, xgraficoCopia, fuente, If(boPA_CFDI, oFuenteFecha, fuente), XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1,
                                                    s <> "I - Ingreso")

                    sDoc = "Confirmación"
                    xa += (xt * 0.015)
                    xt2 = xt - xt2 - (xt * 0.015)
                    ya = pfPDF_Impresion_CamposAbajo(sDoc, s_40, xa, y, xt2, alto, 2, 2, 2, xgrafico, xgraficoCopia, fuente, fuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)

                Else
                    Dim xt2 As Double = xt * 0.65
                    ya = pfPDF_Impresion_CamposAbajo(sDoc, s, xa, y, xt2, alto, 2, 2, 2, xgrafico, xgraficoCopia, oFuenteFecha, If(boPA_CFDI, oFuenteFecha, fuente), XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1,
                                                    s <> "I - Ingreso")

                    sDoc = "Versión"
                    ' Retenciones show their own CFDI_Version value; other documents show "CFDI  v
                    ' " plus the version read at the start.
                    s_40 = If(Not boRE_CFDI, "CFDI  v " + sCFDI_Version, (telviRex_Comun.pfwIni_Leer(sArchivoIni, "Comprobante", "CFDI_Version", "")))
                    xa += (xt * 0.015)
                    xt2 = xt - xt2 - (xt * 0.015)
                    ya = pfPDF_Impresion_CamposAbajo(sDoc, s_40, xa, y, xt2, alto, 2, 2, 2, xgrafico, xgraficoCopia, oFuenteFecha, fuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)

                End If
                If ya > y Then y = ya

                ' Each field of this column restarts xa at xtd and stacks downward from y.
                xa = xtd
                s = "Folio de Control Interno"
                sSerie_Fact = (pfwIni_Leer(sArchivoIni, "Comprobante", "Serie", ""))
                sFolio_Fact = (pfwIni_Leer(sArchivoIni, "Comprobante", "Folio", ""))
                ' A numeric Comprobante folio is padded to three digits; any other value is
                ' printed as it is. Unlike the EMISOR folio read at the start, it gets no default of 1.
                s_40 = TituloDoc + "  " + If(sSerie_Fact <> "", sSerie_Fact & "-", "") + If(IsNumeric(sFolio_Fact), Format(CLng(sFolio_Fact), "000"), sFolio_Fact)
                ya = pfPDF_Impresion_CamposAbajo(s, s_40, xa, y, xt, alto, 2, 2, 2, xgrafico, xgraficoCopia, oFuenteFecha, fuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, boPA_CFDI)

                If ya > y Then y = ya

                ' The payment fields in both header columns use a font one point smaller than the
                ' base size.
                oFuente = New XFont("Arial", lTamLetra - 1, XFontStyle.Regular)
                If boRE_CFDI Then
                    xa = xtd
                    s = "Clave de Retención"
                    sSerie_Fact = pfwIni_Leer(sArchivoIni, "Comprobante", "CveRetenc", "")
                    ' The stored key is one less than the printed code: "4" prints "05 -
                    ' Arrendamiento.". "24" appends the free text from DescRetenc, and any value
                    ' outside "0".."25" is printed as stored.
                    Select Case sSerie_Fact
                        Case "0" : sSerie_Fact = "01 - Servicios profesionales."
                        Case "1" : sSerie_Fact = "02 - Regalías por derechos de autor."
                        Case "2" : sSerie_Fact = "03 - Autotransporte terrestre de carga."
                        Case "3" : sSerie_Fact = "04 - Servicios prestados por comisionistas."
                        Case "4" : sSerie_Fact = "05 - Arrendamiento."
                        Case "5" : sSerie_Fact = "06 - Enajenación de acciones."
                        Case "6" : sSerie_Fact = "07 - Enajenación de bienes objeto de la LIEPS, a través de mediadores, agentes, representantes, corredores, consignatarios o distribuidores."
                        Case "7" : sSerie_Fact = "08 - Enajenación de bienes inmuebles consignada en escritura pública."
                        Case "8" : sSerie_Fact = "09 - Enajenación de otros bienes, no consignada en escritura pública."
                        Case "9" : sSerie_Fact = "10 - Adquisición de desperdicios industriales."
                        Case "10" : sSerie_Fact = "11 - Adquisición de bienes consignada en escritura pública."
                        Case "11" : sSerie_Fact = "12 - Adquisición de otros bienes, no consignada en escritura pública."
                        Case "12" : sSerie_Fact = "13 - Otros retiros de AFORE."
                        Case "13" : sSerie_Fact = "14 - Dividendos o utilidades distribuidas."
                        Case "14" : sSerie_Fact = "15 - Remanente distribuible."
                        Case "15" : sSerie_Fact = "16 - Intereses."
                        Case "16" : sSerie_Fact = "17 - Arrendamiento en fideicomiso."
                        Case "17" : sSerie_Fact = "18 - Pagos realizados a favor de residentes en el extranjero."
                        Case "18" : sSerie_Fact = "19 - Enajenación de acciones u operaciones en bolsa de valores."
                        Case "19" : sSerie_Fact = "20 - Obtención de premios."
                        Case "20" : sSerie_Fact = "21 - Fideicomisos que no realizan actividades empresariales."
                        Case "21" : sSerie_Fact = "22 - Planes personales de retiro."
                        Case "22" : sSerie_Fact = "23 - Intereses reales deducibles por créditos hipotecarios."
                        Case "23" : sSerie_Fact = "24 - Operaciones Financieras Derivadas de Capital."
                        Case "24" : sSerie_Fact = "25 - Otro tipo de retenciones: " & pfwIni_Leer(sArchivoIni, "Comprobante", "DescRetenc", "")
                        Case "25" : sSerie_Fact = "26 - Servicios mediante Plataformas Tecnológicas"
                    End Select

                    ya = pfPDF_Impresion_CamposAbajo(s, sSerie_Fact, xa, y, xt, alto, 2, 2, 2, xgrafico, xgraficoCopia, oFuenteFecha, oFuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)

                    If ya > y Then y = ya
                Else

                    xa = xtd
                    s = "Forma de Pago"
                    sSerie_Fact = (pfwIni_Leer(sArchivoIni, "Comprobante", "FormaPagoTxt", ""))
                    ' Forma de Pago is drawn only when its text exists. When it is empty, the
                    ' check below sees ya from the folio field, which is already folded into y.
                    If Not String.IsNullOrEmpty(sSerie_Fact) Then ya = pfPDF_Impresion_CamposAbajo(s, sSerie_Fact, xa, y, xt, alto, 2, 2, 2, xgrafico, xgraficoCopia, oFuenteFecha, oFuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                    If ya > y Then y = ya

                    xa = xtd
                    sSerie_Fact = (pfwIni_Leer(sArchivoIni, "Comprobante", "CondicionesDePago", ""))
                    ' For 4.0, and whenever the conditions are empty or "-", this slot shows
                    ' Método de Pago. For 3.3 with conditions, the conditions take the slot and
                    ' Método de Pago moves to the left-column block further down. Conditions on
                    ' 4.0 documents are drawn later, below this column.
                    If sSerie_Fact = "" Or sSerie_Fact = "-" Or boCFDI40 Then
                        s = "Método de Pago"
                        sSerie_Fact = (pfwIni_Leer(sArchivoIni, "Comprobante", "MetodoPagoTxt", ""))
                        ya = pfPDF_Impresion_CamposAbajo(s, sSerie_Fact, xa, y, xt, alto, 2, 2, 2, xgrafico, xgraficoCopia, oFuenteFecha, oFuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                        If ya > y Then y = ya

                    Else
                        s = "Condiciones de Pago"
                        ya = pfPDF_Impresion_CamposAbajo(s, sSerie_Fact, xa, y, xt, alto, 2, 2, 2, xgrafico, xgraficoCopia, oFuenteFecha, oFuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                        If ya > y Then y = ya
                    End If
                End If

            End If

            '> Datos Fiscales
            '----------------

            y = yr
            ' The fiscal column hugs the right margin, at 612 - 15.3 - 174.42 = 422.28 for 3.3/4.0
            ' on Letter. From here on xtd means this column's left edge.
            xa = pagina.Width.Point - anchoCampo - anchoDatos
            xtd = xa
            alto = fuente.Height * (1.0 + dEspaciado)

            sTipoCFD = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "ACE", "TipoCFD", ""))
            ' sTipoCFD "CFDI", or any retenciones document, gets the UUID/certificate block.
            ' Everything else uses the CBB/CFD block in the Else branch, whose boxes are drawn
            ' directly.
            If sTipoCFD = "CFDI" Or boRE_CFDI Then '<- Datos del CFDI

                s = "UUID - Folio Fiscal"
                ' In preview mode, placeholder text is printed instead of the UUID and certificate
                ' number read from the CFDI section.
                s_40 = If(Not bCFDI_Prevision, (telviRex_Comun.pfwIni_Leer(sArchivoIni, "CFDI", "UUID", "")), "XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXX")
                ya = pfPDF_Impresion_CamposAbajo(s, s_40, xa, y, anchoDatos, alto,
                                                    2, 2, 2,
                                                    xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                    XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                If ya > y Then y = ya

                xa = xtd
                s = "Número de serie del CSD del emisor"
                s_40 = If(Not bCFDI_Prevision, (telviRex_Comun.pfwIni_Leer(sArchivoIni, "CFDI", "noCertificado", "")), "00000000000000000000")
                ya = pfPDF_Impresion_CamposAbajo(s, s_40, xa, y, anchoDatos, alto,
                                                    2, 2, 2,
                                                    xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                    XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                If ya > y Then y = ya

                xa = xtd
                ' dFechaC holds the stamping date and is used only by pfPDF_Cadenas at the end.
                ' The visible field here shows the issue date dFechaT.
                s = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "CFDI", "FechaTimbrado", ""))
                dFechaC = (CVFechaT(s))
                s = "Fecha y Hora de Emisión"
                s_40 = (pffFecha(dFechaT, "FSLHL-", True))
                ya = pfPDF_Impresion_CamposAbajo(s, s_40, xa, y, anchoDatos, alto,
                                                    2, 2, 2,
                                                    xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                    XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                If ya > y Then y = ya

                ' Older CFDI documents without payroll 1.2 print the internal folio in the fiscal
                ' column, built from the padded lFolio_Fact computed at the start.
                If Not boCFDI33 And Not boNomina_12 And Not boRE_CFDI Then

                    xa = xtd
                    s = "Folio de Control Interno"
                    s_40 = TituloDoc
                    sSerie_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "serie", ""))
                    sFolio_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "folio", ""))
                    s_40 = s_40 + "  " + (If(sSerie_Fact <> "", sSerie_Fact & "-", "")) + Format(lFolio_Fact, "000")
                    ya = pfPDF_Impresion_CamposAbajo(s, s_40, xa, y, anchoDatos, alto,
                                                        2, 2, 2,
                                                        xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                        XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)

                    If ya > y Then y = ya

                ElseIf boCFDI33 And Not boRE_CFDI Then
                    ' yt marks the bottom of the fiscal column before the currency field; the
                    ' currency and the 4.0 conditions are placed from there.
                    yt = y

                    ' The extra fields go under the party block in the left column when the fiscal
                    ' column already reaches the left column's bottom (ytd <= y), and for any 4.0
                    ' document. They start at whichever bottom is lower. ytd is then set to zero
                    ' to record that they were placed, which the currency and Uso del CFDI code
                    ' below test.
                    If ytd <= y Or boCFDI40 Then
                        xa = anchoCampo
                        If ytd > y Then y = ytd

                        yta = y
                        xta = x

                        If boCFDI40 Then
                            s_40 = pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Ejercicio", "")
                            If Not String.IsNullOrEmpty(s_40) Then
                                iAux = 3
                                ' Three equal fields with two gaps of 2.5% of x fill x exactly: 3
                                ' x (0.95x / 3) + 2 x 0.025x = x. With x 251.94, each field is
                                ' 79.78 wide and each gap 6.30.
                                xta = (x * (1.0 - (0.025 * (iAux - 1)))) / iAux
                                Short.TryParse(s_40, iAux_40)
                                ' Only a year strictly between 2010 and 2050 is shown. TryParse
                                ' leaves 0 for text that does not parse as a Short, which skips
                                ' the row.
                                If iAux_40 > 2010 And iAux_40 < 2050 Then
                                    ' The row is pulled up two line heights into the free space,
                                    ' but never above ytd, the bottom of the party block.
                                    yta = y - (fuente.Height * (1.05 + dEspaciado) * 2)
                                    If yta < ytd Then yta = ytd
                                    xa = anchoCampo
                                    sDoc = "Año"
                                    ya = pfPDF_Impresion_CamposAbajo(sDoc, s_40, xa, yta, xta, alto,
                                                        2, 2, 2,
                                                        xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                        XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)

                                    xa = xa + (x * 0.025)
                                    sDoc = "Mes"
                                    s_40 = (pfcSAT_InformacionGlobal_Meses(pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Meses", "")))
                                    ya = pfPDF_Impresion_CamposAbajo(sDoc, s_40, xa, yta, xta, alto,
                                                        2, 2, 2,
                                                        xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                        XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                                    xa = xa + (x * 0.025)
                                    sDoc = "Periodicidad"
                                    s_40 = (pfcSAT_InformacionGlobal_Periodicidad(pfwIni_Leer(sArchivoIni, "InformacionGlobal", "Periodicidad", "")))
                                    ya = pfPDF_Impresion_CamposAbajo(sDoc, s_40, xa, yta, xta, alto,
                                                        2, 2, 2,
                                                        xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                        XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)

                                    If ya > yta Then yta = ya
                                    If ya > y Then y = ya
                                End If
                            End If
                        End If

                        s_40 = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "Comprobante", "CondicionesDePago", ""))

                        xa = anchoCampo
                        ' The row holds 2 fields when payment conditions exist, 3 for 4.0 without
                        ' conditions, and 1 otherwise, and xta divides x the same way. For
                        ' example, 2 fields give (251.94 x 0.975) / 2 = 122.82 each.
                        iCampo = 1 + If(Not String.IsNullOrEmpty(s_40), 1, If(boCFDI40, 2, 0))
                        xta = (x * (1.0 - (0.025 * (iCampo - 1)))) / iCampo

                        oFuente = New XFont("Arial", lTamLetra - 1, XFontStyle.Regular)

                        ' For 3.3 with conditions, Método de Pago lands here because the
                        ' comprobante column gave its slot to the conditions.
                        If Not String.IsNullOrEmpty(s_40) And Not boCFDI40 Then
                            sDoc = "Método de Pago"
                            sFolio_Fact = (pfwIni_Leer(sArchivoIni, "Comprobante", "MetodoPagoTxt", ""))
                            ya = pfPDF_Impresion_CamposAbajo(sDoc, sFolio_Fact, xa, yta, xta, alto,
                                                2, 2, 2,
                                                xgrafico, xgraficoCopia, oFuenteFecha, oFuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                            xa = xa + (x * 0.025)
                        End If

                        If boCFDI40 Then
                            sDoc = "Exportación"
                            sFolio_Fact = pfcSAT_Exportación((pfwIni_Leer(sArchivoIni, "Comprobante", "Exportacion", "")))
                            ya = pfPDF_Impresion_CamposAbajo(sDoc, sFolio_Fact, xa, yta, xta, alto,
                                                2, 2, 2,
                                                xgrafico, xgraficoCopia, oFuenteFecha, fuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                            ' Without conditions, Exportación takes one third of the row and Uso
                            ' del CFDI the rest after one gap: 251.94 - 79.78 - 6.30 = 165.86.
                            If String.IsNullOrEmpty(s_40) Then
                                xa = xa + (x * 0.025)
                                xta = (x - xta - (x * 0.025))
                            Else
                                ' With conditions on 4.0, y moves down two lines, and Uso del CFDI
                                ' is reset to the full width x from the left margin.
                                ya = yta
                                y = y + alto + alto
                                xa = anchoCampo
                                xta = x
                            End If
                        End If

                        sDoc = "Uso del CFDI"
                        sFolio_Fact = pfwIni_Leer(sArchivoIni, "Receptor", "UsoCFDI_Txt", "")
                        ya = pfPDF_Impresion_CamposAbajo(sDoc, sFolio_Fact, xa, yta, xta, alto,
                                                2, 2, 2,
                                                xgrafico, xgraficoCopia, oFuenteFecha, oFuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)

                        ' Zero here signals the code below that the left-column fields were
                        ' already drawn.
                        ytd = 0

                        ' y follows ya only when the left-column fields end below yt, the fiscal
                        ' column's bottom before currency.
                        If yt < ya Then y = ya

                    End If

                    xa = xtd
                    s = "Tipo de Moneda"
                    s_40 = (pfwIni_Leer(sArchivoIni, "Comprobante", "Moneda", ""))
                    ' A foreign currency splits the fiscal column into 1.75/3 for the currency
                    ' name and 1.25/3 less the standard gap for the rate. With anchoDatos 174.42
                    ' that is 101.745, a 4.845 gap and 67.83, which add back to 174.42.
                    If s_40 <> "" AndAlso s_40 <> "MXN" AndAlso s_40 <> "XXX" Then
                        xt = (anchoDatos * 1.75 / 3)
                        xtd2 = (anchoDatos * 1.25 / 3) - ((ancho * 0.25) / 30)
                        sFolio_Fact = (pfwIni_Leer(sArchivoIni, "Comprobante", "MonedaTxt", ""))
                        sDoc = "Tipo de Cambio"
                        s_40 = "$ " & (pfwIni_Leer(sArchivoIni, "Comprobante", "TipoCambio", ""))

                        ' ytd <= 0 means the left-column fields were placed, so currency and rate
                        ' sit as two boxes from yt. Otherwise both go on one combined text line at
                        ' y.
                        If ytd <= 0 Then
                            ya = pfPDF_Impresion_CamposAbajo(s, sFolio_Fact, xa, yt, xt, alto,
                                                2, 2, 2,
                                                xgrafico, xgraficoCopia, oFuenteFecha, fuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                            xa = xtd + xt + ((ancho * 0.25) / 30)
                            ya = pfPDF_Impresion_CamposAbajo(sDoc, s_40, xa, yt, xtd2, alto,
                                                2, 2, 2,
                                                xgrafico, xgraficoCopia, oFuenteFecha, fuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                        Else
                            s = s + ": " + sFolio_Fact + "   " + sDoc + ": " + s_40
                            ya = pfPDF_Impresion(s, xa, y, anchoDatos, alto, 1, 2, xgrafico, xgraficoCopia, oFuenteFecha, XBrushes.Black, bColor, True, True, 1, False, 1)
                        End If
                        If ya > y Then y = ya

                    ElseIf s_40 = "XXX" Then '<- Código indicado para indicar que no hay una moneda de intercambio
                        sFolio_Fact = "XXX"
                        If ytd <= 0 Then
                            ya = pfPDF_Impresion_CamposAbajo(s, sFolio_Fact, xa, yt, anchoDatos, alto,
                                                2, 2, 2,
                                                xgrafico, xgraficoCopia, oFuenteFecha, fuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                        Else
                            s = s + ": " + sFolio_Fact
                            ya = pfPDF_Impresion(s, xa, y, x, alto, 2, 2, xgrafico, xgraficoCopia, oFuenteFecha, XBrushes.Black, bColor, True, True, 1, False, 1)
                        End If
                        If ya > y Then y = ya
                    Else
                        ' An empty currency and MXN both print the fixed text "MXN - Peso
                        ' Mexicano".
                        sFolio_Fact = "MXN - Peso Mexicano"
                        ya = pfPDF_Impresion_CamposAbajo(s, sFolio_Fact, xa, yt, anchoDatos, alto,
                                                2, 2, 2,
                                                xgrafico, xgraficoCopia, oFuenteFecha, fuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                        If ya > yt Then yt = ya
                        If ya > y Then y = ya
                    End If

                    ' A positive ytd means the left-column fields were not drawn, so Uso del CFDI
                    ' is placed here. When ytd plus two lines lies below y, it goes as one line in
                    ' the fiscal column at ytd; otherwise it goes as a boxed field in the left
                    ' column from yt. Texts of 40 or more characters pass 1 instead of 2 as the
                    ' first layout argument.
                    If ytd > 0 Then
                        sDoc = "Uso del CFDI"
                        sFolio_Fact = (pfwIni_Leer(sArchivoIni, "Receptor", "UsoCFDI_Txt", ""))
                        If (ytd + (alto * 2)) > y Then
                            y = ytd
                            xa = xtd
                            xt = ancho - xtd
                            sDoc = sDoc + ": " + sFolio_Fact
                            ya = pfPDF_Impresion(sDoc, xa, y, anchoDatos, alto, If(sDoc.Length >= 40, 1, 2), 2, xgrafico, xgraficoCopia, oFuenteFecha, XBrushes.Black, bColor, True, False, 1, False, 1)
                        Else
                            y = yt
                            xa = anchoCampo
                            xt = x
                            ya = pfPDF_Impresion_CamposAbajo(sDoc, sFolio_Fact, xa, y, xt, alto,
                                                    2, 2, 2,
                                                    xgrafico, xgraficoCopia, oFuenteFecha, fuente, XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                        End If
                        If ya > y Then y = ya
                        ' Afterwards y is at least the left column's bottom, so later blocks clear
                        ' both columns.
                        If ytd > y Then y = ytd
                    End If

                    '> Dar Vuelta a Condiciones de Pago es CFDI 4.0
                    s_40 = (pfwIni_Leer(sArchivoIni, "Comprobante", "CondicionesDePago", ""))
                    ' Conditions on 4.0 documents are drawn at yt in the comprobante column. xt is
                    ' recomputed to 7.5/30 of ancho because the currency and Uso del CFDI code may
                    ' have changed it.
                    If boCFDI40 And s_40 <> "" Then
                        xt = (ancho * 7.5 / 30)
                        xa = pagina.Width.Point - anchoCampo - anchoDatos - xt - ((ancho * 0.25) / 30)

                        s = "Condiciones de Pago"
                        ya = pfPDF_Impresion_CamposAbajo(s, s_40, xa, yt, xt, alto,
                                                        2, 2, 2,
                                                        xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                        XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                        If ya > y Then y = ya
                    End If

                ElseIf boRE_CFDI Then

                    ' Ejerc, MesIni and MesFin must be numeric, since CInt raises otherwise. Each
                    ' month becomes the first day of that month in the given year, and pffPeriodo
                    ' joins the two with " a ".
                    xa = xtd
                    s = "Periodo"
                    s_40 = (pfwIni_Leer(sArchivoIni, "Comprobante", "Ejerc", ""))
                    sDoc = (pfwIni_Leer(sArchivoIni, "Comprobante", "MesIni", ""))
                    sFolio_Fact = (pfwIni_Leer(sArchivoIni, "Comprobante", "MesFin", ""))
                    dPeriodoIni = DateSerial(CInt(s_40), CInt(sDoc), 1)
                    dPeriodoFin = DateSerial(CInt(s_40), CInt(sFolio_Fact), 1)
                    s_40 = (pffPeriodo(dPeriodoIni, dPeriodoFin, "FMA", 2, " a "))
                    ya = pfPDF_Impresion_CamposAbajo(s, s_40, xa, y, anchoDatos, alto,
                                                        2, 2, 2,
                                                        xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                        XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)

                End If


            Else '<- Datos del CBB

                ' In the CBB/CFD block each field is a filled label box followed by an unfilled
                ' value line, each alto high, so y advances two lines per field.
                rectangulo = New XRect(xa, y, anchoDatos, alto)
                xgrafico.DrawRectangle(bColor, rectangulo)
                s = TituloDoc
                sSerie_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "serie", ""))
                sFolio_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "folio", ""))
                s_40 = IIf(sSerie_Fact <> "", sSerie_Fact & "-", "") & Format(lFolio_Fact, "000")
                rectangulo = New XRect(xa, y, anchoDatos, alto)
                xgrafico.DrawRectangle(bColor, rectangulo)
                xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
                y = y + alto
                rectangulo = New XRect(xa, y, anchoDatos, alto)
                xgrafico.DrawString(s_40, fuente, XBrushes.Black, rectangulo, XStringFormats.Center)
                y = y + alto

                s = "Fecha"
                ' CBB documents use the "FSL" date format code, and the other non-CFDI types use
                ' "FSLHL".
                s_40 = (pffFecha(dFechaT, IIf(sTipoCFD <> "CBB", "FSLHL", "FSL"), True))
                rectangulo = New XRect(xa, y, anchoDatos, alto)
                xgrafico.DrawRectangle(bColor, rectangulo)
                xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
                y = y + alto
                rectangulo = New XRect(xa, y, anchoDatos, alto)
                xgrafico.DrawString(s_40, fuente, XBrushes.Black, rectangulo, XStringFormats.Center)
                y = y + alto

                If bCFDI_Prevision Then
                    s_40 = "'00000000000000000000"
                Else
                    s_40 = telviRex_Comun.pfwIni_Leer(sArchivoIni, "CFDI", "noCertificado", "")
                End If
                ' For CBB, the certificate value read above is printed under the approval-number
                ' label instead of its own box.
                If sTipoCFD <> "CBB" Then
                    s = "Número de serie del CSD del emisor"
                    rectangulo = New XRect(xa, y, anchoDatos, alto)
                    xgrafico.DrawRectangle(bColor, rectangulo)
                    xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
                    y = y + alto
                    rectangulo = New XRect(xa, y, anchoDatos, alto)
                    xgrafico.DrawString(s_40, fuente, XBrushes.Black, rectangulo, XStringFormats.Center)
                    y = y + alto

                    s = "Aprobación"
                    sSerie_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "noAprobacion", ""))
                    sFolio_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "anoAprobacion", ""))
                    ' The approval box shows the year before the number, both read from EMISOR.
                    s_40 = "Año: " + sFolio_Fact + "  Número: " + sSerie_Fact
                    rectangulo = New XRect(xa, y, anchoDatos, alto)
                    xgrafico.DrawRectangle(bColor, rectangulo)
                    xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
                    y = y + alto
                    rectangulo = New XRect(xa, y, anchoDatos, alto)
                    xgrafico.DrawString(s_40, fuente, XBrushes.Black, rectangulo, XStringFormats.Center)
                    y = y + alto
                Else
                    s = "Número de Aprobación SICOFI"
                    rectangulo = New XRect(xa, y, anchoDatos, alto)
                    xgrafico.DrawRectangle(bColor, rectangulo)
                    xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
                    y = y + alto
                    rectangulo = New XRect(xa, y, anchoDatos, alto)
                    xgrafico.DrawString(s_40, fuente, XBrushes.Black, rectangulo, XStringFormats.Center)
                    y = y + alto
                End If

            End If

            ' Older layouts add currency, type and payment boxes below the fiscal column; 3.3/4.0
            ' and retenciones skip all of this.
            If Not boCFDI33 And Not boRE_CFDI Then
                '> Cargar más datos fiscales
                xa = pagina.Width.Point - anchoCampo - anchoDatos  '<- Posición / Distribución
                s = pfwIni_Leer(sArchivoIni, "EMISOR", "Moneda", "")
                ' And binds tighter than Or here: the box appears for USD, or for any non-empty
                ' currency when positions 154-155 of the ManejoEM string read "MN". Non-USD values
                ' longer than five characters print as is; shorter ones are wrapped, so "MXN"
                ' prints as "Moneda Nacional (MXN)".
                If s = "USD" Or s <> "" And Mid(sc, 154, 2) = "MN" Then
                    If s = "USD" Then
                        s = "Tipo de Moneda: Dólares (USD)"
                        sSerie_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "TipoCambio", ""))
                        ' The USD exchange rate must be numeric, because CDbl raises on other
                        ' text.
                        sFolio_Fact = "Tipo de Cambio: $ " + pffNum(CDbl(sSerie_Fact), sMilesF & "8", 0)

                    Else
                        sFolio_Fact = If(Len(s) > 5, s, "Moneda Nacional (" & s & ")")
                        s = "Tipo de Moneda"
                    End If

                    rectangulo = New XRect(xa, y, anchoDatos, alto)
                    xgrafico.DrawRectangle(bColor, rectangulo)
                    xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
                    y = y + alto
                    rectangulo = New XRect(xa, y, anchoDatos, alto)
                    xgrafico.DrawString(sFolio_Fact, fuente, XBrushes.Black, rectangulo, XStringFormats.Center)
                    y = y + alto

                End If

                s = pfwIni_Leer(sArchivoIni, "EMISOR", "tipoDeComprobante", "")
                ' The type box shows for non-payroll older documents when ManejoEM has "TC" at
                ' positions 94-95, or when the type is anything other than "ingreso".
                If Not boCFDI33 And Not boNomina_12 And (Mid(sc, 94, 2) = "TC" Or s <> "ingreso") Then
                    s = "Tipo de comprobante: " + s

                    rectangulo = New XRect(xa, y, anchoDatos, alto)
                    xgrafico.DrawRectangle(bColor, rectangulo)
                    xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
                    y = y + alto
                End If

                alto = fuente.Height * (1.0 + dEspaciado)
                If Not boCFDI33 And Not boNomina_12 Then

                    s = pfwIni_Leer(sArchivoIni, "EMISOR", "metodoDePago", "")
                    sFolio_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "NumCtaPago", ""))
                    sSerie_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "formaDePago", ""))

                    ' iFolio2 counts the lines to place: method and forma de pago, plus one when
                    ' an account number exists.
                    iFolio2 = 2 + IIf(sFolio_Fact <> "", 1, 0)

                    ' Method, and the account if any, go into the left column, positioned so the
                    ' lines end level with the fiscal column. Example with alto 12, y 200, ya 170
                    ' and an account: t = 200 - 36 = 164 lies above ya, so iFolio2 drops to 2 and
                    ' t = 176. That clears ya, so the account joins the method line, and forma de
                    ' pago below ends at 200, level with y.
                    If ya < y + (alto * 2) Then
                        '> Ubica la posición de la sección de los datos, recorriendo la posición una línea hacia arriba (corrobora que también se
                        '  incluya el dato de Núm. de Cta)
                        t = y - (alto * iFolio2)

                        '> Valida que exista más de 1 línea de impresión y antes del recorrido de la posición
                        If ya > t And iFolio2 = 3 Then
                            '> Al existir al menos 2 líneas de datos, regresa el valor de impresiones a 2 y recorre la posición del dato
                            iFolio2 = 2
                            t = y - (alto * iFolio2)
                        End If

                        '> Valida que el valor de la posición esté por encima del que se quiere imprimir
                        If ya > t Then
                            '> Valida que exista el n° de cuenta para imprimirse, en caso de que si, le suma una línea al contador de impresiones
                            If sFolio_Fact <> "" Then
                                iFolio2 = 3
                            End If
                            ' If even that start overlaps the party data, the block starts at ya
                            ' minus its lines instead, but never above ytd.
                            t = ya - (alto * iFolio2)
                            '> Verifica que el origen de la posición quede por arriba del valor original de inicio
                            If t < ytd Then
                                t = ytd
                            End If
                        End If

                        '> Combina el método de pago con n° de cuenta
                        If sFolio_Fact <> "" And iFolio2 = 2 Then
                            s = s + "   número de cuenta: " + sFolio_Fact
                            sFolio_Fact = ""
                        End If

                        '> Verifica que el valor con el espacio de n° líneas sea mayor que la posición original del dato
                        If t + (alto * (iFolio2 - 1)) > y Then
                            ' If the block would run past y, it is shifted so it ends two lines
                            ' below y, but never starts above ya.
                            t = y + (alto * 2) - (alto * (iFolio2 - 1))
                            '> Verifica que el valor calculado quede por encima del valor 
                            If ya > t Then
                                t = ya
                            End If
                        End If

                        ya = t
                        ' The left-column payment fields use half of the party column's width.
                        xt = (x / 2)
                        xa = anchoCampo
                        pfPDF_Impresion_CamposDer("Método de Pago:", s, xa, ya, xt, alto,
                                                    2, 1, 2,
                                                    xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                    XBrushes.Black, XBrushes.Black, bColor, True, False, True, 1, True, False, False)

                        ya = ya + alto
                        '> Si existe el número de cuenta, la despliega en la línea siguiente
                        If sFolio_Fact <> "" Then
                            xa = anchoCampo
                            pfPDF_Impresion_CamposDer("Número de cuenta:", sFolio_Fact, xa, ya, xt, alto,
                                                        2, 1, 2,
                                                        xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                        XBrushes.Black, XBrushes.Black, bColor, True, False, True, 1, True, False, False)

                            ya = ya + alto
                        End If
                    Else
                        ' Otherwise the method box goes under the fiscal column and y grows one
                        ' line; the account still goes to the left margin at the new y.
                        xa = pagina.Width.Point - anchoCampo - anchoDatos
                        pfPDF_Impresion_CamposAbajo("Método de Pago:", s, xa, y, x, alto,
                                                        2, 2, 2,
                                                        xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                        XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                        y += alto
                        If sFolio_Fact <> "" Then
                            xa = anchoCampo
                            pfPDF_Impresion_CamposDer("Número de cuenta:", sFolio_Fact, xa, y, x, alto,
                                                       2, 2, 2,
                                                       xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                       XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, True, False, False)
                            y = y + alto
                        End If
                    End If

                    ' Forma de pago follows whichever column ends lower: under the fiscal column
                    ' when the left column is already deeper, otherwise on the next left-column
                    ' line.
                    If ya > y Then
                        xa = pagina.Width.Point - anchoCampo - anchoDatos
                        t = pfPDF_Impresion_CamposAbajo("Forma de Pago:", sSerie_Fact, xa, y, anchoDatos, alto,
                                                        2, 2, 2,
                                                        xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                        XBrushes.Black, XBrushes.Black, bColor, True, False, False, 1, False)
                        If t > y Then
                            y = t
                        End If
                    Else
                        xa = anchoCampo

                        pfPDF_Impresion_CamposDer("Forma de Pago:", sSerie_Fact, xa, ya, x / 2, alto,
                                                    2, 1, 2,
                                                    xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                    XBrushes.Black, XBrushes.Black, bColor, True, False, True, 1, True, False, False)

                        ya = ya + alto
                    End If

                Else
                    ' This branch is reached when boNomina_12 is set. The folio and type go to the
                    ' left column, starting two lines above the fiscal column's bottom.
                    If Not boCFDI33 Then

                        '> Se coloca en la sección inferior el folio de control interno
                        ya = y - (alto * 2)
                        xa = anchoCampo
                        sSerie_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "serie", ""))
                        sFolio_Fact = (pfwIni_Leer(sArchivoIni, "EMISOR", "folio", ""))
                        s = TituloDoc + "  " + (If(sSerie_Fact <> "", sSerie_Fact & "-", "")) + Format(lFolio_Fact, "000")
                        pfPDF_Impresion_CamposDer("Folio de Control Interno:", s, xa, ya, (x / 2), alto,
                                                2, 1, 2,
                                                xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                XBrushes.Black, XBrushes.Black, bColor, True, False, True, 1, True, False, False)

                        ya = ya + alto
                        xa = anchoCampo
                        s = (pfwIni_Leer(sArchivoIni, "EMISOR", "tipoDeComprobante", ""))
                        pfPDF_Impresion_CamposDer("Tipo de comprobante:", s, xa, ya, (x / 2), alto,
                                                2, 1, 2,
                                                xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                                XBrushes.Black, XBrushes.Black, bColor, True, False, True, 1, True, False, False)
                        ya = ya + alto
                    End If
                End If
            End If

            ' This closes the header. When both columns end at the same point (within 0.01), two
            ' spacing units are added; otherwise one unit is added below the lower of the two.
            If Math.Abs(ya - y) < 0.01 Then
                y = ya + (fuente.Height * dEspaciado * 2)
            Else
                If ya > y Then
                    y = ya + (fuente.Height * dEspaciado)
                Else
                    y = y + (fuente.Height * dEspaciado)
                End If
            End If

            If boPA_CFDI Then '<- Documento con Pagos (Es P')
                ' Payment documents draw their paid-documents section right after the header, from
                ' the current y.
                pfPDF_Datos_PagoCFDIs(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, bColor, lTamLetra, dFechaT, sc, lFormato, sError)
            End If

            If boRE_CFDI Then '<- CFD de Retenciones (Es R')
                ' Retenciones draw their own section here, and they skip both the references and
                ' the concepts later.
                pfPDF_Datos_Retenciones(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, bColor, lTamLetra, dFechaT, sc, lFormato, sError)
            End If

            sError = "Error al exportar la referencia"

            If boMostrarProceso Then
                pfaProceso("Exportando los datos de la referencia", 20, False, bLog, sNomArchivoLOG)
            End If

            telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Referencia", True)

            '> Referencia
            '------------

            s = telviRex_Comun.pfwIni_Leer(sArchivoIni, "PDF", "RefMov", "")
            ' RefMov is the number of reference fields. An empty or non-numeric value means none.
            If s = "" Or Not IsNumeric(s) Then s = 0
            lFolio = CLng(s)
            If lFolio > 0 And Not boRE_CFDI Then

                bAnchoReferencia = (Mid(pfwIni_Leer(sArchivoIni, "PDF", "AnchoTotalReferencia", "").ToUpper, 1, 1) = "S")

                ' An AnchoTotalReferencia value starting with S or s (it is upper-cased) gives one
                ' full-width pair per row, label ancho/5 and value 4/5. Exactly three references
                ' get 28/90 of ancho per pair: label 60.29 and value 120.59 for ancho 581.4. Other
                ' counts use half widths, 58.14 and 232.56.
                If bAnchoReferencia Then
                    x = (ancho * 4) / 5
                    xt = (ancho / 5)
                ElseIf lFolio <> 3 Then
                    x = (ancho * 4 / 5) / 2
                    xt = (ancho / 5) / 2
                Else
                    ' Here anchoDatos is only a scratch width for the three-reference split; it is
                    ' overwritten with ancho/30 just after.
                    anchoDatos = (ancho * 4.666666666666667) / 30
                    x = ((anchoDatos * 4) / 3)
                    xt = ((anchoDatos * 2) / 3)
                End If

                anchoDatos = ancho / 30
                xa = anchoCampo
                alto = fuente.Height * (1.0 + dEspaciado)

                '> Recorre el número de referencias indicadas
                For i = 1 To lFolio
                    ' The keys Ref_T1/Ref_C1, Ref_T2/Ref_C2 and so on hold each reference's title
                    ' and content.
                    sDoc = pfwIni_Leer(sArchivoIni, "PDF", "Ref_T" & Format(i, "0"), "")
                    s = pfwIni_Leer(sArchivoIni, "PDF", "Ref_C" & Format(i, "0"), "")

                    ' Each call draws one title/content pair with a gap of 1% of ancho, and t
                    ' receives the bottom of what it drew.
                    t = pfPDF_Impresion_CamposDer2(sDoc, s, xa, y, xt, x, ancho * 0.01, alto, 2, 1, 2, xgrafico, xgraficoCopia, oFuenteFecha, fuente,
                                      XBrushes.Black, XBrushes.Black, bColor, True, False, False, 3)

                    ' alto grows to the tallest field of the current row so that the row break
                    ' moves past it; it is reset to one line after each break.
                    If alto < (t - y) Then alto = t - y
                    ' A row break comes after every pair in full-width mode, after the second of
                    ' four pairs, or after the third when there are more than four. The other
                    ' pairs keep the same y, and the last row is closed after the loop.
                    If bAnchoReferencia Or (i = 2 And lFolio = 4) Or (i = 3 And lFolio > 4) Then
                        y = y + alto
                        xa = anchoCampo
                        alto = fuente.Height * (1.0 + dEspaciado)
                    End If

                Next
                y = y + alto
            End If

            sError = "Error al exportar los datos del complemento de nóminas"
            ' bComplementosAmplios records whether any wide complement was drawn. Together with
            ' the payroll flags it is passed to the concepts routine, and it decides whether
            ' progress is bumped to 25% before that routine.
            Dim bComplementosAmplios As Boolean = False
            Dim bComplementoNómina As Boolean = False
            s = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "CFDI", "Nomina", ""))
            ' CFDI/Nomina = NM selects the payroll 1.1 routine. boNomina_12 is tested separately,
            ' so both routines can run.
            If s = "NM" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del complemento de nóminas 1.1", 21, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Nómina 1.1", True)
                pfPDF_Nomina_11(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, fuente, oFuenteFecha, bColor, lFormato, sError)
                bComplementoNómina = True

            End If
            If boNomina_12 Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del complemento de nóminas 1.2", 21, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Nómina 1.2", True)
                pfPDF_Nomina_12(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, fuente, oFuenteFecha, bColor, lFormato, sError)
            End If

            sError = "Error al exportar los datos del complemento de notarios"
            s = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "CFDI", "Notarios", ""))
            If s = "NP" Then
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Notarios", True)
                If boMostrarProceso Then
                    ' Progress for this complement starts at 42% when a payroll complement ran,
                    ' and at 21% otherwise.
                    pfaProceso("Exportando los datos del complemento de notarios", 21 + If(bComplementoNómina Or boNomina_12, 21, 0), False, bLog, sNomArchivoLOG)
                End If
                pfPDF_Notarios(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
                If boMostrarProceso Then
                    pfaProceso(25)
                End If
            End If

            sError = "Error al exportar los datos del complemento de vehículos usados"
            s = pfwIni_Leer(sArchivoIni, "CONCEPTO", "ComplAA", "")
            If s = "Si" Then
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento vehículos usados", True)
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del complemento de vehículos usados", 25, False, bLog, sNomArchivoLOG)
                End If
                pfPDF_ComplAA(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If

            sError = "Error al exportar los datos del complemento INE"
            s = pfwIni_Leer(sArchivoIni, "Complementos", "INE", "-")
            ' Only values beginning with "1.1" trigger the INE routine; the default "-" never
            ' matches.
            If Mid(s, 1, 3) = "1.1" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del complemento INE", 25, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento INE", True)
                pfPDF_Compl_INE(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If

            sError = "Error al exportar los datos del complemento CE"
            s = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "Complementos", "Compl_CE", "-"))
            ' The stored value must begin with "Compl_CE||1.0" or "Compl_CE||1.1"; version 2.0 has
            ' its own section and routine below.
            If Mid(s, 1, 13) = "Compl_CE||1.0" Or Mid(s, 1, 13) = "Compl_CE||1.1" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del complemento Comercio Exterior", 25)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Comercio Exterior", True)
                pfPDF_Compl_CE(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If

            sError = "Error al exportar los datos del complemento CE 2.0"
            s = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "Compl_CE20", "Version", "-"))
            If s = "2.0" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del complemento Comercio Exterior 2.0", 25)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Comercio Exterior 2.0", True)
                pfPDF_Compl_CE20(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If

            ' COC has two placements. Unless COC is "F2", its routine runs here, before the
            ' concepts. With "F2" the marker is cleared, so only the F2 variant runs after the
            ' concepts, just before the sealed strings.
            s = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_COC", "-")
            If Mid(s, 1, 14) = "Compl_COC||1.0" Then
                s_40 = UCase(pfwIni_Leer(sArchivoIni, "Complementos", "COC", "-"))
                If s_40 = "F2" Then s = "-"
            End If

            If Mid(s, 1, 14) = "Compl_COC||1.0" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del complemento Servicio Parciales de Construcción", 25, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Servicio Parciales de Construcción", True)
                pfPDF_Compl_COC(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If

            '> Verifica si exsite el complemento Donatarías
            s = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_Donat", "-")
            If Mid(s, 1, 16) = "Compl_Donat||1.1" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del Complemento Donatarias", 25, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Donatarias", True)
                pfPDF_Compl_Donat(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If

            s = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_Dividendos", "-")
            ' Any value other than empty or "-" triggers this routine and the next one; no version
            ' is checked.
            If s <> "" And s <> "-" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del Complemento Dividendos", 25, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Dividendos", True)
                pfPDF_Compl_Dividendos(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If

            s = pfwIni_Leer(sArchivoIni, "Complementos", "Compl_PagoExtranjero", "-")
            If s <> "" And s <> "-" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del Complemento Pagos a Extranjeros", 25, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Pagos a Extranjeros", True)
                pfPDF_Compl_PagosAExtranjeros(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If

            ' Carta Porte versions 2.0, 3.0 and 3.1 each have their own routine; at most one
            ' matches, since s holds a single value.
            s = pfwIni_Leer(sArchivoIni, "Compl_CartaPorte_DatosGenerales", "Version", "-")
            If s = "2.0" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del Complemento Carta de Porte", 25, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Carta de Porte", True)
                pfPDF_Compl_CartaPorte20(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If
            If s = "3.0" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del Complemento Carta de Porte v 3.0", 25, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Carta de Porte", True)
                pfPDF_Compl_CartaPorte30(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If
            If s = "3.1" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del Complemento Carta de Porte v 3.0", 25, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Carta de Porte", True)
                pfPDF_Compl_CartaPorte31(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If

            s = pfwIni_Leer(sArchivoIni, "Addenda", "Addenda", "-")
            If s <> "" And s <> "-" Then
                ' Only addenda whose name starts with the prefix tested here have a PDF routine,
                ' and the test is ordinal and case-sensitive; other addenda are ignored.
                If s.StartsWith("SANMINA", StringComparison.Ordinal) Then
                    If boMostrarProceso Then
                        pfaProceso("Exportando los datos de la Addenda SANMINA-SCI", 25, False, bLog, sNomArchivoLOG)
                    End If
                    telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Addenda SANMINA-SCI", True)
                    pfPDF_Addenda_SANMINA(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                    bComplementosAmplios = True
                End If
            End If

            sError = "Error al exportar los datos de los movimientos del documento"

            If boMostrarProceso Then
                pfaProceso("Exportando los datos de los movimientos del documento", 0, False, bLog, sNomArchivoLOG)
            End If

            ' Without any complement, progress is bumped to 25% before the concepts are drawn.
            If Not bComplementoNómina And Not boNomina_12 And Not bComplementosAmplios Then
                If boMostrarProceso Then
                    pfaProceso(25)
                End If
            End If

            '> Arreglo que almacena los 8 renglones dentro de una casilla de datos que se desplegarán
            Dim aDatAmortA() As String
            s = (pfwIni_Leer(sArchivoIni, "PDF", "DatAmotrA", ""))
            ' The DatAmotrA lines are separated by "||". Split uses text comparison, and the
            ' resulting array is passed to the concepts routine.
            aDatAmortA = Split(s, "||", -1, CompareMethod.Text)

            '> Si el valor de amortización en CFD Anticipos está activado
            Dim bAmortizacionAnt As Boolean = pfwIni_Leer(sArchivoIni, "PDF", "AmortAnt", "") = "Si"

            Dim bLineasFirmas As Boolean = pfwIni_Leer(sArchivoIni, "PDF", "Firmas", "") = "Si"

            Dim bAddenda As Boolean = pfwIni_Leer(sArchivoIni, "PDF", "DatosAddVinetta", "") = "Si"

            ' s keeps the PagareFirma group until the concepts call, where s <> "" is passed as a
            ' flag. Any reassignment of s before that call would change the flag.
            s = pfwIni_LeerGrupo(sArchivoIni, "PDF", "PagareFirma", "")
            telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Conceptos", True)

            ' Retenciones skip the concepts; their amounts were drawn by pfPDF_Datos_Retenciones
            ' after the header.
            If Not boRE_CFDI Then
                '> Conceptos
                pfPDF_Conceptos(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, sTipoDoc, TituloDoc, dFechaT, sc, fuente, oFuenteFecha, lFormato, bColor, bLPuntoExtrangero, aDatAmortA,
                            bAmortizacionAnt, bLineasFirmas, bComplementoNómina Or boNomina_12, bComplementosAmplios, s <> "", bAddenda, sError)
            End If

            '> COMPLEMENTO DE LEYENDAS FISCALES
            s = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "Complementos", "Compl_LeyFiscal", ""))
            ' The leyendas fiscales complement is drawn after the concepts, from the y they leave.
            If Mid(s, 1, 20) = "Compl_LeyFiscal||1.0" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del Complemento Leyendas Fiscales 1.0", 80, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Leyendas Fiscales 1.0", True)
                pfPDF_Compl_LeyFiscal(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
            End If

            '> CADENA ORIGINAL
            sError = "Error al exportar los datos de la cadena original y el sello digital"

            If boMostrarProceso Then
                pfaProceso("Exportando los datos de la cadena original y el sello digital", 80, False, bLog, sNomArchivoLOG)
            End If

            telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - cadena original y el sello digital", True)

            s = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "Complementos", "Compl_COC", "-"))
            ' This is the counterpart of the earlier COC check: here only COC = "F2" keeps the
            ' marker, so the F2 routine runs after the concepts.
            If Mid(s, 1, 14) = "Compl_COC||1.0" Then
                s_40 = UCase(pfwIni_Leer(sArchivoIni, "Complementos", "COC", "-"))
                If s_40 <> "F2" Then s = "-"
            End If

            If Mid(s, 1, 14) = "Compl_COC||1.0" Then
                If boMostrarProceso Then
                    pfaProceso("Exportando los datos del complemento Servicio Parciales de Construcción", 80, False, bLog, sNomArchivoLOG)
                End If
                telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Complemento Servicio Parciales de Construcción", True)
                pfPDF_Compl_COC_F2(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, dFechaT, sc, bColor, lFormato, sError)
                bComplementosAmplios = True
            End If

            ' The sealed-strings section comes last. It receives the preview flag, the stamping
            ' date and the target path.
            pfPDF_Cadenas(documento, pagina, xgrafico, xgraficoCopia, y, anchoCampo, ancho, lTamLetra, sTipoDoc, TituloDoc, sTipoCFD, dFechaT, dFechaC, sc, lFormato, bColor, bCFDI_Prevision, sArchivoPDF, sError)

        Else
            ' The format 61 receipt draws every text twice, at the margin and again x (half the
            ' width) further right. The page therefore carries two identical copies, each with its
            ' own signature line.
            If sClaves <> "" Then
                s = "Datos del Remitente :"
            Else
                s = "Datos del Receptor :"
            End If

            rectangulo = New XRect(anchoCampo, y, x, alto)
            xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            rectangulo = New XRect(anchoCampo + x, y, x, alto)
            xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            y = y + alto

            sDoc = If(sClaves <> "", "REMITENTE", "RECEPTOR")
            s_40 = telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "rfc", "")
            s = telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "nombre", "")
            sNombre = s

            rectangulo = New XRect(anchoCampo * 1.5, y, x, alto)
            xgrafico.DrawString(s, fuente, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            rectangulo = New XRect((anchoCampo * 1.5) + x, y, x, alto)
            xgrafico.DrawString(s, fuente, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            y = y + alto

            If s_40 <> "" Then
                If s_40.Length = 13 Then
                    s = "R.F.C. : " + s_40
                    s_40 = (telviRex_Comun.pfwIni_Leer(sArchivoIni, sDoc, "curp", ""))
                    If s_40 <> "" Then s = s + "    CURP: " + s_40
                Else
                    s = "R.F.C. : " + s_40
                End If

                rectangulo = New XRect(anchoCampo * 1.5, y, x, alto)
                xgrafico.DrawString(s, fuente, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
                rectangulo = New XRect((anchoCampo * 1.5) + x, y, x, alto)
                xgrafico.DrawString(s, fuente, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
                y = y + alto
            End If

            '> UUID del Documento
            '--------------------

            s = "UUID - Folio Fiscal :"
            rectangulo = New XRect(anchoCampo, y, x, alto)
            xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            rectangulo = New XRect(anchoCampo + x, y, x, alto)
            xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            y = y + alto

            rectangulo = New XRect(xa, y, anchoDatos, alto)
            If Not bCFDI_Prevision Then
                s = (telviRex_Comun.pfwIni_Leer(sArchivoIni, "CFDI", "UUID", ""))

            Else
                ' In preview the UUID is replaced by a fixed placeholder.
                s = "XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX"
            End If
            rectangulo = New XRect((anchoCampo * 1.5), y, x, alto)
            xgrafico.DrawString(s, fuente, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            rectangulo = New XRect((anchoCampo * 1.5) + x, y, x, alto)
            xgrafico.DrawString(s, fuente, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            y = y + alto

            '> Fecha de emisión
            '------------------

            s = "Fecha y Hora de Emisión :"
            rectangulo = New XRect(anchoCampo, y, x, alto)
            xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            rectangulo = New XRect(anchoCampo + x, y, x, alto)
            xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            y = y + alto

            s = (pffFecha(dFechaT, "FSLHL-", True))
            rectangulo = New XRect((anchoCampo * 1.5), y, x, alto)
            xgrafico.DrawString(s, fuente, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            rectangulo = New XRect((anchoCampo * 1.5) + x, y, x, alto)
            xgrafico.DrawString(s, fuente, XBrushes.Black, rectangulo, XStringFormats.TopLeft)
            ' Four lines of space are left before "Recibí", and 2.8 more before the signature
            ' lines.
            y = y + (alto * 4)

            s = "Recibí"
            rectangulo = New XRect(anchoCampo, y, x, alto)
            xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
            rectangulo = New XRect(anchoCampo + x, y, x, alto)
            xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
            y = y + (alto * 2.8)
            Dim oP As New XPen(XColors.Black, 0.5)
            ' Each signature line spans the middle half of its copy. With x 283.05, the first runs
            ' from 86.06 to 227.59.
            xgrafico.DrawLine(oP, New XPoint(anchoCampo + (x / 4), y), New XPoint(anchoCampo + ((x * 3) / 4), y))
            xgrafico.DrawLine(oP, New XPoint(anchoCampo + x + (x / 4), y), New XPoint(anchoCampo + x + ((x * 3) / 4), y))
            y = y + alto * 0.2
            s = sNombre
            rectangulo = New XRect(anchoCampo, y, x, alto)
            xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
            rectangulo = New XRect(anchoCampo + x, y, x, alto)
            xgrafico.DrawString(s, oFuenteFecha, XBrushes.Black, rectangulo, XStringFormats.Center)
            y = y + alto

        End If

        ' ACE/PDF is set to "PDF" once all sections are drawn, before numbering and saving.
        telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "PDF", "PDF", False)

        sError = "Error en la numeración de las páginas"
        ' Page numbers sit at 97% of the page height (768.24 on Letter), in a box 20% of ancho
        ' wide flush with the right margin: xa = 15.3 + 581.4 - 116.28 = 480.42.
        y = pagina.Height
        y = y * 0.97 '<- Bajamos el límite Inferior de la impresión del PDF
        x = ancho * 0.2
        xa = anchoCampo + ancho - x
        fuente = New XFont("Arial", 7, XFontStyle.Regular)
        alto = fuente.Height * (1.0 + dEspaciado)
        ' iPagina is read as the total page count. The page currently held in pagina/xgrafico is
        ' labelled "n de n" first.
        s = "Página " & Format(iPagina, "0") & " de " & Format(iPagina, "0")
        t = pfPDF_Impresion(s, xa, y, x, alto, 3, 1, xgrafico, xgraficoCopia, fuente,
                                 XBrushes.Black, XBrushes.White, False, False, 1, False, 1)

        '> ---------------------------------------------------------------------------
        '> Imprime las páginas en las paginas anteriores ( iPagina = Páginas totales )
        For i = 1 To iPagina - 1
            ' Pages are zero-based, so i - 1 addresses pages 1..n-1; the last page was numbered
            ' above.
            pagina = documento.Pages(CInt(i - 1))

            ' The current XGraphics is disposed before a new one is opened on the earlier page.
            xgrafico.Dispose()
            xgrafico = XGraphics.FromPdfPage(pagina)

            s = "Página " & Format(i, "0") & " de " & Format(iPagina, "0")
            xa = anchoCampo + ancho - x
            t = pfPDF_Impresion(s, xa, y, x, alto, 3, 1, xgrafico, xgraficoCopia, fuente,
                                     XBrushes.Black, XBrushes.White, False, False, 1, False, 1)
        Next i

        documentoCopia.Close()
        documentoCopia.Dispose()

        '> Guardamos el documento
        sError = "Error al guardar el documento localmente"

        If boMostrarProceso Then
            pfaProceso(String.Format("Guardando archivo PDF localmente ({0})", sArchivoPDF), 96, False, bLog, sNomArchivoLOG)
        End If

        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Guardar PDF localmente (validando nombre del archivo)", True)
        iIntento = 0
        ' pfPDF_NombreArchivo builds the save name from a folder, the base name and the attempt
        ' counter iIntento. The first save goes to gsPathApp.
        sNombreArchivoPDF = pfPDF_NombreArchivo(gsPathApp, sNomArchivo, True, iIntento)
        pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("PDF - Guardar PDF localmente ({0})", sNombreArchivoPDF), True)
        Try
            documento.Save(sNombreArchivoPDF)
        Catch ex As Exception

            ' Each failure is stored in ACE under ErrorGuardarPDF plus a three-digit attempt
            ' number (000, then 001), and iIntento is raised before the next name is built.
            pfwIni_Guardar(sArchivoIni, "ACE", String.Format("ErrorGuardarPDF{0}", Format(iIntento, "000")), String.Format("PDF - Guardar PDF localmente ({0}), {1}", sNombreArchivoPDF, ex.Message), True)
            iIntento += 1
            If bLog Then

                IO.File.AppendAllLines(sNomArchivoLOG, {"Error al guardar el archivo PDF. " & ex.Message})
            End If
            Try
                ' The second try uses UbicACE\Facturas\PDF.
                sPath_Temp = IO.Path.Combine(telviRex_Comun.pfwIni_Leer(sArchivoIni, "ACE", "UbicACE", ""), "Facturas", "PDF")
                sNombreArchivoPDF = pfPDF_NombreArchivo(sPath_Temp, sNomArchivo, True, iIntento)
                pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("PDF - Guardar PDF localmente (1) {0}", sNombreArchivoPDF), True)
                If boMostrarProceso Then
                    pfaProceso(String.Format("Guardando archivo PDF localmente (1) ({0})", sNombreArchivoPDF), 96, False, bLog, sNomArchivoLOG)
                End If
                documento.Save(sNombreArchivoPDF)
            Catch exc1 As Exception
                pfwIni_Guardar(sArchivoIni, "ACE", String.Format("ErrorGuardarPDF{0}", Format(iIntento, "000")), String.Format("PDF - Guardar PDF localmente ({0}), {1}", sNombreArchivoPDF, exc1.Message), True)
                iIntento += 1
                Try
                    If bLog Then
                        IO.File.AppendAllLines(sNomArchivoLOG, {"Error al guardar el archivo PDF. (2) " & exc1.Message})
                    End If
                    ' The third try uses gsPathApp\Facturas\PDF.
                    sPath_Temp = IO.Path.Combine(gsPathApp, "Facturas", "PDF")
                    sNombreArchivoPDF = pfPDF_NombreArchivo(sPath_Temp, sNomArchivo, True, iIntento)
                    pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("PDF - Guardar PDF localmente (2) {0}", sNombreArchivoPDF), True)
                    If boMostrarProceso Then
                        pfaProceso(String.Format("Guardando archivo PDF localmente (2) ({0})", sNombreArchivoPDF), 96, False, bLog, sNomArchivoLOG)
                    End If
                    documento.Save(sNombreArchivoPDF)
                Catch exc2 As Exception
                    If bLog Then
                        IO.File.AppendAllLines(sNomArchivoLOG, {"Error al guardar el archivo PDF. (2) " & exc2.Message})
                    End If
                    sNombreArchivoPDF = sNombreArchivoPDF
                    ' The last try saves again under the same name. An exception here is not
                    ' caught and leaves the function with sError still set to the local-save
                    ' message.
                    pfwIni_Guardar(sArchivoIni, "ACE", "Avance", String.Format("PDF - Guardar PDF localmente (3) {0}", sNombreArchivoPDF), True)
                    If boMostrarProceso Then
                        pfaProceso(String.Format("Guardando archivo PDF localmente (3) ({0})", sNombreArchivoPDF), 96, False, bLog, sNomArchivoLOG)
                    End If
                    documento.Save(sNombreArchivoPDF)
                End Try
            End Try
        End Try

        sError = "Error al guardar el documento"

        '> ------------------------------------------------------------------------------------------
        If boMostrarProceso Then
            pfaProceso("Guardando archivo PDF", 97, False, bLog, sNomArchivoLOG)
        End If

        telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Guardar PDF", True)

        ' CreaPdf and GuardaPdf are lower-cased, so their matching is case-insensitive.
        Dim sCreaPDF As String = pfwIni_Leer(sArchivoIni, "PDF", "CreaPdf", "").ToLower
        Dim sGuardaPDF As String = pfwIni_Leer(sArchivoIni, "PDF", "GuardaPdf", "").ToLower
        Dim sNombreArchivoPDF_Final As String = sArchivoPDF
        Dim bUbicacionLocal As Boolean = sCreaPDF = "local"

        ' The final copy goes to UbicACE\Facturas when neither option is "directo", CreaPdf is not
        ' "cfd", and the target is a UNC path (starts with \\), contains \Users\ in any case, or
        ' CreaPdf is "local". With CreaPdf "cfd" it goes to gsPathApp. In every other case the
        ' final name is the target path itself.
        If (sGuardaPDF <> "directo" AndAlso sCreaPDF <> "cfd") And sCreaPDF <> "directo" AndAlso (Mid(sArchivoPDF, 1, 2) = "\\" Or InStr(sArchivoPDF, "\Users\", CompareMethod.Text) > 0 Or bUbicacionLocal) Then
            sPath_Temp = IO.Path.Combine(pfwIni_Leer(sArchivoIni, "ACE", "UbicACE", ""), "Facturas")
            sNombreArchivoPDF_Final = pfPDF_NombreArchivo(sPath_Temp, sNomArchivo, False, iIntento)
        Else
            If sGuardaPDF <> "directo" AndAlso sCreaPDF = "cfd" Then
                sPath_Temp = gsPathApp
                sNombreArchivoPDF_Final = pfPDF_NombreArchivo(sPath_Temp, sNomArchivo, False, iIntento)
            End If
        End If

        Try
            If boMostrarProceso Then
                pfaProceso(String.Format("Guardando archivo PDF (f1) ({0})", sNombreArchivoPDF_Final), 97, False, bLog, sNomArchivoLOG)
            End If

            ' If the local save produced a file, its path is stored under ACE/ArchivoPDF, the
            ' document is closed, and the file is copied to the final name. Otherwise the document
            ' itself is saved to the final name.
            If File.Exists(sNombreArchivoPDF) Then
                pfwIni_Guardar(sArchivoIni, "ACE", "ArchivoPDF", sNombreArchivoPDF, True)

                documento.Close()
                documento.Dispose()
                If sNombreArchivoPDF <> sNombreArchivoPDF_Final Then
                    ' A directory with the file's exact name is renamed with a trailing "+" so the
                    ' file can be created. File.Copy does not overwrite, so an existing file
                    ' raises and lands in the catch below.
                    If Directory.Exists(sNombreArchivoPDF_Final) Then
                        Rename(sNombreArchivoPDF_Final, sNombreArchivoPDF_Final & "+")
                    End If
                    File.Copy(sNombreArchivoPDF, sNombreArchivoPDF_Final)
                End If
            Else
                If Directory.Exists(sNombreArchivoPDF_Final) Then
                    Rename(sNombreArchivoPDF_Final, sNombreArchivoPDF_Final & "+")
                End If
                documento.Save(sNombreArchivoPDF_Final)
                documento.Close()
                documento.Dispose()
            End If

            If boMostrarProceso Then
                pfaProceso(String.Format("Guardando archivo PDF (f2) ({0})", sArchivoPDF), 97, False, bLog, sNomArchivoLOG)
            End If

            '> Si se establecio que se vaya a crear en una Ruta de archivos con prevision
            If sNombreArchivoPDF_Final <> sArchivoPDF Then
                If Directory.Exists(sArchivoPDF) Then
                    Rename(sArchivoPDF, sArchivoPDF & "+")
                End If
                File.Copy(sNombreArchivoPDF_Final, sArchivoPDF)
            End If

        Catch exPDF As Exception
            ' A failure appends the exception message to sError, which is stored under ACE/ERR. A
            ' message box appears only when that INI write fails.
            pfwIni_Guardar(sArchivoIni, "ACE", String.Format("ErrorGuardarPDF{0}", Format(iIntento, "000")), String.Format("PDF - Guardar PDF (F) ({0})-({1}), {2}", sNombreArchivoPDF_Final, sArchivoPDF, exPDF.Message), True)
            iIntento += 1
            sError += String.Format(", {0}", exPDF.Message)
            If bLog Then
                IO.File.AppendAllLines(sNomArchivoLOG, {"Error al guardar el archivo PDF. (F) " & exPDF.Message})
            End If

            If Not pfwIni_Guardar(sArchivoIni, "ACE", "ERR", sError, True) Then
                MsgBox(sError, MsgBoxStyle.Critical, "Crear PDF")
            End If
        End Try

        ' A missing target file also records sError in ACE/ERR, with whatever stage message it
        ' holds at that point.
        If Not File.Exists(sArchivoPDF) Then
            If Not pfwIni_Guardar(sArchivoIni, "ACE", "ERR", sError, True) Then
                MsgBox(sError, MsgBoxStyle.Critical, "Crear PDF")
            End If
        End If

        ' The extra copy goes to UbicACE\Facturas\PDF and is skipped when a file of that name
        ' already exists. It is made from the final file, not from the target.
        If bCopiasPDF Then '<- Valida si se deben de crear copias de los archivos PDF a una ruta de destino final
            s = IO.Path.Combine(pfwIni_Leer(sArchivoIni, "ACE", "UbicACE", ""), "Facturas", "PDF")
            sc = pfPDF_NombreArchivo(s, sNomArchivo, False, iIntento)
            If Not IO.File.Exists(sc) Then
                If boMostrarProceso Then
                    pfaProceso(String.Format("Guardando copia del archivo ({0})", sc), 99, False, bLog, sNomArchivoLOG)
                End If
                If IO.Directory.Exists(sc) Then
                    Rename(sc, sc & "+")
                End If
                File.Copy(sNombreArchivoPDF_Final, sc)
            End If
        End If

        sError = "Error al abrir el documento"

        s = pfwIni_Leer(sArchivoIni, "PDF", "AbrirPDF", "")
        ' Any value other than exactly "No", empty included, opens the target file.
        If s <> "No" Then
            If boMostrarProceso Then
                pfaProceso("Abriendo archivo PDF", 99, False, bLog, sNomArchivoLOG)
            End If
            telviRex_Comun.pfwIni_Guardar(sArchivoIni, "ACE", "Avance", "PDF - Abrir PDF", True)
            pfw_Archivo_Abrir(sArchivoPDF)
        End If

        If boMostrarProceso Then
            pfaProceso("Proceso terminado", 100, False, bLog, sNomArchivoLOG)
        End If

        ' Reaching this point returns False whether or not a caught save error occurred; such
        ' failures show only in sError and ACE/ERR.
        Return False
    End Function


End Module
