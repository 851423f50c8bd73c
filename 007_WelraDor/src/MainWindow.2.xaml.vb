Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports VStudioClass

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Settings live beside the executable, independent of the working directory.
    ''' </summary>
    Private MySettings As Setting = New Setting(My.Application.Info.DirectoryPath & "\settings\settings.xml")
    Private listaMatCode As New List(Of MatCode)
    Private ListaMats As New List(Of DefaultSizes)
    Private MatSel As New DefaultSizes
    Private ListaOpen As New List(Of DefaultSizes)
    Private OpenSel As New DefaultSizes
    
    Private listaDetTools As New List(Of ToolsDetail)
    Private CurrentMachine As New MachineModel(True)
    Private lstMach As New List(Of MachineModel)

    Public Sub New()
        InitializeComponent()
    End Sub
    
    Private Sub MainWindow_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        
        Try
            ' A window activated while minimized always returns maximized, not at its earlier
            ' size.
            If Me.WindowState = WindowState.Minimized Then
                DoEvents(Me.Dispatcher)
                Me.WindowState = WindowState.Maximized
                Me.Activate()
                DoEvents(Me.Dispatcher)
            End If
        Catch ex As Exception
            
        End Try
        
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' A failed backup ends the program via End, skipping any remaining close handling.
        If Not AutoBackupFile(PathSettings) Then
            End
        End If

        
    End Sub

   
End Class
