Imports System.Threading
Imports System.Windows.Threading
Imports System.Globalization
Partial Public Class Application

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' Matched by type name only, so any exception class with this name is dropped without a
        ' message.
        If e.Exception.GetType().Name = "CNCException" Then
            e.Handled = True
            Return
        End If

        ' Switches this thread to en-US, then forces a repaint; any failure while repainting is
        ' ignored.
        If e.Exception.Message.ToLower().Contains("culture") Then
            Dim usCulture As New CultureInfo("en-US")
            Thread.CurrentThread.CurrentCulture = usCulture
            Thread.CurrentThread.CurrentUICulture = usCulture
            Try
                VariabiliGlobali.frmM.InvalidateVisual()
                DoEvents(Me.Dispatcher)
                Create.MainWindow.DoEvents(VariabiliGlobali.frmM.Dispatcher)
            Catch ex As Exception

            End Try

            e.Handled = True
            Return
        End If

        MsgBox("Unhandled Exception: " & e.Exception.Message & " - " & e.Exception.StackTrace)
        e.Handled = True
    End Sub



    Public Shared Sub DoEvents(ByVal dispatch As Dispatcher)
        ' Invoking an empty handler at Background priority returns only after queued
        ' higher-priority work, such as rendering, has run.
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
    End Sub
    ' In dieser Methode findet nichts statt, sie dient ausschlielich als Hook, um mit auf  
    ' den Main-Thread zu kommen (falls der gerade mal Zeit haette zu heben, aber er hebt
    ' immer Zeit zum heben)
    Private Shared Sub DoEventsHandler()

    End Sub

End Class
