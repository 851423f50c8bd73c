' Material picker that fills lstMat from mats.xml, showing only favourites while ViewPreferites is
' True; the star image toggles that filter and reloads the list. Each row's Tag holds the material
' code. OK or a double-click copies that code into SelectedMat and closes, while Cancel sets it to
' an empty string. With no row selected, OK leaves the window open.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports VStudioClass
Imports System.Windows.Media.Imaging

Partial Public Class frmSceltaMat
    'public variables
    Public SelectedMat As String
    'private variables
    Private ViewPreferites As Boolean = True

    Private Sub frmSceltaTool_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        LoadMat()

    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click

        If lstMat.SelectedIndex <> -1 Then
            ' SelectedItem is the StackPanel built in LoadMat, so its late-bound Tag is the
            ' MatCode string.
            SelectedMat = lstMat.SelectedItem.tag
            Me.Close()
        End If

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click

        SelectedMat = ""
        Me.Close()

    End Sub

    Private Sub lstMat_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstMat.MouseDoubleClick

        If lstMat.SelectedIndex <> -1 Then cmdOk_Click(Me, Nothing)

    End Sub

    Private Sub LoadMat()

        ' Clearing first makes each toggle rebuild the list instead of appending to it.
        lstMat.Items.Clear()
        Dim MatList As List(Of Mat) = Mat.LoadFromFile(PathSettings & "\settings\mats.xml", False)

        For i = 0 To MatList.Count - 1

            ' With ViewPreferites False every material passes; with True only those marked
            ' Preferite are shown.
            If ViewPreferites = False Or MatList.Item(i).Preferite = True Then
                'preferites mats
                Dim st1 As StackPanel = New StackPanel()
                st1.Orientation = Orientation.Horizontal
                st1.Tag = MatList.Item(i).MatCode

                Dim tb1 As TextBlock = New TextBlock()
                tb1.Text = MatList.Item(i).MatCode & " - " & MatList.Item(i).Description
                tb1.Foreground = New SolidColorBrush(Colors.Gainsboro)

                st1.Children.Add(tb1)
                lstMat.Items.Add(st1)
            End If
        Next

        ' Preselect the first row so OK works without a click. An empty list leaves SelectedIndex
        ' at -1.
        If lstMat.Items.Count <> 0 Then lstMat.SelectedIndex = 0

    End Sub

    Private Sub imgViewPref_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles imgViewPref.MouseLeftButtonUp

        ' The star image mirrors the filter: an empty star means all materials, a filled star
        ' means favourites only.
        If ViewPreferites = True Then
            ViewPreferites = False
            imgViewPref.Source = New BitmapImage(New Uri("/immagini/starempty.png", UriKind.Relative))
        Else
            ViewPreferites = True
            imgViewPref.Source = New BitmapImage(New Uri("/immagini/starfilled.png", UriKind.Relative))
        End If

        LoadMat()

    End Sub
End Class
