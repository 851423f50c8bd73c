' Shows the lines of the RecentsEb.dat file in the settings folder as a pick list, one list entry
' per line. Double-clicking an entry or pressing Open stores its text in chosenFile and closes the
' window. Cancel stores an empty string instead, so the caller reads chosenFile after the window
' closes.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class RecentFilesWindow

    ''' <summary>
    ''' Holds the picked entry's text, or an empty string after Cancel.
    ''' </summary>
    Public chosenFile As String

    Private Sub frmRecents_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        GeneraFileLingua(Me, Title)
        ImpostaLingua(Me, Title)

        ' The file must already exist, since ReadAllLines throws on a missing path.
        Dim Patha As String = PathSettings & "\RecentsEb.dat"

        Dim Arraya(IO.File.ReadAllLines(Patha).Count) As String
        Arraya = IO.File.ReadAllLines(Patha)
        ' Entries keep the file's line order and duplicate lines also appear.
        For res As Integer = 0 To Arraya.Count - 1
            Dim cell As New ListBoxItem
            cell.Content = Arraya(res)
            lbxFiles.Items.Add(cell)
        Next

    End Sub

    Private Sub lbxFiles_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick
        ' With nothing selected the window stays open and chosenFile keeps its previous value.
        If lbxFiles.SelectedItem Is Nothing Then Exit Sub
        ' SelectedItem is the ListBoxItem built at load, so its Content is the original line.
        chosenFile = lbxFiles.SelectedItem.content
        Me.Close()
    End Sub

    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click
        If lbxFiles.SelectedItem Is Nothing Then Exit Sub
        chosenFile = lbxFiles.SelectedItem.content
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        chosenFile = ""
        Me.Close()
    End Sub

End Class
