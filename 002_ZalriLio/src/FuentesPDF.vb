Imports PdfSharp.Fonts

''' <summary>
''' The fonts of the PDFs where PDFsharp can't read the system's fonts (under Mono): the families
''' modPDF asks for map to Debian's fonts-liberation files, which keep their metrics: "Arial",
''' "AvantGarde Md BT" and the rest to Liberation Sans, "Arial Narrow" to Liberation Sans Narrow,
''' "Times New Roman" to Liberation Serif, each in its bold/italic face. Where those files are
''' missing (Windows) the system's fonts serve as before.
''' </summary>
Public Class FuentesPDF
    Implements IFontResolver

    Private Const sCarpeta As String = "/usr/share/fonts/truetype/liberation/"

    Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
        Dim sNombre As String = familyName.ToLowerInvariant()
        Dim sCara As String = If(sNombre.Contains("narrow"), "LiberationSansNarrow", If(sNombre.Contains("times"), "LiberationSerif", "LiberationSans")) &
            "-" & If(isBold, "Bold", "") & If(isItalic, "Italic", "")
        If sCara.EndsWith("-") Then sCara &= "Regular"
        If Not System.IO.File.Exists(sCarpeta & sCara & ".ttf") Then Return PlatformFontResolver.ResolveTypeface(familyName, isBold, isItalic)
        Return New FontResolverInfo(sCara)
    End Function

    Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
        Return System.IO.File.ReadAllBytes(sCarpeta & faceName & ".ttf")
    End Function
End Class

Partial Module modPDF
    ''' <summary>Runs once, before the first PDF routine: PDFsharp takes its font resolver here.</summary>
    Sub New()
        If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New FuentesPDF()
    End Sub
End Module
