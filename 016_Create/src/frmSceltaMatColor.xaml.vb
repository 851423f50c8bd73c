' Two-level picker for a material colour. LoadMat fills lstMat from mats.xml, showing favourites
' only while ViewPreferites is True. Each selection change in lstMat runs LoadMatColors, which
' lists the colours read from matcolors.xml for the selected material's code. Each colour row
' carries its ColorCode in Tag. OK or a double-click copies it into SelectedMatColor and closes,
' and Cancel sets it to an empty string.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VStudioClass
Imports System.Windows.Media.Imaging

Partial Public Class frmSceltaMatColor
    'public variables
    Public SelectedMatColor As String
    'private variables
    Private ViewPreferites As Boolean = True

    Private Sub frmSceltaTool_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Title)
        LoadMat()
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click

        If lstMatColors.SelectedIndex <> -1 Then
            ' The Tag is the ColorCode string used to paint the swatch, not the Code shown in the
            ' label.
            SelectedMatColor = lstMatColors.SelectedItem.tag
            Me.Close()
        End If

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click

        SelectedMatColor = ""
        Me.Close()

    End Sub

    Private Sub lstMatC_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstMatColors.MouseDoubleClick

        If lstMatColors.SelectedIndex <> -1 Then cmdOk_Click(Me, Nothing)

    End Sub

    Private Sub LoadMat()

        lstMat.Items.Clear()
        Dim MatList As List(Of Mat) = Mat.LoadFromFile(PathSettings & "\settings\mats.xml", False)

        For i = 0 To MatList.Count - 1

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

        ' Selecting the first material raises SelectionChanged, which loads its colours, so the
        ' colour list is filled on open.
        If lstMat.Items.Count <> 0 Then lstMat.SelectedIndex = 0

    End Sub

    Private Sub LoadMatColors()

        lstMatColors.Items.Clear()

        ' With no material selected, for example when the list is empty, the colour list stays
        ' empty and no file is read.
        If lstMat.SelectedItem Is Nothing Then Exit Sub

        ' The material row's Tag, its MatCode, is passed along with the file path.
        Dim MatColorsList As List(Of MatColors) = MatColors.LoadFromFile(PathSettings & "\settings\matcolors.xml", lstMat.SelectedItem.tag)

        For i = 0 To MatColorsList.Count - 1

            Dim st1 As StackPanel = New StackPanel()
            st1.Orientation = Orientation.Horizontal
            st1.Tag = MatColorsList.Item(i).ColorCode

            Dim rectColor As New Shapes.Rectangle
            rectColor.Width = 40
            rectColor.Height = 20
            ' ColorCode must be text that ColorConverter can parse, such as "#FF0000" or a colour
            ' name. Otherwise ConvertFromString throws.
            rectColor.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(MatColorsList.Item(i).ColorCode))

            st1.Children.Add(rectColor)

            Dim tb1 As TextBlock = New TextBlock()
            ' Code "A1" with Name "Red" shows "A1 - Red"; with an empty Name only "A1" is shown.
            tb1.Text = MatColorsList.Item(i).Code & If(MatColorsList.Item(i).Name <> "", " - " & MatColorsList.Item(i).Name, "")
            tb1.Foreground = New SolidColorBrush(Colors.Gainsboro)
            tb1.Margin = New Thickness(20, 0, 0, 0)

            st1.Children.Add(tb1)
            lstMatColors.Items.Add(st1)
        Next

        ' Preselect the first colour so OK can be pressed straight away.
        If lstMatColors.Items.Count <> 0 Then lstMatColors.SelectedIndex = 0

    End Sub

    Private Sub imgViewPref_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles imgViewPref.MouseLeftButtonUp

        If ViewPreferites = True Then
            ViewPreferites = False
            imgViewPref.Source = New BitmapImage(New Uri("/immagini/starempty.png", UriKind.Relative))
        Else
            ViewPreferites = True
            imgViewPref.Source = New BitmapImage(New Uri("/immagini/starfilled.png", UriKind.Relative))
        End If

        ' Rebuilding lstMat changes its selection, and that change reloads the colour list.
        LoadMat()

    End Sub

    Private Sub lstMat_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lstMat.SelectionChanged

        LoadMatColors()

    End Sub
End Class
