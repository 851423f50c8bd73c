' Turns a string in a named font, or a ready geometry, into outline contours and keeps them with
' their size and position so they can later be resized, moved and copied. Each constructor fills
' PathGeo with either one geometry or two: inner contours first, outer contours last. Redraw and
' Scale depend on that order: they transform the last entry, then give entry 0, when there is one
' besides it, the same scale and the same offset. After Redraw or Scale, Width and Height follow
' the last entry, while InitialWidth and InitialHeight keep the size measured at construction.
' clone copies every property and clones each geometry.
Imports System.Windows
Imports System.IO
Imports System.Windows.Media
Imports System.Globalization

Public Class Testo

    ' Create passes AlignType.Left where this version takes FontFam: Left is 0, the plain split of
    ' outer and inner contours.
    Public Enum AlignType
        Left = 0
    End Enum

    ''' <summary>
    ''' Current bounding width of the last PathGeo entry. Redraw divides the requested width by it
    ''' to get its horizontal scale factor.
    ''' </summary>
    Private _width As Double
    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            _width = value
        End Set
    End Property
    ''' <summary>
    ''' Current bounding height of the last PathGeo entry, the denominator of Redraw's vertical
    ''' factor.
    ''' </summary>
    Private _height As Double
    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            _height = value
        End Set
    End Property
    ''' <summary>
    ''' Top-left of the geometry's bounds at construction. Scale and the default form of Redraw move
    ''' the outer contours back to this point, and only Redraw with an explicit origin changes it.
    ''' </summary>
    Private _Position As Point
    Public Property Position() As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Point)
            _Position = value
        End Set
    End Property
    ''' <summary>
    ''' Holds one entry, or two with the inner contours at index 0 and the outer ones at the last
    ''' index. Redraw and Scale choose entries by that position.
    ''' </summary>
    Private _PathGeo As New List(Of PathGeometry)
    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property
    ''' <summary>
    ''' Each constructor adds a single 0. This class only copies the values in clone.
    ''' </summary>
    Private _Distances As New List(Of Double)
    Public Property Distances() As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(ByVal value As List(Of Double))
            _Distances = value
        End Set
    End Property
    ''' <summary>
    ''' fv and the read-only Testo property read the same field, so clone restores Testo by setting
    ''' fv.
    ''' </summary>
    Private _Testo As String
    Public Property fv() As String
        Get
            Return _Testo
        End Get
        Set(ByVal value As String)
            _Testo = value
        End Set
    End Property
    ' Create reads the text as Testo.
    Public ReadOnly Property Testo() As String
        Get
            Return _Testo
        End Get
    End Property
    Private _NomeFont As String
    Public Property NomeFont() As String
        Get
            Return _NomeFont
        End Get
        Set(ByVal value As String)
            _NomeFont = value
        End Set
    End Property
    ''' <summary>
    ''' Size right after construction. Redraw and Scale never touch InitialWidth and InitialHeight,
    ''' so they keep the original size after any resize.
    ''' </summary>
    Private _InitialWidth As Double
    Public Property InitialWidth() As Double
        Get
            Return _InitialWidth
        End Get
        Set(ByVal value As Double)
            _InitialWidth = value
        End Set
    End Property
    Private _InitialHeight As Double
    Public Property InitialHeight() As Double
        Get
            Return _InitialHeight
        End Get
        Set(ByVal value As Double)
            _InitialHeight = value
        End Set
    End Property
    Private _DimensioneFont As Double
    Public Property DimensioneFont() As Double
        Get
            Return _DimensioneFont
        End Get
        Set(ByVal value As Double)
            _DimensioneFont = value
        End Set
    End Property
    ''' <summary>
    ''' Cuttable starts True and WithParameters, LargeVG and UseSeXSeY start False. This class never
    ''' reads these four flags and only copies them in clone.
    ''' </summary>
    Private _WithParameters As Boolean = False
    Public Property WithParameters() As Boolean
        Get
            Return _WithParameters
        End Get
        Set(ByVal value As Boolean)
            _WithParameters = value
        End Set
    End Property
    Private _Cuttable As Boolean = True
    Public Property Cuttable() As Boolean
        Get
            Return _Cuttable
        End Get
        Set(ByVal value As Boolean)
            _Cuttable = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the FontFam argument. The value 2 keeps the contours whole instead of splitting them
    ''' into inner and outer contours.
    ''' </summary>
    Private _FontFamily As Integer
    Public Property FontFamily() As Integer
        Get
            Return _FontFamily
        End Get
        Set(ByVal value As Integer)
            _FontFamily = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the InternalMod argument. Only -1 keeps the inner contours, as a separate first entry
    ''' of PathGeo.
    ''' </summary>
    Private _InternalMode As Integer
    Public Property InternalMode() As Integer
        Get
            Return _InternalMode
        End Get
        Set(ByVal value As Integer)
            _InternalMode = value
        End Set
    End Property
    Private _LargeVG As Boolean = False
    Public Property LargeVG() As Boolean
        Get
            Return _LargeVG
        End Get
        Set(ByVal value As Boolean)
            _LargeVG = value
        End Set
    End Property
    Private _UseSeXSeY As Boolean = False
    Public Property UseSeXSeY() As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(ByVal value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property
    ''' <summary>
    ''' Leaves PathGeo empty so that clone can fill it. Redraw or Scale on an instance that is still
    ''' empty would index -1 and throw.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Builds the outline from text using the caller's flattening tolerance. The next constructor
    ''' runs the same steps but takes the tolerance from the settings file.
    ''' </summary>
    Public Sub New(ByVal tolleranza As Double, ByVal DimensionVal As Double, ByVal Ox As Double, ByVal Oy As Double, ByVal TestoVal As String, ByVal FontVal As String, ByVal FontFam As Integer, ByVal InternalMod As Integer)
        Varie.CreaPathSettings()
        Dim path As String = Varie.pathsettings & "\settings\settings.xml"

        Dim p As New PartialSetting(path)

        ' Lays the text out at em size DimensionVal with a fixed en-US culture and left-to-right
        ' flow, rather than the current culture.
        Dim formattedText As FormattedText = New FormattedText(TestoVal, CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, New Typeface(FontVal), DimensionVal, Brushes.Black)
        ' BuildGeometry puts the text origin at (0,0). Flattening replaces every curve with
        ' straight segments that stay within the tolerance, so a smaller tolerance gives more
        ' points. ToleranceType.Absolute makes the tolerance a distance in the geometry's own
        ' units.
        Dim pathgeoTesto As PathGeometry = formattedText.BuildGeometry(New Point(0, 0)).GetFlattenedPathGeometry(tolleranza, ToleranceType.Absolute)

        ' The four TrasformGeo calls run in this fixed order, and the bounds are read only after
        ' the last one. The stored size and position therefore describe the final geometry, not
        ' the raw text outline.
        pathgeoTesto = TrasformGeo.ToLineSegment(pathgeoTesto)
        pathgeoTesto = TrasformGeo.MoveTo00(pathgeoTesto)
        pathgeoTesto = TrasformGeo.AddValToPoint(pathgeoTesto, Ox, Oy)
        pathgeoTesto = TrasformGeo.MirrorYAxisGeometry(pathgeoTesto)
        _width = pathgeoTesto.Bounds.Width
        _height = pathgeoTesto.Bounds.Height
        _InitialWidth = _width
        _InitialHeight = _height
        _Position = pathgeoTesto.Bounds.TopLeft
        _Testo = TestoVal
        _NomeFont = FontVal
        _DimensioneFont = DimensionVal

        'AGGIUNGO AI CONTORNI ESTERNI I CONTORNI INTERNI 

        Dim PathGeoNew As New PathGeometry
        Dim PathGeoInterno As New PathGeometry
        Dim PathIntersection As New PathGeometry
        Dim PathCheck As New PathGeometry

        ' Each figure is tested against every other figure. If any single other figure's fill
        ' fully contains it, it is an inner contour; otherwise it is an outer one, and the search
        ' stops at the first container. For "o", the counter lies inside the ring and becomes
        ' inner while the ring stays outer. For "i", neither the dot nor the stem contains the
        ' other, so both are outer. An island lying inside a hole is also inner, since the
        ' outermost ring's fill contains it.
        If FontFam <> 2 Then
            Dim isInside As Boolean = False
            For i As Integer = 0 To pathgeoTesto.Figures.Count - 1
                isInside = False
                ' PathCheck and PathIntersection are reused for every pair, so each is cleared
                ' before it takes the one figure being compared. A leftover figure would change
                ' the filled area under test.
                PathCheck.Figures.Clear()
                PathCheck.Figures.Add(pathgeoTesto.Figures(i))
                For z As Integer = 0 To pathgeoTesto.Figures.Count - 1
                    If i <> z Then
                        PathIntersection.Figures.Clear()
                        PathIntersection.Figures.Add(pathgeoTesto.Figures(z))
                        If PathIntersection.FillContainsWithDetail(PathCheck) = IntersectionDetail.FullyContains Then
                            PathGeoInterno.Figures.Add(pathgeoTesto.Figures(i))
                            isInside = True
                            Exit For
                        End If
                    End If
                Next
                If isInside = False Then
                    PathGeoNew.Figures.Add(pathgeoTesto.Figures(i))
                End If
            Next
            ' Inner contours are kept only when there are any and InternalMod is -1; otherwise
            ' they are dropped. The outer set is added after them in every case, which puts it at
            ' the last index that Redraw and Scale read.
            If PathGeoInterno.Figures.Count > 0 And InternalMod = -1 Then
                PathGeo.Add(PathGeoInterno)
            End If
            PathGeo.Add(PathGeoNew)
        Else
            ' FontFam 2 skips the split and keeps all contours in a single entry.
            PathGeo.Add(pathgeoTesto)
        End If
        InternalMode = InternalMod
        FontFamily = FontFam
        Distances.Add(0)
    End Sub
    ''' <summary>
    ''' Same steps as the constructor above, except the flattening tolerance is 0.04 divided by the
    ''' settings' ConvertFactor. With a ConvertFactor of 4, the tolerance is 0.01.
    ''' </summary>
    Public Sub New(ByVal DimensionVal As Double, ByVal Ox As Double, ByVal Oy As Double, ByVal TestoVal As String, ByVal FontVal As String, ByVal FontFam As Integer, ByVal InternalMod As Integer)
        Varie.CreaPathSettings()
        Dim path As String = Varie.pathsettings & "\settings\settings.xml"

        Dim p As New PartialSetting(path)

        Dim formattedText As FormattedText = New FormattedText(TestoVal, CultureInfo.GetCultureInfo("en-us"), FlowDirection.LeftToRight, New Typeface(FontVal), DimensionVal, Brushes.Black)
        Dim pathgeoTesto As PathGeometry = formattedText.BuildGeometry(New Point(0, 0)).GetFlattenedPathGeometry(0.04 / p.ConvertFactor, ToleranceType.Absolute)

        pathgeoTesto = TrasformGeo.ToLineSegment(pathgeoTesto)
        pathgeoTesto = TrasformGeo.MoveTo00(pathgeoTesto)
        pathgeoTesto = TrasformGeo.AddValToPoint(pathgeoTesto, Ox, Oy)
        pathgeoTesto = TrasformGeo.MirrorYAxisGeometry(pathgeoTesto)
        _width = pathgeoTesto.Bounds.Width
        _height = pathgeoTesto.Bounds.Height
        _InitialWidth = _width
        _InitialHeight = _height
        _Position = pathgeoTesto.Bounds.TopLeft
        _Testo = TestoVal
        _NomeFont = FontVal
        _DimensioneFont = DimensionVal

        'AGGIUNGO AI CONTORNI ESTERNI I CONTORNI INTERNI 

        Dim PathGeoNew As New PathGeometry
        Dim PathGeoInterno As New PathGeometry
        Dim PathIntersection As New PathGeometry
        Dim PathCheck As New PathGeometry

        If FontFam <> 2 Then
            Dim isInside As Boolean = False
            For i As Integer = 0 To pathgeoTesto.Figures.Count - 1
                isInside = False
                PathCheck.Figures.Clear()
                PathCheck.Figures.Add(pathgeoTesto.Figures(i))
                For z As Integer = 0 To pathgeoTesto.Figures.Count - 1
                    If i <> z Then
                        PathIntersection.Figures.Clear()
                        PathIntersection.Figures.Add(pathgeoTesto.Figures(z))
                        If PathIntersection.FillContainsWithDetail(PathCheck) = IntersectionDetail.FullyContains Then
                            PathGeoInterno.Figures.Add(pathgeoTesto.Figures(i))
                            isInside = True
                            Exit For
                        End If
                    End If
                Next
                If isInside = False Then
                    PathGeoNew.Figures.Add(pathgeoTesto.Figures(i))
                End If
            Next
            If PathGeoInterno.Figures.Count > 0 And InternalMod = -1 Then
                PathGeo.Add(PathGeoInterno)
            End If
            PathGeo.Add(PathGeoNew)
        Else
            PathGeo.Add(pathgeoTesto)
        End If

        InternalMode = InternalMod
        FontFamily = FontFam
        Distances.Add(0)
    End Sub
    ''' <summary>
    ''' Takes an already built geometry as it is: no text layout, no flattening, and only MoveTo00
    ''' and AddValToPoint run before the bounds are read. The same inner/outer split then follows.
    ''' </summary>
    Public Sub New(ByVal MyPahtGeo As PathGeometry, ByVal DimensionVal As Double, ByVal Ox As Double, ByVal Oy As Double, ByVal TestoVal As String, ByVal FontVal As String, ByVal FontFam As Integer, ByVal InternalMod As Integer)

        MyPahtGeo = TrasformGeo.MoveTo00(MyPahtGeo)
        MyPahtGeo = TrasformGeo.AddValToPoint(MyPahtGeo, Ox, Oy)
        _width = MyPahtGeo.Bounds.Width
        _height = MyPahtGeo.Bounds.Height
        _InitialWidth = _width
        _InitialHeight = _height
        _Position = MyPahtGeo.Bounds.TopLeft
        _Testo = TestoVal
        _NomeFont = FontVal
        _DimensioneFont = DimensionVal

        'AGGIUNGO AI CONTORNI ESTERNI I CONTORNI INTERNI 

        Dim PathGeoNew As New PathGeometry
        Dim PathGeoInterno As New PathGeometry
        Dim PathIntersection As New PathGeometry
        Dim PathCheck As New PathGeometry

        If FontFam <> 2 Then
            Dim isInside As Boolean = False
            For i As Integer = 0 To MyPahtGeo.Figures.Count - 1
                isInside = False
                PathCheck.Figures.Clear()
                PathCheck.Figures.Add(MyPahtGeo.Figures(i))
                For z As Integer = 0 To MyPahtGeo.Figures.Count - 1
                    If i <> z Then
                        PathIntersection.Figures.Clear()
                        PathIntersection.Figures.Add(MyPahtGeo.Figures(z))
                        If PathIntersection.FillContainsWithDetail(PathCheck) = IntersectionDetail.FullyContains Then
                            PathGeoInterno.Figures.Add(MyPahtGeo.Figures(i))
                            isInside = True
                            Exit For
                        End If
                    End If
                Next
                If isInside = False Then
                    PathGeoNew.Figures.Add(MyPahtGeo.Figures(i))
                End If
            Next
            If PathGeoInterno.Figures.Count > 0 And InternalMod = -1 Then
                PathGeo.Add(PathGeoInterno)
            End If
            PathGeo.Add(PathGeoNew)
        Else
            PathGeo.Add(MyPahtGeo)
        End If
        InternalMode = InternalMod
        FontFamily = FontFam
        Distances.Add(0)
    End Sub
    ''' <summary>
    ''' Resizes the outer contours to W by H using the factors W/_width and H/_height. For example,
    ''' a 50 by 20 outline redrawn to 100 by 10 gets factors 2 and 0.5. Ox and Oy both -1 mean keep
    ''' the current Position. Any other pair moves the outline there and makes its new top-left the
    ''' Position, so an origin of exactly (-1, -1) is read as keep-position.
    ''' </summary>
    Public Sub Redraw(ByVal W As Double, ByVal H As Double, Optional ByVal Ox As Double = -1, Optional ByVal Oy As Double = -1)
        Dim Last As Integer = PathGeo.Count - 1

        Dim SX As Double
        Dim SY As Double

        ' A ScaleTransform with no centre scales about (0,0), so the contours also shift. The
        ' MoveToXY below then fixes where they end up.
        Dim st As New ScaleTransform(W / _width, H / _height)
        PathGeo(Last).Transform = st
        PathGeo(Last) = TrasformGeo.TrasformPathGeometry(PathGeo(Last), Nothing)
        ' SX and SY hold the left and bottom of the scaled outer contours before the move. After
        ' the move, the subtraction turns them into the offset the move applied.
        SX = PathGeo(Last).Bounds.Left
        SY = PathGeo(Last).Bounds.Bottom
        If Ox = -1 And Oy = -1 Then
            PathGeo(Last) = TrasformGeo.MoveToXY(PathGeo(Last), Me.Position.X, Me.Position.Y)
        Else
            PathGeo(Last) = TrasformGeo.MoveToXY(PathGeo(Last), Ox, Oy)
            _Position = PathGeo(Last).Bounds.TopLeft
        End If
        SX = PathGeo(Last).Bounds.Left - SX
        SY = PathGeo(Last).Bounds.Bottom - SY

        ' With two entries, the inner contours get the same scale about the same origin and then
        ' the outer contours' offset, so they keep their place relative to the outer ones. For
        ' example, if the move shifted the outer left edge from 10 to 30, the inner contours also
        ' move by 20.
        If Last = 1 Then
            PathGeo(0).Transform = st
            PathGeo(0) = TrasformGeo.TrasformPathGeometry(PathGeo(0), Nothing)
            PathGeo(0) = TrasformGeo.AddValToPoint(PathGeo(0), SX, SY)
        End If
        ' Width and Height now follow the new bounds, so a later Redraw computes its factors from
        ' this size.
        _width = PathGeo(Last).Bounds.Width
        _height = PathGeo(Last).Bounds.Height
    End Sub
    ''' <summary>
    ''' Works like Redraw without an origin, but with a transform supplied by the caller. The outer
    ''' contours go back to Position, and the inner ones follow by the same offset.
    ''' </summary>
    Public Sub Scale(ByVal st As ScaleTransform)
        Dim Last As Integer = PathGeo.Count - 1
        Dim SX As Double
        Dim SY As Double
        PathGeo(Last).Transform = st
        PathGeo(Last) = TrasformGeo.TrasformPathGeometry(PathGeo(Last), Nothing)
        SX = PathGeo(Last).Bounds.Left
        SY = PathGeo(Last).Bounds.Bottom
        PathGeo(Last) = TrasformGeo.MoveToXY(PathGeo(Last), Me.Position.X, Me.Position.Y)
        SX = PathGeo(Last).Bounds.Left - SX
        SY = PathGeo(Last).Bounds.Bottom - SY

        If Last = 1 Then
            PathGeo(0).Transform = st
            PathGeo(0) = TrasformGeo.TrasformPathGeometry(PathGeo(0), Nothing)
            PathGeo(0) = TrasformGeo.AddValToPoint(PathGeo(0), SX, SY)
        End If
        _width = PathGeo(Last).Bounds.Width
        _height = PathGeo(Last).Bounds.Height
    End Sub
    ''' <summary>
    ''' Builds the copy through the empty constructor and copies every property. Each PathGeometry
    ''' is cloned, so changes to the copy's contours leave the original's alone, and Distances gets
    ''' a new list holding the same values.
    ''' </summary>
    Public Function clone(Optional ByVal redraw As Boolean = False) As Testo
        Dim T As New Testo
        T.Width = Me.Width
        T.Height = Me.Height
        T.Position = Me.Position
        For Each s As PathGeometry In Me.PathGeo
            T.PathGeo.Add(s.Clone)
        Next
        For Each s As Double In Me.Distances
            T.Distances.Add(s)
        Next
        T.fv = Me.fv
        T.NomeFont = Me.NomeFont
        T.InitialWidth = Me.InitialWidth
        T.InitialHeight = Me.InitialHeight
        T.DimensioneFont = Me.DimensioneFont
        T.FontFamily = Me.FontFamily
        T.InternalMode = Me.InternalMode
        T.Cuttable = Me.Cuttable
        T.WithParameters = Me.WithParameters
        T.LargeVG = Me.LargeVG
        T.UseSeXSeY = Me.UseSeXSeY
        Return (T)
    End Function

End Class
