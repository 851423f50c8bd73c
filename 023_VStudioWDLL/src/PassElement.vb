' Holds one placed element of a passepartout as an ordered list of Apertura objects, one per path
' geometry of a late-bound template object. It keeps that template, the element's position and two
' pairs of bounds in step with the geometry. Each Apertura carries a real-coordinate geometry
' (GeoDraw) and a canvas geometry (GeoDrawVideo). The draw and redraw methods convert real to
' canvas coordinates through PathGeometryToVideoCoord, while the Rotate overloads turn the canvas
' geometry and convert it back with PathGeometryToRealCoord. Index 0 of the list is read as the
' bottom contour and the last index as the top contour. After a move, rotation or draw,
' UpdatePositionAndBounds re-derives position and bounds from those two, and
' UpdateTemplateGeometry pushes the geometry back into the template so later rebuilds start from
' it.
Imports VStudioWDLL
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls
Imports VStudioClass

Namespace Global.VStudioWDLL
''' <summary>
''' Bounds come in two coordinate spaces. The fields ending in Real hold passepartout units taken
''' from GeoDraw, and the others hold canvas units taken from GeoDrawVideo. The Top pair follows the
''' last aperture and the Bottom pair the first, so every method that reads them needs at least one
''' aperture in the list.
''' </summary>
Public Class PassElement
    Public Property Id As String
    Public Property Name As String
    Public Property CutIndex As Integer
    Public Property VCutAlignment As Boolean
    Public Property OvalOvercut As Double = -1
    Public Property ParentPassepartout As Passepartout
    Public OriginalTopSize As New Size
    Public OriginalBottomSize As New Size
    Public OriginalPosition As New Point
    ''' <summary>
    ''' The template is late bound: position, pathgeo, largeVG, Width and Height are looked up at
    ''' run time. A template lacking one of them fails only when that call is reached.
    ''' </summary>
    Dim _ObjTemplate As Object
    Dim _TemplateCode As String
    Dim _Position As Point
    Dim _Acceleration As Double
    Dim _Speed As Double
    Dim _LiftBlade As Boolean
    Dim _Apertures As New List(Of Apertura)
    Dim _MyType As String
    Dim _TopBoundsReal As Rect
    Dim _BottomBoundsReal As Rect
    Dim _TopBounds As Rect
    Dim _BottomBounds As Rect
    Dim _Groups As New List(Of Integer)
    Dim _VMirrored As Boolean
    Dim _OMirrored As Boolean
    ''' <summary>
    ''' VSettings supplies FormatString, which UpdatePositionAndBounds and RotatePassepartout use to
    ''' round coordinates through Format.
    ''' </summary>
    Dim VSettings As Setting
    Dim PathSettings As String
    Dim _RotationAngle As Double
    Public Property isSelected As Boolean

    ''' <summary>
    ''' Without a Setting, the settings file is found relative to the application base directory.
    ''' This constructor leaves Apertures empty; Clone uses it and fills the list itself.
    ''' </summary>
    Public Sub New(Optional vset As Setting = Nothing)
        If vset Is Nothing Then
            If Debugger.IsAttached Then
                ' The trailing backslash is removed first, so GetParent climbs real folders. For a
                ' base directory ...\p\q\r\s\ this gives ...\p, and the settings file becomes
                ' ...\p\VirtualApplicationPath\settings\settings.xml. Without a debugger it is
                ' ...\p\q\r\s\settings\settings.xml.
                PathSettings = IO.Directory.GetParent(IO.Directory.GetParent(IO.Directory.GetParent(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)).FullName).FullName).FullName
                PathSettings = PathSettings & "\VirtualApplicationPath"
            Else
                PathSettings = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)
            End If
            VSettings = New Setting(PathSettings & "\settings\settings.xml")
        Else
            VSettings = vset
        End If
    End Sub
    ''' <summary>
    ''' Builds one Apertura per geometry in Template.pathgeo, numbered from 1, pairing geometry i
    ''' with Layers(i), CutTypes(i) and Utensili(i). Each of those lists must hold at least as many
    ''' entries as pathgeo or the indexer throws. The top bounds come from the last geometry and the
    ''' bottom bounds from the first, so pathgeo must not be empty.
    ''' </summary>
    Public Sub New(Template As Object, Layers As List(Of Short), CutTypes As List(Of EnumClass.TypeOfCut), Utensili As List(Of String), SignStyle As Boolean, Optional vset As Setting = Nothing)
        If vset Is Nothing Then
            If Debugger.IsAttached Then
                PathSettings = IO.Directory.GetParent(IO.Directory.GetParent(IO.Directory.GetParent(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)).FullName).FullName).FullName
                PathSettings = PathSettings & "\VirtualApplicationPath"
            Else
                PathSettings = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)
            End If
            VSettings = New Setting(PathSettings & "\settings\settings.xml")
        Else
            VSettings = vset
        End If
        _MyType = ""
        _ObjTemplate = Template
        ' The If falls back to a point at (0, 0) when the template returns Nothing for position.
        _Position = If(Template.position, New Point)
        _TemplateCode = Template.GetType.Name
        _TopBounds = Template.pathgeo(Template.pathgeo.Count - 1).bounds
        _BottomBounds = Template.pathgeo(0).bounds
        _TopBoundsReal = Template.pathgeo(Template.pathgeo.Count - 1).bounds
        _BottomBoundsReal = Template.pathgeo(0).bounds
        Dim i As Integer = 0
        For Each el As PathGeometry In Template.pathgeo
            Dim pp As Apertura
            ' SignStyle selects the Apertura overload that also takes the Boolean result of
            ' CutIndex = -100; both overloads receive the same VSettings.
            If SignStyle Then
                pp = New Apertura(el, Layers(i), _ObjTemplate, CutTypes(i), Utensili(i), i + 1, CutIndex = -100, VSettings)
            Else
                pp = New Apertura(el, Layers(i), _ObjTemplate, CutTypes(i), Utensili(i), i + 1, VSettings)
            End If
            ' ToUpper makes the type-name test case-insensitive. Or does not short-circuit, so
            ' largeVG is read from the template even when the name already matches V000 or TESTO.
            ' Those templates get RedrawForCCW(1); all others get RedrawForCCW(2).
            If TemplateCode.ToUpper = "V000" Or TemplateCode.ToUpper = "TESTO" Or ObjTemplate.largeVG Then
                pp.RedrawForCCW(1)
            Else
                pp.RedrawForCCW(2)
            End If
            Apertures.Add(pp)
            i += 1
        Next
        ' Both original sizes are set to 100000000 by 100000000 here, while the settings-only
        ' constructor leaves them at 0 by 0.
        OriginalTopSize.Width = 100000000
        OriginalTopSize.Height = 100000000
        OriginalBottomSize.Width = 100000000
        OriginalBottomSize.Height = 100000000
    End Sub

    ''' <summary>
    ''' Recreates the aperture list from a new or changed template while keeping the cutting group.
    ''' The group of the current first aperture is saved and then assigned to every new aperture, so
    ''' Apertures must be non-empty on entry. The layer, cut-type and tool lists are indexed in step
    ''' with pathgeo, exactly as in the constructor.
    ''' </summary>
    Public Overridable Sub ReBuild(Template As Object, Layers As List(Of Short), CutTypes As List(Of EnumClass.TypeOfCut), Utensili As List(Of String))
        _ObjTemplate = Template
        _Position = If(Template.position, New Point)
        _TemplateCode = Template.GetType.Name
        _TopBounds = Template.pathgeo(Template.pathgeo.Count - 1).bounds
        _BottomBounds = Template.pathgeo(0).bounds
        _TopBoundsReal = Template.pathgeo(Template.pathgeo.Count - 1).bounds
        _BottomBoundsReal = Template.pathgeo(0).bounds
        Dim i As Integer = 0
        ' The group has to be read before Clear, because afterwards Apertures(0) would throw.
        Dim gr As String = Apertures(0).CuttingGroup
        Apertures.Clear()
        For Each el As PathGeometry In Template.pathgeo
            Dim pp As Apertura
            pp = New Apertura(el, Layers(i), _ObjTemplate, CutTypes(i), Utensili(i), i + 1)
            If TemplateCode.ToUpper = "V000" Or TemplateCode.ToUpper = "TESTO" Or ObjTemplate.largeVG Then
                pp.RedrawForCCW(1)
            Else
                pp.RedrawForCCW(2)
            End If
            pp.CuttingGroup = gr
            Apertures.Add(pp)
            i += 1
        Next
    End Sub
    ''' <summary>
    ''' Works like the four-argument ReBuild. The difference is that every Apertura receives the
    ''' Boolean result of CutIndex = -100, so the current CutIndex decides that flag for all rebuilt
    ''' apertures.
    ''' </summary>
    Public Overridable Sub ReBuild(Template As Object, Layers As List(Of Short), CutTypes As List(Of EnumClass.TypeOfCut), Utensili As List(Of String), SignStyle As Boolean)
        _ObjTemplate = Template
        _Position = If(Template.position, New Point)
        _TemplateCode = Template.GetType.Name
        _TopBounds = Template.pathgeo(Template.pathgeo.Count - 1).bounds
        _BottomBounds = Template.pathgeo(0).bounds
        _TopBoundsReal = Template.pathgeo(Template.pathgeo.Count - 1).bounds
        _BottomBoundsReal = Template.pathgeo(0).bounds
        Dim i As Integer = 0
        Dim gr As String = Apertures(0).CuttingGroup
        Apertures.Clear()
        For Each el As PathGeometry In Template.pathgeo
            Dim pp As Apertura
            If CutIndex = -100 Then
                pp = New Apertura(el, Layers(i), _ObjTemplate, CutTypes(i), Utensili(i), i + 1, True)
            Else
                pp = New Apertura(el, Layers(i), _ObjTemplate, CutTypes(i), Utensili(i), i + 1, False)
            End If
            If TemplateCode.ToUpper = "V000" Or TemplateCode.ToUpper = "TESTO" Or ObjTemplate.largeVG Then
                pp.RedrawForCCW(1)
            Else
                pp.RedrawForCCW(2)
            End If
            pp.CuttingGroup = gr
            Apertures.Add(pp)
            i += 1
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the template reference, the position and both bound pairs from the template but
    ''' keeps the existing Apertura objects. Each one is only asked to redraw for cut with
    ''' StazioneInesistente. The number of apertures is not checked against pathgeo.
    ''' </summary>
    Public Overridable Sub ReBuildForCut(Template As Object, Layers As List(Of Short), CutTypes As List(Of EnumClass.TypeOfCut), Utensili As List(Of String))
        _ObjTemplate = Template
        _Position = If(Template.position, New Point)
        _TemplateCode = Template.GetType.Name
        _TopBounds = Template.pathgeo(Template.pathgeo.Count - 1).bounds
        _BottomBounds = Template.pathgeo(0).bounds
        _TopBoundsReal = Template.pathgeo(Template.pathgeo.Count - 1).bounds
        _BottomBoundsReal = Template.pathgeo(0).bounds
        For Each el As Apertura In Apertures
            el.RedrawForCut(StazioneInesistente)
        Next
    End Sub
    ''' <summary>
    ''' Renders the element onto DrawCanvas as one Image built from a DrawingGroup. Apertures are
    ''' converted from last to first, so the first aperture is added last and paints above the
    ''' others in the group. When Rebuilded is True and the type name is not V000, the stored mirror
    ''' flags and rotation angle are applied after position and bounds are refreshed.
    ''' </summary>
    Public Sub Draw(ByRef DrawCanvas As Canvas, RealXcanv As Double, RealYcanv As Double, Optional Rebuilded As Boolean = True)
        Dim DrAppoggio As New DrawingGroup
        Dim DrawGr As DrawingGroup
        Dim pp As Apertura
        For i As Integer = Apertures.Count - 1 To 0 Step -1
            pp = Apertures(i)
            DrawGr = New DrawingGroup
            If CutIndex = -100 Then pp.RedrawWithColors(True)
            pp.GeoDrawVideo.Geometry = FunzioniESub.PathGeometryToVideoCoord(pp.GeoDraw.Geometry, DrawCanvas, RealXcanv, RealYcanv)
            DrawGr.Children.Add(pp.GeoDrawVideo)
            DrAppoggio.Children.Add(DrawGr)
        Next
        DrAppoggio.Opacity = 0.99
        ' Refreshing here makes TopBounds describe the canvas geometry just converted, and the
        ' mirror axes below are computed from it.
        UpdatePositionAndBounds()
        If TemplateCode.ToUpper <> "V000" And Rebuilded = True Then
            ' The vertical mirror axis is the vertical midpoint of the canvas top bounds, Bottom +
            ' (Top - Bottom) / 2; for Top 100 and Bottom 300 that is 200. The horizontal mirror
            ' uses the horizontal midpoint in the same way.
            If _VMirrored Then _0_WPFLibrary.TrasformGeo.Mirror(DrAppoggio, TopBounds.Bottom + (TopBounds.Top - TopBounds.Bottom) / 2, "Verticale")
            If _OMirrored Then _0_WPFLibrary.TrasformGeo.Mirror(DrAppoggio, TopBounds.Left + (TopBounds.Right - TopBounds.Left) / 2, "Orizzontale")

            ' The real geometry is rebuilt from the canvas geometry, so GeoDraw and GeoDrawVideo
            ' describe the same shape before any rotation is applied.
            For i As Integer = Apertures.Count - 1 To 0 Step -1
                pp = Apertures(i)
                pp.GeoDraw.Geometry = FunzioniESub.PathGeometryToRealCoord(pp.GeoDrawVideo.Geometry, DrawCanvas, RealXcanv, RealYcanv)

            Next
            ' Rotate converts back to real coordinates through ParentPassepartout, so
            ' ParentPassepartout must be set whenever a non-zero angle is stored.
            If _RotationAngle <> 0 Then Me.Rotate(_RotationAngle)
        End If

        Dim DrImage As New DrawingImage
        DrImage.Drawing = DrAppoggio
        Dim img As New Image
        img.Source = DrImage
        If Not Name Is Nothing AndAlso Name <> "" Then img.ToolTip = Name
        img.IsEnabled = True
        img.IsHitTestVisible = True
        img.Opacity = 1
        ' The z-index is the product of the top real bounds' X and Y, converted to Integer by
        ' SetZIndex. An element at (10, 20) gets 200 and lies below one at (30, 20), which gets
        ' 600.
        Dim z As Double = TopBoundsreal.X * TopBoundsreal.Y
        DrawCanvas.Children.Add(img)
        Panel.SetZIndex(img, z)

        ' The image is placed at the element position in canvas units, and its top is raised by
        ' the canvas height of the top contour as returned by YVideoTop.
        Canvas.SetLeft(img, XVideo(_Position.X, DrawCanvas, RealXcanv))
        Canvas.SetTop(img, YVideo(_Position.Y, DrawCanvas, RealYcanv) - YVideoTop(TopBoundsreal.Height, DrawCanvas, RealYcanv))
        ' The canvas bounds are re-read last, so callers see the bounds of the geometry just
        ' drawn.
        _TopBounds = Apertures.Last.GeoDrawVideo.Bounds
        _BottomBounds = Apertures(0).GeoDrawVideo.Bounds
    End Sub

    ''' <summary>
    ''' Translates every aperture's real geometry by (x, y) and moves Position and the template
    ''' position by the same amounts. TopBounds and bottomBounds are re-read from GeoDrawVideo,
    ''' which this method does not translate, so the canvas bounds change only when a redraw
    ''' converts the geometry again.
    ''' </summary>
    Public Sub Shift(x As Double, y As Double)
        For Each el As Apertura In Apertures
            el.GeoDraw.Geometry = _0_WPFLibrary.TrasformGeo.AddValToPoint(el.GeoDraw.Geometry, x, y)
        Next
        _Position.X += x
        _Position.Y += y
        _ObjTemplate.position = _Position
        _TopBoundsReal = Apertures.Last.GeoDraw.Geometry.Bounds
        _BottomBoundsReal = Apertures(0).GeoDraw.Bounds
        _TopBounds = Apertures.Last.GeoDrawVideo.Bounds
        _BottomBounds = Apertures(0).GeoDrawVideo.Bounds
    End Sub
    ''' <summary>
    ''' Rotates about the centre of the canvas top bounds. The canvas geometry is turned with a
    ''' RotateTransform, and the real geometry is recomputed from it through ParentPassepartout's
    ''' canvas and size, so ParentPassepartout must be set. Positive angles turn clockwise on screen
    ''' because the WPF y axis points down.
    ''' </summary>
    Public Sub Rotate(Ang As Double)

        Dim CenterX As Double = (_TopBoundsReal.Left + _TopBoundsReal.Right) / 2
        Dim CenterY As Double = (_TopBoundsReal.Top + _TopBoundsReal.Bottom) / 2
        Dim intmat As New RotateTransform(Ang, CenterX, CenterY)

        CenterX = (_TopBounds.Left + _TopBounds.Right) / 2
        CenterY = (_TopBounds.Top + _TopBounds.Bottom) / 2
        Dim intmatvideo As New RotateTransform(Ang, CenterX, CenterY)

        For i As Integer = 0 To Apertures.Count - 1
            Apertures(i).GeoDrawVideo.Geometry = _0_WPFLibrary.TrasformGeo.RotateGeometry(Apertures(i).GeoDrawVideo.Geometry, intmatvideo)
            Apertures(i).GeoDraw.Geometry = PathGeometryToRealCoord(Apertures(i).GeoDrawVideo.Geometry, ParentPassepartout.MyCanvas, ParentPassepartout.Width, ParentPassepartout.Height)
        Next
        ' Position and bounds follow the rotated top contour, so in the usual case Position
        ' becomes the top-left corner of its new real bounds.
        UpdatePositionAndBounds()
    End Sub
    ''' <summary>
    ''' Moves to an absolute position by translating all real geometry by the difference from the
    ''' current Position. Moving from (50, 30) to (80, 10) shifts each point by (30, -20). As in
    ''' Shift, the canvas bounds are re-read but the canvas geometry is not moved.
    ''' </summary>
    Public Sub MoveTo(x As Double, y As Double)
        Dim xr, yr As Double
        xr = x - Me.Position.X
        yr = y - Me.Position.Y
        For Each el As Apertura In Apertures
            el.GeoDraw.Geometry = _0_WPFLibrary.TrasformGeo.AddValToPoint(el.GeoDraw.Geometry, xr, yr)
        Next
        _Position.X = x
        _Position.Y = y
        _ObjTemplate.position = _Position
        _TopBoundsReal = Apertures.Last.GeoDraw.Geometry.Bounds
        _BottomBoundsReal = Apertures(0).GeoDraw.Bounds
        _TopBounds = Apertures.Last.GeoDrawVideo.Bounds
        _BottomBounds = Apertures(0).GeoDrawVideo.Bounds
    End Sub

    ''' <summary>
    ''' Derives Position and both bound pairs from the first and last apertures. In the usual case
    ''' Position is the top-left corner of the last aperture's real bounds. The degenerate case
    ''' handles a top contour that is one straight line and assumes its first figure starts with a
    ''' LineSegment. The two outer branches differ only in the test that detects that case.
    ''' </summary>
    Public Sub UpdatePositionAndBounds()
        ' Under a host whose domain friendly name starts with this prefix, only empty bounds count
        ' as degenerate. A straight line has non-empty bounds with zero width or height, so here
        ' it takes the usual path. The Else branch below also treats zero width or zero height as
        ' degenerate.
        If (AppDomain.CurrentDomain.FriendlyName.ToString.ToUpper.StartsWith("SMARTCUT")) Then
            If (Apertures.Last.GeoDraw.Geometry.Bounds <> Rect.Empty) Then
                _TopBoundsReal = Apertures.Last.GeoDraw.Geometry.Bounds
                _BottomBoundsReal = Apertures(0).GeoDraw.Geometry.Bounds
                _TopBounds = Apertures.Last.GeoDrawVideo.Bounds
                _BottomBounds = Apertures(0).GeoDrawVideo.Bounds

                _Position.X = _TopBoundsReal.Left
                _Position.Y = _TopBoundsReal.Top
                _ObjTemplate.position = _Position
            Else
                ' The X values are compared after Format with FormatString, so coordinates that
                ' agree to that precision count as one vertical line. With a two-decimal format,
                ' 12.004 and 12.001 both give 12.00.
                If Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VSettings.FormatString) = Format(CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X, VSettings.FormatString) Then
                    ' Format returns a String that is converted back to Double on assignment, so
                    ' the stored position is rounded to FormatString. For a vertical line, Y then
                    ' takes the smaller of the two end values, which is the upper end on screen.
                    _Position.X = Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VSettings.FormatString)
                    If CDbl(Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y, VSettings.FormatString)) > CDbl(Format(CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y, VSettings.FormatString)) Then
                        _Position.Y = Format(CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y, VSettings.FormatString)
                    Else
                        _Position.Y = Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y, VSettings.FormatString)
                    End If
                    _ObjTemplate.position = _Position
                    ' A vertical line gets a real bounds rectangle as tall as the line and
                    ' ConvertUM("mm", 1 / 10000) wide, so later code never sees zero width. The
                    ' bottom real rectangle and both canvas rectangles keep only that size and sit
                    ' at the origin.
                    _TopBoundsReal = New Rect(New Point(_Position.X, _Position.Y), New Size(ConvertUM("mm", 1 / 10000), Math.Abs(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y - CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y)))
                    _BottomBoundsReal = New Rect(New Size(_TopBoundsReal.Width, _TopBoundsReal.Height))
                    _TopBounds = New Rect(New Size(ConvertUM("mm", 1 / 10000), Math.Abs(CType(Apertures.Last.GeoDrawVideo.Geometry, PathGeometry).Figures(0).StartPoint.Y - CType(CType(Apertures.Last.GeoDrawVideo.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y)))
                    _BottomBounds = New Rect(New Size(_TopBounds.Width, _TopBounds.Height))
                Else
                    ' Otherwise the line is treated as horizontal. Position takes its start Y and
                    ' the smaller of the two X values, and the bounds use the line's length as
                    ' width and ConvertUM("mm", 1 / 10000) as height.
                    _Position.Y = Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y, VSettings.FormatString)
                    If CDbl(Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VSettings.FormatString)) > CDbl(Format(CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X, VSettings.FormatString)) Then
                        _Position.X = Format(CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X, VSettings.FormatString)
                    Else
                        _Position.X = Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VSettings.FormatString)
                    End If
                    _ObjTemplate.position = _Position
                    _TopBoundsReal = New Rect(New Point(_Position.X, _Position.Y), New Size(Math.Abs(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X - CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X), ConvertUM("mm", 1 / 10000)))
                    _BottomBoundsReal = New Rect(New Size(_TopBoundsReal.Width, _TopBoundsReal.Height))
                    _TopBounds = New Rect(New Size(Math.Abs(CType(Apertures.Last.GeoDrawVideo.Geometry, PathGeometry).Figures(0).StartPoint.X - CType(CType(Apertures.Last.GeoDrawVideo.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X), ConvertUM("mm", 1 / 10000)))
                    _BottomBounds = New Rect(New Size(_TopBounds.Width, _TopBounds.Height))
                End If
            End If
        Else
            ' From here on the logic repeats the branch above with the same assignments, so a
            ' change to one branch usually belongs in both.
            If Apertures.Last.GeoDraw.Geometry.Bounds <> Rect.Empty AndAlso Apertures.Last.GeoDraw.Geometry.Bounds.Width <> 0 AndAlso Apertures.Last.GeoDraw.Geometry.Bounds.Height <> 0 Then
                _TopBoundsReal = Apertures.Last.GeoDraw.Geometry.Bounds
                _BottomBoundsReal = Apertures(0).GeoDraw.Geometry.Bounds
                _TopBounds = Apertures.Last.GeoDrawVideo.Bounds
                _BottomBounds = Apertures(0).GeoDrawVideo.Bounds

                _Position.X = _TopBoundsReal.Left
                _Position.Y = _TopBoundsReal.Top
                _ObjTemplate.position = _Position
            Else
                If Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VSettings.FormatString) = Format(CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X, VSettings.FormatString) Then
                    _Position.X = Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VSettings.FormatString)
                    If CDbl(Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y, VSettings.FormatString)) > CDbl(Format(CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y, VSettings.FormatString)) Then
                        _Position.Y = Format(CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y, VSettings.FormatString)
                    Else
                        _Position.Y = Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y, VSettings.FormatString)
                    End If
                    _ObjTemplate.position = _Position
                    _TopBoundsReal = New Rect(New Point(_Position.X, _Position.Y), New Size(ConvertUM("mm", 1 / 10000), Math.Abs(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y - CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y)))
                    _BottomBoundsReal = New Rect(New Size(_TopBoundsReal.Width, _TopBoundsReal.Height))
                    _TopBounds = New Rect(New Size(ConvertUM("mm", 1 / 10000), Math.Abs(CType(Apertures.Last.GeoDrawVideo.Geometry, PathGeometry).Figures(0).StartPoint.Y - CType(CType(Apertures.Last.GeoDrawVideo.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y)))
                    _BottomBounds = New Rect(New Size(_TopBounds.Width, _TopBounds.Height))
                Else
                    _Position.Y = Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.Y, VSettings.FormatString)
                    If CDbl(Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VSettings.FormatString)) > CDbl(Format(CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X, VSettings.FormatString)) Then
                        _Position.X = Format(CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X, VSettings.FormatString)
                    Else
                        _Position.X = Format(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X, VSettings.FormatString)
                    End If
                    _ObjTemplate.position = _Position
                    _TopBoundsReal = New Rect(New Point(_Position.X, _Position.Y), New Size(Math.Abs(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).StartPoint.X - CType(CType(Apertures.Last.GeoDraw.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X), ConvertUM("mm", 1 / 10000)))
                    _BottomBoundsReal = New Rect(New Size(_TopBoundsReal.Width, _TopBoundsReal.Height))
                    _TopBounds = New Rect(New Size(Math.Abs(CType(Apertures.Last.GeoDrawVideo.Geometry, PathGeometry).Figures(0).StartPoint.X - CType(CType(Apertures.Last.GeoDrawVideo.Geometry, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X), ConvertUM("mm", 1 / 10000)))
                    _BottomBounds = New Rect(New Size(_TopBounds.Width, _TopBounds.Height))
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The setter stores the caller's list itself, not a copy.
    ''' </summary>
    Public Property Groups As List(Of Integer)
        Set(value As List(Of Integer))
            _Groups = value
        End Set
        Get
            Return _Groups
        End Get
    End Property

    Public Property ObjTemplate As Object
        Set(value As Object)
            _ObjTemplate = value
        End Set
        Get
            Return _ObjTemplate
        End Get
    End Property
    Public Property TemplateCode As String
        Set(value As String)
            _TemplateCode = value
        End Set
        Get
            Return _TemplateCode
        End Get
    End Property
    ''' <summary>
    ''' Setting Position moves no geometry and does not update the template; MoveTo does both.
    ''' </summary>
    Public Property Position As Point
        Set(value As Point)
            _Position = value
        End Set
        Get
            Return _Position
        End Get
    End Property
    Public Property Acceleration As Double
        Set(value As Double)
            _Acceleration = value
        End Set
        Get
            Return _Acceleration
        End Get
    End Property
    Public Property Speed As Double
        Set(value As Double)
            _Speed = value
        End Set
        Get
            Return _Speed
        End Get
    End Property
    ''' <summary>
    ''' The mirror flags take effect only in Draw, DrawForCut and DrawForPool, and only when
    ''' Rebuilded is True and the type name is not V000.
    ''' </summary>
    Public Property VMirrored As Boolean
        Set(value As Boolean)
            _VMirrored = value
        End Set
        Get
            Return (_VMirrored)
        End Get
    End Property
    Public Property OMirrored As Boolean
        Set(value As Boolean)
            _OMirrored = value
        End Set
        Get
            Return _OMirrored
        End Get
    End Property
    Public Property LiftBlade As Boolean
        Set(value As Boolean)
            _LiftBlade = value
        End Set
        Get
            Return _LiftBlade
        End Get
    End Property
    ''' <summary>
    ''' Replacing the list does not refresh bounds or position; UpdatePositionAndBounds derives them
    ''' from the list on its next call.
    ''' </summary>
    Public Property Apertures As List(Of Apertura)
        Set(value As List(Of Apertura))
            _Apertures = value
        End Set
        Get
            Return _Apertures
        End Get
    End Property
    Public Property MyType As String
        Set(value As String)
            _MyType = value
        End Set
        Get
            Return _MyType
        End Get
    End Property
    Public Property TopBounds As Rect
        Set(value As Rect)
            _TopBounds = value
        End Set
        Get
            Return _TopBounds
        End Get
    End Property
    Public Property bottomBounds As Rect
        Set(value As Rect)
            _BottomBounds = value
        End Set
        Get
            Return _BottomBounds
        End Get
    End Property

    Public Property TopBoundsreal As Rect
        Set(value As Rect)
            _TopBoundsReal = value
        End Set
        Get
            Return _TopBoundsReal
        End Get
    End Property
    Public Property bottomBoundsreal As Rect
        Set(value As Rect)
            _BottomBoundsReal = value
        End Set
        Get
            Return _BottomBoundsReal
        End Get
    End Property
    ''' <summary>
    ''' The setter rounds to one decimal through Format(value, "0.0") and the implicit conversion
    ''' back to Double, so 45.26 is stored as 45.3. Draw and IsEqual use this rounded value.
    ''' </summary>
    Public Property RotationAngle As Double
        Set(value As Double)
            _RotationAngle = Format(value, "0.0")
        End Set
        Get
            Return _RotationAngle
        End Get
    End Property
    ''' <summary>
    ''' GetListOfLayer, GetListOfUtensili and GetListOfTypeOfCut return values in aperture order.
    ''' Together they have the shape that ReBuild and the template constructor expect, with the same
    ''' layer, tool code and cut type per index.
    ''' </summary>
    Public Function GetListOfLayer() As List(Of Short)
        Dim ret As New List(Of Short)
        Dim p As Apertura
        For Each p In Apertures
            ret.Add(p.Layer)
        Next
        Return ret
    End Function
    Public Function GetListOfUtensili() As List(Of String)
        Dim ret As New List(Of String)
        Dim p As Apertura
        For Each p In Apertures
            ret.Add(p.UtensileCode)
        Next
        Return ret
    End Function
    Public Function GetListOfTypeOfCut() As List(Of EnumClass.TypeOfCut)
        Dim ret As New List(Of EnumClass.TypeOfCut)
        Dim p As Apertura
        For Each p In Apertures
            ret.Add(p.CutType)
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Writes the current real geometry back into the template. pathgeo is cleared and refilled
    ''' with a clone of each aperture's geometry in list order, so index 0 stays the bottom contour,
    ''' and then the template position is set. Cloning keeps later edits to the apertures from
    ''' changing the template's copies.
    ''' </summary>
    Public Sub UpdateTemplateGeometry()
        ObjTemplate.pathgeo.clear()
        For i As Integer = 0 To Apertures.Count - 1
            ObjTemplate.pathgeo.add(Apertures(i).GeoDraw.Clone.Geometry)
        Next
        ObjTemplate.position = Position
    End Sub
    ''' <summary>
    ''' When ForSelection is True, the element's isSelected flag is passed on; otherwise the
    ''' two-argument ReColor is used. The first argument is True only when CutIndex is -100.
    ''' </summary>
    Public Sub Recolor(ForSelection As Boolean)
        For i As Integer = Apertures.Count - 1 To 0 Step -1
            If ForSelection Then
                Apertures(i).ReColor(CutIndex = -100, ForSelection, isSelected)
            Else
                Apertures(i).ReColor(CutIndex = -100, ForSelection)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rotates the element together with its passepartout about the origin, then adds an offset so
    ''' the geometry lands back in the positive quadrant of the rotated sheet. Offsets exist only
    ''' for 0, 90, 180, 270 and -90. At 90 degrees a real point (x, y) becomes (-y, x) and then
    ''' (Height - y, x); on a 100 by 70 passepartout, (10, 20) goes to (-20, 10) and then to (50,
    ''' 10). At 180 degrees (Width, Height) is added, and at 270 degrees (0, Width).
    ''' </summary>
    Public Sub RotatePassepartout(Ang As Double, MyPassp As Passepartout)

        Dim CenterX As Double = 0
        Dim CenterY As Double = 0
        Dim intmat As New RotateTransform(Ang, CenterX, CenterY)

        ' The canvas geometry is rotated about the canvas position of the real origin and is then
        ' shifted by the canvas size in the same pattern as the real offsets.
        CenterX = XVideo(0, MyPassp.MyCanvas, MyPassp.Width)
        CenterY = YVideo(0, MyPassp.MyCanvas, MyPassp.Height)
        Dim intmatvideo As New RotateTransform(Ang, CenterX, CenterY)

        For i As Integer = 0 To Apertures.Count - 1
            Dim drx, dry, vx, vy As Double
            Select Case Ang
                Case 0
                    drx = 0
                    dry = 0
                    vx = 0
                    vy = 0
                Case 90
                    drx = MyPassp.Height
                    dry = 0
                    vx = MyPassp.MyCanvas.Height
                    vy = 0
                Case 180
                    drx = MyPassp.Width
                    dry = MyPassp.Height
                    vx = MyPassp.MyCanvas.Width
                    vy = MyPassp.MyCanvas.Height
                Case 270, -90
                    drx = 0
                    dry = MyPassp.Width
                    vx = 0
                    vy = MyPassp.MyCanvas.Width
            End Select
            Apertures(i).GeoDrawVideo.Geometry = _0_WPFLibrary.TrasformGeo.RotateGeometry(Apertures(i).GeoDrawVideo.Geometry, intmatvideo)
            Apertures(i).GeoDrawVideo.Geometry = _0_WPFLibrary.TrasformGeo.AddValToPoint(Apertures(i).GeoDrawVideo.Geometry, vx, vy)
            Apertures(i).GeoDraw.Geometry = _0_WPFLibrary.TrasformGeo.RotateGeometry(Apertures(i).GeoDraw.Geometry, intmat)
            Apertures(i).GeoDraw.Geometry = _0_WPFLibrary.TrasformGeo.AddValToPoint(Apertures(i).GeoDraw.Geometry, drx, dry)

            ' If the top contour is empty or a line, Position is set from its bounds' top-left
            ' corner, rounded through FormatString, so UpdateTemplateGeometry copies that position
            ' into the template.
            If Apertures.Last.GeoDraw.Geometry.Bounds = Rect.Empty OrElse Apertures.Last.GeoDraw.Geometry.Bounds.Width = 0 OrElse Apertures.Last.GeoDraw.Geometry.Bounds.Height = 0 Then
                Me.Position = New Point(Format(Apertures.Last.GeoDraw.Geometry.Bounds.Left, VSettings.FormatString), Format(Apertures.Last.GeoDraw.Geometry.Bounds.Top, VSettings.FormatString))
            End If
            ' The template and the bounds are refreshed on every pass of the loop, right after
            ' each aperture is turned.
            UpdateTemplateGeometry()
            UpdatePositionAndBounds()
        Next
    End Sub
    ''' <summary>
    ''' Recolours each aperture and then reconverts every real geometry into canvas coordinates for
    ''' DrawCanvas, without adding anything to the canvas.
    ''' </summary>
    Public Sub redrawWithColor(ByVal DrawCanvas As Canvas, RealXCanv As Double, RealYCanv As Double)
        For i As Integer = Apertures.Count - 1 To 0 Step -1
            If CutIndex = -100 Then
                Apertures(i).RedrawWithColors(True)
            Else
                Apertures(i).RedrawWithColors(False)
            End If
        Next
        For Each pp As Apertura In Apertures
            pp.GeoDrawVideo.Geometry = PathGeometryToVideoCoord(pp.GeoDraw.Geometry, DrawCanvas, RealXCanv, RealYCanv)
        Next
    End Sub


    ''' <summary>
    ''' Rotates about either the passepartout centre, converted to canvas coordinates, or the centre
    ''' of the element's canvas top bounds. The template must be a _0_WPFLibrary.V000, because each
    ''' rotated real geometry is cloned into its PathGeo and its Width and Height are swapped
    ''' whatever the angle is. MyPassp supplies the canvas and size for the conversion back, so
    ''' ParentPassepartout is not used here.
    ''' </summary>
    Public Sub Rotate(Ang As Double, MyPassp As Passepartout, OnCenterPass As Boolean)
        Dim CenterX As Double
        Dim CenterY As Double
        If OnCenterPass Then
            CenterX = XVideo(MyPassp.Width / 2, MyPassp.MyCanvas, MyPassp.Width)
            CenterY = YVideo(MyPassp.Height / 2, MyPassp.MyCanvas, MyPassp.Height)
        Else
            CenterX = (_TopBounds.Left + _TopBounds.Right) / 2
            CenterY = (_TopBounds.Top + _TopBounds.Bottom) / 2
        End If
        Dim intmatvideo As New RotateTransform(Ang, CenterX, CenterY)

        For i As Integer = 0 To Apertures.Count - 1
            Apertures(i).GeoDrawVideo.Geometry = _0_WPFLibrary.TrasformGeo.RotateGeometry(Apertures(i).GeoDrawVideo.Geometry, intmatvideo)
            Apertures(i).GeoDraw.Geometry = PathGeometryToRealCoord(Apertures(i).GeoDrawVideo.Geometry, MyPassp.MyCanvas, MyPassp.Width, MyPassp.Height)
            'Ruotare i modelli
            CType(ObjTemplate, _0_WPFLibrary.V000).PathGeo(i) = Apertures(i).GeoDraw.Geometry.Clone
        Next
        Dim v As Double = CType(ObjTemplate, _0_WPFLibrary.V000).Width
        CType(ObjTemplate, _0_WPFLibrary.V000).Width = CType(ObjTemplate, _0_WPFLibrary.V000).Height
        CType(ObjTemplate, _0_WPFLibrary.V000).Height = v
        UpdatePositionAndBounds()
    End Sub

    ''' <summary>
    ''' Center is in canvas coordinates, because only GeoDrawVideo is rotated directly; the real
    ''' geometry is recomputed through ParentPassepartout.
    ''' </summary>
    Public Sub Rotate(Ang As Double, Center As Point)
        Dim CenterX As Double = Center.X
        Dim CenterY As Double = Center.Y
        Dim intmatvideo As New RotateTransform(Ang, CenterX, CenterY)

        For i As Integer = 0 To Apertures.Count - 1
            Apertures(i).GeoDrawVideo.Geometry = _0_WPFLibrary.TrasformGeo.RotateGeometry(Apertures(i).GeoDrawVideo.Geometry, intmatvideo)
            Apertures(i).GeoDraw.Geometry = PathGeometryToRealCoord(Apertures(i).GeoDrawVideo.Geometry, ParentPassepartout.MyCanvas, ParentPassepartout.Width, ParentPassepartout.Height)
        Next
        UpdatePositionAndBounds()
    End Sub

    ''' <summary>
    ''' Copies through the settings constructor, so no settings file is read. Each Apertura is
    ''' cloned, but Groups and ObjTemplate are assigned by reference, so the copy shares that list
    ''' and that template with this element. ParentPassepartout and isSelected are not assigned and
    ''' keep a new instance's defaults.
    ''' </summary>
    Public Function Clone() As PassElement
        Dim ret As New PassElement(VSettings)
        ret.Acceleration = Acceleration
        For Each el As Apertura In Apertures
            ret.Apertures.Add(el.Clone)
        Next
        ret.bottomBounds = bottomBounds
        ret.bottomBoundsreal = bottomBoundsreal
        ret.CutIndex = CutIndex
        ret.Groups = Groups
        ret.Id = Id
        ret.LiftBlade = LiftBlade
        ret.MyType = MyType
        ret.ObjTemplate = ObjTemplate
        ret.OMirrored = OMirrored
        ret.OriginalBottomSize = OriginalBottomSize
        ret.OriginalPosition = OriginalPosition
        ret.OriginalTopSize = OriginalTopSize
        ret.OvalOvercut = OvalOvercut
        ret.Position = Position
        ret.RotationAngle = RotationAngle
        ret.Speed = Speed
        ret.TemplateCode = TemplateCode
        ret.TopBounds = TopBounds
        ret.TopBoundsreal = TopBoundsreal
        ret.VCutAlignment = VCutAlignment
        ret.VMirrored = VMirrored
        ret.Name = Name
        Return ret
    End Function

    ''' <summary>
    ''' Draws the element for nesting. Each aperture is redrawn for cut and converted to canvas
    ''' coordinates. When FaceDown is True, the geometry is reflected across the canvas width with
    ''' x' = Width - x, so on an 800-wide canvas x = 120 becomes 680. The reflection edits start
    ''' points and segments in place and casts every segment to LineSegment, so other segment types
    ''' throw. No mirror flags or rotation are applied here.
    ''' </summary>
    Public Sub DrawForNesting(ByRef DrawCanvas As Canvas, RealXcanv As Double, RealYcanv As Double, FaceDown As Boolean)
        Dim DrAppoggio As New DrawingGroup
        Dim pp As Apertura
        ' xmin starts at 10^7 and ends as the smallest left edge of all canvas geometries.
        Dim xmin As Double = 1 * 10 ^ 7
        For i As Integer = Apertures.Count - 1 To 0 Step -1
            pp = Apertures(i)
            pp.RedrawForCut(StazioneInesistente)
            Dim DrawGr As New DrawingGroup
            pp.GeoDrawVideo.Geometry = PathGeometryToVideoCoord(pp.GeoDraw.Geometry, DrawCanvas, RealXcanv, RealYcanv)
            If FaceDown Then
                For l As Integer = 0 To DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures.Count - 1
                    DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).StartPoint = New Point(DrawCanvas.Width - DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).StartPoint.X, DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).StartPoint.Y)
                    For k As Integer = 0 To DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments.Count - 1
                        DirectCast(DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments(k), LineSegment).Point = New Point(DrawCanvas.Width - DirectCast(DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments(k), LineSegment).Point.X, DirectCast(DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments(k), LineSegment).Point.Y)
                    Next
                Next
            End If
            DrawGr.Children.Add(pp.GeoDrawVideo)
            DrAppoggio.Children.Add(DrawGr)
            xmin = Math.Min(xmin, pp.GeoDrawVideo.Bounds.Left)
        Next

        DrAppoggio.Opacity = 0.99

        UpdatePositionAndBounds()
        Dim DrImage As New DrawingImage
        DrImage.Drawing = DrAppoggio
        Dim img As New Image
        img.Source = DrImage
        If Not Name Is Nothing AndAlso Name <> "" Then img.ToolTip = Name
        img.IsEnabled = True
        img.IsHitTestVisible = True
        img.Opacity = 1
        DrawCanvas.Children.Add(img)
        ' The image top is the top of the last aperture's canvas bounds, refreshed by
        ' UpdatePositionAndBounds just above.
        Panel.SetZIndex(img, TopBoundsreal.X * TopBoundsreal.Y)
        ' A DrawingImage shows its drawing starting from the drawing's own bounds, so the image is
        ' placed at those bounds to line up with the canvas coordinates.
        Canvas.SetLeft(img, xmin)
        Canvas.SetTop(img, _TopBounds.Top)
    End Sub
    ''' <summary>
    ''' Works like DrawForNesting, but each aperture is redrawn for the given Stazione. An aperture
    ''' is reflected only when LavorazioneShared.LayerFaceDown reports its layer face down at that
    ''' station and IsBox is False, so the reflection is decided per aperture. Afterwards the mirror
    ''' flags and the rotation are applied as in Draw.
    ''' </summary>
    Public Sub DrawForCut(ByRef DrawCanvas As Canvas, RealXcanv As Double, RealYcanv As Double, IsBox As Boolean, Optional Rebuilded As Boolean = True, Optional Stazione As EnumClass.Stazioni = StazioneInesistente)
        Dim DrAppoggio As New DrawingGroup
        Dim pp As Apertura
        Dim xmin As Double = 1 * 10 ^ 7
        For i As Integer = Apertures.Count - 1 To 0 Step -1
            pp = Apertures(i)
            pp.RedrawForCut(Stazione)
            Dim DrawGr As New DrawingGroup
            pp.GeoDrawVideo.Geometry = PathGeometryToVideoCoord(pp.GeoDraw.Geometry, DrawCanvas, RealXcanv, RealYcanv)
            ' And does not short-circuit, so LayerFaceDown is called even when IsBox is True.
            If LavorazioneShared.LayerFaceDown(pp.Layer, Stazione) And Not IsBox Then
                For l As Integer = 0 To DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures.Count - 1
                    DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).StartPoint = New Point(DrawCanvas.Width - DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).StartPoint.X, DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).StartPoint.Y)
                    For k As Integer = 0 To DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments.Count - 1
                        DirectCast(DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments(k), LineSegment).Point = New Point(DrawCanvas.Width - DirectCast(DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments(k), LineSegment).Point.X, DirectCast(DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments(k), LineSegment).Point.Y)
                    Next
                Next
            End If
            DrawGr.Children.Add(pp.GeoDrawVideo)
            DrAppoggio.Children.Add(DrawGr)
            xmin = Math.Min(xmin, pp.GeoDrawVideo.Bounds.Left)
        Next

        DrAppoggio.Opacity = 0.99

        UpdatePositionAndBounds()
        If TemplateCode.ToUpper <> "V000" And Rebuilded = True Then
            If _VMirrored Then _0_WPFLibrary.TrasformGeo.Mirror(DrAppoggio, TopBounds.Bottom + (TopBounds.Top - TopBounds.Bottom) / 2, "Verticale")
            If _OMirrored Then _0_WPFLibrary.TrasformGeo.Mirror(DrAppoggio, TopBounds.Left + (TopBounds.Right - TopBounds.Left) / 2, "Orizzontale")
            If _RotationAngle <> 0 Then Me.Rotate(_RotationAngle)
        End If

        Dim DrImage As New DrawingImage
        DrImage.Drawing = DrAppoggio
        Dim img As New Image
        img.Source = DrImage
        If Not Name Is Nothing AndAlso Name <> "" Then img.ToolTip = Name
        img.IsEnabled = True
        img.IsHitTestVisible = True
        img.Opacity = 1
        DrawCanvas.Children.Add(img)
        Panel.SetZIndex(img, TopBoundsreal.X * TopBoundsreal.Y)
        Canvas.SetLeft(img, xmin)
        Canvas.SetTop(img, _TopBounds.Top)
    End Sub

    ''' <summary>
    ''' Pool variant: apertures are redrawn with RedrawForPool, and a single FaceDown flag reflects
    ''' every aperture unless isbox is True. Placement and the mirror and rotation step follow
    ''' DrawForCut.
    ''' </summary>
    Public Sub DrawForPool(ByRef DrawCanvas As Canvas, RealXcanv As Double, RealYcanv As Double, isbox As Boolean, FaceDown As Boolean, Optional Rebuilded As Boolean = True, Optional Stazione As EnumClass.Stazioni = StazioneInesistente)
        Dim DrAppoggio As New DrawingGroup
        Dim pp As Apertura
        Dim xmin As Double = 1 * 10 ^ 7
        For i As Integer = Apertures.Count - 1 To 0 Step -1
            pp = Apertures(i)
            pp.RedrawForPool()
            Dim DrawGr As New DrawingGroup
            pp.GeoDrawVideo.Geometry = PathGeometryToVideoCoord(pp.GeoDraw.Geometry, DrawCanvas, RealXcanv, RealYcanv)
            If FaceDown And Not isbox Then
                For l As Integer = 0 To DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures.Count - 1
                    DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).StartPoint = New Point(DrawCanvas.Width - DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).StartPoint.X, DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).StartPoint.Y)
                    For k As Integer = 0 To DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments.Count - 1
                        DirectCast(DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments(k), LineSegment).Point = New Point(DrawCanvas.Width - DirectCast(DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments(k), LineSegment).Point.X, DirectCast(DirectCast(pp.GeoDrawVideo.Geometry, PathGeometry).Figures(l).Segments(k), LineSegment).Point.Y)
                    Next
                Next
            End If
            DrawGr.Children.Add(pp.GeoDrawVideo)
            DrAppoggio.Children.Add(DrawGr)
            xmin = Math.Min(xmin, pp.GeoDrawVideo.Bounds.Left)
        Next

        DrAppoggio.Opacity = 0.99

        UpdatePositionAndBounds()
        If TemplateCode.ToUpper <> "V000" And Rebuilded = True Then
            If _VMirrored Then _0_WPFLibrary.TrasformGeo.Mirror(DrAppoggio, TopBounds.Bottom + (TopBounds.Top - TopBounds.Bottom) / 2, "Verticale")
            If _OMirrored Then _0_WPFLibrary.TrasformGeo.Mirror(DrAppoggio, TopBounds.Left + (TopBounds.Right - TopBounds.Left) / 2, "Orizzontale")
            If _RotationAngle <> 0 Then Me.Rotate(_RotationAngle)
        End If

        Dim DrImage As New DrawingImage
        DrImage.Drawing = DrAppoggio
        Dim img As New Image
        img.Source = DrImage
        If Not Name Is Nothing AndAlso Name <> "" Then img.ToolTip = Name
        img.IsEnabled = True
        img.IsHitTestVisible = True
        img.Opacity = 1
        DrawCanvas.Children.Add(img)
        Panel.SetZIndex(img, TopBoundsreal.X * TopBoundsreal.Y)
        Canvas.SetLeft(img, xmin)
        Canvas.SetTop(img, _TopBounds.Top)
    End Sub

    ''' <summary>
    ''' Refreshes the aperture drawings without adding anything to DrawCanvas. Passstyle uses the
    ''' pass-style redraw. Otherwise each aperture is redrawn for the current isSelected state, with
    ''' the extra True argument when CutIndex is -100. The real geometries are then reconverted to
    ''' canvas coordinates.
    ''' </summary>
    Public Sub redraw(ByVal DrawCanvas As Canvas, RealXCanv As Double, RealYCanv As Double, Optional Passstyle As Boolean = False)
        For i As Integer = Apertures.Count - 1 To 0 Step -1
            If Passstyle Then
                Apertures(i).RedrawForPassStyle()
            Else
                If CutIndex = -100 Then
                    Apertures(i).RedrawForSelection(isSelected, True)
                Else
                    Apertures(i).RedrawForSelection(isSelected)
                End If
            End If
        Next
        For Each pp As Apertura In Apertures
            pp.GeoDrawVideo.Geometry = PathGeometryToVideoCoord(pp.GeoDraw.Geometry, DrawCanvas, RealXCanv, RealYCanv)
        Next
    End Sub
    ''' <summary>
    ''' Compares only rotation and geometry: the aperture count, each aperture's figure count, and
    ''' every start and segment point, converted with Millimetri and rounded to one decimal. Points
    ''' at 12.34 and 12.31 both round to 12.3 and match, while 12.34 and 12.36 give 12.3 and 12.4
    ''' and fail. Segments are cast to LineSegment, and the segment count comes from pel's figure.
    ''' Layers, tools, cut types and names are not compared.
    ''' </summary>
    Public Function IsEqual(pel As PassElement) As Boolean
        If pel.RotationAngle <> _RotationAngle Then Return False
        If pel.Apertures.Count <> _Apertures.Count Then Return False
        For i As Integer = 0 To pel.Apertures.Count - 1
            If CType(pel.Apertures(i).GeoDraw.Geometry, PathGeometry).Figures.Count <> CType(_Apertures(i).GeoDraw.Geometry, PathGeometry).Figures.Count Then Return False
            For j As Integer = 0 To CType(pel.Apertures(i).GeoDraw.Geometry, PathGeometry).Figures.Count - 1
                Dim f1 As PathFigure = CType(pel.Apertures(i).GeoDraw.Geometry, PathGeometry).Figures(j)
                Dim f2 As PathFigure = CType(_Apertures(i).GeoDraw.Geometry, PathGeometry).Figures(j)
                Dim p1 As New Point(Math.Round(Millimetri(f1.StartPoint.X), 1), Math.Round(Millimetri(f1.StartPoint.Y), 1))
                Dim p2 As New Point(Math.Round(Millimetri(f2.StartPoint.X), 1), Math.Round(Millimetri(f2.StartPoint.Y), 1))
                If Not (p1.Equals(p2)) Then Return False
                For k As Integer = 0 To CType(pel.Apertures(i).GeoDraw.Geometry, PathGeometry).Figures(j).Segments.Count - 1
                    p1 = New Point(Math.Round(Millimetri(CType(f1.Segments(k), LineSegment).Point.X), 1), Math.Round(Millimetri(CType(f1.Segments(k), LineSegment).Point.Y), 1))
                    p2 = New Point(Math.Round(Millimetri(CType(f2.Segments(k), LineSegment).Point.X), 1), Math.Round(Millimetri(CType(f2.Segments(k), LineSegment).Point.Y), 1))
                    If Not (p1.Equals(p2)) Then Return False
                Next
            Next
        Next
        Return True
    End Function
End Class
End Namespace
