' Lists the subfolders of the settings path's "mop" folder so the user can open or delete one.
' Open turns SelectedPath into the chosen subfolder's full path, stores its name in
' selectedFolder, sets OK and closes, so the caller reads these fields afterwards. Delete asks for
' confirmation, then removes the folder and rebuilds the list.
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports VStudioWDLL
Imports VStudioClass.SharedLingua
Imports VstudioClass

Partial Public Class OpenNestingWindow
    Public SelectedPath As String = LavorazioneShared.PathSettings + "\mop"
    Public selectedFolder As String
    ''' <summary>
    ''' Stays False unless Open closes the window with an item selected.
    ''' </summary>
    Public OK As Boolean = False

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        lstDir.Items.Clear()
        For Each d In Directory.GetDirectories(SelectedPath)
            Dim di As New DirectoryInfo(d)
            lstDir.Items.Add(di.Name)
        Next
        Lingua.ImpostaLingua(Me, Me.Title)
    End Sub


    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click
        If lstDir.SelectedItem Is Nothing Then Exit Sub
        SelectedPath = SelectedPath + "\" & lstDir.SelectedItem
        selectedFolder = lstDir.SelectedItem
        OK = True
        Close()
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelete.Click
        If lstDir.SelectedItem Is Nothing Then Exit Sub
        If vbYes = MsgBox(MLingua(45, "Sure to delete selected nesting"), vbQuestion + vbYesNo) Then
            ' True deletes the folder together with all its contents.
            Directory.Delete(SelectedPath + "\" & lstDir.SelectedItem, True)
            ' The list is rebuilt from disk, so it shows exactly the folders that remain.
            lstDir.Items.Clear()
            For Each d In Directory.GetDirectories(SelectedPath)
                Dim di As New DirectoryInfo(d)
                lstDir.Items.Add(di.Name)
            Next
        End If
    End Sub
End Class
