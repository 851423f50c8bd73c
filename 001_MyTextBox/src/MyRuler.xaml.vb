' Draws a measuring ruler on a canvas for one side of a view (top, bottom, left or right) in
' millimetres, centimetres or inches. Callers set the real length (RealWidth or RealHeight), the
' unit and the side, then call UpdateVisual. UpdateVisual clears the canvas, adds a red marker
' line as the first child and hands off to one of twelve tick-drawing routines. Each routine steps
' through the real length, converts positions to pixels with XVideo or YVideo, and adds short,
' medium and long ticks plus numeric labels whose spacing widens for longer rulers. Horizontal
' rulers count from the left edge and vertical rulers count upward from the bottom edge;
' MarkPosition later moves the red marker by relying on it staying at child index 0.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Controls.Canvas

''' <summary>
''' The only drawing state is the canvas children themselves; changing any property below has no
''' visible effect until UpdateVisual runs again.
''' </summary>
Public Class MyRuler
    ''' <summary>
    ''' Real length of a horizontal ruler in the current unit and the divisor in XVideo, so under
    ''' Double division a zero value yields infinite or NaN pixel positions.
    ''' </summary>
    Private _RealWidth As Double
    ''' <summary>
    ''' Real length of a vertical ruler in the current unit, used the same way as a divisor by
    ''' YVideo and YVideoTop.
    ''' </summary>
    Private _RealHeight As Double
    ''' <summary>
    ''' Unit selector read by UpdateVisual and matched against the literals "mm", "inch" and "Cm";
    ''' any other value leaves only the red marker on the canvas.
    ''' </summary>
    Private _UM As String
    ''' <summary>
    ''' Side selector: "T" and "B" lay ticks along X using RealWidth, while "L" and "R" lay them
    ''' along Y using RealHeight.
    ''' </summary>
    Private _Position As String

    Public Property RealWidth() As Double
        Get
            Return _RealWidth
        End Get
        Set(ByVal value As Double)
            _RealWidth = value
        End Set
    End Property
    Public Property RealHeight() As Double
        Get
            Return _RealHeight
        End Get
        Set(ByVal value As Double)
            _RealHeight = value
        End Set
    End Property

    Public Property UM() As String
        Get
            Return _UM
        End Get
        Set(ByVal value As String)
            _UM = value
        End Set
    End Property

    Public Property Position() As String
        Get
            Return _Position
        End Get
        Set(ByVal value As String)
            _Position = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the ruler from scratch. The marker must be added before any tick, because
    ''' MarkPosition finds it as child 0.
    ''' </summary>
    Public Sub UpdateVisual()
        ' Clearing first keeps repeated calls from stacking new ticks on top of old ones.
        MyCanvas.Children.Clear()
        Select Case Position
            ' Top and bottom rulers get a vertical marker and left and right rulers a horizontal
            ' one, matching the direction their ticks are drawn.
            Case "T", "B"
                'Marker rosso
                Dim vline As New Line
                ' XVideo(0) is always 0, so on horizontal rulers the marker starts at the left
                ' edge, the ruler's zero.
                vline.X1 = XVideo(0)
                vline.X2 = XVideo(0)
                ' Spans the whole band from Y 20 to Y 0, longer than any tick, so it stays visible
                ' over them.
                vline.Y1 = 20.0
                vline.Y2 = 0.0
                vline.Stroke = New SolidColorBrush(Colors.Red)
                vline.StrokeThickness = 2
                MyCanvas.Children.Add(vline)
            Case "L", "R"
                'Marker rosso
                Dim hline As New Line
                hline.X1 = 0.0
                hline.X2 = 20.0
                ' YVideo(0) equals Height, so on vertical rulers the marker starts at the bottom
                ' edge, where counting begins.
                hline.Y1 = YVideo(0)
                hline.Y2 = YVideo(0)
                hline.Stroke = New SolidColorBrush(Colors.Red)
                hline.StrokeThickness = 2
                MyCanvas.Children.Add(hline)
        End Select

        ' Second dispatch picks the tick routine by side and unit; an unmatched Position or UM
        ' falls through without drawing any ticks.
        Select Case Position
            Case "T"
                Select Case UM
                    Case "mm"
                        Call millimeterTop()
                    Case "inch"
                        Call inchTop()
                    Case "Cm"
                        Call cmTop()
                End Select
            Case "L"
                Select Case UM
                    Case "mm"
                        Call millimeterLeft()
                    Case "inch"
                        Call inchLeft()
                    Case "Cm"
                        Call cmLeft()
                End Select
            Case "B"
                Select Case UM
                    Case "mm"
                        Call millimeterBottom()
                    Case "inch"
                        Call inchBottom()
                    Case "Cm"
                        Call cmBottom()
                End Select
            Case "R"
                Select Case UM
                    Case "mm"
                        Call millimeterRight()
                    Case "inch"
                        Call inchRight()
                    Case "Cm"
                        Call cmRight()
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Moves the red marker to pos, which is applied as-is in canvas pixels with no XVideo or
    ''' YVideo conversion. It requires a prior UpdateVisual with a matching Position, since child 0
    ''' must exist and be the marker Line for the index and cast to succeed.
    ''' </summary>
    Public Sub MarkPosition(ByVal pos As Double)
        Select Case Position
            Case "T", "B"
                ' Both endpoints move together so the marker stays a vertical line at the new X.
                DirectCast(MyCanvas.Children(0), Line).X1 = pos
                DirectCast(MyCanvas.Children(0), Line).X2 = pos
            Case "L", "R"
                ' For side rulers both Y endpoints move together, keeping the marker horizontal at
                ' the new height.
                DirectCast(MyCanvas.Children(0), Line).Y1 = pos
                DirectCast(MyCanvas.Children(0), Line).y2 = pos
        End Select
    End Sub

#Region "Millimeter"
#Region "Visual Conversion"

    ''' <summary>
    ''' Scales a real coordinate to a pixel X by the pixels-per-unit ratio. Example: Width 400 and
    ''' RealWidth 200 give 2 px per unit, so XVideo(10) = 20.
    ''' </summary>
    Private Function XVideo(ByVal x As Double) As Double
        Return x * Me.Width / RealWidth
    End Function

    ''' <summary>
    ''' Scales a real coordinate to a pixel Y measured upward from the bottom edge. Example: Height
    ''' 300 and RealHeight 150 give YVideo(10) = 300 - 20 = 280, and YVideo(0) = 300.
    ''' </summary>
    Private Function YVideo(ByVal y As Double) As Double
        Return Me.Height - (y * Me.Height / RealHeight)
    End Function

    ''' <summary>
    ''' Unflipped counterpart of YVideo. The Left and Right routines call it only with 1 to get
    ''' pixels per unit for the fine-tick threshold; YVideo(1) would instead return a position near
    ''' Height.
    ''' </summary>
    Private Function YVideoTop(ByVal y As Double) As Double
        Return (y * Me.height) / RealHeight
    End Function

#End Region
    ''' <summary>
    ''' Top-edge millimetre scale: ticks grow upward from Y 20, 8 px every 10 mm, 5 px every 5 mm
    ''' and 3 px for single millimetres. The loop ends at RealWidth - 1, so neither end gets a tick,
    ''' and the red marker covers zero.
    ''' </summary>
    Private Sub millimeterTop()
        ' The loop bound is evaluated once on entry, so the tick count is fixed by RealWidth at
        ' the moment drawing starts.
        For counter As Integer = 1 To RealWidth - 1
            If counter Mod 10 = 0 Then
                'Tacca mm
                Dim tackMM As New Line
                tackMM.X1 = XVideo(counter)
                tackMM.X2 = XVideo(counter)
                tackMM.Y1 = 20.0
                tackMM.Y2 = 12.0
                tackMM.Stroke = New SolidColorBrush(Colors.Black)
                tackMM.StrokeThickness = 1
                MyCanvas.Children.Add(tackMM)

                Dim offset As Integer = 20
                ' Longer rulers halve label density: with RealWidth 600, labels appear at 40, 80,
                ' 120 instead of every 20.
                If RealWidth >= 500 Then offset = 40

                ' Only multiples of 10 reach this test, so each label always sits over a long
                ' tick.
                If counter Mod offset = 0 Then
                    'Valore x mm
                    Dim ValMM As New Label
                    ValMM.Width = 18
                    ValMM.HorizontalContentAlignment = HorizontalAlignment.Center
                    ValMM.Content = counter
                    ValMM.FontSize = 8
                    ValMM.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValMM)
                    ' The 18-px label is shifted left by half its width so its centred text sits
                    ' over the tick.
                    SetLeft(ValMM, XVideo(counter) - 9)
                    ' Row 0 keeps the number above the long ticks, which begin at Y 12.
                    SetTop(ValMM, 0)
                End If
            Else
                If counter Mod 5 = 0 Then
                    'Tacca 5mm
                    Dim tack5MM As New Line
                    tack5MM.X1 = XVideo(counter)
                    tack5MM.X2 = XVideo(counter)
                    tack5MM.Y1 = 20.0
                    tack5MM.Y2 = 15.0
                    tack5MM.Stroke = New SolidColorBrush(Colors.Black)
                    tack5MM.StrokeThickness = 1
                    MyCanvas.Children.Add(tack5MM)
                Else
                    'Tacca 1 mm
                    If XVideo(1) > 5 Then
                        ' Reached only when one millimetre spans more than 5 px; e.g. Width 420
                        ' with RealWidth 210 gives 2 px per mm, so single-millimetre ticks are
                        ' omitted and only 5 and 10 mm ticks remain.
                        Dim line As New Line
                        line.X1 = XVideo(counter)
                        line.X2 = XVideo(counter)
                        line.Y1 = 20.0
                        line.Y2 = 17.0
                        line.Stroke = New SolidColorBrush(Colors.Black)
                        line.StrokeThickness = 1
                        MyCanvas.Children.Add(line)
                    End If
                End If
            End If
            'Fine millimetro
        Next
    End Sub

    ''' <summary>
    ''' Top-edge centimetre scale: an 8-px tick at every whole unit from 1 to RealWidth - 1,
    ''' numbered every 2 cm, or every 4 cm once RealWidth reaches 50.
    ''' </summary>
    Private Sub cmTop()
        For counter As Integer = 1 To RealWidth - 1
            If counter Mod 1 = 0 Then
                'Tacca Cm
                Dim tackCM As New Line
                tackCM.X1 = XVideo(counter)
                tackCM.X2 = XVideo(counter)
                tackCM.Y1 = 20.0
                tackCM.Y2 = 12.0
                tackCM.Stroke = New SolidColorBrush(Colors.Black)
                tackCM.StrokeThickness = 1
                MyCanvas.Children.Add(tackCM)

                Dim offset As Integer = 2
                If RealWidth >= 50 Then offset = 4

                If counter Mod offset = 0 Then
                    'Valore x Cm
                    Dim ValCM As New Label
                    ValCM.Width = 18
                    ValCM.HorizontalContentAlignment = HorizontalAlignment.Center
                    ValCM.Content = counter
                    ValCM.FontSize = 8
                    ValCM.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValCM)
                    ' Same centring as the millimetre labels: 18 px wide, shifted left 9 px.
                    SetLeft(ValCM, XVideo(counter) - 9)
                    SetTop(ValCM, 0)
                End If
            ElseIf counter * 10 Mod 5 = 0 Then
                'Tacca 5mm
                Dim tack5MM As New Line
                tack5MM.X1 = XVideo(counter)
                tack5MM.X2 = XVideo(counter)
                tack5MM.Y1 = 20.0
                tack5MM.Y2 = 15.0
                tack5MM.Stroke = New SolidColorBrush(Colors.Black)
                tack5MM.StrokeThickness = 1
                MyCanvas.Children.Add(tack5MM)
            End If
            'Fine Cm
        Next
    End Sub

    ''' <summary>
    ''' Top-edge inch scale at half-inch resolution: counter counts half inches from 1 to RealWidth
    ''' * 2 - 1, so a 10-inch ruler iterates over 1 to 19. Even counters are whole inches with 8-px
    ''' ticks, odd ones half inches with 5-px ticks.
    ''' </summary>
    Private Sub inchTop()
        For counter As Integer = 1 To RealWidth * 2 - 1
            If counter Mod 2 = 0 Then
                'Tacca Inch
                Dim tackINCH As New Line
                ' In VB, "/" is floating-point division, so counter 3 maps to 1.5 in and lands
                ' midway between two inch ticks.
                tackINCH.X1 = XVideo(counter / 2)
                tackINCH.X2 = XVideo(counter / 2)
                tackINCH.Y1 = 20.0
                tackINCH.Y2 = 12.0
                tackINCH.Stroke = New SolidColorBrush(Colors.Black)
                tackINCH.StrokeThickness = 1
                MyCanvas.Children.Add(tackINCH)

                ' counter Mod 4 = 0 selects even whole inches, so labels read 2, 4, 6; counter 8
                ' shows 4.
                If counter Mod 4 = 0 Then
                    'Valore x inch
                    Dim ValINCH As New Label
                    ValINCH.Width = 18
                    ValINCH.HorizontalContentAlignment = HorizontalAlignment.Center
                    ValINCH.Content = counter / 2
                    ValINCH.FontSize = 8
                    ValINCH.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValINCH)
                    SetLeft(ValINCH, XVideo(counter / 2) - 9)
                    SetTop(ValINCH, 0)
                End If
            Else
                'Tacca 1/2 inch
                Dim tack5INCH As New Line
                tack5INCH.X1 = XVideo(counter / 2)
                tack5INCH.X2 = XVideo(counter / 2)
                tack5INCH.Y1 = 20.0
                tack5INCH.Y2 = 15.0
                tack5INCH.Stroke = New SolidColorBrush(Colors.Black)
                tack5INCH.StrokeThickness = 1
                MyCanvas.Children.Add(tack5INCH)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Mirror of millimeterTop for a bottom ruler: ticks hang down from Y 0 with the same 8, 5 and
    ''' 3 px lengths, and labels sit at row 10, just below the 8-px long ticks.
    ''' </summary>
    Private Sub millimeterBottom()
        For counter As Integer = 1 To RealWidth - 1
            ' Same 10, 5 and 1 mm classification as the top ruler; only the tick direction and
            ' label row differ.
            If counter Mod 10 = 0 Then
                'Tacca mm
                Dim tackMM As New Line
                tackMM.X1 = XVideo(counter)
                tackMM.X2 = XVideo(counter)
                tackMM.Y1 = 0.0
                tackMM.Y2 = 8.0
                tackMM.Stroke = New SolidColorBrush(Colors.Black)
                tackMM.StrokeThickness = 1
                MyCanvas.Children.Add(tackMM)

                Dim offset As Integer = 20
                If RealWidth >= 500 Then offset = 40

                If counter Mod offset = 0 Then
                    'Valore x mm
                    Dim ValMM As New Label
                    ValMM.Width = 18
                    ValMM.HorizontalContentAlignment = HorizontalAlignment.Center
                    ValMM.Content = counter
                    ValMM.FontSize = 8
                    ValMM.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValMM)
                    SetLeft(ValMM, XVideo(counter) - 9)
                    SetTop(ValMM, 10)
                End If
            Else
                If counter Mod 5 = 0 Then
                    'Tacca 5mm
                    Dim tack5MM As New Line
                    tack5MM.X1 = XVideo(counter)
                    tack5MM.X2 = XVideo(counter)
                    tack5MM.Y1 = 0.0
                    tack5MM.Y2 = 5.0
                    tack5MM.Stroke = New SolidColorBrush(Colors.Black)
                    tack5MM.StrokeThickness = 1
                    MyCanvas.Children.Add(tack5MM)
                Else
                    'Tacca 1 mm
                    If XVideo(1) > 5 Then
                        ' Same condition as the top ruler: more than 5 px per millimetre along the
                        ' width.
                        Dim line As New Line
                        line.X1 = XVideo(counter)
                        line.X2 = XVideo(counter)
                        line.Y1 = 0.0
                        line.Y2 = 3.0
                        line.Stroke = New SolidColorBrush(Colors.Black)
                        line.StrokeThickness = 1
                        MyCanvas.Children.Add(line)
                    End If
                End If
            End If
            'Fine millimetro
        Next
    End Sub

    ''' <summary>
    ''' Bottom-edge centimetre scale with the same spacing and label rules as cmTop, but with ticks
    ''' hanging down from Y 0.
    ''' </summary>
    Private Sub cmBottom()
        For counter As Integer = 1 To RealWidth - 1
            If counter Mod 1 = 0 Then
                'Tacca Cm
                Dim tackCM As New Line
                tackCM.X1 = XVideo(counter)
                tackCM.X2 = XVideo(counter)
                tackCM.Y1 = 0.0
                tackCM.Y2 = 8.0
                tackCM.Stroke = New SolidColorBrush(Colors.Black)
                tackCM.StrokeThickness = 1
                MyCanvas.Children.Add(tackCM)

                Dim offset As Integer = 2
                If RealWidth >= 50 Then offset = 4

                If counter Mod offset = 0 Then
                    'Valore x Cm
                    Dim ValCM As New Label
                    ' This label is 14 px wide, so it is shifted 7 px to stay centred on its tick;
                    ' width and shift must change together.
                    ValCM.Width = 14
                    ValCM.HorizontalContentAlignment = HorizontalAlignment.Center
                    ValCM.Content = counter
                    ValCM.FontSize = 8
                    ValCM.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValCM)
                    SetLeft(ValCM, XVideo(counter) - 7)
                    SetTop(ValCM, 10)
                End If
            ElseIf counter * 10 Mod 5 = 0 Then
                'Tacca 5mm
                Dim tack5MM As New Line
                tack5MM.X1 = XVideo(counter)
                tack5MM.X2 = XVideo(counter)
                tack5MM.Y1 = 0.0
                tack5MM.Y2 = 5.0
                tack5MM.Stroke = New SolidColorBrush(Colors.Black)
                tack5MM.StrokeThickness = 1
                MyCanvas.Children.Add(tack5MM)
            End If
            'Fine Cm
        Next
    End Sub

    ''' <summary>
    ''' Bottom-edge inch scale using the same half-inch counting as inchTop, with ticks running down
    ''' from Y 0 and labels at row 10.
    ''' </summary>
    Private Sub inchBottom()
        For counter As Integer = 1 To RealWidth * 2 - 1
            If counter Mod 2 = 0 Then
                'Tacca Inch
                Dim tackINCH As New Line
                tackINCH.X1 = XVideo(counter / 2)
                tackINCH.X2 = XVideo(counter / 2)
                tackINCH.Y1 = 0.0
                tackINCH.Y2 = 8.0
                tackINCH.Stroke = New SolidColorBrush(Colors.Black)
                tackINCH.StrokeThickness = 1
                MyCanvas.Children.Add(tackINCH)

                If counter Mod 4 = 0 Then
                    'Valore x inch
                    Dim ValINCH As New Label
                    ValINCH.Width = 18
                    ValINCH.HorizontalContentAlignment = HorizontalAlignment.Center
                    ValINCH.Content = counter / 2
                    ValINCH.FontSize = 8
                    ValINCH.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValINCH)
                    SetLeft(ValINCH, XVideo(counter / 2) - 9)
                    SetTop(ValINCH, 10)
                End If
            Else
                'Tacca 1/2 inch
                Dim tack5INCH As New Line
                tack5INCH.X1 = XVideo(counter / 2)
                tack5INCH.X2 = XVideo(counter / 2)
                tack5INCH.Y1 = 0.0
                tack5INCH.Y2 = 5.0
                tack5INCH.Stroke = New SolidColorBrush(Colors.Black)
                tack5INCH.StrokeThickness = 1
                MyCanvas.Children.Add(tack5INCH)
            End If
        Next

    End Sub
#End Region

#Region "Left"

    ''' <summary>
    ''' Left-side millimetre scale along Y: counts RealHeight upward from the bottom edge through
    ''' YVideo, with ticks reaching left from X 20 (8, 5 and 3 px long).
    ''' </summary>
    Private Sub millimeterLeft()
        For counter As Integer = 1 To RealHeight - 1
            If counter Mod 10 = 0 Then
                'Tacca mm
                Dim tackMM As New Line
                tackMM.X1 = 20.0
                tackMM.X2 = 12.0
                tackMM.Y1 = YVideo(counter)
                tackMM.Y2 = YVideo(counter)
                tackMM.Stroke = New SolidColorBrush(Colors.Black)
                tackMM.StrokeThickness = 1
                MyCanvas.Children.Add(tackMM)

                ' The density switch depends on RealHeight here, so a ruler 500 units tall labels
                ' every 40 mm.
                Dim offset As Integer = 20
                If RealHeight >= 500 Then offset = 40

                If counter Mod offset = 0 Then
                    'Valore x mm
                    Dim ValMM As New Label
                    ValMM.Width = 18
                    ValMM.VerticalAlignment = VerticalAlignment.Center
                    ValMM.Content = counter
                    ValMM.FontSize = 8
                    ValMM.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValMM)
                    SetLeft(ValMM, 0)
                    ' Shifted up 6 px so the 8-pt number sits around its tick instead of hanging
                    ' entirely below it.
                    SetTop(ValMM, YVideo(counter) - 6)
                End If
            Else
                If counter Mod 5 = 0 Then
                    'Tacca 5mm
                    Dim tack5MM As New Line
                    tack5MM.X1 = 20.0
                    tack5MM.X2 = 15.0
                    tack5MM.Y1 = YVideo(counter)
                    tack5MM.Y2 = YVideo(counter)
                    tack5MM.Stroke = New SolidColorBrush(Colors.Black)
                    tack5MM.StrokeThickness = 1
                    MyCanvas.Children.Add(tack5MM)
                Else
                    'Tacca 1 mm
                    If YVideoTop(1) > 5 Then
                        ' Fine ticks need more than 5 px per millimetre of height; e.g. Height 300
                        ' with RealHeight 100 gives 3 px, so they are omitted.
                        Dim line As New Line
                        line.X1 = 20.0
                        line.X2 = 17.0
                        line.Y1 = YVideo(counter)
                        line.Y2 = YVideo(counter)
                        line.Stroke = New SolidColorBrush(Colors.Black)
                        line.StrokeThickness = 1
                        MyCanvas.Children.Add(line)
                    End If
                End If
            End If
            'Fine millimetro
        Next
    End Sub
    ''' <summary>
    ''' Left-side centimetre scale: 8-px ticks from X 20 leftward at each whole unit, counted up
    ''' from the bottom and labelled every 2 cm, or every 4 once RealHeight reaches 50.
    ''' </summary>
    Private Sub cmLeft()
        For counter As Integer = 1 To RealHeight - 1
            If counter Mod 1 = 0 Then
                'Tacca Cm
                Dim tackCM As New Line
                tackCM.X1 = 20.0
                tackCM.X2 = 12.0
                tackCM.Y1 = YVideo(counter)
                tackCM.Y2 = YVideo(counter)
                tackCM.Stroke = New SolidColorBrush(Colors.Black)
                tackCM.StrokeThickness = 1
                MyCanvas.Children.Add(tackCM)

                Dim offset As Integer = 2
                If RealHeight >= 50 Then offset = 4

                If counter Mod offset = 0 Then
                    'Valore x Cm
                    Dim ValCM As New Label
                    ValCM.Width = 18
                    ValCM.VerticalAlignment = VerticalAlignment.Center
                    ValCM.Content = counter
                    ValCM.FontSize = 8
                    ValCM.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValCM)
                    ' Labels start at X 0, to the left of the long ticks, which begin at X 12.
                    SetLeft(ValCM, 0)
                    SetTop(ValCM, YVideo(counter) - 6)
                End If
            ElseIf counter * 10 Mod 5 = 0 Then
                'Tacca 5mm
                Dim tack5MM As New Line
                tack5MM.X1 = 20.0
                tack5MM.X2 = 15.0
                tack5MM.Y1 = YVideo(counter)
                tack5MM.Y2 = YVideo(counter)
                tack5MM.Stroke = New SolidColorBrush(Colors.Black)
                tack5MM.StrokeThickness = 1
                MyCanvas.Children.Add(tack5MM)
            End If
            'Fine Cm
        Next
    End Sub
    ''' <summary>
    ''' Left-side inch scale in half-inch steps up to RealHeight * 2 - 1; whole inches get 8-px
    ''' ticks and a label every 2 inches, half inches get 5-px ticks.
    ''' </summary>
    Private Sub inchLeft()
        For counter As Integer = 1 To RealHeight * 2 - 1
            If counter Mod 2 = 0 Then
                'Tacca Inch
                Dim tackINCH As New Line
                tackINCH.X1 = 20.0
                tackINCH.X2 = 12.0
                ' counter / 2 goes through YVideo, so inch 1 sits one inch's worth of pixels above
                ' the bottom edge, not below the top.
                tackINCH.Y1 = YVideo(counter / 2)
                tackINCH.Y2 = YVideo(counter / 2)
                tackINCH.Stroke = New SolidColorBrush(Colors.Black)
                tackINCH.StrokeThickness = 1
                MyCanvas.Children.Add(tackINCH)

                If counter Mod 4 = 0 Then
                    'Valore x inch
                    Dim ValINCH As New Label
                    ValINCH.Width = 18
                    ValINCH.VerticalAlignment = VerticalAlignment.Center
                    ValINCH.Content = counter / 2
                    ValINCH.FontSize = 8
                    ValINCH.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValINCH)
                    SetLeft(ValINCH, 0)
                    SetTop(ValINCH, YVideo(counter / 2) - 6)
                End If
            Else
                'Tacca 1/2 inch
                Dim tack5INCH As New Line
                tack5INCH.X1 = 20.0
                tack5INCH.X2 = 15.0
                tack5INCH.Y1 = YVideo(counter / 2)
                tack5INCH.Y2 = YVideo(counter / 2)
                tack5INCH.Stroke = New SolidColorBrush(Colors.Black)
                tack5INCH.StrokeThickness = 1
                MyCanvas.Children.Add(tack5INCH)
            End If
        Next
    End Sub
#End Region

#Region "Right"

    ''' <summary>
    ''' Right-side millimetre scale with the same vertical mapping as millimeterLeft, but ticks
    ''' start at X 0 and extend right, and labels sit at X 8, just past the longest tick.
    ''' </summary>
    Private Sub millimeterRight()
        For counter As Integer = 1 To RealHeight - 1
            If counter Mod 10 = 0 Then
                'Tacca mm
                Dim tackMM As New Line
                tackMM.X1 = 0.0
                tackMM.X2 = 8.0
                tackMM.Y1 = YVideo(counter)
                tackMM.Y2 = YVideo(counter)
                tackMM.Stroke = New SolidColorBrush(Colors.Black)
                tackMM.StrokeThickness = 1
                MyCanvas.Children.Add(tackMM)

                Dim offset As Integer = 20
                ' The same 20 or 40 label step as the left ruler, chosen by RealHeight.
                If RealHeight >= 500 Then offset = 40

                If counter Mod offset = 0 Then
                    'Valore x mm
                    Dim ValMM As New Label
                    ValMM.Width = 18
                    ValMM.VerticalAlignment = VerticalAlignment.Center
                    ValMM.Content = counter
                    ValMM.FontSize = 8
                    ValMM.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValMM)
                    SetLeft(ValMM, 8)
                    SetTop(ValMM, YVideo(counter) - 6)
                End If
            Else
                If counter Mod 5 = 0 Then
                    'Tacca 5mm
                    Dim tack5MM As New Line
                    tack5MM.X1 = 0.0
                    tack5MM.X2 = 5.0
                    tack5MM.Y1 = YVideo(counter)
                    tack5MM.Y2 = YVideo(counter)
                    tack5MM.Stroke = New SolidColorBrush(Colors.Black)
                    tack5MM.StrokeThickness = 1
                    MyCanvas.Children.Add(tack5MM)
                Else
                    'Tacca 1 mm
                    If YVideoTop(1) > 5 Then
                        ' Same YVideoTop(1) > 5 threshold as the left ruler, so both sides show or
                        ' hide single-millimetre ticks together.
                        Dim line As New Line
                        line.X1 = 0.0
                        line.X2 = 3.0
                        line.Y1 = YVideo(counter)
                        line.Y2 = YVideo(counter)
                        line.Stroke = New SolidColorBrush(Colors.Black)
                        line.StrokeThickness = 1
                        MyCanvas.Children.Add(line)
                    End If
                End If
            End If
            'Fine millimetro
        Next
    End Sub
    ''' <summary>
    ''' Right-side centimetre scale mirroring cmLeft, with ticks growing from X 0 and labels at X 8.
    ''' </summary>
    Private Sub cmRight()
        For counter As Integer = 1 To RealHeight - 1
            If counter Mod 1 = 0 Then
                'Tacca Cm
                Dim tackCM As New Line
                tackCM.X1 = 0.0
                tackCM.X2 = 8.0
                tackCM.Y1 = YVideo(counter)
                tackCM.Y2 = YVideo(counter)
                tackCM.Stroke = New SolidColorBrush(Colors.Black)
                tackCM.StrokeThickness = 1
                MyCanvas.Children.Add(tackCM)

                Dim offset As Integer = 2
                If RealHeight >= 50 Then offset = 4

                If counter Mod offset = 0 Then
                    'Valore x Cm
                    Dim ValCM As New Label
                    ValCM.Width = 18
                    ValCM.VerticalAlignment = VerticalAlignment.Center
                    ValCM.Content = counter
                    ValCM.FontSize = 8
                    ValCM.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValCM)
                    SetLeft(ValCM, 8)
                    SetTop(ValCM, YVideo(counter) - 6)
                End If
            ElseIf counter * 10 Mod 5 = 0 Then
                'Tacca 5mm
                Dim tack5MM As New Line
                tack5MM.X1 = 0.0
                tack5MM.X2 = 5.0
                tack5MM.Y1 = YVideo(counter)
                tack5MM.Y2 = YVideo(counter)
                tack5MM.Stroke = New SolidColorBrush(Colors.Black)
                tack5MM.StrokeThickness = 1
                MyCanvas.Children.Add(tack5MM)
            End If
            'Fine Cm
        Next
    End Sub
    ''' <summary>
    ''' Right-side inch scale using the half-inch counting of inchLeft, mirrored to grow rightward
    ''' from X 0.
    ''' </summary>
    Private Sub inchRight()
        For counter As Integer = 1 To RealHeight * 2 - 1
            If counter Mod 2 = 0 Then
                'Tacca Inch
                Dim tackINCH As New Line
                tackINCH.X1 = 0.0
                tackINCH.X2 = 8.0
                ' Odd counters give x.5 values, placing the half-inch ticks midway between whole
                ' inches measured from the bottom.
                tackINCH.Y1 = YVideo(counter / 2)
                tackINCH.Y2 = YVideo(counter / 2)
                tackINCH.Stroke = New SolidColorBrush(Colors.Black)
                tackINCH.StrokeThickness = 1
                MyCanvas.Children.Add(tackINCH)

                If counter Mod 4 = 0 Then
                    'Valore x inch
                    Dim ValINCH As New Label
                    ValINCH.Width = 18
                    ValINCH.VerticalAlignment = VerticalAlignment.Center
                    ValINCH.Content = counter / 2
                    ValINCH.FontSize = 8
                    ValINCH.Foreground = New SolidColorBrush(Colors.Black)
                    MyCanvas.Children.Add(ValINCH)
                    SetLeft(ValINCH, 8)
                    SetTop(ValINCH, YVideo(counter / 2) - 6)
                End If
            Else
                'Tacca 1/2 inch
                Dim tack5INCH As New Line
                tack5INCH.X1 = 0.0
                tack5INCH.X2 = 5.0
                tack5INCH.Y1 = YVideo(counter / 2)
                tack5INCH.Y2 = YVideo(counter / 2)
                tack5INCH.Stroke = New SolidColorBrush(Colors.Black)
                tack5INCH.StrokeThickness = 1
                MyCanvas.Children.Add(tack5INCH)
            End If
        Next
    End Sub
#End Region
End Class
