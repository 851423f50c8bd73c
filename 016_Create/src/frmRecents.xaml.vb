' Copy of 011_ImageCut/src/frmRecents.xaml.vb (the recent designs list); it reads Create's Recents.dat.
Imports System.Windows
Imports System.Windows.Controls
Imports s = Create.VariabiliGlobali
Public Class frmRecents
    ''' <summary>
    ''' Holds the lines of Recents.dat in file order; list item i shows app(i), so SelectedIndex
    ''' maps straight back to the stored line.
    ''' </summary>
    Dim app() As String
    Public chosenFile As String

    Private Sub frmRecents_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)
        Dim percorsoPrn As String
        percorsoPrn = s.PathSettings & "\Recents.dat"
        app = IO.File.ReadAllLines(percorsoPrn)
        For i = 0 To app.Count - 1
            Dim nitm As New ListBoxItem
            ' Only the shown text drops the literal "/n" and "/r" sequences; chosenFile gets the
            ' line as read.
            nitm.Content = app(i).Replace("/n", "").Replace("/r", "")
            lbxFiles.Items.Add(nitm)
        Next
    End Sub

    Private Sub lbxFiles_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick
        If lbxFiles.SelectedIndex >= 0 Then
            ' chosenFile is left empty whenever no item is selected, so the caller gets the same
            ' result as from Cancel.
            chosenFile = app(lbxFiles.SelectedIndex)
        Else
            chosenFile = ""
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Does the same as a double click on the list.
    ''' </summary>
    Private Sub cmdOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpen.Click
        If lbxFiles.SelectedIndex >= 0 Then
            chosenFile = app(lbxFiles.SelectedIndex)
        Else
            chosenFile = ""
        End If
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        chosenFile = ""
        Me.Close()
    End Sub
End Class
