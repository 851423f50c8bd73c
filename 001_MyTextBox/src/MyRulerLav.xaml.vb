' Draws a ruler on the MyCanvas panel of a WPF user control, mapping positions in the caller's
' real units (RealWidth by RealHeight) onto the control's own Width and Height. The caller sets
' Position (T, B, L or R) and UM (mm, inch or Cm), then calls UpdateVisual. UpdateVisual clears
' the canvas, adds a hidden marker line as its first child and hands off to the drawing routine
' for that side and unit, which adds tick lines and number labels. MarkPosition later moves that
' first child and paints it red, so it works only after UpdateVisual has built the canvas.
' Horizontal rulers map through XVideo; vertical ones map through YVideo, which puts real zero at
' the bottom.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Partial Public Class MyRulerLav
    Inherits UserControl

    '------------------------------------------------------
    Private Const THICKNESSRULER As Integer = 20
    'Larghezza area reale del contenitore
    Public Property RealWidth() As Double
    'Altezza area reale del contenitore
    Public Property RealHeight() As Double

    'Unità di misura nel righello
    Public Property UM() As String

    'Posizione del Righello.... T, B, L, R, 
    Public Property Position() As String

    '------------------------------------------------------


    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.


    End Sub

    ''' <summary>
    ''' Rebuilds the whole ruler from the current properties. The properties here are plain
    ''' auto-properties with no change handling, so call this again after changing any of them or
    ''' the control's Width or Height.
    ''' </summary>
    Public Sub UpdateVisual()
        ' Clearing first makes repeated calls replace the ticks and labels instead of stacking new
        ' ones over the old.
        MyCanvas.Children.Clear()
        Select Case Position
            Case "T", "B"
                'ASSEGNO IL RiFERIMENTO
                Dim search As Line = New Line
                ' The marker is added before any tick so that it is child 0, which MarkPosition
                ' depends on. It starts at real 0 (the left edge), spans the full 20 px depth and
                ' stays invisible until MarkPosition recolours it.
                search.X1 = XVideo(0)
                search.X2 = XVideo(0)
                search.Y1 = THICKNESSRULER
                search.Y2 = 0
                search.Stroke = New SolidColorBrush(Colors.Transparent)
                search.StrokeThickness = 2
                MyCanvas.Children.Add(search)


            Case "L", "R"

                'ASSEGNO IL RiFERIMENTO
                Dim search As Line = New Line
                search.X1 = 0
                search.X2 = THICKNESSRULER
                ' YVideo(0) equals the control's Height, so on a vertical ruler the marker starts
                ' at the bottom edge.
                search.Y1 = YVideo(0)
                search.Y2 = YVideo(0)
                search.Stroke = New SolidColorBrush(Colors.Transparent)
                search.StrokeThickness = 2
                MyCanvas.Children.Add(search)

        End Select


        ' Matching is on the exact spellings "mm", "inch" and "Cm". Any other UM leaves only the
        ' marker. An unknown Position leaves the canvas empty.
        Select Case Position
            Case "T"
                Select Case UM
                    Case "mm"
                        millimeterTop()
                    Case "inch"
                        inchTop()
                    Case "Cm"
                        cmTop()

                End Select
            Case "L"


                Select Case UM
                    Case "mm"
                        millimeterLeft()
                    Case "inch"
                        inchLeft()
                    Case "Cm"
                        cmLeft()

                End Select
            Case "B"
                Select Case UM
                    Case "mm"
                        millimeterBottom()
                    Case "inch"
                        inchBottom()
                    Case "Cm"
                        cmBottom()

                End Select

            Case "R"
                Select Case UM
                    Case "mm"
                        millimeterRight()
                    Case "inch"
                        inchRight()
                    Case "Cm"
                        cmRight()

                End Select

        End Select


    End Sub


    ''' <summary>
    ''' pos is written straight into the line coordinates, so it is a canvas pixel value, not a real
    ''' unit. A caller holding real units must scale them first. For L and R, pixel 0 is the top
    ''' edge, the opposite direction from the real-unit numbering.
    ''' </summary>
    Public Sub MarkPosition(ByVal pos As Double)
        Select Case Position
            Case "T", "B"
                ' Child 0 exists only after UpdateVisual has run with a T, B, L or R Position.
                ' Before that, the index or the cast throws.
                CType(MyCanvas.Children(0), Line).X1 = pos
                CType(MyCanvas.Children(0), Line).X2 = pos
                CType(MyCanvas.Children(0), Line).Stroke = New SolidColorBrush(Colors.Red)

            Case "L", "R"
                CType(MyCanvas.Children(0), Line).Y1 = pos
                CType(MyCanvas.Children(0), Line).Y2 = pos
                CType(MyCanvas.Children(0), Line).Stroke = New SolidColorBrush(Colors.Red)
        End Select


    End Sub
    ''' <summary>
    ''' Linear scale from real units to pixels. With Width 400 and RealWidth 200, x = 50 maps to 50
    ''' * 400 / 200 = 100. It reads the Width property rather than the rendered width, so both Width
    ''' and RealWidth need non-zero values for the ticks to land on the control.
    ''' </summary>
    Private Function XVideo(ByVal x As Double) As Double
        Return x * Me.Width / RealWidth

    End Function

    ''' <summary>
    ''' Same scaling but flipped so that real 0 sits at the bottom. With Height 300 and RealHeight
    ''' 150, y = 50 gives 300 - 50 * 300 / 150 = 200 pixels from the top.
    ''' </summary>
    Private Function YVideo(ByVal y As Double) As Double
        Return Me.Height - (y * Me.Height / RealHeight)

    End Function

    ''' <summary>
    ''' Unflipped vertical scaling, measured from the top edge the way XVideo measures from the
    ''' left.
    ''' </summary>
    Private Function YVideoTop(ByVal y As Double) As Double
        Return y * Me.Height / RealHeight

    End Function

    ''' <summary>
    ''' Ticks every 10 units, with a longer, numbered tick every 50. With RealWidth 120 the loop
    ''' runs from 1 to 119. It draws short ticks at 10, 20, 30, 40, 60 … 110 and labelled long ticks
    ''' at 50 and 100. The value RealWidth itself is never reached.
    ''' </summary>
    Private Sub millimeterTop()
        Dim passos As Integer = 50

        ' CInt rounds to the nearest integer, sending halves to the even neighbour, so a RealWidth
        ' of 120.5 gives an upper bound of CInt(119.5) = 120.
        For count As Integer = 1 To CInt(RealWidth - 1)
            If count Mod 10 = 0 Then
                If count Mod passos <> 0 Then
                    Dim graduation As Line = New Line
                    graduation.X1 = XVideo(count)
                    graduation.X2 = XVideo(count)
                    ' Short ticks run 8 px up from the bottom edge (y 20 to 12). Long ticks run
                    ' from 20 up to 10, leaving the top strip for the labels placed at top 0.
                    graduation.Y1 = THICKNESSRULER
                    graduation.Y2 = 12
                    graduation.Stroke = New SolidColorBrush(Colors.White)
                    graduation.StrokeThickness = 1
                    MyCanvas.Children.Add(graduation)
                Else
                    Dim graduation As Line = New Line
                    graduation.X1 = XVideo(count)
                    graduation.X2 = XVideo(count)
                    graduation.Y1 = 10
                    graduation.Y2 = THICKNESSRULER
                    graduation.Stroke = New SolidColorBrush(Colors.White)
                    graduation.StrokeThickness = 1
                    MyCanvas.Children.Add(graduation)


                    Dim Nums As Label = New Label
                    Nums.Width = 18
                    Nums.HorizontalContentAlignment = HorizontalAlignment.Center
                    Nums.Content = count
                    Nums.FontSize = 8
                    Nums.Foreground = New SolidColorBrush(Colors.White)
                    MyCanvas.Children.Add(Nums)
                    ' The label is 18 px wide with centred content, so moving it left by half its
                    ' width (9) centres the number over the tick.
                    Canvas.SetLeft(Nums, XVideo(count) - 9)
                    Canvas.SetTop(Nums, 0)

                End If

            End If

        Next


    End Sub

    ''' <summary>
    ''' Ticks every unit, with a longer, numbered tick every 5. Short ticks span y 14 to 20 and long
    ''' ones span y 10 to 20.
    ''' </summary>
    Private Sub cmTop()
        Dim passos As Integer = 5

        For count As Integer = 1 To CInt(RealWidth - 1)
            ' count Mod 1 is always 0, so this test reduces to count not being a multiple of 5.
            ' That makes this branch and the next one mutually exclusive.
            If (count Mod 1 = 0 And count Mod passos <> 0) Then
                Dim graduation As Line = New Line
                graduation.X1 = XVideo(count)
                graduation.X2 = XVideo(count)
                graduation.Y1 = THICKNESSRULER
                graduation.Y2 = 14
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)
            End If
            If count Mod passos = 0 Then
                Dim graduation As Line = New Line
                graduation.X1 = XVideo(count)
                graduation.X2 = XVideo(count)
                graduation.Y1 = THICKNESSRULER
                graduation.Y2 = 10
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)

                Dim Nums As Label = New Label
                Nums.Width = 14
                Nums.HorizontalContentAlignment = HorizontalAlignment.Center
                Nums.Content = count
                Nums.FontSize = 8
                Nums.Foreground = New SolidColorBrush(Colors.White)
                MyCanvas.Children.Add(Nums)
                ' The 14 px label is shifted by half its width (7) to centre it on the tick.
                Canvas.SetLeft(Nums, XVideo(count) - 7)
                Canvas.SetTop(Nums, 0)
            End If


        Next


    End Sub

    ''' <summary>
    ''' Counts in half units up to twice RealWidth but draws only even counts, so each whole unit
    ''' gets a tick and a label showing count / 2. With RealWidth 5 the loop runs from 1 to 9, and
    ''' ticks fall at 1, 2, 3 and 4.
    ''' </summary>
    Private Sub inchTop()
        For count As Integer = 1 To CInt(RealWidth * 2 - 1)
            If count Mod 2 = 0 Then
                Dim graduation As Line = New Line
                graduation.X1 = XVideo(count / 2)
                graduation.X2 = XVideo(count / 2)
                graduation.Y1 = THICKNESSRULER
                graduation.Y2 = 14
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)

                Dim Nums As Label = New Label
                Nums.Width = 18
                Nums.HorizontalContentAlignment = HorizontalAlignment.Center
                ' The / operator is floating-point division in VB, so for even counts the label
                ' shows a whole number held in a Double.
                Nums.Content = count / 2
                Nums.FontSize = 8
                Nums.Foreground = New SolidColorBrush(Colors.White)
                MyCanvas.Children.Add(Nums)
                Canvas.SetLeft(Nums, XVideo(count / 2) - 9)
                Canvas.SetTop(Nums, 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirror of millimeterTop: ticks hang down from the top edge (y = 0), and the labels sit below
    ''' them at top 10.
    ''' </summary>
    Private Sub millimeterBottom()
        Dim passos As Integer = 50
        ' Numbered ticks are spaced twice as far apart on wide rulers. A RealWidth of exactly 2000
        ' still uses 50.
        If RealWidth > 2000 Then passos = 100

        For count As Integer = 1 To CInt(RealWidth - 1)
            If count Mod 10 = 0 Then
                If count Mod passos <> 0 Then
                    Dim graduation As Line = New Line
                    graduation.X1 = XVideo(count)
                    graduation.X2 = XVideo(count)
                    graduation.Y1 = 0
                    graduation.Y2 = 8
                    graduation.Stroke = New SolidColorBrush(Colors.White)
                    graduation.StrokeThickness = 1
                    MyCanvas.Children.Add(graduation)
                Else
                    Dim graduation As Line = New Line
                    graduation.X1 = XVideo(count)
                    graduation.X2 = XVideo(count)
                    graduation.Y1 = 0
                    ' THICKNESSRULER - 10 makes the long tick 10 px, against 8 px for the short
                    ' one.
                    graduation.Y2 = THICKNESSRULER - 10
                    graduation.Stroke = New SolidColorBrush(Colors.White)
                    graduation.StrokeThickness = 1
                    MyCanvas.Children.Add(graduation)


                    Dim Nums As Label = New Label
                    Nums.Width = 18
                    Nums.HorizontalContentAlignment = HorizontalAlignment.Center
                    Nums.Content = count
                    Nums.FontSize = 8
                    Nums.Foreground = New SolidColorBrush(Colors.White)
                    MyCanvas.Children.Add(Nums)
                    Canvas.SetLeft(Nums, XVideo(count) - 9)
                    Canvas.SetTop(Nums, 10)


                End If


            End If


        Next


    End Sub

    ''' <summary>
    ''' Short 6 px ticks every unit and a 10 px numbered tick at each multiple of passos, with all
    ''' ticks hanging from the top edge.
    ''' </summary>
    Private Sub cmBottom()
        Dim passos As Integer = 5
        ' Above 200 units the numbered tick moves to every 10th unit. Units 5, 15, 25 … then get
        ' only short ticks.
        If RealWidth > 200 Then passos = 10
        For count As Integer = 1 To CInt(RealWidth - 1)


            If count Mod 1 = 0 And count Mod passos <> 0 Then

                Dim graduation As Line = New Line
                graduation.X1 = XVideo(count)
                graduation.X2 = XVideo(count)
                graduation.Y1 = 0
                graduation.Y2 = 6
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)
            End If

            If count Mod passos = 0 Then
                Dim graduation As Line = New Line
                graduation.X1 = XVideo(count)
                graduation.X2 = XVideo(count)
                graduation.Y1 = 0
                graduation.Y2 = THICKNESSRULER - 10
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)

                Dim Nums As Label = New Label
                Nums.Width = 14
                Nums.HorizontalContentAlignment = HorizontalAlignment.Center
                Nums.Content = count
                Nums.FontSize = 8
                Nums.Foreground = New SolidColorBrush(Colors.White)
                MyCanvas.Children.Add(Nums)
                Canvas.SetLeft(Nums, XVideo(count) - 7)
                Canvas.SetTop(Nums, 10)


            End If

        Next


    End Sub

    ''' <summary>
    ''' Works in half units like inchTop, but passos decides which even counts get a tick.
    ''' </summary>
    Private Sub inchBottom()
        Dim passos As Double = 2
        ' A passos of 2 means a tick at every whole unit; 4, used above 80 units, means every
        ' second unit. With RealWidth 100 the loop covers 1 to 199, and ticks fall at units 2, 4 …
        ' 98.
        If RealWidth > 80 Then passos = 4

        For count As Integer = 1 To CInt(RealWidth * 2 - 1)
            ' Every tick drawn here carries a label; this routine draws no unlabelled minor ticks.
            If count Mod passos = 0 Then
                Dim graduation As Line = New Line
                graduation.X1 = XVideo(count / 2)
                graduation.X2 = XVideo(count / 2)
                graduation.Y1 = 0
                graduation.Y2 = 6
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)

                Dim Nums As Label = New Label
                Nums.Width = 18
                Nums.HorizontalContentAlignment = HorizontalAlignment.Center
                Nums.Content = count / 2
                Nums.FontSize = 8
                Nums.Foreground = New SolidColorBrush(Colors.White)
                MyCanvas.Children.Add(Nums)
                Canvas.SetLeft(Nums, XVideo(count / 2) - 9)
                Canvas.SetTop(Nums, 10)

            End If


        Next

    End Sub

    ''' <summary>
    ''' Vertical variant: counts run over RealHeight, and YVideo places 0 at the bottom, so numbers
    ''' grow upward. Ticks extend left from x = 30, short ones to 22 and long ones to 20, with the
    ''' number at the left edge.
    ''' </summary>
    Private Sub millimeterLeft()
        Dim passos As Double = 50

        ' Same CInt rounding and exclusive upper bound as millimeterTop, applied to RealHeight.
        For count As Integer = 1 To CInt(RealHeight - 1)
            If count Mod 10 = 0 Then

                If count Mod passos <> 0 Then
                    Dim graduation As Line = New Line
                    graduation.X1 = THICKNESSRULER + 10
                    graduation.X2 = THICKNESSRULER + 2
                    graduation.Y1 = YVideo(count)
                    graduation.Y2 = YVideo(count)
                    graduation.Stroke = New SolidColorBrush(Colors.White)
                    graduation.StrokeThickness = 1
                    MyCanvas.Children.Add(graduation)
                Else
                    Dim graduation As Line = New Line
                    graduation.X1 = THICKNESSRULER + 10
                    graduation.X2 = THICKNESSRULER
                    graduation.Y1 = YVideo(count)
                    graduation.Y2 = YVideo(count)
                    graduation.Stroke = New SolidColorBrush(Colors.White)
                    graduation.StrokeThickness = 1
                    MyCanvas.Children.Add(graduation)

                    Dim Nums As Label = New Label
                    Nums.Width = 18
                    Nums.VerticalAlignment = VerticalAlignment.Center
                    Nums.Content = count
                    Nums.FontSize = 8
                    Nums.Foreground = New SolidColorBrush(Colors.White)
                    MyCanvas.Children.Add(Nums)
                    Canvas.SetLeft(Nums, 0)
                    ' Each label is raised 5 px from its tick's pixel row so that the number sits
                    ' beside the tick.
                    Canvas.SetTop(Nums, YVideo(count) - 5)

                End If

            End If
        Next


    End Sub

    ''' <summary>
    ''' Each unit gets a 6 px tick from x 30 to 24, and each fifth unit gets a 10 px tick from 30 to
    ''' 20 plus its number at the left edge. Unlike cmBottom, the step does not widen for large
    ''' sizes.
    ''' </summary>
    Private Sub cmLeft()
        Dim passos As Integer = 5


        For count As Integer = 1 To CInt(RealHeight - 1)
            ' As in cmTop, the Mod 1 part is always true, so only the multiple-of-5 test splits
            ' the two branches.
            If (count Mod 1 = 0 And count Mod passos <> 0) Then

                Dim graduation As Line = New Line
                graduation.X1 = 30
                graduation.X2 = 24
                graduation.Y1 = YVideo(count)
                graduation.Y2 = YVideo(count)
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)
            End If
            If count Mod passos = 0 Then
                Dim graduation As Line = New Line
                graduation.X1 = 30
                graduation.X2 = THICKNESSRULER
                graduation.Y1 = YVideo(count)
                graduation.Y2 = YVideo(count)
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)


                Dim Nums As Label = New Label
                Nums.Width = 18
                Nums.VerticalAlignment = VerticalAlignment.Center
                Nums.Content = count
                Nums.FontSize = 8
                Nums.Foreground = New SolidColorBrush(Colors.White)
                MyCanvas.Children.Add(Nums)
                Canvas.SetLeft(Nums, 0)
                Canvas.SetTop(Nums, YVideo(count) - 5)
            End If


        Next


    End Sub

    ''' <summary>
    ''' Same half-unit loop as inchTop, over RealHeight. Each whole unit gets a 6 px tick from x 30
    ''' to 24 and a label at left 6, raised 6 px.
    ''' </summary>
    Private Sub inchLeft()
        For count As Integer = 1 To CInt(RealHeight * 2 - 1)
            If count Mod 2 = 0 Then
                Dim graduation As Line = New Line
                graduation.X1 = 30
                graduation.X2 = 24
                graduation.Y1 = YVideo(count / 2)
                graduation.Y2 = YVideo(count / 2)
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)

                Dim Nums As Label = New Label
                Nums.Width = 18
                Nums.VerticalAlignment = VerticalAlignment.Center
                Nums.Content = count / 2
                Nums.FontSize = 8
                Nums.Foreground = New SolidColorBrush(Colors.White)
                MyCanvas.Children.Add(Nums)
                Canvas.SetLeft(Nums, 6)
                Canvas.SetTop(Nums, YVideo(count / 2) - 6)

            End If
        Next

    End Sub

    ''' <summary>
    ''' Ticks start at the left edge (x = 0): 8 px every 10 units, and 10 px with a number at left
    ''' 12 every 50 units.
    ''' </summary>
    Private Sub millimeterRight()
        Dim passos As Integer = 50

        For count As Integer = 1 To CInt(RealHeight - 1)
            If count Mod 10 = 0 Then

                If count Mod passos <> 0 Then
                    Dim graduation As Line = New Line
                    graduation.X1 = 0
                    graduation.X2 = 8
                    graduation.Y1 = YVideo(count)
                    graduation.Y2 = YVideo(count)
                    graduation.Stroke = New SolidColorBrush(Colors.White)
                    graduation.StrokeThickness = 1
                    MyCanvas.Children.Add(graduation)
                Else
                    Dim graduation As Line = New Line
                    graduation.X1 = 0
                    graduation.X2 = 10
                    graduation.Y1 = YVideo(count)
                    graduation.Y2 = YVideo(count)
                    graduation.Stroke = New SolidColorBrush(Colors.White)
                    graduation.StrokeThickness = 1
                    MyCanvas.Children.Add(graduation)

                    Dim Nums As Label = New Label
                    Nums.Width = 18
                    Nums.VerticalAlignment = VerticalAlignment.Center
                    Nums.Content = count
                    Nums.FontSize = 8
                    Nums.Foreground = New SolidColorBrush(Colors.White)
                    MyCanvas.Children.Add(Nums)
                    Canvas.SetLeft(Nums, 12)
                    Canvas.SetTop(Nums, YVideo(count) - 6)

                End If


            End If


        Next


    End Sub

    ''' <summary>
    ''' Each unit gets a 6 px tick from x = 0. Multiples of 5 get a 10 px tick and a number at left
    ''' 8, raised 6 px to sit beside the tick.
    ''' </summary>
    Private Sub cmRight()
        Dim passos As Integer = 5


        For count As Integer = 1 To CInt(RealHeight - 1)



            If count Mod 1 = 0 And count Mod passos <> 0 Then
                Dim graduation As Line = New Line
                graduation.X1 = 0
                graduation.X2 = 6
                graduation.Y1 = YVideo(count)
                graduation.Y2 = YVideo(count)
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)
            End If

            If count Mod passos = 0 Then
                Dim graduation As Line = New Line
                graduation.X1 = 0
                graduation.X2 = 10
                graduation.Y1 = YVideo(count)
                graduation.Y2 = YVideo(count)
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)

                Dim Nums As Label = New Label
                Nums.Width = 18
                Nums.VerticalAlignment = VerticalAlignment.Center
                Nums.Content = count
                Nums.FontSize = 8
                Nums.Foreground = New SolidColorBrush(Colors.White)
                MyCanvas.Children.Add(Nums)
                Canvas.SetLeft(Nums, 8)
                Canvas.SetTop(Nums, YVideo(count) - 6)
            End If


        Next

    End Sub

    ''' <summary>
    ''' The half-unit loop keeps only even counts, so each whole unit of RealHeight gets a 6 px tick
    ''' from x = 0 and a label at left 8.
    ''' </summary>
    Private Sub inchRight()
        For count As Integer = 1 To CInt(RealHeight * 2 - 1)
            If count Mod 2 = 0 Then
                Dim graduation As Line = New Line
                graduation.X1 = 0
                graduation.X2 = 6
                graduation.Y1 = YVideo(count / 2)
                graduation.Y2 = YVideo(count / 2)
                graduation.Stroke = New SolidColorBrush(Colors.White)
                graduation.StrokeThickness = 1
                MyCanvas.Children.Add(graduation)

                Dim Nums As Label = New Label
                Nums.Width = 18
                Nums.VerticalAlignment = VerticalAlignment.Center
                Nums.Content = count / 2
                Nums.FontSize = 8
                Nums.Foreground = New SolidColorBrush(Colors.White)
                MyCanvas.Children.Add(Nums)
                Canvas.SetLeft(Nums, 8)
                Canvas.SetTop(Nums, YVideo(count / 2) - 6)
            End If
        Next
    End Sub

End Class
