' Holds one pass of a mat as a list of Apertura objects built from the template's pathgeo list,
' with two geometries per aperture: GeoDraw in real coordinates and GeoDrawVideo in canvas
' coordinates, converted through FunzioniGrafiche. The constructor and ReBuild create the
' apertures, Draw turns real geometry into an Image on the canvas, and Shift, MoveTo and the
' rotate methods transform geometry and then refresh Position and the bounds. The last aperture
' supplies the top bounds and the first the bottom bounds throughout. Position is written back to
' the template object whenever it changes, so this element and its template share position state,
' and UpdateTemplateGeometry copies aperture geometry back into the template's pathgeo.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports VStudioClass

''' <summary>
''' Most methods index the aperture list at 0 and at Count - 1, so they need at least one aperture.
''' An element made with the parameterless constructor has none until apertures are added, as Clone
''' does.
''' </summary>
Public Class PassElement
    ' classe che contiene tutti i dati di un passaggio inclusi aperture e correttori ridondante ma pazienza è l'unica soluzione 
    ' per poter archiviare i singoli passaggi in modo rapido ma non perdere dati non potrà più utilizzare il codice del template
    ' per poter chiudere la chiave univocammente ma occorrerà una classe complessa pathgeo
    Private _Id As String
    Private _Name As String
    Private _CutIndex As Integer
    Private _VCutAlignment As Boolean
    ''' <summary>
    ''' Starts at -1 rather than 0. Inside this class it is only read and copied by Clone.
    ''' </summary>
    Private _OvalOvercut As Double = -1

    ''' <summary>
    ''' Width and height are set to 100000000 only by the template constructor. Elements made with
    ''' the parameterless constructor keep a zero Size unless Clone copies the values in.
    ''' </summary>
    Public OriginalTopSize, OriginalBottomSize As Size
    ''' <summary>
    ''' Only Clone assigns this field inside the class.
    ''' </summary>
    Public OriginalPosition As Point
    Public Property Id As String
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    Public Property CutIndex As Integer
        Get
            Return _CutIndex
        End Get
        Set(value As Integer)
            _CutIndex = value
        End Set
    End Property
    Public Property VCutAlignment As Boolean
        Get
            Return _VCutAlignment
        End Get
        Set(value As Boolean)
            _VCutAlignment = value
        End Set
    End Property
    Public Property OvalOvercut As Double
        Get
            Return _OvalOvercut
        End Get
        Set(value As Double)
            _OvalOvercut = value
        End Set
    End Property
    ''' <summary>
    ''' Held as Object and used late-bound (pathgeo, position, largeVG), so these members are looked
    ''' up at run time. A template that lacks one of them fails at run time, not at compile time.
    ''' </summary>
    Private _ObjTemplate As Object
    Private _TemplateCode As String
    Private _Position As Point
    Private _Acceleration As Double
    Private _Speed As Double
    Private _LiftBlade As Boolean
    ''' <summary>
    ''' Kept in the same order as the template's pathgeo: index 0 is the bottom aperture and the
    ''' last index is the top one. The bounds fields below are taken from those two ends.
    ''' </summary>
    Private _Apertures As New List(Of Apertura)
    Private _MyType As String
    ''' <summary>
    ''' The *Real rectangles are in real (template) units, taken from GeoDraw. TopBounds and
    ''' BottomBounds are in canvas units, taken from GeoDrawVideo once Draw has run.
    ''' </summary>
    Private _TopBoundsReal As Rect
    Private _BottomBoundsReal As Rect
    Private _TopBounds As Rect
    Private _BottomBounds As Rect
    ''' <summary>
    ''' Clone assigns this same list instance to the copy, so both elements share it.
    ''' </summary>
    Private _Groups As New List(Of Integer)
    Private _VMirrored As Boolean
    Private _OMirrored As Boolean
    Private _RotationAngle As Double
    Private _isSelected As Boolean

    Public Property isSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            _isSelected = value
        End Set
    End Property
    ''' <summary>
    ''' Leaves _MyType as Nothing and the aperture list empty. Clone uses this constructor and then
    ''' fills every member itself.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Layers, CutTypes and Utensili are read in step with pathgeo by index, so each needs at least
    ''' as many entries as pathgeo has geometries. Apertures are numbered from 1: a pathgeo of three
    ''' geometries gives apertures 1, 2 and 3, built with Layers(0) to Layers(2).
    ''' </summary>
    Public Sub New(ByVal Template As Object, Layers As List(Of Short), CutTypes As List(Of EnumClass.TypeOfCut), Utensili As List(Of String))
        _MyType = ""
        Dim ind As Integer = 0
        _ObjTemplate = Template
        _Position = Template.position
        _TemplateCode = Template.GetType.Name
        ' Top bounds come from the last pathgeo geometry and bottom bounds from the first, so an
        ' empty pathgeo throws here. Video and real bounds start out equal; Draw later replaces
        ' the video ones.
        _TopBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds

        _TopBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds
        For Each el As PathGeometry In CType(_ObjTemplate.pathgeo, List(Of PathGeometry))
            Dim ap As New Apertura(el, Layers(ind), _ObjTemplate, CutTypes(ind), Utensili(ind), ind + 1)
            ' VB's Or evaluates both sides, so largeVG is read from the template even when the
            ' code is already V000 or TESTO.
            If TemplateCode.ToUpper = "V000" Or TemplateCode.ToUpper = "TESTO" Or ObjTemplate.largeVG Then
                ap.RedrawForCCW(1)
            Else
                ap.RedrawForCCW(2)
            End If
            _Apertures.Add(ap)
            ind += 1
        Next

        OriginalTopSize.Width = 100000000
        OriginalTopSize.Height = 100000000
        OriginalBottomSize.Width = 100000000
        OriginalBottomSize.Height = 100000000
    End Sub
    ''' <summary>
    ''' Does the same work as the constructor, but carries the CuttingGroup of the current first
    ''' aperture over to every new aperture. It does not touch OriginalTopSize, OriginalBottomSize
    ''' or _MyType.
    ''' </summary>
    Public Overridable Sub ReBuild(Template As Object, Layers As List(Of Short), CutTypes As List(Of EnumClass.TypeOfCut), Utensili As List(Of String))
        Dim ind As Integer = 0
        _ObjTemplate = Template
        _Position = Template.position
        _TemplateCode = Template.GetType.Name
        _TopBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds

        _TopBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds
        ' Must be read before Clear, and it needs an existing aperture at index 0. An element with
        ' no apertures throws here.
        Dim gruppoDiTaglio As String = _Apertures.Item(0).CuttingGroup
        _Apertures.Clear()
        For Each el As PathGeometry In CType(_ObjTemplate.pathgeo, List(Of PathGeometry))
            Dim ap As New Apertura(el, Layers(ind), _ObjTemplate, CutTypes(ind), Utensili(ind), ind + 1)
            If TemplateCode.ToUpper = "V000" Or TemplateCode.ToUpper = "TESTO" Or ObjTemplate.largeVG Then
                ap.RedrawForCCW(1)
            Else
                ap.RedrawForCCW(2)
            End If
            ap.CuttingGroup = gruppoDiTaglio
            _Apertures.Add(ap)
            ind += 1
        Next
    End Sub
    ''' <summary>
    ''' Refreshes the template, position and bounds, but keeps the existing apertures and only calls
    ''' RedrawForCut on each. Aperture geometry is not rebuilt from the new pathgeo.
    ''' </summary>
    Public Overridable Sub ReBuildForCut(Template As Object, Layers As List(Of Short), CutTypes As List(Of EnumClass.TypeOfCut), Utensili As List(Of String))
        _ObjTemplate = Template
        _Position = Template.position
        _TemplateCode = Template.GetType.Name
        _TopBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBounds = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds

        _TopBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(CType(_ObjTemplate.pathgeo, List(Of PathGeometry)).Count - 1).Bounds
        _BottomBoundsReal = CType(_ObjTemplate.pathgeo, List(Of PathGeometry))(0).Bounds
        For Each ap In _Apertures
            ap.RedrawForCut()
        Next
    End Sub
    ''' <summary>
    ''' The video geometry is rebuilt from the real geometry every time. When Rebuilded is set and
    ''' the template is not a V000, mirroring and then the stored rotation are
    ''' applied. On exit, TopBounds and bottomBounds hold video bounds.
    ''' </summary>
    Public Sub Draw(ByRef DrawCanvas As Canvas, RealXcanv As Double, RealYcanv As Double, Optional Rebuilded As Boolean = True)
        Dim gr As New DrawingGroup
        Dim DrawingImage As DrawingImage
        Dim ImageControl As Image

        ' Walks from the top aperture down to index 0. A DrawingGroup renders later children over
        ' earlier ones, so the bottom aperture ends up painted over the top one.
        For i As Integer = _Apertures.Count - 1 To 0 Step -1
            Dim ap = _Apertures(i)
            Dim temgr As New DrawingGroup
            ap.GeoDrawVideo.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(ap.GeoDraw.Geometry, DrawCanvas, RealXcanv, RealYcanv)
            temgr.Children.Add(ap.GeoDrawVideo)
            gr.Children.Add(temgr)
        Next
        gr.Opacity = 0.99
        ' Refreshes TopBounds from the new video geometry, so the mirror axes below are computed
        ' from the current canvas position.
        UpdatePositionAndBounds()

        If Not TemplateCode.ToUpper = "V000" And Rebuilded Then
            If _VMirrored Then
                ' The axis is the vertical midpoint of the top video bounds. For example, Top 10
                ' and Bottom 50 give 50 + (10 - 50) / 2 = 30.
                TrasformGeo.Mirror(gr, TopBounds.Bottom + (TopBounds.Top - TopBounds.Bottom) / 2, "Verticale")
            End If
            If _OMirrored Then
                ' The axis is the horizontal midpoint. For example, Left 20 and Right 80 give 20 +
                ' 60 / 2 = 50.
                TrasformGeo.Mirror(gr, TopBounds.Left + (TopBounds.Right - TopBounds.Left) / 2, "Orizzontale")
            End If
            ' Each aperture's GeoDraw is recomputed from its GeoDrawVideo, so the real geometry
            ' follows whatever the mirroring left in the video geometry. This runs before Rotate,
            ' which works from the video geometry.
            For i As Integer = _Apertures.Count - 1 To 0 Step -1
                Dim ap = _Apertures(i)
                ap.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(ap.GeoDrawVideo.Geometry, DrawCanvas, RealXcanv, RealYcanv)
            Next
            If _RotationAngle <> 0 Then
                Rotate(_RotationAngle)
            End If
        End If
        For Each gdaRruotare As DrawingGroup In gr.Children
        Next
        DrawingImage = New DrawingImage
        DrawingImage.Drawing = gr

        ImageControl = New Image
        ImageControl.Source = DrawingImage

        'Aggiungere l'Image al Canvas
        DrawCanvas.Children.Add(ImageControl)
        ' The image is placed from Position, not from the geometry bounds. Its top is the video Y
        ' of Position minus YVideoTop of the real top height.
        Canvas.SetLeft(ImageControl, FunzioniGrafiche.XVideo(_Position.X, DrawCanvas, RealXcanv))
        Canvas.SetTop(ImageControl, FunzioniGrafiche.YVideo(_Position.Y, DrawCanvas, RealYcanv) - FunzioniGrafiche.YVideoTop(TopBoundsreal.Height, DrawCanvas, RealYcanv))
        ' The video bounds are taken directly from the apertures here, overriding the values
        ' UpdatePositionAndBounds set earlier in this method.
        _TopBounds = _Apertures.Item(_Apertures.Count - 1).GeoDrawVideo.Bounds
        _BottomBounds = _Apertures.Item(0).GeoDrawVideo.Bounds
    End Sub
    ''' <summary>
    ''' Restyles every aperture for the current isSelected value, then recomputes the video geometry
    ''' from the real geometry. Nothing is added to the canvas here.
    ''' </summary>
    Public Sub redraw(DrawCanvas As Canvas, RealXCanv As Double, RealYCanv As Double)

        For i As Integer = _Apertures.Count - 1 To 0 Step -1
            Dim ap = _Apertures(i)

            ap.RedrawForSelection(Me.isSelected)
        Next
        For Each ap In _Apertures
            ap.GeoDrawVideo.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(ap.GeoDraw.Geometry, DrawCanvas, RealXCanv, RealYCanv)
        Next

    End Sub
    ''' <summary>
    ''' Same pattern as redraw, but restyles through RedrawWithColors.
    ''' </summary>
    Public Sub redrawWithColor(DrawCanvas As Canvas, RealXCanv As Double, RealYCanv As Double)
        For i As Integer = _Apertures.Count - 1 To 0 Step -1
            Dim ap = _Apertures(i)

            ap.RedrawWithColors()
        Next
        For Each ap In _Apertures
            ap.GeoDrawVideo.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(ap.GeoDraw.Geometry, DrawCanvas, RealXCanv, RealYCanv)
        Next

    End Sub
    ''' <summary>
    ''' A relative move in real units. It offsets every real geometry, adds the offset to Position
    ''' and pushes Position to the template; for example, Position (100,50) with Shift(10,-5)
    ''' becomes (110,45). Video geometry is not moved, so TopBounds and bottomBounds keep the old
    ''' canvas rectangles until the next Draw or redraw.
    ''' </summary>
    Public Sub Shift(ByVal x As Double, ByVal y As Double)
        For Each ap In _Apertures
            ap.GeoDraw.Geometry = TrasformGeo.AddValToPoint(ap.GeoDraw.Geometry, x, y)
        Next
        _Position.X += x
        _Position.Y += y
        _ObjTemplate.Position = _Position
        _TopBoundsReal = _Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds
        _BottomBoundsReal = _Apertures.Item(0).GeoDraw.Bounds
        _TopBounds = _Apertures.Item(_Apertures.Count - 1).GeoDrawVideo.Bounds
        _BottomBounds = _Apertures.Item(0).GeoDrawVideo.Bounds
    End Sub

    ''' <summary>
    ''' Rotates the video geometry about the centre of the top video bounds, then derives the real
    ''' geometry from the rotated video geometry rather than rotating it separately. RotateTransform
    ''' takes degrees. RotationAngle is not changed here, and UpdatePositionAndBounds then moves
    ''' Position to the top-left of the rotated top real bounds.
    ''' </summary>
    Public Sub Rotate(ByVal Ang As Double)
        Dim centerXr As Double = (_TopBoundsReal.Left + _TopBoundsReal.Right) / 2
        Dim centerYr As Double = (_TopBoundsReal.Top + _TopBoundsReal.Bottom) / 2
        Dim OrgAngle As RotateTransform = New RotateTransform(Ang, centerXr, centerYr)
        ' For example, TopBounds with Left 0, Right 200, Top 0 and Bottom 100 gives a pivot of
        ' (100,50).
        Dim centerX As Double = (_TopBounds.Left + _TopBounds.Right) / 2
        Dim centerY As Double = (_TopBounds.Top + _TopBounds.Bottom) / 2
        Dim CorentAngle As RotateTransform = New RotateTransform(Ang, centerX, centerY)

        For c As Integer = 0 To _Apertures.Count - 1
            Dim pg = _Apertures(c).GeoDrawVideo.Geometry
            _Apertures(c).GeoDrawVideo.Geometry = TrasformGeo.RotateGeometry(pg, CorentAngle)
            _Apertures(c).GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(_Apertures(c).GeoDrawVideo.Geometry, MyPassP.MyCanvas, MyPassP.Width, MyPassP.Height)
        Next
        UpdatePositionAndBounds()
    End Sub
    ''' <summary>
    ''' With OnCenterPass the centre is the video centre of the whole mat; otherwise it is the
    ''' centre of this pass's top video bounds. ObjTemplate must be a V000, or
    ''' DirectCast throws.
    ''' </summary>
    Public Sub Rotate(ByVal Ang As Double, MyPassp As Passepartout, OnCenterPass As Boolean)
        ' in questo caso la rotazione avverrà sulla centro del passapartout e non del passaggio 
        Dim WCmyPass As Double
        Dim HCmypass As Double
        ' Either pivot is in canvas units, because the rotation below is applied to GeoDrawVideo.
        If OnCenterPass Then
            ' The real centre of the mat is converted to canvas units; a 500 by 400 mat pivots on
            ' the canvas image of (250,200).
            WCmyPass = FunzioniGrafiche.XVideo(MyPassp.Width / 2, MyPassp.MyCanvas, MyPassp.Width)
            HCmypass = FunzioniGrafiche.YVideo(MyPassp.Height / 2, MyPassp.MyCanvas, MyPassp.Height)
        Else
            WCmyPass = (_TopBounds.Left + _TopBounds.Right) / 2
            HCmypass = (_TopBounds.Top + _TopBounds.Bottom) / 2
        End If
        Dim CorentAngle As RotateTransform = New RotateTransform(Ang, WCmyPass, HCmypass)

        For c As Integer = 0 To _Apertures.Count - 1
            Dim pg = _Apertures(c).GeoDrawVideo.Geometry
            _Apertures(c).GeoDrawVideo.Geometry = TrasformGeo.RotateGeometry(pg, CorentAngle)
            _Apertures(c).GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(_Apertures(c).GeoDrawVideo.Geometry, MyPassp.MyCanvas, MyPassp.Width, MyPassp.Height)
            ' Each rotated aperture is cloned into the template's PathGeo at the same index. A
            ' cloned WPF geometry is a separate object, so later edits to the aperture do not
            ' reach the template.
            DirectCast(ObjTemplate, V000).PathGeo(c) = _Apertures(c).GeoDraw.Geometry.Clone
            Dim myWidth = DirectCast(ObjTemplate, V000).Width
            DirectCast(ObjTemplate, V000).Width = DirectCast(ObjTemplate, V000).Height
            DirectCast(ObjTemplate, V000).Height = myWidth
        Next

        UpdatePositionAndBounds()
    End Sub
    ''' <summary>
    ''' An absolute move: the offset is the target minus the current Position. For example, Position
    ''' (30,40) with MoveTo(100,100) shifts every real geometry by (70,60). As with Shift, video
    ''' bounds are read from video geometry that has not moved.
    ''' </summary>
    Public Sub MoveTo(ByVal x As Double, ByVal y As Double)
        Dim xDest As Double = x - Position.X
        Dim yDest As Double = y - Position.Y
        For Each ap In _Apertures
            ap.GeoDraw.Geometry = TrasformGeo.AddValToPoint(ap.GeoDraw.Geometry, xDest, yDest)
        Next
        _Position.X = x
        _Position.Y = y
        _ObjTemplate.Position = _Position
        _TopBoundsReal = _Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds
        _BottomBoundsReal = _Apertures.Item(0).GeoDraw.Bounds
        _TopBounds = _Apertures.Item(_Apertures.Count - 1).GeoDrawVideo.Bounds
        _BottomBounds = _Apertures.Item(0).GeoDrawVideo.Bounds
    End Sub
    ''' <summary>
    ''' When the top real geometry has a non-empty area, Position becomes the top-left of its bounds
    ''' and the template is updated. Otherwise, for a single line with zero width or height, both
    ''' are derived from the first figure's start point and its first segment, which must be a
    ''' LineSegment or the cast throws.
    ''' </summary>
    Public Sub UpdatePositionAndBounds()
        If _Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds <> Rect.Empty Then
            If _Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds.Width <> 0 Then
                If _Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds.Height <> 0 Then
                    _TopBoundsReal = _Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds
                    _BottomBoundsReal = _Apertures.Item(0).GeoDraw.Geometry.Bounds
                    _TopBounds = _Apertures.Item(_Apertures.Count - 1).GeoDrawVideo.Bounds
                    _BottomBounds = _Apertures.Item(0).GeoDrawVideo.Bounds
                    _Position.X = _TopBoundsReal.Left
                    _Position.Y = _TopBoundsReal.Top
                    _ObjTemplate.Position = _Position

                    Exit Sub
                End If
            End If
        End If
        ' The two X values are compared as strings after formatting with VSettings.FormatString.
        ' Values that format alike count as a vertical line, even if the raw doubles differ
        ' slightly.
        If Format(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).StartPoint.X, VSettings.FormatString) = Format(CType(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).Segments.Item(0), LineSegment).Point.X, VSettings.FormatString) Then
            ' The formatted string converts back to Double on assignment, so Position keeps only
            ' the precision that FormatString retains.
            _Position.X = Format(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).StartPoint.X, VSettings.FormatString)
            ' Position.Y takes the smaller of the two Y values. For example, start (50,120) and
            ' end (50,20) give Position (50,20).
            If CDbl(Format(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).StartPoint.Y, VSettings.FormatString)) > CDbl(Format(CType(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).Segments.Item(0), LineSegment).Point.Y, VSettings.FormatString)) Then
                _Position.Y = Format(CType(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).Segments.Item(0), LineSegment).Point.Y, VSettings.FormatString)
            Else
                _Position.Y = Format(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).StartPoint.Y, VSettings.FormatString)
            End If
            _ObjTemplate.Position = _Position
            ' The real top bounds get the width ConvertUM("mm", 0.0001) and a height equal to the
            ' line's length. With the example above, the height is 100.
            _TopBoundsReal = New Rect(New Point(_Position.X, _Position.Y), New Size(ConvertUM("mm", 0.0001), Math.Abs(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).StartPoint.Y - CType(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).Segments.Item(0), LineSegment).Point.Y)))
            ' The Rect(Size) constructor puts the rectangle at (0,0), so only its size carries
            ' information. The same holds for the video rectangles below.
            _BottomBoundsReal = New Rect(New Size(_TopBoundsReal.Width, _TopBoundsReal.Height))
            _TopBounds = New Rect(New Size(ConvertUM("mm", 0.0001), Math.Abs(CType(_Apertures.Item(_Apertures.Count - 1).GeoDrawVideo.Geometry, PathGeometry).Figures.Item(0).StartPoint.Y - CType(CType(_Apertures.Item(_Apertures.Count - 1).GeoDrawVideo.Geometry, PathGeometry).Figures.Item(0).Segments.Item(0), LineSegment).Point.Y)))
            _BottomBounds = New Rect(New Size(_TopBounds.Width, _TopBounds.Height))
        Else
            ' Any line whose X values format differently lands here, so Y is taken from the start
            ' point even when the line is sloped.
            _Position.Y = Format(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).StartPoint.Y, VSettings.FormatString)
            ' Position.X takes the smaller of the two X values. For example, start (200,70) and
            ' end (40,70) give Position (40,70).
            If CDbl(Format(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).StartPoint.X, VSettings.FormatString)) > CDbl(Format(CType(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).Segments.Item(0), LineSegment).Point.X, VSettings.FormatString)) Then
                _Position.X = Format(CType(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).Segments.Item(0), LineSegment).Point.X, VSettings.FormatString)
            Else
                _Position.X = Format(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).StartPoint.X, VSettings.FormatString)
            End If
            _ObjTemplate.Position = _Position
            _TopBoundsReal = New Rect(New Point(_Position.X, _Position.Y), New Size(Math.Abs(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).StartPoint.X - CType(CType(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry, PathGeometry).Figures.Item(0).Segments.Item(0), LineSegment).Point.X), ConvertUM("mm", 0.0001)))
            _BottomBoundsReal = New Rect(New Size(_TopBoundsReal.Width, _TopBoundsReal.Height))
            _TopBounds = New Rect(New Size(Math.Abs(CType(_Apertures.Item(_Apertures.Count - 1).GeoDrawVideo.Geometry, PathGeometry).Figures.Item(0).StartPoint.X - CType(CType(_Apertures.Item(_Apertures.Count - 1).GeoDrawVideo.Geometry, PathGeometry).Figures.Item(0).Segments.Item(0), LineSegment).Point.X), ConvertUM("mm", 0.0001)))
            _BottomBounds = New Rect(New Size(_TopBounds.Width, _TopBounds.Height))
        End If
    End Sub

    Public Property Groups As List(Of Integer)
        Get
            Return _Groups
        End Get
        Set(value As List(Of Integer))
            _Groups = value
        End Set
    End Property
    Public Property ObjTemplate As Object
        Get
            Return _ObjTemplate
        End Get
        Set(ByVal value As Object)
            _ObjTemplate = value
        End Set
    End Property
    Public Property TemplateCode As String
        Get
            Return _TemplateCode
        End Get
        Set(value As String)
            _TemplateCode = value
        End Set
    End Property
    Public Property Position As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Point)
            _Position = value
        End Set
    End Property
    Public Property Acceleration As Double
        Get
            Return _Acceleration
        End Get
        Set(ByVal value As Double)
            _Acceleration = value
        End Set
    End Property
    Public Property Speed As Double
        Get
            Return _Speed
        End Get
        Set(ByVal value As Double)
            _Speed = value
        End Set
    End Property
    Public Property VMirrored As Boolean
        Get
            Return _VMirrored
        End Get
        Set(ByVal value As Boolean)
            _VMirrored = value
        End Set
    End Property
    Public Property OMirrored As Boolean
        Get
            Return _OMirrored
        End Get
        Set(ByVal value As Boolean)
            _OMirrored = value
        End Set
    End Property
    Public Property LiftBlade As Boolean
        Get
            Return _LiftBlade
        End Get
        Set(ByVal value As Boolean)
            _LiftBlade = value
        End Set
    End Property
    Public Property Apertures As List(Of Apertura)
        Get
            Return _Apertures
        End Get
        Set(ByVal value As List(Of Apertura))
            _Apertures = value
        End Set
    End Property
    Public Property MyType As String
        Get
            Return _MyType
        End Get
        Set(ByVal value As String)
            _MyType = value
        End Set
    End Property
    Public Property TopBounds As Rect
        Get
            Return _TopBounds
        End Get
        Set(ByVal value As Rect)
            _TopBounds = value
        End Set
    End Property
    Public Property bottomBounds As Rect
        Get
            Return _BottomBounds
        End Get
        Set(ByVal value As Rect)
            _BottomBounds = value
        End Set
    End Property
    Public Property TopBoundsreal As Rect
        Get
            Return _TopBoundsReal
        End Get
        Set(ByVal value As Rect)
            _TopBoundsReal = value
        End Set
    End Property
    Public Property bottomBoundsreal As Rect
        Get
            Return _BottomBoundsReal
        End Get
        Set(ByVal value As Rect)
            _BottomBoundsReal = value
        End Set
    End Property
    Public Property RotationAngle As Double
        Get
            Return _RotationAngle
        End Get
        Set(Value As Double)
            ' Rounds to one decimal by formatting to a string and converting back. For example,
            ' 89.96 becomes "90.0", which is stored as 90.
            _RotationAngle = Format(Value, "0.0")
        End Set
    End Property
    ''' <summary>
    ''' This method and the two after it return one entry per aperture in aperture order, the shape
    ''' that the constructor and ReBuild read by index. Passing all three lists back into ReBuild
    ''' keeps each aperture's settings as long as the pathgeo count is unchanged.
    ''' </summary>
    Public Function GetListOfLayer() As List(Of Short)
        Dim lst As New List(Of Short)
        For Each ap In _Apertures
            lst.Add(ap.Layer)
        Next
        Return lst
    End Function
    Public Function GetListOfUtensili() As List(Of String)
        Dim lst As New List(Of String)
        For Each ap In _Apertures
            lst.Add(ap.UtensileCode)
        Next
        Return lst
    End Function
    Public Function GetListOfTypeOfCut() As List(Of EnumClass.TypeOfCut)
        Dim lst As New List(Of EnumClass.TypeOfCut)
        For Each ap In _Apertures
            lst.Add(ap.CutType)
        Next
        Return lst
    End Function
    ''' <summary>
    ''' Replaces the template's pathgeo with clones of the aperture geometries in aperture order, so
    ''' index 0 stays the bottom, and then pushes Position to the template.
    ''' </summary>
    Public Sub UpdateTemplateGeometry()
        ObjTemplate.pathgeo.clear()
        For i As Integer = 0 To _Apertures.Count - 1
            ObjTemplate.pathgeo.add(_Apertures(i).GeoDraw.Clone.Geometry)
        Next
        ObjTemplate.position = Position
    End Sub
    ''' <summary>
    ''' Walks from the top aperture down. When ForSelection is False, the isSelected state is
    ''' ignored and False is passed for both selection flags.
    ''' </summary>
    Public Sub Recolor(ForSelection As Boolean)
        For c As Integer = _Apertures.Count - 1 To 0 Step -1
            Dim ap As Apertura = _Apertures(c)
            If ForSelection Then
                ap.ReColor(CutIndex = -100, ForSelection, isSelected)
            Else
                ap.ReColor(CutIndex = -100, False, False)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rotates the whole mat about its origin: real geometry about (0,0), and video geometry about
    ''' the canvas image of real (0,0). Each aperture is then shifted back to positive coordinates
    ''' by an offset chosen from the angle.
    ''' </summary>
    Public Sub RotatePassepartout(Ang As Double, MyPassp As Passepartout)
        Dim WCmyPass As Double = 0
        Dim HCmypass As Double = 0

        ' Both pivot values are still 0 here, so the real rotation is about the origin.
        Dim CorentAngle As RotateTransform = New RotateTransform(Ang, WCmyPass, HCmypass)
        Dim wcAnzero As Double = FunzioniGrafiche.XVideo(0, MyPassp.MyCanvas, MyPassp.Width)
        Dim hcAnzero As Double = FunzioniGrafiche.YVideo(0, MyPassp.MyCanvas, MyPassp.Height)
        Dim CorenrAngleAnzero As RotateTransform = New RotateTransform(Ang, wcAnzero, hcAnzero)
        For i As Integer = 0 To _Apertures.Count - 1
            'per funzionare vanno traslate sempre dal punto 0

            Dim SpostaXa0r As Double
            Dim SpostaYa0r As Double
            Dim SpostaXa0v As Double
            Dim SpostaYa0v As Double

            ' For example, with Ang 90 and a mat 500 wide and 300 high, the real point (100,50)
            ' rotates to (-50,100), and the offset of Height 300 brings it to (250,100), inside
            ' the new 300-wide mat. Angles not listed leave all four offsets at zero, so the
            ' geometry is only rotated.
            Select Case Ang
                Case 0
                    SpostaXa0r = 0
                    SpostaYa0r = 0
                    SpostaXa0v = 0
                    SpostaYa0v = 0

                Case 90
                    SpostaXa0r = MyPassp.Height
                    SpostaYa0r = 0
                    SpostaXa0v = MyPassp.MyCanvas.Height
                    SpostaYa0v = 0

                Case 180
                    SpostaXa0r = MyPassp.Width
                    SpostaYa0r = MyPassp.Height
                    SpostaXa0v = MyPassp.MyCanvas.Width
                    SpostaYa0v = MyPassp.MyCanvas.Height

                ' A rotation of 270 or -90 maps (x,y) to (y,-x), so the mat's width is added back
                ' to Y.
                Case 270, -90
                    SpostaXa0r = 0
                    SpostaYa0r = MyPassp.Width
                    SpostaXa0v = 0
                    SpostaYa0v = MyPassp.MyCanvas.Width
            End Select
            'ruoto gli apertura visualizzati
            Dim DaRuotare = _Apertures(i).GeoDrawVideo.Geometry
            _Apertures(i).GeoDrawVideo.Geometry = TrasformGeo.RotateGeometry(DaRuotare, CorenrAngleAnzero)

            'poi li sposto a 0
            _Apertures(i).GeoDrawVideo.Geometry = TrasformGeo.AddValToPoint(_Apertures(i).GeoDrawVideo.Geometry, SpostaXa0v, SpostaYa0v)

            'lo aplico al pathgeo per primo
            DaRuotare = _Apertures(i).GeoDraw.Geometry
            _Apertures(i).GeoDraw.Geometry = TrasformGeo.RotateGeometry(DaRuotare, CorentAngle)
            'riposiziono nel template
            _Apertures(i).GeoDraw.Geometry = TrasformGeo.AddValToPoint(_Apertures(i).GeoDraw.Geometry, SpostaXa0r, SpostaYa0r)
            ' When the top real bounds are empty or have zero width or height, Position is first
            ' set from the formatted Left and Top of those bounds.
            If Not _Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds <> Rect.Empty OrElse (_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds.Width = 0 OrElse _Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds.Height = 0) Then
                Position = New Point(Format(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds.Left, VSettings.FormatString), Format(_Apertures.Item(_Apertures.Count - 1).GeoDraw.Geometry.Bounds.Top, VSettings.FormatString))
            End If
            ' Runs once per aperture, so the template's pathgeo and Position are rewritten on
            ' every iteration. Their final state is the one set in the last iteration.
            UpdateTemplateGeometry()
            UpdatePositionAndBounds()
        Next

    End Sub

    ''' <summary>
    ''' Passes are equal when they have the same rotation angle, the same number of apertures, and
    ''' matching figure points. Start and segment points are compared in millimetres rounded to 0.1.
    ''' Mirroring, tools and cut types are not compared. Every segment must be a LineSegment, or the
    ''' cast throws.
    ''' </summary>
    Public Function IsEqual(pel As PassElement) As Boolean
        If pel.RotationAngle <> _RotationAngle Then Return False
        If pel.Apertures.Count <> _Apertures.Count Then Return False
        For i As Integer = 0 To pel.Apertures.Count - 1

            ' Figure counts must match, aperture by aperture, in list order.
            If CType(pel.Apertures(i).GeoDraw.Geometry, PathGeometry).Figures.Count <> CType(_Apertures(i).GeoDraw.Geometry, PathGeometry).Figures.Count Then Return False
            For c As Integer = 0 To CType(pel.Apertures(i).GeoDraw.Geometry, PathGeometry).Figures.Count - 1
                Dim First As PathFigure = CType(pel.Apertures(i).GeoDraw.Geometry, PathGeometry).Figures(c)
                Dim Second As PathFigure = CType(_Apertures(i).GeoDraw.Geometry, PathGeometry).Figures(c)
                ' Rounding is to one decimal using Math.Round's default round-half-to-even. For
                ' example, 12.34 and 12.26 both become 12.3 and compare equal, and 12.25 becomes
                ' 12.2.
                Dim FP As New Point(Math.Round(Millimetri(First.StartPoint.X), 1), Math.Round(Millimetri(First.StartPoint.Y), 1))
                Dim SP As New Point(Math.Round(Millimetri(Second.StartPoint.X), 1), Math.Round(Millimetri(Second.StartPoint.Y), 1))
                If FP.Equals(SP) = False Then Return False
                ' Only the segment count of pel's figure drives this loop. The figure of this
                ' element must have at least as many segments, or indexing it throws.
                For cd As Integer = 0 To First.Segments.Count - 1
                    FP = New Point(Math.Round(Millimetri(CType(First.Segments(cd), LineSegment).Point.X), 1), Math.Round(Millimetri(CType(First.Segments(cd), LineSegment).Point.Y), 1))
                    SP = New Point(Math.Round(Millimetri(CType(Second.Segments(cd), LineSegment).Point.X), 1), Math.Round(Millimetri(CType(Second.Segments(cd), LineSegment).Point.Y), 1))
                    If FP.Equals(SP) = False Then Return False
                Next
            Next
        Next
        Return True
    End Function
    ''' <summary>
    ''' Each aperture is cloned through Apertura.Clone. Groups and ObjTemplate are assigned by
    ''' reference, so the copy shares its template and group list with this element. isSelected is
    ''' not copied, so the clone starts unselected.
    ''' </summary>
    Public Function Clone() As PassElement
        Dim pel As New PassElement
        pel.Acceleration = Me.Acceleration

        For Each ap In Me.Apertures
            pel.Apertures.Add(ap.Clone)
        Next

        pel.bottomBounds = Me.bottomBounds
        pel.bottomBoundsreal = Me.bottomBoundsreal
        pel.CutIndex = Me.CutIndex
        pel.Groups = Me.Groups
        pel.Id = Me.Id
        pel.LiftBlade = Me.LiftBlade
        pel.MyType = Me.MyType
        pel.ObjTemplate = Me.ObjTemplate
        pel.OMirrored = Me.OMirrored
        pel.OriginalBottomSize = Me.OriginalBottomSize
        pel.OriginalPosition = Me.OriginalPosition
        pel.OriginalTopSize = Me.OriginalTopSize
        pel.OvalOvercut = Me.OvalOvercut
        pel.Position = Me.Position
        ' Goes through the rounding setter again, which leaves an already rounded angle unchanged.
        pel.RotationAngle = Me.RotationAngle
        pel.Speed = Me.Speed
        pel.TemplateCode = Me.TemplateCode
        pel.TopBounds = Me.TopBounds
        pel.TopBoundsreal = Me.TopBoundsreal
        pel.VCutAlignment = Me.VCutAlignment
        pel.VMirrored = Me.VMirrored
        pel.Name = Me.Name
        Return pel
    End Function

End Class
