' Holds one drawable cut path and restyles it by cut type, layer, selection state, working station
' and colour theme. The path is a WPF GeometryDrawing and comes with the machining parameters for
' that cut. Each constructor loads or receives a Setting object, stores the geometry and
' identifiers, picks a pen and fill, then clones the result into GeoDrawVideo. The Redraw methods
' repeat that styling and re-cloning, so both drawings match right after the call, while ReColor
' restyles the two side by side. BrakePerforating rewrites a slitting path into dashes through the
' private Perforating walker, and Clone duplicates the whole object around the same Setting
' instance.
Imports System.Windows
Imports VStudioClass
Public Class Apertura
    Public Property Acceleration As Double
    Public Property Speed As Double
    Public Property LiftBlade As Boolean
    Public Property CutIndex As Integer
    Public Property VCutAlignment As Boolean
    Public Property CuttingGroup As String = ""
    Public Property OvalOvercut As Double
    Public Property OriginalWhitoutAccessoy As Boolean
    Public Property LVG As Boolean
    Public Property TEXT As Boolean
    ''' <summary>
    ''' These defaults are only starting values; Clone carries each one to the duplicate unchanged.
    ''' </summary>
    Public Property Velocità As Double = -1
    Public Property VelocitàSfondamento As Double = -1
    Public Property VelocitàRotazione As Double = 1
    Public Property BottomOffset As Double = -1000
    Public Property BladeUpAngle As Double = -1000
    Public Property Overcut As Double = 0
    Public Property OffsetQuotaAria As Double = -1000

    ''' <summary>
    ''' _GeoDraw is the drawing the styling methods work on; _GeoDrawVideo is a separate copy,
    ''' usually replaced by _GeoDraw.Clone at the end of a restyle, so later edits to one don't
    ''' reach the other.
    ''' </summary>
    Private _GeoDraw As Media.GeometryDrawing
    Private _GeoDrawVideo As Media.GeometryDrawing
    Private _Layer As Short
    Private _CutType As EnumClass.TypeOfCut
    Private _UtensileCode As String
    Private _Number As Integer
    ''' <summary>
    ''' Supplies FormatString for the closed-figure test and ColorTheme for fills; Clone passes this
    ''' same instance to the duplicate.
    ''' </summary>
    Private VSettings As VStudioClass.Setting
    Private PathSettings As String

    ''' <summary>
    ''' Bare constructor used by Clone: it only resolves settings and leaves geometry, pens and
    ''' identifiers for the caller to assign.
    ''' </summary>
    Public Sub New(Optional vset As Setting = Nothing)
        If vset Is Nothing Then
            If System.Diagnostics.Debugger.IsAttached = True Then
                ' BaseDirectory normally ends in a backslash, which Remove(LastIndexOf("\"), 1)
                ' strips; under a debugger the folder is then climbed three levels, e.g.
                ' R\p\bin\Debug\ becomes R\p\bin\Debug, then R\p\bin, R\p and R, before
                ' VirtualApplicationPath is appended.
                PathSettings = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.AppDomain.CurrentDomain.BaseDirectory.Remove(System.AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)).FullName).FullName).FullName
                PathSettings += "\VirtualApplicationPath"
            Else
                ' Without a debugger the executable folder itself, minus its trailing backslash,
                ' is the settings root.
                PathSettings = System.AppDomain.CurrentDomain.BaseDirectory.Remove(System.AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)
            End If
            ' Settings are read from settings\settings.xml under the chosen root; a caller that
            ' passes vset skips reading this file.
            VSettings = New VStudioClass.Setting(PathSettings + "\settings\settings.xml")
        Else
            VSettings = vset
        End If

    End Sub
    ''' <summary>
    ''' Builds the working-view drawing: pen by cut type, fill by whether any figure is closed, by
    ''' colour theme and by layer depth.
    ''' </summary>
    Public Sub New(ByVal PathGeo As Media.PathGeometry, ByVal LayerVal As Short, ByVal ModelVal As Object, _
                   ByVal CutTypeVal As EnumClass.TypeOfCut, _
                   ByVal UtensileCodeVal As String, ByVal NumberVal As Integer, Optional vset As Setting = Nothing)
        If vset Is Nothing Then
            If System.Diagnostics.Debugger.IsAttached = True Then
                PathSettings = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.AppDomain.CurrentDomain.BaseDirectory.Remove(System.AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)).FullName).FullName).FullName
                PathSettings += "\VirtualApplicationPath"
            Else
                PathSettings = System.AppDomain.CurrentDomain.BaseDirectory.Remove(System.AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)
            End If
            VSettings = New VStudioClass.Setting(PathSettings + "\settings\settings.xml")
        Else
            VSettings = vset
        End If

        ' Fields are stored before styling because _CutType and _Layer drive the pen and fill
        ' choices below.
        _Layer = LayerVal
        _GeoDraw = New Media.GeometryDrawing
        _GeoDraw.Geometry = PathGeo
        _CutType = CutTypeVal
        _UtensileCode = UtensileCodeVal
        _Number = NumberVal

        ' IsMarcature stays True only if no figure closes on itself; one closed figure is enough
        ' to turn it False and allow a coloured fill.
        Dim IsMarcature As Boolean = True
        For Each fig As Media.PathFigure In PathGeo.Figures
            ' A figure counts as closed when its start point and the end of its last segment print
            ' identically through FormatString, so differences below that precision are ignored.
            ' Each figure needs at least one segment, and the last must be a LineSegment, or the
            ' index or the CType fails.
            If Format(fig.StartPoint.X, VSettings.FormatString) = Format(CType(fig.Segments(fig.Segments.Count - 1), Media.LineSegment).Point.X, VSettings.FormatString) And Format(fig.StartPoint.Y, VSettings.FormatString) = Format(CType(fig.Segments(fig.Segments.Count - 1), Media.LineSegment).Point.Y, VSettings.FormatString) Then
                IsMarcature = False
                Exit For
            End If
        Next

        ' Ghost, convex and leather slitting get distinctive pens, the last two dashed; every
        ' other cut type gets a plain white stroke.
        If _CutType = EnumClass.TypeOfCut.Ghost_Slitting Then
            _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(FunzioniESub.Hex2RGB("#4F060687")), PEN_SIZE)
        ElseIf _CutType = EnumClass.TypeOfCut.Convex_Slitting Then
            Dim pn As New Media.Pen(New Media.SolidColorBrush(Media.Colors.Gray), PEN_SIZE)
            pn.DashStyle = Media.DashStyles.DashDotDot
            _GeoDraw.Pen = pn
        ElseIf _CutType = EnumClass.TypeOfCut.Leather_Cut Then
            Dim pn As New Media.Pen(New Media.SolidColorBrush(Media.Colors.DarkOrange), PEN_SIZE)
            pn.DashStyle = Media.DashStyles.Dash
            _GeoDraw.Pen = pn
        Else
            _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.White), PEN_SIZE)
        End If
        ' Open paths and these four cut types are never filled, so only closed outlines of the
        ' other types show as solid areas.
        If _CutType = EnumClass.TypeOfCut.Ghost_Slitting Or _CutType = EnumClass.TypeOfCut.Drilling Or _CutType = EnumClass.TypeOfCut.Convex_Slitting Or _CutType = EnumClass.TypeOfCut.Leather_Cut Or IsMarcature Then
            _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
        Else
            Dim LayerColor As Media.Color

            ' The theme name is upper-cased before matching, so "green" and "Green" both select
            ' the first case.
            Select Case VSettings.ColorTheme.ToUpper
                Case "GREEN"
                    LayerColor = Hex2RGB("#FFB3CA27")
                Case "BLUE"
                    LayerColor = Media.Colors.LightSkyBlue
                Case "RED"
                    LayerColor = Hex2RGB("#FFE29A84")
                Case "WHITE"
                    LayerColor = Media.Colors.Gainsboro
                Case "YELLOW"
                    LayerColor = Media.Colors.Gold
            End Select

            ' Layer 1 always gets DarkGray whatever the theme; any other layer darkens the theme
            ' colour once per layer, so layer 3 is three steps darker, and layer 0 skips the loop
            ' and keeps the theme colour itself.
            If _Layer = 1 Then
                _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.DarkGray)
            Else
                For i As Integer = 1 To _Layer
                    ' The subtracted colour has a zero alpha part, so each step lowers red, green
                    ' and blue together while keeping the fill's opacity.
                    LayerColor = Media.Color.Subtract(LayerColor, Hex2RGB("#003D3D3D"))
                Next

                _GeoDraw.Brush = New Media.SolidColorBrush(LayerColor)
            End If
        End If
        ' Bevel joins clip sharp corners of the outline instead of extending them as miters.
        _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel

        ' The video copy is taken last so it carries the final pen, fill and join.
        _GeoDrawVideo = _GeoDraw.Clone

    End Sub

    ''' <summary>
    ''' Builds a drawing coloured by cut type with no fill, or solid black for crop marks; the
    ''' colour table is the one RedrawWithColors and the non-selection branch of ReColor use.
    ''' </summary>
    Public Sub New(ByVal PathGeo As Media.PathGeometry, ByVal LayerVal As Short, ByVal ModelVal As Object, _
                   ByVal CutTypeVal As EnumClass.TypeOfCut, _
                   ByVal UtensileCodeVal As String, ByVal NumberVal As Integer, ByVal CropMark As Boolean, Optional vset As Setting = Nothing)
        If vset Is Nothing Then
            If System.Diagnostics.Debugger.IsAttached = True Then
                PathSettings = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.AppDomain.CurrentDomain.BaseDirectory.Remove(System.AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)).FullName).FullName).FullName
                PathSettings += "\VirtualApplicationPath"
            Else
                PathSettings = System.AppDomain.CurrentDomain.BaseDirectory.Remove(System.AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)
            End If
            VSettings = New VStudioClass.Setting(PathSettings + "\settings\settings.xml")
        Else
            VSettings = vset
        End If
        
        _Layer = LayerVal
        _GeoDraw = New Media.GeometryDrawing
        _GeoDraw.Geometry = PathGeo
        _CutType = CutTypeVal
        _UtensileCode = UtensileCodeVal
        _Number = NumberVal

        If CropMark = True Then
            _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
            _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Black)
        Else
            Select Case _CutType
                Case EnumClass.TypeOfCut.None 'Semplice Taglio
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
                Case EnumClass.TypeOfCut.Cutting_Slitting
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Brown), PEN_SIZE)
                Case EnumClass.TypeOfCut.Creasing
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Orange), PEN_SIZE)
                Case EnumClass.TypeOfCut.Ghost_Slitting 'blue
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Blue), PEN_SIZE)
                Case EnumClass.TypeOfCut.Drilling 'red
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Red), PEN_SIZE)
                Case EnumClass.TypeOfCut.Convex_Slitting
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Magenta), PEN_SIZE)
                Case EnumClass.TypeOfCut.Leather_Cut
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Green), PEN_SIZE)
                Case EnumClass.TypeOfCut.Selection '#Yellow
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 226, 235, 15)), PEN_SIZE)
                Case EnumClass.TypeOfCut.Laser
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Indigo), PEN_SIZE)
                Case EnumClass.TypeOfCut.LaserMarking
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Cyan), PEN_SIZE)
                Case EnumClass.TypeOfCut.Plotter
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Pink), PEN_SIZE)
                Case EnumClass.TypeOfCut.DragKniefendControlledXY
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 202, 172, 239)), PEN_SIZE)
                Case EnumClass.TypeOfCut.MarkingPencil
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 180, 180, 180)), PEN_SIZE)
                ' Cut types not listed fall back to gray.
                Case Else
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Gray), PEN_SIZE)
            End Select
            _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
        End If
        _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel

        _GeoDrawVideo = _GeoDraw.Clone

    End Sub

    ''' <summary>
    ''' Restyles for machining by station: with SX or DX the pen is IndianRed when that station's
    ''' layer flag is set and LightGray otherwise; with any other station value it is IndianRed,
    ''' always with no fill.
    ''' </summary>
    Public Sub RedrawForCut(Optional ByVal Stazione As EnumClass.Stazioni = StazioneInesistente)
        Dim LayerColor As Media.Color = Hex2RGB("#FFEFA9A9")

        ' Each pass overwrites LayerColor, so the pass for i = _Layer decides the pen; with _Layer
        ' below 1 the loop is skipped and the initial colour from Hex2RGB is used.
        For i As Integer = 1 To _Layer
            If Stazione = EnumClass.Stazioni.SX Then
                ' The station flags are zero-based, hence i - 1: layer 1 reads entry 0.
                If LavorazioneShared._LayerDaLavorareSX(i - 1) Then
                    LayerColor = Media.Colors.IndianRed
                Else
                    LayerColor = Media.Colors.LightGray
                End If
            ElseIf Stazione = EnumClass.Stazioni.DX Then
                If LavorazioneShared._LayerDaLavorareDX(i - 1) Then
                    LayerColor = Media.Colors.IndianRed
                Else
                    LayerColor = Media.Colors.LightGray
                End If
            Else
                LayerColor = Media.Colors.IndianRed

            End If
        Next

        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(LayerColor), PEN_SIZE)
        _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
        _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel

        _GeoDrawVideo = _GeoDraw.Clone

    End Sub

    ''' <summary>
    ''' Gives the path a DarkBlue outline with no fill when Layer is 1 or more; with Layer 0 or less
    ''' the loop does not run and the initial colour from Hex2RGB stays.
    ''' </summary>
    Public Sub RedrawForPool()
        Dim LayerColor As Media.Color = Hex2RGB("#FFEFA9A9")

        For i As Integer = 1 To _Layer
            LayerColor = Media.Colors.DarkBlue
        Next

        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(LayerColor), PEN_SIZE)
        _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
        _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel

        _GeoDrawVideo = _GeoDraw.Clone

    End Sub

    ''' <summary>
    ''' Assigning GeoDraw does not refresh GeoDrawVideo; call one of the Redraw methods afterwards
    ''' if the two must match.
    ''' </summary>
    Public Property GeoDraw() As Media.GeometryDrawing
        Get
            Return _GeoDraw
        End Get
        Set(ByVal value As Media.GeometryDrawing)
            _GeoDraw = value
        End Set
    End Property

    Public Property GeoDrawVideo() As Media.GeometryDrawing
        Get
            Return _GeoDrawVideo
        End Get
        Set(ByVal value As Media.GeometryDrawing)
            _GeoDrawVideo = value
        End Set
    End Property

    Public Property CutType() As EnumClass.TypeOfCut
        Get
            Return _CutType
        End Get
        Set(ByVal value As EnumClass.TypeOfCut)
            _CutType = value
        End Set
    End Property

    Public Property Layer() As Integer
        Get
            Return _Layer
        End Get
        Set(ByVal value As Integer)
            _Layer = value
        End Set
    End Property

    Public Property UtensileCode() As String
        Get
            Return _UtensileCode
        End Get
        Set(ByVal value As String)
            _UtensileCode = value
        End Set
    End Property

    Public Property Number() As Integer
        Get
            Return _Number
        End Get
        Set(ByVal value As Integer)
            _Number = value
        End Set
    End Property

    ''' <summary>
    ''' Re-applies the working-view styling of the geometry constructor to the current geometry,
    ''' e.g. after CutType or Layer changed, then re-clones the video copy.
    ''' </summary>
    Public Sub RedrawForPassStyle()
        Dim IsMarcature As Boolean = True
        Dim LayerColor As Media.Color

        ' The geometry must be a PathGeometry here; the same closed-figure test as in the
        ' constructor then decides whether a fill is allowed.
        Dim geo As Media.PathGeometry = _GeoDraw.Geometry
        For Each fig As Media.PathFigure In geo.Figures
            If Format(fig.StartPoint.X, VSettings.FormatString) = Format(CType(fig.Segments(fig.Segments.Count - 1), Media.LineSegment).Point.X, VSettings.FormatString) And Format(fig.StartPoint.Y, VSettings.FormatString) = Format(CType(fig.Segments(fig.Segments.Count - 1), Media.LineSegment).Point.Y, VSettings.FormatString) Then
                IsMarcature = False
                Exit For
            End If
        Next

        ' White is set first and the later Ifs overwrite it; the three tests exclude each other,
        ' so the outcome equals the constructor's ElseIf chain.
        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.White), PEN_SIZE)
        If _CutType = EnumClass.TypeOfCut.Ghost_Slitting Then
            _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(FunzioniESub.Hex2RGB("#4F060687")), PEN_SIZE)
        End If
        If _CutType = EnumClass.TypeOfCut.Convex_Slitting Then
            Dim pn As New Media.Pen(New Media.SolidColorBrush(Media.Colors.Gray), PEN_SIZE)
            pn.DashStyle = Media.DashStyles.DashDotDot
            _GeoDraw.Pen = pn
        End If
        If _CutType = EnumClass.TypeOfCut.Leather_Cut Then
            Dim pn As New Media.Pen(New Media.SolidColorBrush(Media.Colors.DarkOrange), PEN_SIZE)
            pn.DashStyle = Media.DashStyles.Dash
            _GeoDraw.Pen = pn
        End If
        If _CutType = EnumClass.TypeOfCut.Ghost_Slitting Or _CutType = EnumClass.TypeOfCut.Drilling Or _CutType = EnumClass.TypeOfCut.Convex_Slitting Or _CutType = EnumClass.TypeOfCut.Leather_Cut Or IsMarcature Then
            _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
        Else

            Select Case VSettings.ColorTheme.ToUpper
                Case "GREEN"
                    LayerColor = Hex2RGB("#FFB3CA27")
                Case "BLUE"
                    LayerColor = Media.Colors.LightSkyBlue
                Case "RED"
                    LayerColor = Hex2RGB("#FFE29A84")
                Case "WHITE"
                    LayerColor = Media.Colors.Gainsboro
                Case "YELLOW"
                    LayerColor = Media.Colors.Gold
            End Select
            If _Layer = 1 Then
                _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.DarkGray)
            Else
                For i As Integer = 1 To _Layer
                    LayerColor = Media.Color.Subtract(LayerColor, Hex2RGB("#003D3D3D"))
                Next
                _GeoDraw.Brush = New Media.SolidColorBrush(LayerColor)
            End If
        End If
        _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel

        _GeoDrawVideo = _GeoDraw.Clone
    End Sub

    ''' <summary>
    ''' Turns a Ghost_Slitting path into dashes of CutLenght separated by gaps of SpaceLenght, in
    ''' place, and returns True; any other cut type or a length of zero or less returns False and
    ''' leaves the geometry untouched.
    ''' </summary>
    Public Function BrakePerforating(CutLenght As Double, SpaceLenght As Double) As Boolean
        If CutType = EnumClass.TypeOfCut.Ghost_Slitting And CutLenght > 0 And SpaceLenght > 0 Then
            Dim NewFiguresList As New List(Of Media.PathFigure)
            Dim NewFiguresListInside As New List(Of Media.PathFigure)
            ' Each figure is cut on its own, so the dash pattern restarts with a full dash at
            ' every figure's start point.
            For Each fig As Media.PathFigure In TryCast(GeoDraw.Geometry, Media.PathGeometry).Figures
                NewFiguresListInside.Clear()
                NewFiguresListInside = Perforating(fig, CutLenght, SpaceLenght)
                For Each f1 As Media.PathFigure In NewFiguresListInside
                    NewFiguresList.Add(f1)
                Next
            Next

            ' Figures are replaced on the existing PathGeometry, so _GeoDrawVideo, a separate
            ' clone, keeps the old solid path until a Redraw method re-clones it.
            TryCast(GeoDraw.Geometry, Media.PathGeometry).Figures.Clear()
            For Each fg As Media.PathFigure In NewFiguresList
                TryCast(GeoDraw.Geometry, Media.PathGeometry).Figures.Add(fg)
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Walks the figure as a polyline and emits alternating drawn and skipped stretches, carrying
    ''' the leftover length across vertices so a single dash can bend round a corner as several line
    ''' segments.
    ''' </summary>
    Private Function Perforating(pathOrg As Media.PathFigure, CutL As Double, SpaceL As Double) As List(Of Media.PathFigure)
        Dim pathList As New List(Of Media.PathFigure)
        Dim ptsList As New List(Of Point)

        ' Points are rounded to 5 decimals; only LineSegment end points are kept, so any other
        ' segment type is bridged by a straight hop to the next line end.
        ptsList.Add(New Point(Math.Round(pathOrg.StartPoint.X, 5), Math.Round(pathOrg.StartPoint.Y, 5)))

        For Each seg In pathOrg.Segments
            If TypeOf seg Is Media.LineSegment Then
                ptsList.Add(New Point(Math.Round(DirectCast(seg, Media.LineSegment).Point.X, 5), Math.Round(DirectCast(seg, Media.LineSegment).Point.Y, 5)))
            End If
        Next
        ' A figure with no line segments yields an empty list, so BrakePerforating drops it from
        ' the geometry.
        If ptsList.Count < 2 Then Return pathList

        Dim draw As Boolean = True
        ' segRem is what remains of the current dash or gap, and draw tells which of the two is
        ' active; a figure always starts with a full dash.
        Dim segRem As Double = CutL
        Dim curFig As Media.PathFigure = Nothing

        Dim prevPoint As Point = ptsList(0)

        For s As Integer = 1 To ptsList.Count - 1
            Dim p0 = prevPoint
            Dim p1 = ptsList(s)
            Dim dx = p1.X - p0.X
            Dim dy = p1.Y - p0.Y
            Dim len = Math.Sqrt(dx * dx + dy * dy)
            ' Edges of near-zero length would divide by zero when forming the unit vector, so they
            ' are skipped.
            If len <= 0.000001 Then Continue For
            Dim ux = dx / len
            Dim uy = dy / len
            Dim travelled = 0.0
            ' Example with CutL 3 and SpaceL 2 on one edge of length 11: dashes cover 0-3, 5-8 and
            ' 10-11 and gaps cover 3-5 and 8-10; the last dash is still open when the edge ends
            ' and is flushed after the loop.
            While travelled < len
                Dim stepLen = Math.Min(segRem, len - travelled)
                ' nextPt advances from p0, which moves forward on every step, not from the start
                ' of the edge.
                Dim nextPt = New Point(p0.X + ux * stepLen, p0.Y + uy * stepLen)
                If draw Then
                    ' A dash opens a new figure at the current position; during a gap nothing is
                    ' added but the position still advances.
                    If curFig Is Nothing Then
                        curFig = New Media.PathFigure()
                        curFig.StartPoint = p0
                    End If
                    curFig.Segments.Add(New Media.LineSegment(nextPt, True))
                End If
                travelled += stepLen
                p0 = nextPt
                segRem -= stepLen
                ' The tolerance absorbs floating-point leftovers so a finished dash or gap isn't
                ' followed by a near-zero one.
                If segRem <= 0.000001 Then
                    If draw AndAlso curFig IsNot Nothing AndAlso curFig.Segments.Count > 0 Then
                        pathList.Add(curFig)
                        curFig = Nothing
                    End If
                    ' Switching phase reloads segRem with the full length of the next dash or gap.
                    draw = Not draw
                    segRem = If(draw, CutL, SpaceL)
                End If
            End While
            prevPoint = p1
        Next

        ' Flushes a dash cut short by the end of the polyline; a trailing gap adds nothing.
        If draw AndAlso curFig IsNot Nothing AndAlso curFig.Segments.Count > 0 Then
            pathList.Add(curFig)
        End If

        ' Drops dashes whose start and first segment end coincide after
        ' LavorazioneShared.ConvertToMm and rounding to 6 decimals; only the first segment of each
        ' dash is tested.
        Dim toRemove As List(Of Media.PathFigure) = New List(Of Media.PathFigure)
        For Each clp As Media.PathFigure In pathList
            Dim startPtL = Math.Round(LavorazioneShared.ConvertToMm(clp.StartPoint.X), 6)
            Dim startPtR = Math.Round(LavorazioneShared.ConvertToMm(DirectCast(clp.Segments(0), Media.LineSegment).Point.X), 6)
            Dim startPtLy = Math.Round(LavorazioneShared.ConvertToMm(clp.StartPoint.Y), 6)
            Dim startPtRy = Math.Round(LavorazioneShared.ConvertToMm(DirectCast(clp.Segments(0), Media.LineSegment).Point.Y), 6)
            If startPtL = startPtR And startPtLy = startPtRy Then
                toRemove.Add(clp)
            End If
        Next

        ' Removal happens after the scan because a List can't be changed while For Each is
        ' iterating it.
        For Each tr As Media.PathFigure In toRemove
            pathList.Remove(tr)
        Next

        Return pathList
    End Function

    ''' <summary>
    ''' Copies every public setting and identifier into a new instance built around the same Setting
    ''' object. Both drawings are deep-copied through Freezable.Clone, so geometry edits on the
    ''' copy, such as BrakePerforating, don't reach this instance.
    ''' </summary>
    Public Function Clone() As Apertura
        Dim dup As New Apertura(VSettings)
        dup.Acceleration = Acceleration
        dup.Speed = Speed
        dup.LiftBlade = LiftBlade
        dup.CutIndex = CutIndex
        ' GeoDraw and GeoDrawVideo are cloned separately, so the duplicate keeps any difference
        ' ReColor has left between them.
        dup.GeoDraw = GeoDraw.Clone
        dup.GeoDrawVideo = GeoDrawVideo.Clone
        dup.Layer = Layer
        dup.CutType = CutType
        dup.UtensileCode = UtensileCode
        dup.Number = Number
        dup.CuttingGroup = CuttingGroup
        dup.VCutAlignment = VCutAlignment
        dup.OvalOvercut = OvalOvercut
        dup.LVG = LVG
        dup.TEXT = TEXT
        dup.OriginalWhitoutAccessoy = OriginalWhitoutAccessoy
        dup.Velocità = Velocità
        dup.VelocitàSfondamento = VelocitàSfondamento
        dup.VelocitàRotazione = VelocitàRotazione
        dup.BottomOffset = BottomOffset
        dup.BladeUpAngle = BladeUpAngle
        dup.Overcut = Overcut
        dup.OffsetQuotaAria = OffsetQuotaAria
        Return dup
    End Function

    ''' <summary>
    ''' Stroke width for every pen built here; selected outlines use twice it, 2.6. A class-level
    ''' Dim is Private, and its initializer runs before each constructor body, so the constructors
    ''' can use it.
    ''' </summary>
    Dim PEN_SIZE As Object = 1.3

    ''' <summary>
    ''' Restyles GeoDraw and GeoDrawVideo side by side without re-cloning, so each keeps its own
    ''' geometry. With ForSelection it uses the selection look, black or double-width yellow for
    ''' crop marks and DimGray or double-width Gold otherwise; without it, the cut-type palette of
    ''' the crop-mark constructor is used.
    ''' </summary>
    Public Sub ReColor(ByVal CropMark As Boolean, ByVal ForSelection As Boolean, Optional ByVal selected As Boolean = False)
        If ForSelection Then
            If CropMark = True Then
                If selected = False Then
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
                    _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Black)
                    _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
                    _GeoDrawVideo.Brush = New Media.SolidColorBrush(Media.Colors.Black)
                Else
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Yellow), PEN_SIZE * 2)
                    _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Yellow)
                    _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Yellow), PEN_SIZE * 2)
                    _GeoDrawVideo.Brush = New Media.SolidColorBrush(Media.Colors.Yellow)
                End If
                _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel
                _GeoDrawVideo.Pen.LineJoin = Media.PenLineJoin.Bevel
            Else
                Dim theColor As Media.Color
                If selected = False Then
                    theColor = Media.Colors.DimGray
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(theColor), PEN_SIZE)
                    _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(theColor), PEN_SIZE)
                Else
                    theColor = Media.Colors.Gold
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(theColor), PEN_SIZE * 2)
                    _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(theColor), PEN_SIZE * 2)
                End If

                _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
                _GeoDrawVideo.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
                _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel
                _GeoDrawVideo.Pen.LineJoin = Media.PenLineJoin.Bevel
            End If
        Else
            If CropMark = True Then
                _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
                _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Black)

                _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
                _GeoDrawVideo.Brush = New Media.SolidColorBrush(Media.Colors.Black)
            Else
                ' Each cut type writes the same colour to both drawings, so the two stay alike
                ' even though neither is cloned from the other.
                Select Case _CutType
                    Case EnumClass.TypeOfCut.None 'Semplice Taglio
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
                    Case EnumClass.TypeOfCut.Cutting_Slitting
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Brown), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Brown), PEN_SIZE)
                    Case EnumClass.TypeOfCut.Creasing
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Orange), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Orange), PEN_SIZE)
                    Case EnumClass.TypeOfCut.Ghost_Slitting 'blue
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Blue), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Blue), PEN_SIZE)
                    Case EnumClass.TypeOfCut.Drilling 'red
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Red), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Red), PEN_SIZE)
                    Case EnumClass.TypeOfCut.Convex_Slitting
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Magenta), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Magenta), PEN_SIZE)
                    Case EnumClass.TypeOfCut.Leather_Cut
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Green), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Green), PEN_SIZE)
                    Case EnumClass.TypeOfCut.Selection '#Yellow
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 226, 235, 15)), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 226, 235, 15)), PEN_SIZE)
                    Case EnumClass.TypeOfCut.Laser
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Indigo), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Indigo), PEN_SIZE)
                    Case EnumClass.TypeOfCut.LaserMarking
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Cyan), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Cyan), PEN_SIZE)
                    Case EnumClass.TypeOfCut.Plotter
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Pink), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Pink), PEN_SIZE)
                    Case EnumClass.TypeOfCut.DragKniefendControlledXY
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 202, 172, 239)), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 202, 172, 239)), PEN_SIZE)
                    Case EnumClass.TypeOfCut.MarkingPencil
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 180, 180, 180)), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 180, 180, 180)), PEN_SIZE)
                    Case Else 'Grey
                        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Gray), PEN_SIZE)
                        _GeoDrawVideo.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Gray), PEN_SIZE)
                End Select

                _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
                _GeoDrawVideo.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
            End If


            ' New Pen objects start with the default miter join, so the bevel is set again after
            ' the pens are replaced.
            _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel
            _GeoDrawVideo.Pen.LineJoin = Media.PenLineJoin.Bevel

        End If

    End Sub

    ''' <summary>
    ''' Replaces GeoDrawVideo with a fresh clone of GeoDraw, dropping any separate styling or
    ''' geometry it had; GeoDraw itself is left unchanged.
    ''' </summary>
    Public Sub RedrawForCCW(ByVal mode As Integer)

        _GeoDrawVideo = _GeoDraw.Clone

    End Sub

    ''' <summary>
    ''' Sets a double-width white outline (2.6) and keeps the current fill, then re-clones the video
    ''' copy.
    ''' </summary>
    Public Sub RedrawForLine()
        _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.White), PEN_SIZE * 2)
        _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel
        _GeoDrawVideo = _GeoDraw.Clone

    End Sub

    ''' <summary>
    ''' Selection styling applied to GeoDraw only and then re-cloned; unlike ReColor, this also
    ''' brings GeoDrawVideo's geometry back in line with GeoDraw.
    ''' </summary>
    Public Sub RedrawForSelection(ByVal selected As Boolean, Optional ByVal CropMark As Boolean = False)
        If CropMark = True Then
            If selected = False Then
                _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
                _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Black)
            Else
                _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Yellow), PEN_SIZE * 2)
                _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Yellow)
            End If
            _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel
            _GeoDrawVideo = _GeoDraw.Clone
        Else
            Dim theColor As Media.Color
            If selected = False Then
                theColor = Media.Colors.DimGray
                _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(theColor), PEN_SIZE)
            Else
                theColor = Media.Colors.Gold
                _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(theColor), PEN_SIZE * 2)
            End If

            _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
            _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel
            _GeoDrawVideo = _GeoDraw.Clone
        End If


    End Sub

    ''' <summary>
    ''' Colours by cut type with no fill, or solid black for crop marks, matching the crop-mark
    ''' constructor, then re-clones the video copy.
    ''' </summary>
    Public Sub RedrawWithColors(Optional ByVal CropMark As Boolean = False)
        If CropMark = True Then
            _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
            _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Black)
        Else

            Select Case _CutType
                Case EnumClass.TypeOfCut.None 'Semplice Taglio
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Black), PEN_SIZE)
                Case EnumClass.TypeOfCut.Cutting_Slitting
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Brown), PEN_SIZE)
                Case EnumClass.TypeOfCut.Creasing
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Orange), PEN_SIZE)
                Case EnumClass.TypeOfCut.Ghost_Slitting 'blue
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Blue), PEN_SIZE)
                Case EnumClass.TypeOfCut.Drilling 'red
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Red), PEN_SIZE)
                Case EnumClass.TypeOfCut.Convex_Slitting
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Magenta), PEN_SIZE)
                Case EnumClass.TypeOfCut.Leather_Cut
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Green), PEN_SIZE)
                Case EnumClass.TypeOfCut.Selection '#Yellow
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 226, 235, 15)), PEN_SIZE)
                Case EnumClass.TypeOfCut.Laser
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Indigo), PEN_SIZE)
                Case EnumClass.TypeOfCut.LaserMarking
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Cyan), PEN_SIZE)
                Case EnumClass.TypeOfCut.Plotter
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Pink), PEN_SIZE)
                Case EnumClass.TypeOfCut.DragKniefendControlledXY
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 202, 172, 239)), PEN_SIZE)
                Case EnumClass.TypeOfCut.MarkingPencil
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Color.FromArgb(255, 180, 180, 180)), PEN_SIZE)
                Case Else 'Grey
                    _GeoDraw.Pen = New Media.Pen(New Media.SolidColorBrush(Media.Colors.Gray), PEN_SIZE)
            End Select
            _GeoDraw.Brush = New Media.SolidColorBrush(Media.Colors.Transparent)
        End If
        _GeoDraw.Pen.LineJoin = Media.PenLineJoin.Bevel

        _GeoDrawVideo = _GeoDraw.Clone

    End Sub

    ''' <summary>
    ''' Returns the part of UtensileCode before the first dash, e.g. "AB-12-3" gives "AB"; a code
    ''' without a dash is returned whole.
    ''' </summary>
    Public Function UtensileCodeCodeBase() As String
        Return Split(UtensileCode, "-")(0)
    End Function

End Class
