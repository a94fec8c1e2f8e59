' Builds a one-page, letter-size PDF request form from values read out of the INI file named by
' sArchivoIni, saves it, can open it, and writes its path back to that INI file. pfPDF_Solicitud
' lays the page out from top to bottom with a running Y cursor (dY). It hands each text cell to
' pfPDF_Impresion and each image to pfPDF_Logotipos, and it draws the rules directly with
' XGraphics. Two layouts share most of the code: the folio-purchase request, used when
' PDF/TipoAuto is SolicitudFolios, and the usage-authorization request otherwise. The code depends
' on module-level state (sArchivoIni, sNomArchivo, gsPathApp, dEspaciado and boMostrarProceso),
' and every progress call to pfaProceso is gated by boMostrarProceso.
Imports System.IO
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports Chilkat
Imports System.Reflection


Partial Module modPDF

#Region "Funciones de exportación a PDF"

#Region "Solicitud"

    ''' <summary>
    ''' Returns True only when the target PDF is still on disk after the delete attempt; every other
    ''' path that reaches the end returns False. sError is overwritten before each stage with text
    ''' naming that stage, so after a normal run it still holds the last stage's message. Callers
    ''' must judge success from the return value, not from sError.
    ''' </summary>
    Public Function pfPDF_Solicitud(ByRef sError As String) As Boolean
        Dim boError As Boolean
        ' LpDoc is the document that gets saved. LpDoc2 receives a matching page so that
        ' pfPDF_Impresion and pfPDF_Logotipos can be given a second XGraphics, and it is closed
        ' and disposed without ever being saved.
        Dim LpDoc = New PdfDocument
        Dim LpDoc2 = New PdfDocument
        Dim sTituloProceso As String = ""
        Dim sNom As String

        ' sNomArchivo is module-level and is refreshed here from the ACE section. It is used only
        ' when PDF/NomArchivo is empty; the output name is then gsPathApp, followed by
        ' sNomArchivo, followed by .pdf. No separator is inserted, so gsPathApp has to end with
        ' one for the file to land inside that folder.
        sNomArchivo = pfwIni_Leer(sArchivoIni, "ACE", "NomArchivo", "")
        sNom = pfwIni_Leer(sArchivoIni, "PDF", "NomArchivo", "")
        If sNom = "" Then
            sNom = gsPathApp & sNomArchivo
            sNom = sNom & ".pdf"
        End If
        ' Until a later stage replaces it, this message covers the reading of settings and the
        ' drawing of the header block.
        sError = "Error al cargar los datos iniciales de la exportación"
        Dim sTitulo As String = pfwIni_Leer(sArchivoIni, "PDF", "Programa", "")
        ' The whole form switches on this flag. It is True only when PDF/TipoAuto equals
        ' SolicitudFolios, which selects the folio-purchase layout; any other value, including
        ' empty, gives the usage-authorization layout.
        Dim bSolicFolios As Boolean = pfwIni_Leer(sArchivoIni, "PDF", "TipoAuto", "") = "SolicitudFolios"
        Dim sDatosSolicitud() As String = {}
        Dim sCod As String
        If bSolicFolios Then
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF", "TituloSolicitud", "")
            LpDoc.Info.Title = sTitulo
            If InStr(sTitulo, "Complemento", CompareMethod.Text) > 0 Then
                sTituloProceso = sTitulo
            Else
                sTituloProceso = "Solicitud de compra de folios para CFDIs"
            End If
            ' Whichever branch the If above took, the caption actually passed to pfaProceso is the
            ' one built on this line from the TituloSolicitud text.
            sTituloProceso = "Exportación de " & sTitulo & " a PDF"
            If boMostrarProceso Then pfaProceso(sTituloProceso, False)

            sCod = pfwIni_Leer(sArchivoIni, "PDF", "DatosSolicitud", "")
            ' DatosSolicitud is one INI value holding fields separated by ||. The folio layout
            ' later reads indices 0 (heading), 2 (name), 4 (RFC) and 5 (default client-section
            ' title), so the value must split into at least six fields; for example,
            ' a||b||c||d||e||f gives six. In the other layout the array stays empty and is never
            ' indexed.
            sDatosSolicitud = Split(sCod, "||", -1, CompareMethod.Text)

            ' In the folio layout the third header line printed below is the Programa value, while
            ' sTitulo holds TituloSolicitud.
            sCod = pfwIni_Leer(sArchivoIni, "PDF", "Programa", "")
        Else
            sTituloProceso = "Exportación de Solicitud de Uso - " & sTitulo & " a PDF"

            ' In the usage layout the roles swap: sTitulo keeps the Programa value, and the
            ' TipoAuto text becomes the third header line.
            sCod = pfwIni_Leer(sArchivoIni, "PDF", "TipoAuto", "")
            LpDoc.Info.Title = "Solicitud de Uso - " & sTitulo
            If boMostrarProceso Then pfaProceso(sTituloProceso, False)
        End If

        ' Any existing file with the same name is removed first so that Save writes a fresh
        ' document. If the file is still present afterwards, nothing is drawn, no file is written,
        ' and the method returns True with sError naming the file.
        If File.Exists(sNom) Then File.Delete(sNom)
        If File.Exists(sNom) Then
            sError = "El archivo: """ & sNom & """ ya existe"
            boError = True
        Else
            ' Once the output path is free, the progress display starts at 0 with the chosen
            ' caption. The later calls pass 15 up to 100 as the sections are reached.
            If boMostrarProceso Then pfaProceso(sTituloProceso, 0, True)

            ' Both documents get one Letter-size page. All layout below is measured in the page's
            ' points, with Y growing downward from the top edge.
            Dim page As PdfPage = LpDoc.AddPage()
            Dim page2 As PdfPage = LpDoc2.AddPage()
            page.Size = PageSize.Letter
            page2.Size = PageSize.Letter
            Dim gfx As XGraphics = XGraphics.FromPdfPage(page)
            Dim gfx2 As XGraphics = XGraphics.FromPdfPage(page2)
            ' Worked numbers for Letter, which is 612 points wide: dMargen is 612 × 0.025 = 15.3,
            ' and after the scaling below dAncho is 612 × 0.95 = 581.4. Content therefore runs
            ' from 15.3 to 596.7, with equal margins on both sides.
            Dim dAncho As Double = CDbl(page.Width)
            Dim dMargen As Double = dAncho * 0.025
            Dim dX As Double = dMargen
            Dim dY As Double = dMargen
            dAncho *= 0.95
            ' If the first family does not report the requested name, the header falls back to
            ' Arial at the same 16-point bold size.
            Dim fontTexto As New XFont("AvantGarde Md BT", 16, XFontStyle.Bold)
            If fontTexto.Name <> "AvantGarde Md BT" Then
                fontTexto = New XFont("Arial", 16, XFontStyle.Bold)
            End If
            ' Header labels are 12 points in the folio layout and 15 points otherwise.
            Dim fontEtiqueta As New XFont("Arial", CDbl(IIf(bSolicFolios, 12, 15)), XFontStyle.Bold)
            ' Row heights throughout are a font's height scaled by the module-level spacing factor
            ' dEspaciado. For example, a font 18 points tall with dEspaciado at 0.2 gives a row of
            ' 21.6.
            Dim dAlto As Double = fontTexto.Height * (1 + dEspaciado)
            Dim dAnchoCol As Double = dAncho
            Dim dYRes As Double = pfPDF_Impresion("EMPRESA DE MUESTRA, S.A. DE C.V.", dX, dY, dAnchoCol, dAlto, 2, 2, gfx, gfx2, fontTexto, XBrushes.Navy, XBrushes.White, False, False, 1, False, 1)
            ' The Y returned by pfPDF_Impresion is used as the bottom of what it printed. The
            ' cursor moves down to it only when it is greater, so dY never moves back up the page.
            If dYRes > dY Then dY = dYRes
            dAlto = fontEtiqueta.Height * 1.1
            dX = dMargen
            ' The second header line is sTitulo, which holds TituloSolicitud in the folio layout
            ' and Programa otherwise.
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoCol, dAlto, 2, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
            If dYRes > dY Then dY = dYRes
            Dim penLinea As New XPen(XColors.Black, 0.5)
            ' dYMax collects the lowest bottom among the cells of one row. Later rows reset it to
            ' dY before printing and copy it back into dY afterward, so the next row starts below
            ' the tallest cell.
            Dim dYMax As Double = dY
            dX = dMargen
            dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoCol, dAlto, 2, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
            If dYRes > dY Then dY = dYRes
            ' These widths form the column grid for two-pair rows (label, value, second label,
            ' second value). With dAncho at 581.4: label 73.644, block 145.35, first value
            ' 362.406, second label 38.76, second value 106.59. The four row widths sum back to
            ' 581.4, so a row fills the content width exactly.
            dAnchoCol = dAncho * 3.8 / 30
            Dim dAnchoBloque As Double = dAncho * 7.5 / 30
            Dim dAnchoValor As Double = dAncho - dAnchoCol - dAnchoBloque
            Dim dAnchoEtiq2 As Double = dAnchoBloque * 2 / 7.5
            Dim dAnchoValor2 As Double = dAnchoBloque - dAnchoEtiq2
            ' dAnchoCol is reset to the full width for the headings that follow. Rows that need
            ' the narrow label column set it again to dAncho × 3.8 / 30 before use.
            dAnchoCol = dAncho
            ' The usage-authorization layout prints a fixed heading and one full-width rule.
            ' sTitulo is cleared so that the client-section title appears only when
            ' PDF_Cliente/Titulo is set.
            If Not bSolicFolios Then
                fontTexto = New XFont("Arial", 11, XFontStyle.Bold)
                dX = dMargen
                dAlto = fontTexto.Height * (1 + dEspaciado)
                dYRes = pfPDF_Impresion("SOLICITUD DE AUTORIZACION DE USO", dX, dY, dAnchoCol, dAlto, 2, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
                If dYRes > dY Then dY = dYRes
                ' The gap before the rule (0.4 × dEspaciado font heights) is smaller than the gap
                ' after it (0.7), which keeps the rule close under the heading.
                dY += fontTexto.Height * dEspaciado * 0.4
                dX = dMargen + dAncho
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.7
                sTitulo = ""
            Else
                ' The folio layout prints a heading from field 0 and a name/RFC row from fields 2
                ' and 4. It adds a server-authorization row when one is configured, and keeps
                ' field 5 in sTitulo as the default client-section title.
                fontEtiqueta = New XFont("Arial", 11, XFontStyle.Bold)
                fontTexto = New XFont("Arial", 9, XFontStyle.Regular)
                dAlto = fontTexto.Height * (1 + dEspaciado * 0.9)
                ' An extra 1.5 times the 9-point body font's height separates the header block
                ' from the request data.
                dY += fontTexto.Height * 1.5
                dX = dMargen
                dYRes = pfPDF_Impresion(sDatosSolicitud(0), dX, dY, dAnchoCol, dAlto, 2, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
                If dYRes > dY Then dY = dYRes
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.7
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.5
                fontEtiqueta = New XFont("Arial", 9, XFontStyle.Bold)
                dAnchoCol = dAncho * 3.8 / 30
                ' dYMax is reset to the row's top so that only this row's cells decide where the
                ' next row begins.
                dYMax = dY
                dX = dMargen
                ' Within a row, dX is set only before the first cell. Each later cell is passed
                ' whatever dX the previous call left, and later rows compute the width remaining
                ' to the right edge from dX, so cell placement depends on that carried value.
                dYRes = pfPDF_Impresion("Nombre :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dYRes = pfPDF_Impresion(sDatosSolicitud(2), dX, dY, dAnchoValor, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dYRes = pfPDF_Impresion("RFC :", dX, dY, dAnchoEtiq2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dYRes = pfPDF_Impresion(sDatosSolicitud(4), dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dY = dYMax
                ' The authorization row is added only when PDF/Autorizacion is not empty.
                sTitulo = pfwIni_Leer(sArchivoIni, "PDF", "Autorizacion", "")
                If sTitulo <> "" Then
                    ' The raw authorization is split into groups of four characters joined by " -
                    ' ", up to five groups. For ABCDEFGHIJKLMNOPQRST (20 characters), the length
                    ' tests above 5, 9, 13 and 17 pass and the test above 21 fails. That gives
                    ' ABCD - EFGH - IJKL - MNOP - QRST, with the last group taken from position 17
                    ' onward and no trailing separator.
                    sCod = CStr(If(Len(sTitulo) > 5, Mid(sTitulo, 1, 4) & " - ", Mid(sTitulo, 1)) & IIf(Len(sTitulo) > 9, Mid(sTitulo, 5, 4) & " - ", Mid(sTitulo, 5)) & IIf(Len(sTitulo) > 13, Mid(sTitulo, 9, 4) & " - ", Mid(sTitulo, 9)) & IIf(Len(sTitulo) > 17, Mid(sTitulo, 13, 4) & " - ", Mid(sTitulo, 13)) & IIf(Len(sTitulo) > 21, Mid(sTitulo, 17, 4) & " - ", Mid(sTitulo, 17)))
                    dYMax = dY
                    dX = dMargen
                    ' The label cell here is 1.75 label columns wide, about 128.9 points with
                    ' dAncho at 581.4. The value cell after it is given dAncho minus the current
                    ' dX.
                    dYRes = pfPDF_Impresion("Autorización del Servidor: ", dX, dY, dAnchoCol * 1.75, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                    dYRes = pfPDF_Impresion(sCod, dX, dY, dAncho - dX, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                    dY = dYMax
                End If
                ' The rule runs from the left margin to dMargen + dAncho, the right edge of the
                ' content area.
                dX = dMargen + dAncho
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * 1.5
                ' Field 5 becomes the client-section title unless PDF_Cliente/Titulo overrides it
                ' below.
                sTitulo = sDatosSolicitud(5)
            End If

            ' The PDF_DatosEmpresa block (title, two rules, and a name/RFC row) is printed only
            ' when its Titulo key is not empty; otherwise the layout goes straight to the client
            ' section. Its value cells use the bold label font, unlike the client rows.
            sCod = pfwIni_Leer(sArchivoIni, "PDF_DatosEmpresa", "Titulo", "")
            If sCod <> "" Then
                dAnchoCol = dAncho
                fontTexto = New XFont("Arial", 11, XFontStyle.Bold)
                dX = dMargen
                dAlto = fontTexto.Height * (1 + dEspaciado)
                dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoCol, dAlto, 2, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
                If dYRes > dY Then dY = dYRes
                dX = dMargen + dAncho
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.5
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.5
                fontEtiqueta = New XFont("Arial", 9, XFontStyle.Bold)
                fontTexto = New XFont("Arial", 9, XFontStyle.Regular)
                dAlto = fontTexto.Height * (1 + dEspaciado * 0.9)
                ' sError names this stage for as long as these rows are being drawn.
                sError = "Error al generar los datos del cliente"
                If boMostrarProceso Then pfaProceso("Generando datos del cliente", 15)
                dYMax = dY
                sCod = pfwIni_Leer(sArchivoIni, "PDF_DatosEmpresa", "Nombre", "")
                dX = dMargen
                dAnchoCol = dAncho * 3.8 / 30
                dYRes = pfPDF_Impresion("Nombre :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
                If dYRes > dYMax Then dYMax = dYRes
                sCod = pfwIni_Leer(sArchivoIni, "PDF_DatosEmpresa", "RFC", "")
                dYRes = pfPDF_Impresion("RFC :", dX, dY, dAnchoEtiq2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dY = dYMax
                dX = dMargen + dAncho
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * 1.5
            End If

            ' A non-empty PDF_Cliente/Titulo replaces the title left in sTitulo, which is empty in
            ' the usage layout and field 5 in the folio layout. When both are empty, neither the
            ' title nor its first rule is printed.
            sCod = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Titulo", "")
            If sCod <> "" Then sTitulo = sCod
            If sTitulo <> "" Then
                dAnchoCol = dAncho
                fontTexto = New XFont("Arial", 11, XFontStyle.Bold)
                dX = dMargen
                dAlto = fontTexto.Height * (1 + dEspaciado)
                dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoCol, dAlto, 2, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
                If dYRes > dY Then dY = dYRes
                dX = dMargen + dAncho
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.5
            End If
            ' Every path that reaches this line has left dX at dMargen + dAncho, set after the
            ' header branch, the company block or the title block. This second rule therefore
            ' spans the full content width even when no title was printed.
            gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
            dY += fontTexto.Height * dEspaciado * 0.5
            fontEtiqueta = New XFont("Arial", 9, XFontStyle.Bold)
            fontTexto = New XFont("Arial", 9, XFontStyle.Regular)
            dAlto = fontTexto.Height * (1 + dEspaciado * 0.9)
            sError = "Error al generar los datos del cliente"
            If boMostrarProceso Then pfaProceso("Generando datos del cliente", 15)
            ' Client rows are printed in both layouts. Missing INI keys are read as empty strings
            ' and passed to pfPDF_Impresion as such.
            dYMax = dY
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Nombre", "")
            sCod = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "RFC", "")
            dX = dMargen
            dAnchoCol = dAncho * 3.8 / 30
            dYRes = pfPDF_Impresion("Nombre :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion("RFC :", dX, dY, dAnchoEtiq2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "RegimenFiscal", "")
            dY = dYMax
            dX = dMargen
            dYRes = pfPDF_Impresion("Régimen Fiscal :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            ' The Régimen Fiscal value spans the three remaining columns: 362.406 + 38.76 + 106.59
            ' = 507.756 points with dAncho at 581.4, so the row ends at the right edge.
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor + dAnchoEtiq2 + dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dY = dYMax
            ' The grid changes for the address rows: block 251.94, first value 255.816, second
            ' label 62.985 and second value 77.679, with the label column at 73.644. These four
            ' widths leave 111.276 points of the first address line for the No. Int. pair.
            dAnchoBloque = dAncho * 13 / 30
            dAnchoValor = dAncho - dAnchoCol - dAnchoBloque
            dAnchoEtiq2 = dAnchoBloque * 3 / 12
            dAnchoValor2 = dAnchoBloque * 3.7 / 12
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Calle", "")
            sCod = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "NoExt", "")
            ' sDato carries the third value of a row. It is reused later as the label for the
            ' payment and additional-folios rows.
            Dim sDato As String = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "NoInt", "")
            dX = dMargen
            dYRes = pfPDF_Impresion("Calle :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion("No. Ext. :", dX, dY, dAnchoEtiq2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion("No. Int. :", dX, dY, dAnchoEtiq2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            ' The No. Int. value gets whatever remains up to the right edge, measured from the
            ' current dX. If dX sits just after the No. Int. label, that is 111.276 − 62.985 =
            ' 48.291 points.
            dAnchoValor2 = dMargen + dAncho - dX
            dYRes = pfPDF_Impresion(sDato, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            ' This restores the full second-value width: 581.4 − 73.644 − 255.816 − 62.985 =
            ' 188.955. The Mun./Del. value then reaches the right edge.
            dAnchoValor2 = dAncho - dAnchoCol - dAnchoValor - dAnchoEtiq2
            dY = dYMax
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Colonia", "")
            sCod = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Municipio", "")
            dX = dMargen
            dYRes = pfPDF_Impresion("Colonia :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion("Mun./Del. :", dX, dY, dAnchoEtiq2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            ' The Estado value takes 2.5/4 of 188.955, about 118.097 points, leaving room on the
            ' same line for the C.P. pair.
            dAnchoValor2 = dAncho - dAnchoCol - dAnchoValor - dAnchoEtiq2
            dAnchoValor2 = dAnchoValor2 * 2.5 / 4
            dY = dYMax
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Ciudad", "")
            sCod = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Estado", "")
            sDato = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "CP", "")
            dX = dMargen
            dYRes = pfPDF_Impresion("Ciudad :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion("Estado :", dX, dY, dAnchoEtiq2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            ' The C.P. label and value split equally whatever is left up to the right edge, again
            ' measured from the current dX.
            dAnchoValor2 = (dMargen + dAncho - dX) / 2
            dYRes = pfPDF_Impresion("C.P. :", dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sDato, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            ' The width goes back to 188.955 so that the Contacto/Usuario value fills the rest of
            ' the row.
            dAnchoValor2 = dAncho - dAnchoCol - dAnchoValor - dAnchoEtiq2
            dY = dYMax
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Telefono", "")
            sCod = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Contacto", "")
            dX = dMargen
            dYRes = pfPDF_Impresion("Teléfono :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion("Contacto/Usuario :", dX, dY, dAnchoEtiq2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            ' From here on, rows hold a single pair, and the value takes everything after the
            ' label column: 581.4 − 73.644 = 507.756. This width is still in effect for the
            ' Distribuidor row of the payment section.
            dAnchoValor2 = dAncho - dAnchoCol
            dY = dYMax
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Correo", "")
            dX = dMargen
            dYRes = pfPDF_Impresion("Correo electrónico :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dY = dYMax
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_Cliente", "Giro", "")
            dX = dMargen
            dYRes = pfPDF_Impresion("Giro/Actividad :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dY = dYMax
            dY += fontTexto.Height * dEspaciado
            dX = dMargen + dAncho
            gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
            dY += fontTexto.Height * dEspaciado * 0.5

            ' The payment section is always printed; empty INI keys are passed as empty strings.
            sError = "Error al generar los datos de la factura de compra del programa"
            If boMostrarProceso Then pfaProceso("Generando datos de la factura de compra del programa", 60)
            fontTexto = New XFont("Arial", 11, XFontStyle.Bold)
            dX = dMargen
            dAlto = fontTexto.Height * (1 + dEspaciado)
            ' dAnchoEtiq2 now serves as a full-width heading width. Every later assignment sets it
            ' back to dAncho, and the Version line at the end also prints with it.
            dAnchoEtiq2 = dAncho
            dYRes = pfPDF_Impresion("DATOS DE LA FORMA DE PAGO", dX, dY, dAnchoEtiq2, dAlto, 2, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
            If dYRes > dY Then dY = dYRes
            gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
            dY += fontTexto.Height * dEspaciado * 0.6
            fontTexto = New XFont("Arial", 9, XFontStyle.Regular)
            dX = dMargen
            dAlto = fontTexto.Height * (1 + dEspaciado)
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_FormaDePago", "Distribuidor", "")
            dX = dMargen
            dYRes = pfPDF_Impresion("Distribuidor :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dY = dYMax
            ' Payment rows hold two pairs each. Each value gets (581.4 − 2 × 73.644) / 2 =
            ' 217.056, so label + value + label + value = 581.4. This width also sizes the RFC and
            ' CP cells of the Facturar A section.
            dAnchoValor2 = (dAncho - dAnchoCol * 2) / 2
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_FormaDePago", "FormaDePago", "")
            sCod = pfwIni_Leer(sArchivoIni, "PDF_FormaDePago", "Fecha", "")
            dX = dMargen
            dYRes = pfPDF_Impresion("Forma de pago:", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion("Fecha :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dY = dYMax
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_FormaDePago", "PagoDato1", "")
            sCod = pfwIni_Leer(sArchivoIni, "PDF_FormaDePago", "Importe", "")
            ' The label of the first payment-data row is configurable and defaults to No.
            ' Factura:. It stays in sDato, so the additional-folios row below reuses the same
            ' label.
            sDato = pfwIni_Leer(sArchivoIni, "PDF_FormaDePago", "PagoDatoTit1", "")
            If sDato = "" Then sDato = "No. Factura:"
            dX = dMargen
            dYRes = pfPDF_Impresion(sDato, dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion("Importe :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
            If dYRes > dYMax Then dYMax = dYRes
            dY = dYMax
            dY += fontTexto.Height * dEspaciado
            dX = dMargen + dAncho
            gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
            dY += fontTexto.Height * dEspaciado * 0.5

            ' The additional-folios section is printed only when FoliosTit is not empty. It holds
            ' a heading, a free-text line from FoliosDatos1, and a quantity/amount row.
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_DatosFolios", "FoliosTit", "")
            If sTitulo <> "" Then
                sError = "Error al generar los datos de los folios adicionales"
                If boMostrarProceso Then pfaProceso("Generando datos de los folios adicionales", 75)
                fontTexto = New XFont("Arial", 11, XFontStyle.Bold)
                dX = dMargen
                dAlto = fontTexto.Height * (1 + dEspaciado)
                dAnchoEtiq2 = dAncho
                dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoEtiq2, dAlto, 2, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
                If dYRes > dY Then dY = dYRes
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.6
                fontTexto = New XFont("Arial", 9, XFontStyle.Regular)
                dX = dMargen
                dAlto = fontTexto.Height * (1 + dEspaciado * 0.5)
                sTitulo = pfwIni_Leer(sArchivoIni, "PDF_DatosFolios", "FoliosDatos1", "")
                dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoEtiq2, dAlto, 2, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
                If dYRes > dY Then dY = dYRes
                sTitulo = pfwIni_Leer(sArchivoIni, "PDF_DatosFolios", "FoliosAdd", "")
                sCod = pfwIni_Leer(sArchivoIni, "PDF_DatosFolios", "ImporteFolios", "")
                dX = dMargen
                dYRes = pfPDF_Impresion(sDato, dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dYRes = pfPDF_Impresion("Importe :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 2, False, 1)
                If dYRes > dYMax Then dYMax = dYRes
                dY = dYMax
                dY += fontTexto.Height * dEspaciado
                dX = dMargen + dAncho
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.5
            End If

            ' The Facturar A section is printed only when FacturarATit is not empty. When Nombre
            ' is empty, an italic note is printed instead of the name, RFC, régimen and CP rows.
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF_FacturarA", "FacturarATit", "")
            If sTitulo <> "" Then
                sError = "Error al generar los datos de Facturar A"
                If boMostrarProceso Then pfaProceso("Generando datos de Facturar A", 75)
                fontTexto = New XFont("Arial", 11, XFontStyle.Bold)
                dX = dMargen
                dAlto = fontTexto.Height * (1 + dEspaciado)
                dAnchoEtiq2 = dAncho
                dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoEtiq2, dAlto, 2, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
                If dYRes > dY Then dY = dYRes
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.6
                fontTexto = New XFont("Arial", 9, XFontStyle.Regular)
                dX = dMargen
                dAlto = fontTexto.Height * (1 + dEspaciado * 0.5)
                dYMax = dY
                dX = dMargen
                sTitulo = pfwIni_Leer(sArchivoIni, "PDF_FacturarA", "Nombre", "")
                If sTitulo = "" Then
                    sTitulo = "Facturar al solicitante"
                    Dim fontCursiva As New XFont("Arial", 10, XFontStyle.Italic)
                    dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoEtiq2, dAlto, 2, 2, gfx, gfx2, fontCursiva, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                Else
                    sCod = pfwIni_Leer(sArchivoIni, "PDF_FacturarA", "RFC", "")
                    dAnchoCol = dAncho * 3.8 / 30
                    dYRes = pfPDF_Impresion("Nombre :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                    dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                    ' The RFC label is given what is left after the label, first value and second
                    ' value: 581.4 − 73.644 − 255.816 − 217.056 = 34.884 points. dAnchoValor still
                    ' holds its address-row value here, and dAnchoValor2 its payment-row value.
                    dYRes = pfPDF_Impresion("RFC :", dX, dY, dAncho - dAnchoCol - dAnchoValor - dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                    dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                    sTitulo = pfwIni_Leer(sArchivoIni, "PDF_FacturarA", "RegimenFiscal", "")
                    sCod = pfwIni_Leer(sArchivoIni, "PDF_FacturarA", "CP", "")
                    dY = dYMax
                    dX = dMargen
                    dYRes = pfPDF_Impresion("Régimen Fiscal :", dX, dY, dAnchoCol, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                    dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoValor, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                    dYRes = pfPDF_Impresion("CP :", dX, dY, dAncho - dAnchoCol - dAnchoValor - dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontEtiqueta, XBrushes.Black, XBrushes.White, False, True, 1, True, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                    dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoValor2, dAlto, 1, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 3, False, 1)
                    If dYRes > dYMax Then dYMax = dYRes
                End If
                ' Both branches end with dYMax holding the lowest printed bottom, so the section
                ' ends below whichever content was printed.
                dY = dYMax
                dY += fontTexto.Height * dEspaciado * 0.5
            End If

            ' Código de solicitud
            sError = "Error al generar el código de solicitud"
            ' The request-code block is always printed in the usage layout, and in the folio
            ' layout only when PDF/Solicitud has a value. In the usage layout an empty Solicitud
            ' still prints the heading, followed by an empty code, because grouping an empty
            ' string yields an empty string.
            If boMostrarProceso Then pfaProceso("Generando datos de los folios adicionales", 85)
            sTitulo = ""
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF", "Solicitud", "")
            If Not bSolicFolios Or sTitulo <> "" Then
                fontTexto = New XFont("Arial", 12, XFontStyle.Bold)
                dX = dMargen
                dAlto = fontTexto.Height * (1 + dEspaciado)
                dAnchoEtiq2 = dAncho
                dYRes = pfPDF_Impresion("CODIGO DE SOLICITUD DE USO", dX, dY, dAnchoEtiq2, dAlto, 2, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
                If dYRes > dY Then dY = dYRes
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.6
                fontTexto = New XFont("Times New Roman", 18, XFontStyle.Bold)
                dX = dMargen
                dAlto = fontTexto.Height * (1 + dEspaciado)
                ' A code that already contains a hyphen is printed as stored. Otherwise it gets
                ' the same four-character grouping as the authorization, so twenty characters
                ' become five groups joined by " - ".
                If InStr(sTitulo, "-", CompareMethod.Text) > 0 Then
                    sCod = sTitulo
                Else
                    sCod = CStr(IIf(Len(sTitulo) > 5, Mid(sTitulo, 1, 4) & " - ", Mid(sTitulo, 1)) & IIf(Len(sTitulo) > 9, Mid(sTitulo, 5, 4) & " - ", Mid(sTitulo, 5)) & IIf(Len(sTitulo) > 13, Mid(sTitulo, 9, 4) & " - ", Mid(sTitulo, 9)) & IIf(Len(sTitulo) > 17, Mid(sTitulo, 13, 4) & " - ", Mid(sTitulo, 13)) & IIf(Len(sTitulo) > 21, Mid(sTitulo, 17, 4) & " - ", Mid(sTitulo, 17)))
                End If
                dYRes = pfPDF_Impresion(sCod, dX, dY, dAnchoEtiq2, dAlto, 2, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
                If dYRes > dY Then dY = dYRes
                dY += fontTexto.Height * dEspaciado * 0.5
                dX = dMargen + dAncho
                gfx.DrawLine(penLinea, New XPoint(dMargen, dY), New XPoint(dX, dY))
                dY += fontTexto.Height * dEspaciado * 0.5
            End If

            ' A small 8-point line from PDF/Version follows, printed across the full width;
            ' dAnchoEtiq2 equals dAncho at this point on every path.
            fontTexto = New XFont("Arial", 8, XFontStyle.Bold)
            dX = dMargen
            dAlto = fontTexto.Height * (1 + dEspaciado)
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF", "Version", "")
            dYRes = pfPDF_Impresion(sTitulo, dX, dY, dAnchoEtiq2, dAlto, 3, 2, gfx, gfx2, fontTexto, XBrushes.Black, XBrushes.White, True, False, 1, False, 1)
            If dYRes > dY Then dY = dYRes

            ' When PDF/Deposito is not empty, its value is handed to pfPDF_Logotipos, which draws
            ' in a band that starts at the current dY.
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF", "Deposito", "")
            If sTitulo <> "" Then
                sError = "Error al generar el código de solicitud"
                If boMostrarProceso Then pfaProceso("Impresión de depósito", 90)
                ' The band's lower bound is dY plus a third of the page height, capped at the page
                ' bottom. On a Letter page (792 points high) with dY at 600: 600 + 264 = 864,
                ' which is clamped to 792.
                dYRes = CDbl(page.Height)
                dYRes /= 3
                dYRes += dY
                If dYRes > CDbl(page.Height) Then dYRes = CDbl(page.Height)
                pfPDF_Logotipos(sTitulo, "", gfx, gfx2, dY, dYMax, dYRes, dMargen, dAncho, dAncho, True)
            End If

            ' Nos aseguramos que no intervenga en la impresión
            LpDoc2.Close()
            ' Anything drawn through gfx2 is discarded here; only LpDoc reaches disk.
            LpDoc2.Dispose()

            ' Guardamos el archivo
            sError = "Error al guardar el documento"
            If boMostrarProceso Then pfaProceso("Guardando archivo PDF", 96)
            ' Save writes the single page to sNom, which was cleared above. Close then finishes
            ' the saved document.
            LpDoc.Save(sNom)
            LpDoc.Close()

            ' Abrimos el archivo
            sError = "Error al abrir el documento"
            If boMostrarProceso Then pfaProceso("Abriendo archivo PDF", 99)

            ' The PDF is opened unless PDF/AbrirPDF reads No; an empty value or any other value
            ' opens it.
            sTitulo = pfwIni_Leer(sArchivoIni, "PDF", "AbrirPDF", "")
            If sTitulo <> "No" Then pfw_Archivo_Abrir(sNom)
            If boMostrarProceso Then pfaProceso("Proceso terminado", 100)

            ' The path actually used is written back under PDF/ArchivoPDF, whether or not the file
            ' was opened.
            pfwIni_Guardar(sArchivoIni, "PDF", "ArchivoPDF", sNom, False)
        End If
        ' False here means the document was saved; True comes only from the branch where the file
        ' still exists.
        Return boError
    End Function

#End Region

#End Region


End Module
