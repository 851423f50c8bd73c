Imports System.Windows.Threading
Imports System.ComponentModel

Partial Public Class SceltaTemplate
    Inherits Window

    Dim colore As String = ""

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Dim lstFileCornerFMD As New List(Of System.IO.FileInfo)
    Public Shared Sub DoEvents(ByVal dispatch As Dispatcher)
        ' Invoke blocks until this empty action runs at Background priority, so queued
        ' higher-priority work such as rendering runs first.
        dispatch.Invoke( _
              DispatcherPriority.Background, _
              New Action(AddressOf DoEventsHandler))
    End Sub
    Private Shared Sub DoEventsHandler()
    End Sub
    Private Sub SceltaTemplate_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        ' Clears the flag however the window is closed.
        VariabiliGlobali.IgnoraTrasparenza = False
    End Sub

End Class
