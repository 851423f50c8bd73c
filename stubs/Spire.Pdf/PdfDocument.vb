' Stand-in for Spire.Pdf (commercial PDF library, not served here), written from 017_PDF2SVG's calls:
' PdfDocument.LoadFromFile, SaveToFile(file, FileFormat.SVG), Pages.Count and Pages(i).ActualSize.
' The PDF is read with the served PdfPig package; each page's vector paths are written as SVG paths.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace Spire.Pdf

    ''' <summary>Output formats of SaveToFile (only SVG is used).</summary>
    Public Enum FileFormat
        ''' <summary>
        ''' Only SVG is declared here, while the FileFormat of Spire.Pdf also offers other targets
        ''' such as PDF, XPS and DOCX.
        ''' </summary>
        SVG
    End Enum

    ''' <summary>One page: its size in points and its vector paths.</summary>
    Public Class PdfPageBase
        Friend Sub New(page As UglyToad.PdfPig.Content.Page)
            ActualSize = New SizeF(CSng(page.Width), CSng(page.Height))
            Me.Page = page
        End Sub

        Friend ReadOnly Page As UglyToad.PdfPig.Content.Page

        Public ReadOnly Property ActualSize As SizeF
    End Class

    Public Class PdfDocument
        Private ReadOnly _pages As New List(Of PdfPageBase)
        Private _doc As UglyToad.PdfPig.PdfDocument

        Public ReadOnly Property Pages As List(Of PdfPageBase)
            Get
                Return _pages
            End Get
        End Property

        Public Sub LoadFromFile(fileName As String)
            _pages.Clear()
            _doc = UglyToad.PdfPig.PdfDocument.Open(fileName)
            For Each p In _doc.GetPages()
                _pages.Add(New PdfPageBase(p))
            Next
        End Sub

        ''' <summary>One page goes to fileName; several go to name_1.SVG ... name_N.SVG beside it.</summary>
        Public Sub SaveToFile(fileName As String, format As FileFormat)
            ' format is never read, so SVG is written whatever is passed, while Spire.Pdf writes
            ' the format asked for.
            If _pages.Count = 1 Then
                File.WriteAllText(fileName, PageSvg(_pages(0)))
            Else
                Dim baseName As String = Path.Combine(Path.GetDirectoryName(fileName), Path.GetFileNameWithoutExtension(fileName))
                For i As Integer = 1 To _pages.Count
                    File.WriteAllText(baseName & "_" & i & ".SVG", PageSvg(_pages(i - 1)))
                Next
            End If
        End Sub

        ' Line 3 is the <svg> element, ending with its width and height.
        Private Shared Function PageSvg(pg As PdfPageBase) As String
            Dim inv = CultureInfo.InvariantCulture
            Dim w As Double = pg.Page.Width
            Dim h As Double = pg.Page.Height
            Dim sb As New StringBuilder()
            sb.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""no""?>" & vbLf)
            sb.Append("<!-- page " & pg.Page.Number & " -->" & vbLf)
            sb.Append(String.Format(inv, "<svg xmlns=""http://www.w3.org/2000/svg"" version=""1.1"" viewBox=""0 0 {0} {1}"" width=""{0}"" height=""{1}"">", w, h) & vbLf)
            For Each pth In pg.Page.Paths
                If pth.IsClipping OrElse Not (pth.IsFilled OrElse pth.IsStroked) Then Continue For
                Dim d As New StringBuilder()
                For Each subpath In pth
                    For Each cmd In subpath.Commands
                        cmd.WriteSvg(d, h)
                    Next
                Next
                If d.Length = 0 Then Continue For
                sb.Append("<path d=""" & d.ToString().Trim() & """")
                If pth.IsFilled Then
                    sb.Append(" fill=""" & SvgColor(pth.FillColor) & """")
                    If pth.FillingRule = UglyToad.PdfPig.Core.FillingRule.EvenOdd Then sb.Append(" fill-rule=""evenodd""")
                Else
                    sb.Append(" fill=""none""")
                End If
                If pth.IsStroked Then
                    sb.Append(" stroke=""" & SvgColor(pth.StrokeColor) & """")
                    sb.Append(String.Format(inv, " stroke-width=""{0}""", pth.LineWidth))
                End If
                sb.Append(" />" & vbLf)
            Next
            sb.Append("</svg>" & vbLf)
            Return sb.ToString()
        End Function

        Private Shared Function SvgColor(c As UglyToad.PdfPig.Graphics.Colors.IColor) As String
            If c Is Nothing Then Return "black"
            Dim rgb = c.ToRGBValues()
            Return String.Format(CultureInfo.InvariantCulture, "rgb({0},{1},{2})",
                                 CInt(rgb.r * 255), CInt(rgb.g * 255), CInt(rgb.b * 255))
        End Function
    End Class

End Namespace
