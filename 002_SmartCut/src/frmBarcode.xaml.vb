' Collects a file name, typed or picked from disk, and the stations to work on, and returns them
' to the caller through fileName and Stations. On load, the station checkboxes are hidden when
' only one station is available or a single station is forced, and in the forced case only that
' station is checked. Pressing Enter in the text box runs the same path as Open.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports VStudioWDLL

''' <summary>
''' Logica di interazione per frmBarCode.xaml
''' </summary>
Partial Public Class frmBarCode

    ''' <summary>
    ''' Empty after Cancel, otherwise the raw text of the box.
    ''' </summary>
    Public Property fileName As String
    ''' <summary>
    ''' Appended to rather than reset. With both boxes checked it ends up "LR".
    ''' </summary>
    Public Property Stations As String
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        ' One physical station with no virtual second one: both boxes are hidden, Right is
        ' unchecked, and Left keeps its state from the markup.
        If LavorazioneShared.Machine.Stations = 1 And LavorazioneShared.VSettings.Virtual2Stations = False Then
            cbxRight.IsChecked = False
            cbxRight.Visibility = Windows.Visibility.Hidden
            cbxLeft.Visibility = Windows.Visibility.Hidden
        ElseIf LavorazioneShared.VSettings.UsaSoloStazione <> VStudioClass.EnumClass.Stazioni.AMBEDUE Then
            If LavorazioneShared.VSettings.UsaSoloStazione = VStudioClass.EnumClass.Stazioni.LEFT Then
                cbxRight.IsChecked = False
                cbxLeft.IsChecked = True
            Else
                cbxRight.IsChecked = True
                cbxLeft.IsChecked = False
            End If
            cbxRight.Visibility = Windows.Visibility.Hidden
            cbxLeft.Visibility = Windows.Visibility.Hidden
        End If
        ' Focus goes to the text box so input can go straight into it.
        txtBarCode.Focus()
    End Sub

    Private Sub txtBarCode_KeyDown(sender As Object, e As KeyEventArgs) Handles txtBarCode.KeyDown
        If e.Key = Key.Enter Then
            cmdOpen_Click(Me, Nothing)
        End If
    End Sub

    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click
        ' At least one station must be checked, otherwise a warning is shown and the dialog stays
        ' open.
        If cbxLeft.IsChecked = False And cbxRight.IsChecked = False Then
            MsgBox(VStudioClass.SharedLingua.MLingua(21, "Check Left or Right Station"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If cbxLeft.IsChecked Then
            Stations += "L"
        End If
        If cbxRight.IsChecked Then
            Stations += "R"
        End If
        ' The text is not checked, so an empty box returns an empty name, the same as Cancel.
        fileName = txtBarCode.Text
        Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        fileName = ""
        Close()
    End Sub

    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdImport.Click
        Dim openFile As New Forms.OpenFileDialog
        openFile.InitialDirectory = LavorazioneShared.VSettings.DefaultPasspartoutPath
        If openFile.ShowDialog() = Forms.DialogResult.OK Then
            ' The full path replaces the text, and Open must still be pressed.
            txtBarCode.Text = openFile.FileName
        End If


    End Sub
End Class
