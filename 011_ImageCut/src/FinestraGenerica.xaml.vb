' Shows a window listing materials read from the settings file mats.xml and lets the user pick
' one, leaving its material code in SelectedMat. LoadMat rebuilds the list each time the window
' loads and each time the star image is clicked, which switches between preferred-only and all
' materials. OK and a double-click share one path that copies the selected item's code and closes
' the window, while Cancel clears SelectedMat.
Imports ZenviTroWDLL
Imports ZenviTroClass
Imports System.Windows.Markup
Imports System.ComponentModel
Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class frmSceltaMat

    ''' <summary>
    ''' Holds the chosen material code after OK, or an empty string after Cancel; closing the window
    ''' any other way leaves it unchanged.
    ''' </summary>
    Public SelectedMat As String
    ''' <summary>
    ''' Starts as True, so the list first shows only preferred materials.
    ''' </summary>
    Private ViewPreferites As Boolean = True

    Private Sub frmSceltaTool_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        LoadMat()

    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        If lstMat.SelectedIndex = -1 Then Exit Sub
        ' Reads the item's Tag, which LoadMat sets to the bare MatCode, not the "code -
        ' description" text that is displayed.
        SelectedMat = lstMat.SelectedItem.tag
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        SelectedMat = ""
        Me.Close()
    End Sub

    Private Sub lstMat_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstMat.MouseDoubleClick

        If lstMat.SelectedIndex <> -1 Then
            ' Reuses the OK handler, so a double-click also stores the code and closes the window.
            cmdOk_Click(Me, Nothing)
        End If

    End Sub

    Private Sub LoadMat()

        ' Clearing is needed because LoadMat runs again on every star toggle and would otherwise
        ' append duplicates.
        lstMat.Items.Clear()

        Dim List1 As List(Of Mat)
        List1 = Mat.LoadFromFile(LavorazioneShared.PathSettings & "\settings\mats.xml", False)

        For x As Integer = 0 To List1.Count - 1
            ' With the filter off every material passes; with it on only preferred ones do, e.g. 3
            ' materials with 1 preferred give 1 row instead of 3.
            If Not ViewPreferites Or List1(x).Preferite Then
                Dim sp As New StackPanel
                sp.Orientation = Orientation.Horizontal
                sp.Tag = List1(x).MatCode

                Dim lbl As New TextBlock
                lbl.Text = List1(x).MatCode & " - " & List1(x).Description
                lbl.Foreground = New SolidColorBrush(Colors.Gainsboro)
                sp.Children.Add(lbl)

                lstMat.Items.Add(sp)
            End If
        Next

        ' Preselecting the first row lets OK work without a click; an empty list leaves the index
        ' at -1, so OK does nothing.
        If lstMat.Items.Count <> 0 Then
            lstMat.SelectedIndex = 0
        End If

    End Sub

    Private Sub imgViewPref_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgViewPref.MouseLeftButtonUp
        ' The star image tracks the filter: filled means preferred-only, empty means all.
        If ViewPreferites Then
            ViewPreferites = False
            imgViewPref.Source = New BitmapImage(New Uri("/immagini/starempty.png", UriKind.Relative))
        Else
            ViewPreferites = True
            imgViewPref.Source = New BitmapImage(New Uri("/immagini/starfilled.png", UriKind.Relative))
        End If
        LoadMat()
    End Sub

End Class
