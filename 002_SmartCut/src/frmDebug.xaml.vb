' Plays back a path figure as dots: apri trims it, stores it in Path and shows the window modally,
' then Button1 marks the start point red and each segment end green, yielding to the dispatcher
' between dots.
Imports System.Threading.Thread
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading


Public Class frmDebug
    Public Path As New PathGeometry
    Sub apri(ByVal opf As PathFigure)
        Dim a As Integer
        For a = 0 To 40
            ' Removes indices 69 down to 29 from the caller's figure itself, so the figure needs
            ' at least 70 segments or RemoveAt throws.
            opf.Segments.RemoveAt(70 - a - 1)
        Next
        Path.Figures.Add(opf)
        cbosize.SelectedIndex = 4
        txtDelay.Text = 0.005

        Me.ShowDialog()
    End Sub
    Private Sub disegnaEllisse(ByVal p As Point, ByVal startPoint As Boolean)
        Dim e As New Ellipse
        e.Width = cbosize.Text
        e.Height = cbosize.Text
        If startPoint Then
            e.Fill = New SolidColorBrush(Colors.Red)
        Else
            e.Fill = New SolidColorBrush(Colors.Green)
        End If
        Canvas1.Children.Add(e)

        ' Positions are taken relative to the path bounds' top-left corner, and the point sets the
        ' ellipse's corner, not its centre.
        Canvas.SetLeft(e, Utility.XVideo(p.X - Path.Bounds.Left, Canvas1, Path.Bounds.Width))
        Canvas.SetTop(e, Utility.YVideo(p.Y - Path.Bounds.Top, Canvas1, Path.Bounds.Height))

    End Sub

    Private Sub Button1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
        Dim pf As PathFigure = Path.Figures(0)

        disegnaEllisse(pf.StartPoint, True)
        For Each ls As LineSegment In pf.Segments
            disegnaEllisse(ls.Point, False)

            If IsNumeric(txtDelay.Text) Then Delay(txtDelay.Text) Else Delay(0.005)
            DoEvents(Dispatcher)
        Next

    End Sub
    Private Sub DoEvents(ByVal dispatch As Dispatcher)
        ' A synchronous invoke at Background priority returns only after pending rendering has
        ' run, so each dot appears before the next.
        dispatch.Invoke(
            New Action(AddressOf DoEventsHandler),
            DispatcherPriority.Background)
    End Sub
    Private Sub DoEventsHandler()
    End Sub

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

    End Sub
End Class
