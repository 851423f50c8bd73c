' Converts an XML cutting job into an SVG file, mirrors the loaded pass geometry horizontally,
' refreshes the cut-type and cutting-group list boxes from that pass, and waits for a camera image
' file. Cal2svg reads the job through CaricaXmlSicuro several times, once per section. It then
' writes Import.svg next to the application and appends to semaforo.done after the SVG is on disk.
' SpecchiaPass, AggiornacboSelectCutType and AggiornacboSelectGroup all work on
' MyPassP.PassElements and its apertures. WaitImage relies on WaitImageIntermediate, which polls
' IsFileLocked on cam\click.bmp.
Imports System.Windows.Interop
Imports System.Drawing.Bitmap
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports WPFLib
Imports VStudioWDLL
Imports System.Windows.Threading
Imports OC_Library.OC_Library.OC_Library
Imports System.Text.RegularExpressions
Imports pco.Camera
Imports System.Math
Imports System.Drawing.Drawing2D
Imports SharpVectors.Converters

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Builds the SVG as a list of text lines: header, one path element per segment, four filled
    ''' circles for the marks, then the closing tag. Paths, margins and marks are read from the
    ''' root's paths, margins and marks sections, and page size from the dimensions child of job.
    ''' </summary>
    Public Sub Cal2svg(filePath As String)

        Dim doc As XElement

        Dim contatoresegmenti As Integer

        Dim Parametri As New List(Of String)()
        Dim margini As New List(Of Double)
        Dim Crops As New List(Of Double)
        Dim segments As New List(Of String)

        Dim swap As String
        Dim contelementi As Integer = 0
        Dim radius As Double
        Dim y As Double
        Dim Larghezza As Double
        Dim Altezza As Double
        Dim x As Double
        Dim xt As Double
        Dim cy1 As Double
        Dim cx1 As Double
        Dim cy2 As Double
        Dim cx2 As Double
        Dim wy1 As Double
        Dim wx1 As Double
        Dim wy2 As Double
        Dim wx2 As Double
        Dim w As Double
        Dim h As Double
        Dim maxh2 As Double = 0
        Dim maxw2 As Double = 0
        Dim minh1 As Double
        Dim minw1 As Double
        Dim w1 As Double
        Dim h1 As Double


        ' Each section's first child is read and its child count taken, so an empty job, paths,
        ' margins or marks section leaves a Nothing element and the following .Nodes call throws.
        doc = CaricaXmlSicuro(filePath)
        Dim atrbs As XElement = doc.Element("job").Nodes(0)
        contatoresegmenti = atrbs.Nodes.Count


        ' Only a child named dimensions is used; if there are several, the last one sets x and y
        ' while Parametri keeps growing, so indexes 0 to 2 still hold the first one's unit, height
        ' and width.
        For Each ee2 As XElement In doc.Element("job").Nodes()
            If ee2.Name = "dimensions" Then

                Parametri.Add(ee2.Attribute("unit").Value)
                Parametri.Add(ee2.Attribute("height").Value)
                Parametri.Add(ee2.Attribute("width").Value)

                ' y holds the page width and x the page height. This string-to-Double
                ' conversion uses the invariant culture and throws on non-numeric text, unlike
                ' Val.
                y = Double.Parse(Parametri(2), System.Globalization.CultureInfo.InvariantCulture)
                x = Double.Parse(Parametri(1), System.Globalization.CultureInfo.InvariantCulture)

                minh1 = x
                minw1 = y
            End If
        Next

        segments.Add("<?xml version=""1.0"" encoding=""utf-8""?>")
        segments.Add("<!-- Generator: SelnovelConverter -->")

        Dim linesegmento As String = ("<svg version=""1.1"" id=""Livello_1"" xmlns=""http://www.w3.org/2000/svg"" xmlns:xlink=""http://www.w3.org/1999/xlink"" x=""0"" y=""0"" ")
        ' The outer width and height carry the unit suffix while viewBox uses the bare numbers, so
        ' one user unit equals one job unit; with unit mm, height 300 and width 200 this gives
        ' width="200mm" height="300mm" viewBox="0 0 200 300".
        linesegmento = linesegmento & "width=""" & Parametri(2) & Parametri(0) & """ height=""" & Parametri(1) & Parametri(0) & """ viewBox=""0 0 " & Parametri(2) & " " & Parametri(1) & """ enable-background=""new 0 0 " & Parametri(2) & " " & Parametri(1) & """ xml:space=""preserve"">"

        segments.Add(linesegmento)

        ' Parametri is reused to hold a single segment type that is tested as Parametri(0), so it
        ' must be empty before each Add.
        Parametri.Clear()
        doc = CaricaXmlSicuro(filePath)
        Dim firstPath As XElement = doc.Element("paths").Nodes(0)
        contatoresegmenti = firstPath.Nodes.Count


        For Each ee3 As XElement In doc.Element("paths").Nodes()

            For Each ee As XElement In ee3.Nodes()

                Parametri.Add(ee.Attribute("type").Value)

                If Parametri(0) = "line" Then
                    'punto iniziale
                    If contelementi = 0 Then
                        radius = Math.Abs(Val(ee.Attribute("y1").Value) - y)
                        h = Math.Abs(Val(ee.Attribute("x1").Value) - x)
                        If radius > maxh2 Then maxh2 = radius
                        If radius < minh1 Then minh1 = radius
                        If h > maxw2 Then maxw2 = h
                        If h < minw1 Then minw1 = h

                        radius = Math.Abs(Val(ee.Attribute("y2").Value) - y)
                        h = Math.Abs(Val(ee.Attribute("x2").Value) - x)
                        If radius > maxh2 Then maxh2 = radius
                        If radius < minh1 Then minh1 = radius
                        If h > maxw2 Then maxw2 = h
                        If h < minw1 Then minw1 = h


                    Else

                        radius = Math.Abs(Val(ee.Attribute("y2").Value) - y)
                        h = Math.Abs(Val(ee.Attribute("x2").Value) - x)
                        If radius > maxh2 Then maxh2 = radius
                        If radius < minh1 Then minh1 = radius
                        If h > maxw2 Then maxw2 = h
                        If h < minw1 Then minw1 = h

                    End If
                Else
                    If contelementi = 0 Then
                        radius = Math.Abs(Val(ee.Attribute("y1").Value) - y)
                        h = Math.Abs(Val(ee.Attribute("x1").Value) - x)
                        If radius > maxh2 Then maxh2 = radius
                        If radius < minh1 Then minh1 = radius
                        If h > maxw2 Then maxw2 = h
                        If h < minw1 Then minw1 = h

                        radius = Math.Abs(Val(ee.Attribute("y2").Value) - y)
                        h = Math.Abs(Val(ee.Attribute("x2").Value) - x)
                        If radius > maxh2 Then maxh2 = radius
                        If radius < minh1 Then minh1 = radius
                        If h > maxw2 Then maxw2 = h
                        If h < minw1 Then minw1 = h

                    Else

                        radius = Math.Abs(Val(ee.Attribute("y2").Value) - y)
                        h = Math.Abs(Val(ee.Attribute("x2").Value) - x)
                        If radius > maxh2 Then maxh2 = radius
                        If radius < minh1 Then minh1 = radius
                        If h > maxw2 Then maxw2 = h
                        If h < minw1 Then minw1 = h

                    End If
                End If
                contelementi = contelementi - 1
                Parametri.Clear()

            Next
        Next

        Dim xx1, yy1, xx2, yy2 As Double

        Dim midas As XElement = doc.Element("margins").Nodes(0)


        contatoresegmenti = midas.Nodes.Count


        ' Each margins child adds four values in the order top, bottom, left, right, so child k
        ' fills indexes 4k to 4k+3; index 5 is the second child's bottom and index 6 its left, and
        ' the code needs at least two children.
        For Each ee4 As XElement In doc.Element("margins").Nodes()

            margini.Add(Val(ee4.Attribute("top").Value))
            margini.Add(Val(ee4.Attribute("bottom").Value))
            margini.Add(Val(ee4.Attribute("left").Value))
            margini.Add(Val(ee4.Attribute("right").Value))

        Next

        w = margini(2)
        h = margini(6)

        Dim w2 As Double = margini(1)
        Dim h2 As Double = margini(5)

        'cerco bounds geometrici tagliato + cropmarksize
        Dim cropsize As String
        doc = CaricaXmlSicuro(filePath)
        cropsize = doc.Element("marks").Attribute("size").Value


        ' The crop size is read back later as margini(8), which is the index right after the
        ' margins only when the margins section has exactly two children.
        margini.Add(Val(cropsize))
        doc = CaricaXmlSicuro(filePath)

        Dim elementomarks As XElement = doc.Element("marks").Nodes(0)
        Dim contaelemtmark As Integer = elementomarks.Nodes.Count
        ' Each mark adds its x then its y, converted to Double through XAttribute's explicit
        ' conversion, so Crops(2k) and Crops(2k+1) are the x and y of mark k.
        For Each ee5 As XElement In doc.Element("marks").Nodes

            Dim attr As XAttribute = ee5.Attribute("x")
            Crops.Add(attr)
            Dim attrs As XAttribute = ee5.Attribute("y")
            Crops.Add(attrs)

        Next


        ' The bounds pass above leaves contelementi negative, and the emitting pass below needs it
        ' to start at 0 so that its first segment opens with M.
        contelementi = 0

        doc = CaricaXmlSicuro(filePath)

        Dim PathList2 As XElement = doc.Element("paths").Nodes(0)
        contatoresegmenti = PathList2.Nodes.Count

        Dim colore As String


        Dim line As String
        For Each atrbs2 As XElement In doc.Element("paths").Nodes()

            ' Unrecognised tool names, like Black, draw in #000000; the comparison is
            ' case-sensitive.
            If atrbs2.Attribute("tool").Value = "Black" Then
                colore = "#000000"
            ElseIf atrbs2.Attribute("tool").Value = "Red" Then
                colore = "#FF0000"
            ElseIf atrbs2.Attribute("tool").Value = "Green" Then
                colore = "#00A651"
            ElseIf atrbs2.Attribute("tool").Value = "Blue" Then
                colore = "#2E3192"
            ElseIf atrbs2.Attribute("tool").Value = "Yellow" Then
                colore = "#FFFF00"
            ElseIf atrbs2.Attribute("tool").Value = "Brown" Then
                colore = "#996633"
            ElseIf atrbs2.Attribute("tool").Value = "Cyan" Then
                colore = "#00FFFF"
            ElseIf atrbs2.Attribute("tool").Value = "Magenta" Then
                colore = "#FF00FF"
            ElseIf atrbs2.Attribute("tool").Value = "Orange" Then
                colore = "#FF6600"
            ElseIf atrbs2.Attribute("tool").Value = "Pink" Then
                colore = "#F5B2B6"
            ElseIf atrbs2.Attribute("tool").Value = "Indigo" Then
                colore = "#A79ECD"
            ElseIf atrbs2.Attribute("tool").Value = "Violet" Then
                colore = "#CAACEF"

            Else
                colore = "#000000"
            End If

            For Each ee2 As XElement In atrbs2.Nodes()

                Parametri.Add(ee2.Attribute("type").Value)

                If Parametri(0) = "line" Then

                    ' contelementi is raised here and lowered again after the segment, so it is 0
                    ' for every segment and each segment becomes its own path element with its own
                    ' M start point.
                    If contelementi = 0 Then

                        ' Job y plus the second margin's left becomes SVG x, and page height minus
                        ' (job x plus the second margin's bottom) becomes SVG y; with page height
                        ' 300, x1=10, y1=20, left 5 and bottom 3 the start is 25,287. Str puts a
                        ' leading space before non-negative numbers and always uses a period as
                        ' the decimal separator.
                        line = "<path d=""M" & Str(Val(ee2.Attribute("y1").Value) + margini(6)) & "," & Str(x - (Val(ee2.Attribute("x1").Value) + margini(5))) & " L" & Str(Val(ee2.Attribute("y2").Value) + margini(6)) & "," & Str(x - (Val(ee2.Attribute("x2").Value) + margini(5))) & " " & ""

                        contelementi += 1
                    Else
                        line = line & "L" & Str(Val(ee2.Attribute("y2").Value) + margini(6)) & "," & Str(x - (Val(ee2.Attribute("x2").Value) + margini(5))) & " "

                    End If
                Else
                    If contelementi = 0 Then

                        ' A non-line segment is written as a cubic Bézier, with control points
                        ' cx1/cy1 and cx2/cy2 and then the end point x2/y2, each moved by the same
                        ' swap-offset-flip as the line points.
                        line = "<path d=""M" & Str(Val(ee2.Attribute("y1").Value) + margini(6)) & "," & Str(x - (Val(ee2.Attribute("x1").Value) + margini(5))) & " " &
                        "C" & Str(Val(ee2.Attribute("cy1").Value) + margini(6)) & "," & Str(x - (Val(ee2.Attribute("cx1").Value) + margini(5))) & " " & Str(Val(ee2.Attribute("cy2").Value) + margini(6)) & "," & Str(x - (Val(ee2.Attribute("cx2").Value) + margini(5))) & " " & Str(Val(ee2.Attribute("y2").Value) + margini(6)) & "," & Str(x - (Val(ee2.Attribute("x2").Value) + margini(5))) & " " & ""

                        contelementi += 1
                    Else
                        line = line & " C" & Str(Val(ee2.Attribute("cy1").Value) + margini(6)) & "," & Str(x - (Val(ee2.Attribute("cx1").Value) + margini(5))) & " " & Str(Val(ee2.Attribute("cy2").Value) + margini(6)) & "," & Str(x - (Val(ee2.Attribute("cx2").Value) + margini(5))) & " " & Str(Val(ee2.Attribute("y2").Value) + margini(6)) & "," & Str(x - (Val(ee2.Attribute("x2").Value) + margini(5))) & " "
                    End If
                End If


                contelementi = contelementi - 1
                Parametri.Clear()
                ' Every segment's path is closed with a thin 0.1 stroke in the tool colour and no
                ' fill, before the next segment is read.
                line = line + """ stroke-width=""0.1"" stroke=""" + colore + """ fill=""none"" />"
                segments.Add(line)
            Next
        Next


        ' Each circle takes the mark's y as cx and its x as cy, offset by the second margin's left
        ' and bottom without the vertical flip applied to paths, with radius half the crop size;
        ' at least four marks must be present.
        line = "<circle cx=""" + Str(margini(6) + Crops(1)) + """ cy=""" + Str(margini(5) + Crops(0)) + """ r=""" + Str(margini(8) / 2) + """ stroke-width=""0.1"" stroke=""#000000"" fill=""#000000"" />"
        segments.Add(line)
        line = "<circle cx=""" + Str(margini(6) + Crops(3)) + """ cy=""" + Str(margini(5) + Crops(2)) + """ r=""" + Str(margini(8) / 2) + """ stroke-width=""0.1"" stroke=""#000000"" fill=""#000000"" />"
        segments.Add(line)
        line = "<circle cx=""" + Str(margini(6) + Crops(5)) + """ cy=""" + Str(margini(5) + Crops(4)) + """ r=""" + Str(margini(8) / 2) + """ stroke-width=""0.1"" stroke=""#000000"" fill=""#000000"" />"
        segments.Add(line)
        line = "<circle cx=""" + Str(margini(6) + Crops(7)) + """ cy=""" + Str(margini(5) + Crops(6)) + """ r=""" + Str(margini(8) / 2) + """ stroke-width=""0.1"" stroke=""#000000"" fill=""#000000"" />"
        segments.Add(line)

        line = "</svg>"
        segments.Add(line)


        Dim CurrentDirectory As String

        CurrentDirectory = My.Application.Info.DirectoryPath


        ' WriteAllLines replaces any earlier Import.svg, and only after it succeeds is "1"
        ' appended to semaforo.done, so the marker appears only once the SVG is complete; the
        ' marker file grows by one character per call.
        File.WriteAllLines(CurrentDirectory & "\Import.svg", segments)
        File.AppendAllText(CurrentDirectory & "\semaforo.done", "1")
    End Sub

    ''' <summary>
    ''' Reads the whole file into an XElement for the root, with DTD processing prohibited and no
    ''' resolver, so a document containing a DTD throws instead of loading.
    ''' </summary>
    Private Shared Function CaricaXmlSicuro(ByVal filePath As String) As XElement
        Dim settings As New System.Xml.XmlReaderSettings()
        settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        settings.XmlResolver = Nothing
        ' Dropping whitespace keeps indentation text nodes out of Nodes(), which Cal2svg iterates
        ' as XElement.
        settings.IgnoreWhitespace = True
        Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(filePath, settings)
            Return XElement.Load(reader)
        End Using
    End Function

    ''' <summary>
    ''' Mirrors every aperture across a vertical axis at width largh, which is w when positive and
    ''' the pass width otherwise. Each figure's point order is reversed so that the winding stays
    ''' the same after the flip. The four theoretical crop-mark positions are mirrored too; with any
    ''' count other than 0 or 4 nothing changes.
    ''' </summary>
    Private Sub SpecchiaPass(Optional ByVal w As Double = -1)
        Dim largh As Double
        If w > 0 Then largh = w Else largh = MyPassP.Width

        If (listaPosTeoricheCrocini.Count = 4 Or listaPosTeoricheCrocini.Count = 0) Then
            For Each pe In MyPassP.PassElements
                For Each a In pe.Apertures
                    For Each f As PathFigure In CType(a.GeoDraw.Geometry, PathGeometry).Figures
                        Dim punto1 As Point = f.StartPoint
                        ' Reverses the figure's points: for start A with segments B, C, D the
                        ' start becomes D, the list is reversed to D, C, B, D is dropped and A
                        ' appended, giving D then C, B, A. Every segment must be a LineSegment.
                        f.StartPoint = New Point(CType(f.Segments(f.Segments.Count - 1), LineSegment).Point.X, CType(f.Segments(f.Segments.Count - 1), LineSegment).Point.Y)
                        For i As Integer = 0 To Int(f.Segments.Count / 2) - 1
                            Dim tmpseg As LineSegment = f.Segments(i)
                            f.Segments(i) = f.Segments(f.Segments.Count - 1 - i)
                            f.Segments(f.Segments.Count - 1 - i) = tmpseg
                        Next
                        f.Segments.RemoveAt(0)
                        f.Segments.Add(New LineSegment(New Point(punto1.X, punto1.Y), True))
                        ' Each x becomes largh minus x, so with largh 500 a point at x=120 moves
                        ' to 380 while y stays the same.
                        f.StartPoint = New Point(largh - f.StartPoint.X, f.StartPoint.Y)
                        For i = 0 To f.Segments.Count - 1
                            Dim pp As Point = CType(f.Segments(i), LineSegment).Point
                            f.Segments(i) = New LineSegment(New Point(largh - pp.X, pp.Y), True)
                        Next
                    Next
                Next
                ' Positions, bounds and template geometry are recomputed after the figures change
                ' in place.
                pe.UpdatePositionAndBounds()
                pe.UpdateTemplateGeometry()
            Next
            If listaPosTeoricheCrocini.Count = 4 Then
                For i = 0 To listaPosTeoricheCrocini.Count - 1
                    ' Subtracting the crop-mark size, converted from millimetres by ConvertUM,
                    ' sends a box that runs from x to x plus that size onto the same span on the
                    ' mirrored side.
                    listaPosTeoricheCrocini(i) = New Point(largh - listaPosTeoricheCrocini(i).X - ConvertUM("mm", CRSettings.CropMarkDimensionMM), listaPosTeoricheCrocini(i).Y)
                Next
                ' Mirroring moves every mark to the opposite side, so 0 and 1, and 2 and 3, trade
                ' places to restore their previous index order when each pair sits side by side.
                Dim temp As Point = listaPosTeoricheCrocini(0)
                listaPosTeoricheCrocini(0) = listaPosTeoricheCrocini(1)
                listaPosTeoricheCrocini(1) = temp
                temp = listaPosTeoricheCrocini(2)
                listaPosTeoricheCrocini(2) = listaPosTeoricheCrocini(3)
                listaPosTeoricheCrocini(3) = temp
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides every cut-type item except the last one, then shows only the types used by the pass;
    ''' elements with CutIndex -100 reveal lstCropMark instead of a cut type.
    ''' </summary>
    Private Sub AggiornacboSelectCutType()
        For i = 0 To lstCutType.Items.Count - 2
            CType(lstCutType.Items(i), ListBoxItem).Visibility = Visibility.Collapsed
        Next
        For Each pe In MyPassP.PassElements
            If pe.CutIndex <> -100 Then
                For Each ap In pe.Apertures
                    If ap.CutType < 1000 Then
                        CType(lstCutType.Items(ap.CutType), ListBoxItem).Visibility = Visibility.Visible
                    Else
                        ' Types of 1000 and above map into the last 21 items: with 30 items,
                        ' CutType 1001 shows index 9 and 1020 shows index 28.
                        CType(lstCutType.Items(lstCutType.Items.Count - 21 + (ap.CutType - 1001)), ListBoxItem).Visibility = Visibility.Visible
                    End If
                Next
            Else
                lstCropMark.Visibility = Visibility.Visible
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds lstGroup with one item per distinct label, in order of first appearance across all
    ''' apertures.
    ''' </summary>
    Private Sub AggiornacboSelectGroup()

        lstGroup.Items.Clear()
        Dim lstgr As New List(Of String)
        For Each pe In MyPassP.PassElements
            For Each ap In pe.Apertures
                Dim cbi As New ListBoxItem

                ' An empty group shows as Main with an empty Tag, a numeric group gets a "Cutting
                ' Group # " prefix, and any other text is shown as is; the Tag keeps the raw group
                ' value.
                If ap.CuttingGroup = "" Then
                    cbi.Content = "Main"
                    cbi.Tag = ""
                ElseIf IsNumeric(ap.CuttingGroup) Then
                    cbi.Content = "Cutting Group # " & ap.CuttingGroup
                    cbi.Tag = ap.CuttingGroup
                Else
                    cbi.Content = ap.CuttingGroup
                    cbi.Tag = ap.CuttingGroup
                End If
                ' Duplicates are detected by the displayed label, not by the Tag.
                If Not lstgr.Contains(cbi.Content.ToString()) Then
                    lstGroup.Items.Add(cbi)
                    lstgr.Add(cbi.Content.ToString())
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Tries to open cam\click.bmp for read-write with no sharing; any IOException counts as
    ''' locked.
    ''' </summary>
    Private Function IsFileLocked() As Boolean

        Dim fileIn As New FileInfo(My.Application.Info.DirectoryPath & "\cam\click.bmp")
        Dim stream As FileStream = Nothing

        Try
            stream = fileIn.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)

        Catch generatedExceptionName As IOException
            ' FileNotFoundException derives from IOException, so a missing file also returns True;
            ' other exceptions such as access denial propagate.
            Return True
        Finally
            If stream IsNot Nothing Then
                stream.Close()
            End If
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Polls until IsFileLocked reports the image busy or missing, returning True, or returns False
    ''' once about five seconds pass without that happening. DoEvents runs before and after each
    ''' time check.
    ''' </summary>
    Private Function WaitImageIntermediate() As Boolean
        Dim ts As DateTime = Now
        While (Not IsFileLocked())

            DoEvents(Me.Dispatcher)
            ' Math.Abs makes a clock change of five seconds in either direction end the wait as
            ' well.
            If (Math.Abs(DateDiff(DateInterval.Second, ts, Now)) >= 5) Then
                Return (False)
            End If
            DoEvents(Me.Dispatcher)
        End While

        Return (True)
    End Function

    ''' <summary>
    ''' Waits for the camera image and, if the wait times out, shows a critical message box and
    ''' calls AbortLettura(True) instead of continuing.
    ''' </summary>
    Private Sub WaitImage()

        Dim res As Boolean = WaitImageIntermediate()

        If (res = False) Then
            MsgBox("Image not found generic error", MsgBoxStyle.Critical)
            AbortLettura(True)
            Exit Sub
        End If

    End Sub

End Class
