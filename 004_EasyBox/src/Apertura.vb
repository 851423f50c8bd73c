' Holds one cut path as a WPF GeometryDrawing together with its machining settings (speed,
' acceleration, blade lift, layer, cut type, tool code, number). Two drawings are kept: the Redraw
' methods restyle _GeoDraw and then replace _GeoDrawVideo with a fresh clone of it, so after any
' Redraw call both look the same. ReColor instead restyles both drawings in place, side by side,
' without re-cloning. The pen colour encodes the cut type, the layer depth, the selection state or
' crop-mark mode. Clone copies every setting and clones both drawings, so the copy can be restyled
' without touching the source.
Imports System.Windows.Media

''' <summary>
''' A cut path plus the attributes needed to draw and machine it; every restyle goes through the pen
''' and brush of the two GeometryDrawing fields.
''' </summary>
Public Class Apertura
    Public Property Acceleration As Double
    Public Property Speed As Double
    Public Property LiftBlade As Boolean
    Public Property CutIndex As Integer
    ''' <summary>
    ''' Main drawing; every Redraw method styles this one first and derives _GeoDrawVideo from it.
    ''' </summary>
    Private _GeoDraw As GeometryDrawing
    ''' <summary>
    ''' Second drawing; kept as a separate object so that restyling one never changes the other's
    ''' pen or brush.
    ''' </summary>
    Private _GeoDrawVideo As GeometryDrawing
    Private _Layer As Short
    ''' <summary>
    ''' Chooses the pen colour in the constructor, RedrawWithColors and ReColor; changing it through
    ''' CutType has no visible effect until one of those runs again.
    ''' </summary>
    Private _CutType As VStudioClass.EnumClass.TypeOfCut
    Private _UtensileCode As String
    Private _Number As Integer
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so a new instance always has a value to
    ''' compare or copy.
    ''' </summary>
    Public Property CuttingGroup As String = ""
    Public Property OvalOvercut As Double

    ''' <summary>
    ''' Leaves both drawings Nothing; Clone relies on this and assigns them in its initializer.
    ''' Calling a Redraw method or ReColor before GeoDraw is set ends in a NullReferenceException.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Wraps PathGeo in a new GeometryDrawing and gives its pen the colour of the cut type; any
    ''' type not listed falls to Case Else and is drawn gray.
    ''' </summary>
    Public Sub New(PathGeo As Windows.Media.PathGeometry, LayerVal As Short, ModelVal As Object, CutTypeVal As VStudioClass.EnumClass.TypeOfCut, UtensileCodeVal As String, NumberVal As Integer)
        _Layer = LayerVal
        _GeoDraw = New GeometryDrawing
        _GeoDraw.Geometry = PathGeo
        _CutType = CutTypeVal
        _UtensileCode = UtensileCodeVal
        _Number = NumberVal
        Select Case _CutType
            Case VStudioClass.EnumClass.TypeOfCut.Normal
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Black), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.InternalNormal
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Brown), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.ExternalNormal
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Orange), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.Overcut
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Blue), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.InternalOvercut
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Red), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.ExternalOvercut
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Magenta), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.Native
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Green), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.InternalNative
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 226, 235, 15)), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.ExternalNative
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Indigo), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.Cuff
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Cyan), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.Balconette
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Pink), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.ExtOvalCut
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 202, 172, 239)), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.IntOvalCut
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 180, 180, 180)), PEN_SIZE)
            Case Else
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Gray), PEN_SIZE)
        End Select
        ' A transparent brush keeps closed paths unfilled, so only the outline shows.
        _GeoDraw.Brush = New SolidColorBrush(Colors.Transparent)
        ' Set here on the freshly created pen, before the clone is taken, so both drawings get
        ' bevelled corners.
        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        ' Cloning after all styling is finished makes the second drawing an independent copy that
        ' already matches.
        _GeoDrawVideo = _GeoDraw.Clone
    End Sub

    ''' <summary>
    ''' Only resyncs the second drawing from the current _GeoDraw; no pen, brush or geometry is
    ''' changed.
    ''' </summary>
    Public Sub RedrawForCCW(mode As Integer)
        _GeoDrawVideo = _GeoDraw.Clone
    End Sub
    ''' <summary>
    ''' Colours the pen by layer depth: the start colour loses the Hex2RGB("#003D3D3D") value twice
    ''' per layer, so layer 2 means four subtractions and a darker stroke than layer 1. A layer of 0
    ''' or less skips the loop and keeps the start colour.
    ''' </summary>
    Public Sub RedrawForCut()
        Dim DaColorare As Color
        DaColorare = Hex2RGB("#FFEFA9A9")
        For i = 1 To _Layer
            DaColorare = Color.Subtract(DaColorare, Hex2RGB("#003D3D3D"))
            DaColorare = Color.Subtract(DaColorare, Hex2RGB("#003D3D3D"))
        Next
        ' A new pen replaces the cut-type pen, so RedrawWithColors is needed to get the type
        ' palette back.
        _GeoDraw.Pen = New Pen(New SolidColorBrush(DaColorare), PEN_SIZE)
        _GeoDraw.Brush = New SolidColorBrush(Colors.Transparent)
        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        _GeoDrawVideo = _GeoDraw.Clone
    End Sub
    ''' <summary>
    ''' Selected paths get a gold pen at twice the width; unselected ones get dim gray at normal
    ''' width. Both end with a transparent brush and a matching clone.
    ''' </summary>
    Public Sub RedrawForSelection(selected As Boolean)
        Dim DaColorare As Color
        If selected = False Then
            DaColorare = Colors.DimGray
            _GeoDraw.Pen = New Pen(New SolidColorBrush(DaColorare), PEN_SIZE)
        Else
            DaColorare = Colors.Gold
            _GeoDraw.Pen = New Pen(New SolidColorBrush(DaColorare), PEN_SIZE * 2)
        End If

        _GeoDraw.Brush = New SolidColorBrush(Colors.Transparent)
        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        _GeoDrawVideo = _GeoDraw.Clone
    End Sub
    ''' <summary>
    ''' Reapplies the same cut-type palette as the constructor from the current _CutType. This
    ''' undoes the layer, selection or line styling and picks up a CutType changed since
    ''' construction.
    ''' </summary>
    Public Sub RedrawWithColors()
        Select Case _CutType
            Case VStudioClass.EnumClass.TypeOfCut.Normal
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Black), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.InternalNormal
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Brown), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.ExternalNormal
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Orange), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.Overcut
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Blue), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.InternalOvercut
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Red), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.ExternalOvercut
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Magenta), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.Native
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Green), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.InternalNative
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 226, 235, 15)), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.ExternalNative
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Indigo), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.Cuff
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Cyan), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.Balconette
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Pink), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.ExtOvalCut
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 202, 172, 239)), PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.IntOvalCut
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 180, 180, 180)), PEN_SIZE)
            Case Else
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Gray), PEN_SIZE)
        End Select
        _GeoDraw.Brush = New SolidColorBrush(Colors.Transparent)
        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        _GeoDrawVideo = _GeoDraw.Clone
    End Sub
    ''' <summary>
    ''' White pen at double width. The brush is left as it was, so a fill set earlier (for example
    ''' by ReColor in crop-mark mode) stays visible.
    ''' </summary>
    Public Sub RedrawForLine()
        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.White), PEN_SIZE * 2)
        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        _GeoDrawVideo = _GeoDraw.Clone
    End Sub

    ''' <summary>
    ''' Assigning a drawing here does not touch GeoDrawVideo; the two differ until the next Redraw
    ''' call.
    ''' </summary>
    Public Property GeoDraw As GeometryDrawing
        Get
            Return _GeoDraw
        End Get
        Set(value As GeometryDrawing)
            _GeoDraw = value
        End Set
    End Property
    Public Property GeoDrawVideo As GeometryDrawing
        Get
            Return _GeoDrawVideo
        End Get
        Set(value As GeometryDrawing)
            _GeoDrawVideo = value
        End Set
    End Property

    Public Property CutType As VStudioClass.EnumClass.TypeOfCut
        Get
            Return _CutType
        End Get
        Set(value As VStudioClass.EnumClass.TypeOfCut)
            _CutType = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as Short: the setter's CShort throws an OverflowException for values outside -32768
    ''' to 32767.
    ''' </summary>
    Public Property Layer As Integer
        Get
            Return _Layer
        End Get
        Set(value As Integer)
            _Layer = CShort(value)
        End Set
    End Property

    Public Property UtensileCode As String
        Get
            Return _UtensileCode
        End Get
        Set(value As String)
            _UtensileCode = value
        End Set
    End Property

    Public Property Number As Integer
        Get
            Return _Number
        End Get
        Set(value As Integer)
            _Number = value
        End Set
    End Property

    ''' <summary>
    ''' Restyles both drawings in place, without cloning, so any difference in geometry between them
    ''' is kept. ForSelection picks selection styling over cut-type styling. CropMark draws a filled
    ''' shape instead of an outline. selected only matters when ForSelection is True.
    ''' </summary>
    Public Sub ReColor(CropMark As Boolean, ForSelection As Boolean, Optional selected As Boolean = False)
        If ForSelection Then
            ' Crop marks are filled as well as stroked: black when not selected, yellow at double
            ' width when selected.
            If CropMark = True Then
                If selected = False Then
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Black), PEN_SIZE)
                    _GeoDraw.Brush = New SolidColorBrush(Colors.Black)
                    _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Black), PEN_SIZE)
                    _GeoDrawVideo.Brush = New SolidColorBrush(Colors.Black)
                Else
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Yellow), PEN_SIZE * 2)
                    _GeoDraw.Brush = New SolidColorBrush(Colors.Yellow)
                    _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Yellow), PEN_SIZE * 2)
                    _GeoDrawVideo.Brush = New SolidColorBrush(Colors.Yellow)
                End If
                _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
                _GeoDrawVideo.Pen.LineJoin = PenLineJoin.Bevel
            Else
                ' Same dim gray / gold scheme as RedrawForSelection, but written to both drawings
                ' directly.
                Dim DaColorare As Color
                If selected = False Then
                    DaColorare = Colors.DimGray
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(DaColorare), PEN_SIZE)
                    _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(DaColorare), PEN_SIZE)
                Else
                    DaColorare = Colors.Gold
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(DaColorare), PEN_SIZE * 2)
                    _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(DaColorare), PEN_SIZE * 2)
                End If
                _GeoDraw.Brush = New SolidColorBrush(Colors.Transparent)
                _GeoDrawVideo.Brush = New SolidColorBrush(Colors.Transparent)
                _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
                _GeoDrawVideo.Pen.LineJoin = PenLineJoin.Bevel
            End If
        Else
            ' Outside selection mode a crop mark is always solid black, whatever its cut type.
            If CropMark = True Then
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Black), PEN_SIZE)
                _GeoDraw.Brush = New SolidColorBrush(Colors.Black)
                _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Black), PEN_SIZE)
                _GeoDrawVideo.Brush = New SolidColorBrush(Colors.Black)
            Else
                ' Same cut-type palette as the constructor, with each pen created separately for
                ' both drawings so they never share a Pen object.
                Select Case _CutType
                    Case VStudioClass.EnumClass.TypeOfCut.Normal
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Black), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Black), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.InternalNormal
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Brown), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Brown), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.ExternalNormal
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Orange), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Orange), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.Overcut
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Blue), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Blue), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.InternalOvercut
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Red), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Red), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.ExternalOvercut
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Magenta), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Magenta), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.Native
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Green), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Green), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.InternalNative
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 226, 235, 15)), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 226, 235, 15)), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.ExternalNative
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Indigo), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Indigo), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.Cuff
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Cyan), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Cyan), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.Balconette
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Pink), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Pink), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.ExtOvalCut
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 202, 172, 239)), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 202, 172, 239)), PEN_SIZE)
                    Case VStudioClass.EnumClass.TypeOfCut.IntOvalCut
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 180, 180, 180)), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 180, 180, 180)), PEN_SIZE)
                    Case Else
                        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Gray), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Pen(New SolidColorBrush(Colors.Gray), PEN_SIZE)
                End Select
                _GeoDraw.Brush = New SolidColorBrush(Colors.Transparent)
                _GeoDrawVideo.Brush = New SolidColorBrush(Colors.Transparent)
            End If
            ' Reached by both crop-mark and cut-type paths, so every pen set in this branch gets
            ' bevelled corners.
            _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
            _GeoDrawVideo.Pen.LineJoin = PenLineJoin.Bevel
        End If
    End Sub
    ''' <summary>
    ''' Builds the copy through the parameterless constructor and property setters; the
    ''' GeometryDrawing Clone gives new drawings, so restyling the copy leaves this instance
    ''' unchanged. Throws if GeoDraw or GeoDrawVideo is Nothing. Layer passes back through its
    ''' CShort setter, which always fits because the value came from a Short.
    ''' </summary>
    Public Function Clone() As Apertura
        Return New Apertura With {
            .Acceleration = Me.Acceleration,
            .Speed = Me.Speed,
            .LiftBlade = Me.LiftBlade,
            .CutIndex = Me.CutIndex,
            .GeoDraw = Me.GeoDraw.Clone,
            .GeoDrawVideo = Me.GeoDrawVideo.Clone,
            .Layer = Me.Layer,
            .CutType = Me.CutType,
            .UtensileCode = Me.UtensileCode,
            .Number = Me.Number,
            .CuttingGroup = Me.CuttingGroup,
            .OvalOvercut = Me.OvalOvercut
        }
    End Function

End Class
