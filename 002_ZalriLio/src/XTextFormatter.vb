Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout

''' <summary>
''' The project's text formatter for modPDF: PDFsharp's XTextFormatter (MIT, PDFsharp 1.50) in
''' Visual Basic, whose DrawString also returns the Y just below the last line drawn (the top of
''' the rectangle when there is no text). Words wrap at spaces and lines break at line feeds;
''' lines that don't fit in the rectangle's height are not drawn.
''' </summary>
Public Class XTextFormatter
    ''' <summary>
    ''' Used both to measure words and gaps and to draw them, so measured widths and drawn text come
    ''' from the same graphics context.
    ''' </summary>
    Private ReadOnly gfx As XGraphics
    ''' <summary>
    ''' Working state for one DrawString call: CrearBloques refills it, CrearTrazado sets positions,
    ''' and DrawString then draws it in order.
    ''' </summary>
    Private oBloques As New List(Of Bloque)
    ''' <summary>
    ''' Metrics recomputed for each call from the font; dYFin is written by CrearTrazado and read
    ''' back by DrawString for its return value.
    ''' </summary>
    Private dLinea, dAscenso, dDescenso, dEspacio, dYFin As Double

    ''' <summary>
    ''' One setting for every line; with Justify, lines that end at a line feed and the text's last
    ''' line stay unstretched.
    ''' </summary>
    Public Property Alignment As XParagraphAlignment = XParagraphAlignment.Left

    ''' <summary>
    ''' One word or one line break; Alto marks the first block that did not fit, and drawing stops
    ''' there.
    ''' </summary>
    Private Class Bloque
        Public Texto As String
        Public Salto As Boolean
        Public Ancho, X, Y As Double
        ''' <summary>
        ''' Set to Left only on a line's first block, to keep AlinearLinea from justifying that
        ''' line.
        ''' </summary>
        Public Alineacion As XParagraphAlignment = XParagraphAlignment.Default
        Public Alto As Boolean
    End Class

    Public Sub New(ByVal gfx As XGraphics)
        If gfx Is Nothing Then Throw New ArgumentNullException("gfx")
        Me.gfx = gfx
    End Sub

    Public Function DrawString(ByVal sTexto As String, ByVal font As XFont, ByVal brush As XBrush, ByVal rect As XRect) As Double
        Return DrawString(sTexto, font, brush, rect, XStringFormats.TopLeft)
    End Function

    Public Function DrawString(ByVal sTexto As String, ByVal font As XFont, ByVal brush As XBrush, ByVal rect As XRect, ByVal format As XStringFormat) As Double
        ' Any format other than TopLeft (Near/Near) throws before anything is measured or drawn.
        If format.Alignment <> XStringAlignment.Near OrElse format.LineAlignment <> XLineAlignment.Near Then
            Throw New ArgumentException("Only TopLeft alignment is currently implemented.")
        End If
        ' Empty or null text draws nothing, and the returned Y is the rectangle's top, so callers
        ' can chain calls unchanged.
        If String.IsNullOrEmpty(sTexto) Then Return rect.Y
        dLinea = font.GetHeight()
        ' Ascent and descent are scaled from the font's cell units to the line height, so ascent
        ' plus descent fits the same scale as dLinea.
        dAscenso = dLinea * font.CellAscent / font.CellSpace
        dDescenso = dLinea * font.CellDescent / font.CellSpace
        ' A space's width is taken as a difference: if "x x" measures 13 and "xx" measures 10,
        ' each gap is 3.
        dEspacio = gfx.MeasureString("x x", font).Width - gfx.MeasureString("xx", font).Width
        CrearBloques(sTexto, font)
        ' The usable height is reduced by one ascent and one descent, so a line is kept only if
        ' its top still leaves room for its glyphs inside the rectangle.
        CrearTrazado(rect.Width, rect.Height - dAscenso - dDescenso)
        For Each b As Bloque In oBloques
            If b.Alto Then Exit For
            ' Each word is drawn at its baseline, one ascent below its line's top; break blocks
            ' have no text and are skipped.
            If Not b.Salto Then gfx.DrawString(b.Texto, font, brush, rect.X + b.X, rect.Y + dAscenso + b.Y)
        Next
        ' dYFin is the top of the last line laid out, so one more line height gives its bottom;
        ' three lines at 12 points give rect.Y + 36.
        Return rect.Y + dYFin + dLinea
    End Function

    ''' <summary>Words (with their widths) and line breaks; CR LF counts as one break.</summary>
    Private Sub CrearBloques(ByVal sTexto As String, ByVal font As XFont)
        oBloques = New List(Of Bloque)
        Dim iInicio As Integer = 0, iLargo As Integer = 0
        Dim i As Integer = 0
        While i < sTexto.Length
            Dim ch As Char = sTexto(i)
            ' A CR LF pair is stepped over as one LF, and a lone CR is turned into LF below, so
            ' each form makes exactly one break.
            If ch = vbCr AndAlso i < sTexto.Length - 1 AndAlso sTexto(i + 1) = vbLf Then i += 1 : ch = CChar(vbLf)
            If ch = vbCr Then ch = CChar(vbLf)
            ' Tabs and other whitespace also end a word; runs of separators add no empty words
            ' because iLargo is still 0.
            If ch = vbLf OrElse Char.IsWhiteSpace(ch) Then
                If iLargo > 0 Then AgregarPalabra(sTexto.Substring(iInicio, iLargo), font)
                If ch = vbLf Then oBloques.Add(New Bloque With {.Salto = True})
                iInicio = i + 1 : iLargo = 0
            Else
                iLargo += 1
            End If
            i += 1
        End While
        ' The text's last word has no separator after it, so it is added here.
        If iLargo > 0 Then AgregarPalabra(sTexto.Substring(iInicio, iLargo), font)
    End Sub

    Private Sub AgregarPalabra(ByVal sPalabra As String, ByVal font As XFont)
        oBloques.Add(New Bloque With {.Texto = sPalabra, .Ancho = gfx.MeasureString(sPalabra, font).Width})
    End Sub

    ''' <summary>Places the words line by line; dYFin keeps the top of the last line laid out.</summary>
    Private Sub CrearTrazado(ByVal dAncho As Double, ByVal dAlto As Double)
        Dim iPrimero As Integer = 0
        Dim x As Double = 0, y As Double = 0
        dYFin = 0
        For i As Integer = 0 To oBloques.Count - 1
            Dim b As Bloque = oBloques(i)
            If b.Salto Then
                ' In Justify mode, a line ended by a line feed gets its first block marked Left,
                ' so AlinearLinea leaves that line unjustified.
                If Alignment = XParagraphAlignment.Justify Then oBloques(iPrimero).Alineacion = XParagraphAlignment.Left
                AlinearLinea(iPrimero, i - 1, dAncho)
                iPrimero = i + 1 : x = 0 : y += dLinea
                ' The break block itself carries Alto, so the drawing loop stops at it.
                If y > dAlto Then b.Alto = True : Exit Sub
                dYFin = y
            ElseIf x + b.Ancho <= dAncho OrElse x = 0 Then
                b.X = x : b.Y = y : x += b.Ancho + dEspacio
            Else
                AlinearLinea(iPrimero, i - 1, dAncho)
                iPrimero = i : y += dLinea
                ' A wrapped line whose top passes the usable height is cut here, and no later
                ' block is drawn.
                If y > dAlto Then b.Alto = True : Exit Sub
                dYFin = y
                b.X = 0 : b.Y = y : x = b.Ancho + dEspacio
            End If
        Next
        ' The last line is aligned here unless the mode is Justify; this step is skipped when
        ' layout stopped early on overflow.
        If iPrimero < oBloques.Count AndAlso Alignment <> XParagraphAlignment.Justify Then AlinearLinea(iPrimero, oBloques.Count - 1, dAncho)
    End Sub

    Private Sub AlinearLinea(ByVal iPrimero As Integer, ByVal iUltimo As Integer, ByVal dAncho As Double)
        If iUltimo < iPrimero Then Return
        ' Left and Default need no shift because CrearTrazado already placed words from x = 0.
        If Alignment = XParagraphAlignment.Default OrElse Alignment = XParagraphAlignment.Left OrElse oBloques(iPrimero).Alineacion = XParagraphAlignment.Left Then Return
        ' Starting at minus one gap gives n words n - 1 gaps; for two words of 20 and 30 with a
        ' gap of 3, the total is 53.
        Dim dTotal As Double = -dEspacio
        For i As Integer = iPrimero To iUltimo
            dTotal += oBloques(i).Ancho + dEspacio
        Next
        ' Kept at 0 or more, so a line wider than the rectangle is never shifted left.
        Dim dx As Double = Math.Max(dAncho - dTotal, 0)
        If Alignment <> XParagraphAlignment.Justify Then
            ' Right alignment moves the whole line by the full slack, and Center moves it by half.
            If Alignment = XParagraphAlignment.Center Then dx /= 2
            For i As Integer = iPrimero To iUltimo
                oBloques(i).X += dx
            Next
        ElseIf iUltimo > iPrimero Then
            ' The slack is split over the gaps; with three words and 10 to spare, the second word
            ' moves 5 and the third moves 10.
            dx /= (iUltimo - iPrimero)
            For i As Integer = iPrimero + 1 To iUltimo
                oBloques(i).X += dx * (i - iPrimero)
            Next
        End If
    End Sub
End Class
