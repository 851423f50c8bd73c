' Lets the user pick a material from mats.xml in the settings folder. LoadMat rebuilds the list
' box from that file and shows either only favourites or every material, depending on the star
' toggle. A double-click or OK copies the selected entry's code into MatSel and closes the window.
' If nothing was selected, MatSel is left as it was.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging

Public Class frmMatDB

    Public MatSel As String
    Private ListaMats As New List(Of VStudioClass.Mat)
    ''' <summary>
    ''' Starts as True, so the first load shows only materials with Preferite set.
    ''' </summary>
    Private ViewPreferites As Boolean = True

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        LoadMat()
    End Sub

    Private Sub LoadMat()
        Try
            lstBoxMat.Items.Clear()

            ' The file is read again on every call, so switching the filter also picks up any
            ' changes made on disk. A read error is shown in a message box.
            ListaMats = VStudioClass.Mat.LoadFromFile(VariabiliGlobali.PathSettings & "\settings\mats.xml", False)
            For Each mat As VStudioClass.Mat In ListaMats
                If ViewPreferites = False Or mat.Preferite = True Then
                    'le carico nella lstbox
                    Dim mypanel As New StackPanel
                    mypanel.Orientation = Orientation.Horizontal
                    ' The panel's Tag holds the material code, because the panel is the list item
                    ' that both selection handlers read back.
                    mypanel.Tag = mat.MatCode

                    ' Create an Image element.
                    Dim myImage As New Image
                    myImage.Width = 16
                    myImage.Height = 16
                    'set image source
                    myImage.Source = New BitmapImage(New Uri("/immagini/mat.ico", UriKind.Relative))
                    mypanel.Children.Add(myImage)

                    ' Create a TextBlock 
                    Dim mytextblock As New TextBlock
                    mytextblock.Text = "    " & mat.MatCode & "   -   " & mat.Description
                    mytextblock.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Gainsboro)
                    mytextblock.Tag = mat.MatCode
                    mypanel.Children.Add(mytextblock)
                    'add to the listbox
                    lstBoxMat.Items.Add(mypanel)
                End If
            Next mat
            ' Preselects the first entry so that OK works without a click.
            lstBoxMat.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub lstTool_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstBoxMat.MouseDoubleClick
        ' SelectedItem is late-bound to the StackPanel, so tag returns the code stored in LoadMat.
        If lstBoxMat.SelectedItem IsNot Nothing Then MatSel = lstBoxMat.SelectedItem.tag
        Me.Close()
    End Sub

    Private Sub cmdOkDefOp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOkDefOp.Click
        If lstBoxMat.SelectedItem IsNot Nothing Then MatSel = lstBoxMat.SelectedItem.tag
        Me.Close()
    End Sub

    Private Sub imgViewPref_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgViewPref.MouseLeftButtonUp
        ' Flips the filter and swaps the star icon: an empty star means all materials are shown.
        ' The list is then rebuilt.
        If ViewPreferites = True Then
            ViewPreferites = False
            imgViewPref.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/starempty.png", UriKind.Relative))
        Else
            ViewPreferites = True
            imgViewPref.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/starfilled.png", UriKind.Relative))
        End If
        LoadMat()
    End Sub

End Class
