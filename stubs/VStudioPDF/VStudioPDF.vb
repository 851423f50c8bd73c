' VStudioPDF: no stand-in but the suite's own in-process PDF reader, which ImageCut uses when Use_0-LibreriaPDF.flg is present
' and which no part held. Written from 011's calls (MainWindow.vb OpenPDF): PdfDocumentReader(file).ReadPage(i, ...), PdfToDrawing.Build(page, ...),
' the result's Root, Page and LayerOf(group).Name, PdfException.Kind() and PdfErrorKind. The PDF is read with the served
' PdfPig package; each page's vector paths become GeometryDrawings (stroke and fill colours kept: they choose the cut type).
Imports System.Text
Imports System.Windows.Media

Namespace VStudioPDF

    Public Enum PdfErrorKind
        ProtectedFile
        Unreadable
    End Enum

    Public Class PdfException
        Inherits Exception
        Private ReadOnly _kind As PdfErrorKind

        Public Sub New(kind As PdfErrorKind, message As String, inner As Exception)
            MyBase.New(message, inner)
            _kind = kind
        End Sub

        Public Function Kind() As PdfErrorKind
            Return _kind
        End Function
    End Class

    ''' <summary>One vector path of a page: SVG path data (top-left origin) and its colours.</summary>
    Public Class PdfPathItem
        Public Data As String
        Public Stroke As Color?
        Public Fill As Color?
        Public EvenOdd As Boolean
        Public LineWidth As Double
    End Class

    ''' <summary>A page: its size in points and its vector paths.</summary>
    Public Class PdfPageGeometry
        Public Property Width As Double
        Public Property Height As Double
        Public ReadOnly Property Paths As New List(Of PdfPathItem)
    End Class

    Public Class PdfDocumentReader
        Private ReadOnly _file As String

        Public Sub New(fileName As String)
            _file = fileName
        End Sub

        ''' <summary>Reads page index (0-based). A password-protected file gives PdfErrorKind.ProtectedFile, any other
        ''' failure PdfErrorKind.Unreadable.</summary>
        Public Function ReadPage(index As Integer, vectorsOnly As Boolean) As PdfPageGeometry
            Try
                Using doc = UglyToad.PdfPig.PdfDocument.Open(_file)
                    Dim page = doc.GetPage(index + 1)
                    Dim pg As New PdfPageGeometry With {.Width = page.Width, .Height = page.Height}
                    For Each pth In page.Paths
                        If pth.IsClipping OrElse Not (pth.IsFilled OrElse pth.IsStroked) Then Continue For
                        Dim d As New StringBuilder()
                        For Each subpath In pth
                            For Each cmd In subpath.Commands
                                cmd.WriteSvg(d, page.Height)
                            Next
                        Next
                        If d.Length = 0 Then Continue For
                        Dim item As New PdfPathItem With {.Data = d.ToString().Trim(), .LineWidth = pth.LineWidth,
                            .EvenOdd = pth.FillingRule = UglyToad.PdfPig.Core.FillingRule.EvenOdd}
                        If pth.IsStroked Then item.Stroke = ToColor(pth.StrokeColor)
                        If pth.IsFilled Then item.Fill = ToColor(pth.FillColor)
                        pg.Paths.Add(item)
                    Next
                    Return pg
                End Using
            Catch ex As UglyToad.PdfPig.Exceptions.PdfDocumentEncryptedException
                Throw New PdfException(PdfErrorKind.ProtectedFile, ex.Message, ex)
            Catch ex As Exception
                Throw New PdfException(PdfErrorKind.Unreadable, ex.Message, ex)
            End Try
        End Function

        Private Shared Function ToColor(c As UglyToad.PdfPig.Graphics.Colors.IColor) As Color
            If c Is Nothing Then Return Colors.Black
            Dim rgb = c.ToRGBValues()
            Return Color.FromRgb(CByte(Math.Round(rgb.r * 255)), CByte(Math.Round(rgb.g * 255)), CByte(Math.Round(rgb.b * 255)))
        End Function
    End Class

    ''' <summary>A layer of the page (the stand-in reads no optional content, so every group is unnamed).</summary>
    Public Class PdfLayer
        Public Property Name As String = ""
    End Class

    Public Class PdfDrawingResult
        Public Property Root As DrawingGroup
        Public Property Page As DrawingGroup
        Friend ReadOnly Layers As New Dictionary(Of DrawingGroup, PdfLayer)

        Public Function LayerOf(group As DrawingGroup) As PdfLayer
            Dim l As PdfLayer = Nothing
            If group IsNot Nothing AndAlso Layers.TryGetValue(group, l) Then Return l
            Return New PdfLayer()
        End Function
    End Class

    Public Class PdfToDrawing
        ''' <summary>Root holds Page, Page holds one GeometryDrawing per path (pen = stroke colour, brush = fill).</summary>
        Public Shared Function Build(page As PdfPageGeometry, strokeAll As Boolean) As PdfDrawingResult
            Dim res As New PdfDrawingResult With {.Root = New DrawingGroup(), .Page = New DrawingGroup()}
            res.Root.Children.Add(res.Page)
            For Each item In page.Paths
                Dim geo As PathGeometry = PathGeometry.CreateFromGeometry(Geometry.Parse(item.Data))
                geo.FillRule = If(item.EvenOdd, FillRule.EvenOdd, FillRule.Nonzero)
                Dim gd As New GeometryDrawing With {.Geometry = geo}
                If item.Fill.HasValue Then gd.Brush = New SolidColorBrush(item.Fill.Value)
                If item.Stroke.HasValue Then
                    gd.Pen = New Pen(New SolidColorBrush(item.Stroke.Value), Math.Max(item.LineWidth, 0.1))
                ElseIf strokeAll AndAlso item.Fill.HasValue Then
                    gd.Pen = New Pen(New SolidColorBrush(item.Fill.Value), 0.1)
                End If
                res.Page.Children.Add(gd)
            Next
            Return res
        End Function
    End Class

End Namespace
