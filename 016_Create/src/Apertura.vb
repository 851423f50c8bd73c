' Holds one path of a cutting layout as a WPF GeometryDrawing and restyles it for different
' display modes. The constructor and the Redraw methods set the pen and, in most of them, the fill
' of _GeoDraw. They draw on the cut type, the layer number, the global colour theme and the global
' isBox flag. Each one ends by copying the result into _GeoDrawVideo with Clone, so that copy
' changes only when a Redraw method runs again. Layer opacity comes from getLayerTransparency, and
' GetGeoDrawForReal builds a separate drawing from the copy's geometry.
Imports System.Windows.Media

''' <summary>
''' Layer drives two things in every styling method: how many times the theme fill colour is
''' darkened, and which global opacity value is applied to pen and fill.
''' </summary>
Public Class Apertura

    ''' <summary>
    ''' The drawing every Redraw method edits in place; several methods cast its Geometry to
    ''' PathGeometry, so it must be one.
    ''' </summary>
    Private _GeoDraw As System.Windows.Media.GeometryDrawing
    ''' <summary>
    ''' A Clone of _GeoDraw taken at the end of each restyle; as a separate Freezable copy it does
    ''' not follow later edits to _GeoDraw until the next Redraw call.
    ''' </summary>
    Private _GeoDrawVideo As System.Windows.Media.GeometryDrawing
    ''' <summary>
    ''' Stored as Short although the Layer property exposes Integer; layers 1 to 9 map to opacity
    ''' settings, and the value also sets the number of darkening steps.
    ''' </summary>
    Private _Layer As Short
    ''' <summary>
    ''' Selects pen colour, dash style and whether the fill stays transparent in every styling
    ''' method.
    ''' </summary>
    Private _CutType As VStudioClass.EnumClass.TypeOfCut
    Private _UtensileCode As String
    Private _Number As Integer

    Property Acceleration As Double
    Property Speed As Double
    Property LiftBlade As Boolean
    Property CutIndex As Integer
    Property OvalOvercut As Double


    ''' <summary>
    ''' Leaves every field at its default, so _GeoDraw is Nothing until the GeoDraw property is set;
    ''' calling a Redraw method before that throws NullReferenceException.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Wraps PathGeo in a new GeometryDrawing and styles it with the same rules RedrawForPassStyle
    ''' applies later, so a colour rule changed in one place has to be changed in the other as well.
    ''' </summary>
    Public Sub New(ByVal PathGeo As System.Windows.Media.PathGeometry, ByVal LayerVal As Short, ByVal ModelVal As Object, ByVal CutTypeVal As VStudioClass.EnumClass.TypeOfCut, ByVal UtensileCodeVal As String, ByVal NumberVal As Integer)
        _Layer = LayerVal
        _GeoDraw = New System.Windows.Media.GeometryDrawing
        _GeoDraw.Geometry = PathGeo
        _CutType = CutTypeVal
        _UtensileCode = UtensileCodeVal
        _Number = NumberVal



        ' Fill stays True when no figure closes on itself; a True value selects the transparent
        ' brush below, and False lets a coloured fill be chosen.
        Dim Fill = True
        For Each pf As System.Windows.Media.PathFigure In PathGeo.Figures
            ' A figure counts as closed when its start point and the end of its last segment print
            ' the same with VSettings.FormatString, so points that differ only beyond that
            ' precision still match. The last segment must be a LineSegment and each figure needs
            ' at least one segment, or the cast or Item(-1) throws. One closed figure is enough to
            ' end the loop.
            If Format(pf.StartPoint.X, VSettings.FormatString) = Format(DirectCast(pf.Segments.Item(pf.Segments.Count - 1), System.Windows.Media.LineSegment).Point.X, VSettings.FormatString) And _
                Format(pf.StartPoint.Y, VSettings.FormatString) = Format(DirectCast(pf.Segments.Item(pf.Segments.Count - 1), System.Windows.Media.LineSegment).Point.Y, VSettings.FormatString) Then
                Fill = False
                Exit For
            End If
        Next

        ' In box mode the fill is always transparent, whatever the figures look like.
        If VariabiliGlobali.MyPassP.isBox Then
            Fill = True
        End If


        '-----------------Define the pen ---------------
        _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White), CostantiGlobali.PEN_SIZE)
        ' The white default pen is replaced for Marking here, and the ifs that follow replace it
        ' for ArrayLine, DrawLine, SlotCut and SAS_Create with dashed pens; the box-mode switch
        ' below runs last and overrides them.
        If _CutType = VStudioClass.EnumClass.TypeOfCut.Marking Then
            _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(FunzioniGrafiche.Hex2RGB("#4F060687")), CostantiGlobali.PEN_SIZE)
        End If


        If _CutType = VStudioClass.EnumClass.TypeOfCut.ArrayLine Then
            Dim pp As New Pen(New SolidColorBrush(Colors.Gray), CostantiGlobali.PEN_SIZE)
            pp.DashStyle = DashStyles.DashDotDot
            _GeoDraw.Pen = pp
        End If
        If _CutType = VStudioClass.EnumClass.TypeOfCut.DrawLine Then
            Dim pp As New Pen(New SolidColorBrush(Colors.DarkOrange), CostantiGlobali.PEN_SIZE)
            pp.DashStyle = DashStyles.Dash
            _GeoDraw.Pen = pp
        End If


        If _CutType = VStudioClass.EnumClass.TypeOfCut.SlotCut Then
            Dim pp As New Pen(New SolidColorBrush(Colors.White), CostantiGlobali.PEN_SIZE)
            pp.DashStyle = DashStyles.Dash
            _GeoDraw.Pen = pp
        End If

        ' SAS_Create gets a half-transparent grey dashed pen, matching the half-transparent grey
        ' fill chosen for it below.
        If _CutType = VStudioClass.EnumClass.TypeOfCut.SAS_Create Then
            Dim pp As New Pen(New SolidColorBrush(Color.FromArgb(125, 125, 125, 125)), CostantiGlobali.PEN_SIZE)
            pp.DashStyle = DashStyles.Dash
            _GeoDraw.Pen = pp
        End If

        ' Box mode replaces the pens chosen above with a solid colour per cut type; types not
        ' listed, such as SlotCut and SAS_Create, keep their earlier pen.
        If VariabiliGlobali.MyPassP.isBox Then
            Select Case _CutType
                Case VStudioClass.EnumClass.TypeOfCut.Normal
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Black), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.ColoredPen    ' "ColoredPen"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Brown), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.movePointTo      ' "movePointTo"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Orange), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.Marking           ' "Marking"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Blue), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.ArrayLine       ' "ArrayLine"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Red), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.DrawLine      ' "Draw line"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Magenta), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.Ghost    ' "Ghost"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Green), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.itemsCut1     ' "itemsCut1"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Yellow), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.CornerStop    ' "CornerStop"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Indigo), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.itemsCut2     ' "itemsCut2"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Cyan), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.itemsCut3    ' "itemsCut3"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Pink), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.smallMotion  ' "smallMotion"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 202, 172, 239)), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.bridging   ' "bridging"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 180, 180, 180)), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.arc   ' "arc"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Purple), CostantiGlobali.PEN_SIZE)
            End Select

        End If

        ' Marking, movePointTo, ArrayLine and DrawLine are always outlines. Because Fill is tested
        ' in this first condition, SAS_Create gets its half-transparent fill only when Fill is
        ' False.
        If _CutType = VStudioClass.EnumClass.TypeOfCut.Marking Or _CutType = VStudioClass.EnumClass.TypeOfCut.movePointTo Or _CutType = VStudioClass.EnumClass.TypeOfCut.ArrayLine Or _CutType = VStudioClass.EnumClass.TypeOfCut.DrawLine Or Fill Then
            _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent)
        ElseIf _CutType = VStudioClass.EnumClass.TypeOfCut.SAS_Create Then
            _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(125, 200, 200, 200))
        Else
            Dim c As System.Windows.Media.Color
            ' The theme colour is the base of the fill; a theme name outside these five leaves c
            ' at its default Color value.
            Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
                Case "GREEN"
                    c = FunzioniGrafiche.Hex2RGB("#FFB3CA27")
                Case "BLUE"
                    c = FunzioniGrafiche.Hex2RGB("#FF00ADFF")
                Case "RED"
                    c = FunzioniGrafiche.Hex2RGB("#FFE29A84")
                Case "WHITE"
                    c = Colors.Gainsboro
                Case "YELLOW"
                    c = Colors.Gold
            End Select
            ' Layer 1 ignores the theme and uses DarkGray.
            If _Layer = 1 Then
                _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.DarkGray)
            Else
                Dim max As Integer = _Layer
                For I As Integer = 1 To max
                    c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#003D3D3D"))
                    If I > 0 And I <= 3 Then
                        c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#000D0C0C"))
                        c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#000D0C0C"))
                    End If
                Next I
                _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(c)
            End If
        End If


        ' Opacity is set on both brushes before cloning so the video copy carries it. The
        ' DirectCast works because every pen built above uses a SolidColorBrush.
        DirectCast(_GeoDraw.Pen.Brush, System.Windows.Media.SolidColorBrush).Opacity = getLayerTransparency()
        _GeoDraw.Brush.Opacity = getLayerTransparency()
        ' Bevel joins cut off sharp corners instead of letting mitred points stick out past the
        ' path.
        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        ' Clone gives an independent copy, so callers holding GeoDrawVideo see no change until the
        ' next restyle.
        _GeoDrawVideo = _GeoDraw.Clone()
    End Sub

    ''' <summary>
    ''' In box mode this only refreshes the video copy. Otherwise only ColoredPen and arc paths are
    ''' restyled: mode 1 rebuilds pen and fill, and any other mode switches to a gray pen and keeps
    ''' the fill. Every non-box call then reapplies layer opacity and bevel joins and clones again.
    ''' </summary>
    Public Sub RedrawForCCW(ByVal mode As Integer)
        If VariabiliGlobali.MyPassP.isBox Then
            _GeoDrawVideo = _GeoDraw.Clone()
        Else
            If _CutType = VStudioClass.EnumClass.TypeOfCut.ColoredPen Or _CutType = VStudioClass.EnumClass.TypeOfCut.arc Then
                If mode = 1 Then
                    Dim Fill = True
                    ' Unlike the constructor, this test compares raw Double values, so endpoints
                    ' must match exactly; each figure still needs a last segment that is a
                    ' LineSegment.
                    For Each pf As System.Windows.Media.PathFigure In DirectCast(_GeoDraw.Geometry, System.Windows.Media.PathGeometry).Figures
                        If pf.StartPoint.X = DirectCast(pf.Segments.Item(pf.Segments.Count - 1), System.Windows.Media.LineSegment).Point.X And _
                            pf.StartPoint.Y = DirectCast(pf.Segments.Item(pf.Segments.Count - 1), System.Windows.Media.LineSegment).Point.Y Then
                            Fill = False
                            Exit For
                        End If
                    Next
                    ' The default pen here is gray rather than the constructor's white.
                    _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Gray), CostantiGlobali.PEN_SIZE)
                    If _CutType = VStudioClass.EnumClass.TypeOfCut.Marking Then
                        _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(Colors.DarkBlue), CostantiGlobali.PEN_SIZE)
                    End If
                    If _CutType = VStudioClass.EnumClass.TypeOfCut.ArrayLine Then
                        Dim pp As New Pen(New SolidColorBrush(Colors.Gray), CostantiGlobali.PEN_SIZE)
                        pp.DashStyle = DashStyles.DashDotDot
                        _GeoDraw.Pen = pp
                    End If
                    If _CutType = VStudioClass.EnumClass.TypeOfCut.SlotCut Then
                        Dim pp As New Pen(New SolidColorBrush(Colors.White), CostantiGlobali.PEN_SIZE)
                        pp.DashStyle = DashStyles.Dash
                        _GeoDraw.Pen = pp
                    End If

                    If _CutType = VStudioClass.EnumClass.TypeOfCut.Marking Or _CutType = VStudioClass.EnumClass.TypeOfCut.movePointTo Or _CutType = VStudioClass.EnumClass.TypeOfCut.ArrayLine Or Fill Then
                        _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent)
                    Else
                        Dim c As System.Windows.Media.Color
                        Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
                            Case "GREEN"
                                c = FunzioniGrafiche.Hex2RGB("#FFB3CA27")
                            Case "BLUE"
                                ' The BLUE theme starts from LightSkyBlue here instead of the
                                ' constructor's base colour.
                                c = Colors.LightSkyBlue
                            Case "RED"
                                c = FunzioniGrafiche.Hex2RGB("#FFE29A84")
                            Case "WHITE"
                                c = Colors.Gainsboro
                            Case "YELLOW"
                                c = Colors.Gold
                        End Select
                        If _Layer = 1 Then
                            _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.DarkGray)
                        Else
                            ' Layers at or above GetMaxLayer skip darkening and take a fixed
                            ' colour for each theme, replacing the base chosen above.
                            If _Layer >= FunzioniGeneriche.GetMaxLayer() Then
                                Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
                                    Case "GREEN"
                                        c = FunzioniGrafiche.Hex2RGB("#FFB0C81D")
                                    Case "BLUE"
                                        c = FunzioniGrafiche.Hex2RGB("#FF00ADFF")
                                    Case "RED"
                                        c = FunzioniGrafiche.Hex2RGB("#FFE29A84")
                                    Case "WHITE"
                                        c = Colors.Gainsboro
                                    Case "YELLOW"
                                        c = FunzioniGrafiche.Hex2RGB("#FFE0B509")
                                End Select
                            Else
                                ' This branch runs one step more than the constructor does. Layer
                                ' 2 runs 3 steps, giving 3 + 2*3 = 9 subtractions against the
                                ' constructor's 6.
                                Dim max As Integer = _Layer + 1
                                For I As Integer = 1 To max
                                    c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#003D3D3D"))
                                    If I > 0 And I <= 3 Then
                                        c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#000D0C0C"))
                                        c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#000D0C0C"))
                                    End If
                                Next I
                            End If
                            _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(c)
                        End If
                    End If

                    _GeoDrawVideo = _GeoDraw.Clone()
                Else
                    ' Modes other than 1 replace only the pen, so the fill from the last restyle
                    ' stays.
                    _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Gray), CostantiGlobali.PEN_SIZE)
                End If

            End If

            ' Reached for every cut type outside box mode, so types other than ColoredPen and arc
            ' keep their pen and fill but get fresh opacity values.
            DirectCast(_GeoDraw.Pen.Brush, System.Windows.Media.SolidColorBrush).Opacity = getLayerTransparency()
            _GeoDraw.Brush.Opacity = getLayerTransparency()
            _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
            _GeoDrawVideo = _GeoDraw.Clone()
        End If
    End Sub


    ''' <summary>
    ''' Draws the path as an outline whose colour starts from a fixed tint and darkens with the
    ''' layer. Layer 3 runs 3 steps of two subtractions each, six in all, and Layer 0 keeps the
    ''' tint. Layer opacity is not applied, so the pen is drawn at full opacity.
    ''' </summary>
    Public Sub RedrawForCut()
        Dim c As System.Windows.Media.Color
        c = FunzioniGrafiche.Hex2RGB("#FFEFA9A9")
        Dim max As Integer = _Layer
        For I As Integer = 1 To max
            c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#003D3D3D"))
            c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#003D3D3D"))
        Next I
        _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(c), CostantiGlobali.PEN_SIZE)
        _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent)

        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        _GeoDrawVideo = _GeoDraw.Clone()
    End Sub

    ''' <summary>
    ''' Returns a new drawing built on a clone of the video copy's geometry, leaving _GeoDraw and
    ''' _GeoDrawVideo as they are, so GeoDrawVideo must already be set.
    ''' </summary>
    Public Function GetGeoDrawForReal(Optional ByVal Path As String = "", Optional ByVal Transform As System.Windows.Media.RotateTransform = Nothing) As System.Windows.Media.GeometryDrawing

        Dim xy As New System.Windows.Media.GeometryDrawing
        xy.Geometry = Me.GeoDrawVideo.Geometry.Clone
        If Path <> "" Then
            ' Path must be an absolute URI or the Uri constructor throws; the image fills the
            ' shape with UniformToFill, may be rotated by Transform, and the outline is hidden by
            ' a transparent zero-width pen.
            Dim imag As New System.Windows.Media.Imaging.BitmapImage(New Uri(Path, UriKind.Absolute))
            Dim myBrush As New ImageBrush(imag)
            myBrush.Stretch = Stretch.UniformToFill
            If Transform IsNot Nothing Then myBrush.Transform = Transform
            xy.Brush = myBrush
            xy.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent), 0)
            xy.Pen.LineJoin = PenLineJoin.Bevel
        Else
            xy.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent)
            ' Only these six cut types get a pen here. The LineJoin line below is skipped when no
            ' pen was set.
            Select Case _CutType
                Case VStudioClass.EnumClass.TypeOfCut.Normal
                    ' Normal and ColoredPen use a fixed width of 3.5 rather than PEN_SIZE.
                    xy.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White), 3.5)
                Case VStudioClass.EnumClass.TypeOfCut.ColoredPen
                    xy.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Gray), 3.5)
                Case VStudioClass.EnumClass.TypeOfCut.movePointTo
                    xy.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.Marking
                    xy.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Gray), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.ArrayLine
                    xy.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Gray), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.DrawLine
                    xy.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Gray), CostantiGlobali.PEN_SIZE)
            End Select
            If xy.Pen IsNot Nothing Then xy.Pen.LineJoin = PenLineJoin.Bevel
        End If
        Return xy
    End Function

    ''' <summary>
    ''' Replaces only the pen with a white one; fill and fill opacity stay from the previous
    ''' styling, while the new pen is fully opaque and has WPF's default Miter join.
    ''' </summary>
    Public Sub RedrawForLine()
        '-----------------Define the pen ---------------
        _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White), CostantiGlobali.PEN_SIZE)
        _GeoDrawVideo = _GeoDraw.Clone()
    End Sub

    ''' <summary>
    ''' Replacing GeoDraw does not refresh GeoDrawVideo; a Redraw method has to run afterwards to
    ''' copy it.
    ''' </summary>
    Property GeoDraw() As System.Windows.Media.GeometryDrawing
        Get
            Return _GeoDraw
        End Get
        Set(value As System.Windows.Media.GeometryDrawing)
            _GeoDraw = value
        End Set
    End Property

    ''' <summary>
    ''' Normally written by the Redraw methods; GetGeoDrawForReal reads its geometry.
    ''' </summary>
    Property GeoDrawVideo() As System.Windows.Media.GeometryDrawing
        Get
            Return _GeoDrawVideo
        End Get
        Set(value As System.Windows.Media.GeometryDrawing)
            _GeoDrawVideo = value
        End Set
    End Property

    ''' <summary>
    ''' A new value takes effect only at the next Redraw call, not on the current drawings.
    ''' </summary>
    Property CutType() As VStudioClass.EnumClass.TypeOfCut
        Get
            Return _CutType
        End Get
        Set(value As VStudioClass.EnumClass.TypeOfCut)
            _CutType = value
        End Set
    End Property

    ''' <summary>
    ''' The value goes into a Short field, so values outside the Short range throw
    ''' OverflowException. As with CutType, the drawings change only at the next Redraw call.
    ''' </summary>
    Property Layer() As Integer
        Get
            Return _Layer
        End Get
        Set(value As Integer)
            _Layer = value
        End Set
    End Property

    Property UtensileCode() As String
        Get
            Return _UtensileCode
        End Get
        Set(value As String)
            _UtensileCode = value
        End Set
    End Property

    Property Number() As Integer
        Get
            Return _Number
        End Get
        Set(value As Integer)
            _Number = value
        End Set
    End Property

    ''' <summary>
    ''' Reapplies the constructor's styling to the current geometry, for use after CutType, Layer,
    ''' the theme or box mode change; the geometry must be a PathGeometry whose figures each end in
    ''' a LineSegment.
    ''' </summary>
    Public Sub RedrawForPassStyle()

        Dim Fill = True
        For Each pf As System.Windows.Media.PathFigure In DirectCast(_GeoDraw.Geometry, System.Windows.Media.PathGeometry).Figures
            ' Same formatted closed-figure test as the constructor: a single closed figure sets
            ' Fill to False and allows a coloured fill.
            If Format(pf.StartPoint.X, VSettings.FormatString) = Format(DirectCast(pf.Segments.Item(pf.Segments.Count - 1), System.Windows.Media.LineSegment).Point.X, VSettings.FormatString) And _
                Format(pf.StartPoint.Y, VSettings.FormatString) = Format(DirectCast(pf.Segments.Item(pf.Segments.Count - 1), System.Windows.Media.LineSegment).Point.Y, VSettings.FormatString) Then
                Fill = False
                Exit For
            End If
        Next

        If VariabiliGlobali.MyPassP.isBox Then
            Fill = True
        End If


        '-----------------Define the pen ---------------
        _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.White), CostantiGlobali.PEN_SIZE)
        If _CutType = VStudioClass.EnumClass.TypeOfCut.Marking Then
            _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(FunzioniGrafiche.Hex2RGB("#4F060687")), CostantiGlobali.PEN_SIZE)
        End If


        If _CutType = VStudioClass.EnumClass.TypeOfCut.ArrayLine Then
            Dim pp As New Pen(New SolidColorBrush(Colors.Gray), CostantiGlobali.PEN_SIZE)
            pp.DashStyle = DashStyles.DashDotDot
            _GeoDraw.Pen = pp
        End If
        If _CutType = VStudioClass.EnumClass.TypeOfCut.DrawLine Then
            Dim pp As New Pen(New SolidColorBrush(Colors.DarkOrange), CostantiGlobali.PEN_SIZE)
            pp.DashStyle = DashStyles.Dash
            _GeoDraw.Pen = pp
        End If


        If _CutType = VStudioClass.EnumClass.TypeOfCut.SlotCut Then
            Dim pp As New Pen(New SolidColorBrush(Colors.White), CostantiGlobali.PEN_SIZE)
            pp.DashStyle = DashStyles.Dash
            _GeoDraw.Pen = pp
        End If

        If _CutType = VStudioClass.EnumClass.TypeOfCut.SAS_Create Then
            Dim pp As New Pen(New SolidColorBrush(Color.FromArgb(125, 125, 125, 125)), CostantiGlobali.PEN_SIZE)
            pp.DashStyle = DashStyles.Dash
            _GeoDraw.Pen = pp
        End If

        ' As in the constructor, the solid box-mode colours override the pens set above.
        If VariabiliGlobali.MyPassP.isBox Then
            Select Case _CutType
                Case VStudioClass.EnumClass.TypeOfCut.Normal
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Black), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.ColoredPen    ' "ColoredPen"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Brown), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.movePointTo      ' "movePointTo"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Orange), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.Marking           ' "Marking"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Blue), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.ArrayLine       ' "ArrayLine"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Red), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.DrawLine      ' "Draw line"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Magenta), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.Ghost    ' "Ghost"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Green), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.itemsCut1     ' "itemsCut1"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Yellow), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.CornerStop    ' "CornerStop"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Indigo), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.itemsCut2     ' "itemsCut2"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Cyan), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.itemsCut3    ' "itemsCut3"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Pink), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.smallMotion  ' "smallMotion"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 202, 172, 239)), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.bridging   ' "bridging"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 180, 180, 180)), CostantiGlobali.PEN_SIZE)
                Case VStudioClass.EnumClass.TypeOfCut.arc   ' "arc"
                    _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Purple), CostantiGlobali.PEN_SIZE)
            End Select

        End If

        ' Same brush rules as the constructor: outline-only types and open paths stay transparent.
        If _CutType = VStudioClass.EnumClass.TypeOfCut.Marking Or _CutType = VStudioClass.EnumClass.TypeOfCut.movePointTo Or _CutType = VStudioClass.EnumClass.TypeOfCut.ArrayLine Or _CutType = VStudioClass.EnumClass.TypeOfCut.DrawLine Or Fill Then
            _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent)
        ElseIf _CutType = VStudioClass.EnumClass.TypeOfCut.SAS_Create Then
            _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(125, 200, 200, 200))
        Else
            Dim c As System.Windows.Media.Color
            Select Case VariabiliGlobali.VSettings.ColorTheme.ToUpper
                Case "GREEN"
                    c = FunzioniGrafiche.Hex2RGB("#FFB3CA27")
                Case "BLUE"
                    c = FunzioniGrafiche.Hex2RGB("#FF00ADFF")
                Case "RED"
                    c = FunzioniGrafiche.Hex2RGB("#FFE29A84")
                Case "WHITE"
                    c = Colors.Gainsboro
                Case "YELLOW"
                    c = Colors.Gold
            End Select
            If _Layer = 1 Then
                _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.DarkGray)
            Else
                ' Same darkening as the constructor. For example, Layer 3 gives 3 + 2*3 = 9
                ' subtractions.
                Dim max As Integer = _Layer
                For I As Integer = 1 To max
                    c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#003D3D3D"))
                    If I > 0 And I <= 3 Then
                        c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#000D0C0C"))
                        c = System.Windows.Media.Color.Subtract(c, FunzioniGrafiche.Hex2RGB("#000D0C0C"))
                    End If
                Next I
                _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(c)
            End If
        End If


        DirectCast(_GeoDraw.Pen.Brush, System.Windows.Media.SolidColorBrush).Opacity = getLayerTransparency()
        _GeoDraw.Brush.Opacity = getLayerTransparency()
        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        _GeoDrawVideo = _GeoDraw.Clone()
    End Sub

    ''' <summary>
    ''' Gives each listed cut type a solid pen colour and a transparent fill, whatever the theme or
    ''' the shape of the figures. Types not listed, such as SlotCut, keep their current pen, which
    ''' still gets the layer opacity.
    ''' </summary>
    Public Sub RedrawWithColors()

        Select Case _CutType
            Case VStudioClass.EnumClass.TypeOfCut.Normal
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Black), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.ColoredPen    ' "ColoredPen"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Brown), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.movePointTo      ' "movePointTo"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Orange), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.Marking           ' "Marking"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Blue), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.ArrayLine       ' "ArrayLine"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Red), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.DrawLine      ' "Draw line"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Magenta), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.Ghost    ' "Ghost"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Green), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.itemsCut1     ' "itemsCut1"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Yellow), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.CornerStop    ' "CornerStop"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Indigo), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.itemsCut2     ' "itemsCut2"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Cyan), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.itemsCut3    ' "itemsCut3"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Pink), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.smallMotion  ' "smallMotion"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 202, 172, 239)), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.bridging   ' "bridging"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 180, 180, 180)), CostantiGlobali.PEN_SIZE)
            Case VStudioClass.EnumClass.TypeOfCut.arc   ' "arc"
                _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Purple), CostantiGlobali.PEN_SIZE)
        End Select

        ' Needs _GeoDraw.Brush to be non-null, as left by an earlier restyle, because its opacity
        ' is set before the transparent brush replaces it.
        DirectCast(_GeoDraw.Pen.Brush, System.Windows.Media.SolidColorBrush).Opacity = getLayerTransparency()
        _GeoDraw.Brush.Opacity = getLayerTransparency()


        _GeoDraw.Brush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Transparent)
        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        _GeoDrawVideo = _GeoDraw.Clone()
    End Sub

    ''' <summary>
    ''' Black outline and transparent fill with layer opacity, the same for every cut type.
    ''' </summary>
    Public Sub RedrawWireFrame()
        _GeoDraw.Pen = New Pen(New SolidColorBrush(Colors.Black), CostantiGlobali.PEN_SIZE)
        _GeoDraw.Brush = New SolidColorBrush(Colors.Transparent)

        DirectCast(_GeoDraw.Pen.Brush, System.Windows.Media.SolidColorBrush).Opacity = getLayerTransparency()
        _GeoDraw.Brush.Opacity = getLayerTransparency()
        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        _GeoDrawVideo = _GeoDraw.Clone()
    End Sub

    ''' <summary>
    ''' Unselected paths get a DimGray pen faded by layer opacity. Selected ones get a Gold pen
    ''' twice PEN_SIZE wide with no opacity applied, so they stand out on every layer. Both end with
    ''' a transparent fill.
    ''' </summary>
    Public Sub RedrawForSelection(ByVal selected As Boolean)
        Dim Rgb As System.Windows.Media.Color
        If selected = False Then
            Rgb = System.Windows.Media.Colors.DimGray
            _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(Rgb), CostantiGlobali.PEN_SIZE)
            DirectCast(_GeoDraw.Pen.Brush, System.Windows.Media.SolidColorBrush).Opacity = getLayerTransparency()

            ' Needs an existing brush, since its opacity is written before the brush is replaced
            ' below.
            _GeoDraw.Brush.Opacity = getLayerTransparency()


        Else
            Rgb = System.Windows.Media.Colors.Gold
            _GeoDraw.Pen = New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(Rgb), CostantiGlobali.PEN_SIZE * 2)
        End If


        _GeoDraw.Brush = New SolidColorBrush(Colors.Transparent)

        _GeoDraw.Pen.LineJoin = PenLineJoin.Bevel
        _GeoDrawVideo = _GeoDraw.Clone()
    End Sub

    ''' <summary>
    ''' Returns the global opacity set for layers 1 to 9, or 1 when transparency is ignored. Any
    ''' other layer, including 0 and 10, falls out of the Select, so the function returns the Double
    ''' default of 0 and that path becomes invisible wherever the value is applied.
    ''' </summary>
    Private Function getLayerTransparency() As Double
        If VariabiliGlobali.IgnoraTrasparenza Then Return 1

        Select Case _Layer
            Case 1
                Return VariabiliGlobali.TraspL1
            Case 2
                Return VariabiliGlobali.TraspL2
            Case 3
                Return VariabiliGlobali.TraspL3
            Case 4
                Return VariabiliGlobali.TraspL4
            Case 5
                Return VariabiliGlobali.TraspL5
            Case 6
                Return VariabiliGlobali.TraspL6
            Case 7
                Return VariabiliGlobali.TraspL7
            Case 8
                Return VariabiliGlobali.TraspL8
            Case 9
                Return VariabiliGlobali.TraspL9
        End Select

    End Function

End Class
