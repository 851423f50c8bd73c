' Catches exceptions that reach the WPF dispatcher unhandled and marks each one handled so the
' application keeps running. Only exceptions not named CNCException are logged first.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

Public Class Application

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' Process unhandled exception
        If e.Exception.GetType.Name = "CNCException" Then
            e.Handled = True
        Else
            FunzioniVarie.RecordGenericException("Unhandled Exception: " & e.Exception.Message & " - " & e.Exception.StackTrace)
            e.Handled = True
        End If

        ' Prevent default unhandled exception processing
    End Sub

End Class
