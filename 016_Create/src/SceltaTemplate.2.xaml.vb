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
    ''' <summary>
    ''' Colours the slots after the theme. Opened for a corner (SoloCorner) only the CORNERS page is
    ''' offered; opened for a favourite slot (NoPatterns) the corner files page is left out.
    ''' </summary>
    Private Sub F000_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        settacolore()
        CaricaTema()
        If SoloCorner Then
            For Each ti As TabItem In TabControl1.Items
                If ti IsNot TabItemCorne Then ti.Visibility = Visibility.Collapsed
            Next
            TabControl1.SelectedItem = TabItemCorne
        End If
        If NoPatterns Then TabItemCornerFMD.Visibility = Visibility.Collapsed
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
