' Blinks a waiting image while the window is open. On load it sets the wait cursor and starts a
' timer whose ticks switch imgWait between Visible and Hidden. After each switch, DoEvents lets
' the dispatcher finish pending work. The timer is stopped when the window closes.
Imports VB = Microsoft.VisualBasic
''' <summary>
''' Logica di interazione per frmWait.xaml
''' </summary>
Public Class frmWait


    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.Cursor = System.Windows.Input.Cursors.Wait
        Dim timer As New System.Windows.Threading.DispatcherTimer()
        ' TimeSpan counts 100-nanosecond ticks, so 5,000,000 ticks is 0.5 seconds, and the image
        ' changes state twice a second.
        timer.Interval = New TimeSpan(5000000)
        AddHandler timer.Tick, AddressOf Scatto
        ' Without this, the timer would keep calling Scatto after the window has closed.
        AddHandler Me.Closed, Sub(s As Object, ev As EventArgs) timer.Stop()
        timer.Start()

    End Sub

    Private Sub Scatto(ByVal sender As Object, ByVal e As EventArgs)
        If imgWait.Visibility = Windows.Visibility.Visible Then
            imgWait.Visibility = Windows.Visibility.Hidden
        Else
            imgWait.Visibility = Windows.Visibility.Visible
        End If

        DoEvents(Me.Dispatcher)

    End Sub


    ''' <summary>
    ''' Invoke runs the empty handler synchronously at Background priority, so it returns only after
    ''' the dispatcher has handled queued work of higher priority, such as rendering.
    ''' </summary>
    Public Shared Sub DoEvents(dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler),
                         System.Windows.Threading.DispatcherPriority.Background)
    End Sub
    Private Shared Sub DoEventsHandler()
        'Do nothing here
    End Sub

End Class
