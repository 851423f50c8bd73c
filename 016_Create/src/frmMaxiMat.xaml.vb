' Edits a rectangular layout given by external, opening and border sizes (width and height each),
' the three tool codes used for them, and which parts of a 2- or 4-part division are selected. On
' load, FillForm copies a saved MaxyMatParameter into the controls when its file was found;
' otherwise only the default tool icons are shown. The mode radio buttons pick which two size
' groups are typed in, and CalculateParameter derives the third from them whenever a spinner is
' confirmed. OK validates, recalculates, writes everything back through SaveValue and sets Ok;
' Cancel closes with Ok left False.
Imports System.Windows.Forms

Public Class frmMaxiMAt
    ''' <summary>
    ''' Tool codes start from GetDefautlToolCode, are replaced by the saved codes in FillForm and by
    ''' the tool pickers, and are copied into MaxiMatPar by SaveValue.
    ''' </summary>
    Public extToolCode As String = GetDefautlToolCode()
    Public opeToolCode As String = GetDefautlToolCode()
    Public bordToolCode As String = GetDefautlToolCode()
    ''' <summary>
    ''' Set to True only after a successful save in cmdOk_Click, so Cancel or closing the window
    ''' leaves it False for the caller to check.
    ''' </summary>
    Public Ok As Boolean = False
    ''' <summary>
    ''' Read by FillForm only when FileFound is True; SaveValue overwrites its fields and calls
    ''' Save.
    ''' </summary>
    Private MaxiMatPar As New MaxyMatParameter

    Private Sub frmMaxiMat_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Call ImpostaLingua(Me, Me.Title)
        FillForm()
    End Sub

    Private Sub FillForm()
        If MaxiMatPar.FileFound Then
            With MaxiMatPar
                ' Mode A means external and border are given, B means opening and border, C means
                ' opening and external. The click handlers are called by hand because setting
                ' IsChecked in code does not raise Click, so the group enabling would not follow.
                ' Any other Mode value leaves the XAML defaults.
                Select Case .Mode
                    Case "A"
                        rdbEB.IsChecked = True
                        rdbEB_Click(Me, Nothing)
                    Case "B"
                        rdbOB.IsChecked = True
                        rdbOB_Click(Me, Nothing)
                    Case "C"
                        rdbOE.IsChecked = True
                        rdbOE_Click(Me, Nothing)
                End Select

                ' The saved text is copied unchecked; CheckValue validates it later.
                updWO.Text = .Ow
                updHO.Text = .Oh
                updWE.Text = .Ew
                updHE.Text = .Eh
                updWB.Text = .Bw
                updHB.Text = .Bh

                imgET.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(.ET) & ".ico", UriKind.Relative))
                extToolCode = .ET
                imgOT.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(.OT) & ".ico", UriKind.Relative))
                opeToolCode = .OT
                imgBT.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(.BT) & ".ico", UriKind.Relative))
                bordToolCode = .BT

                ' Only "2" selects the two-part layout; any other Division value falls to the
                ' four-part layout.
                If .Division = "2" Then
                    chk1.Visibility = Windows.Visibility.Visible
                    chk2.Visibility = Windows.Visibility.Visible
                    chk3.Visibility = Windows.Visibility.Hidden
                    chk4.Visibility = Windows.Visibility.Hidden

                    ' All boxes are cleared first so only digits found in Parts end up ticked,
                    ' e.g. Parts "13" in the four-part branch ticks chk1 and chk3.
                    chk1.IsChecked = False
                    chk2.IsChecked = False
                    chk3.IsChecked = False
                    chk4.IsChecked = False

                    If .Parts.Contains("1") Then chk1.IsChecked = True
                    If .Parts.Contains("2") Then chk2.IsChecked = True

                    rdb2.IsChecked = True

                    Image1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/MaxiM.png", UriKind.Relative))

                Else
                    chk1.Visibility = Windows.Visibility.Visible
                    chk2.Visibility = Windows.Visibility.Visible
                    chk3.Visibility = Windows.Visibility.Visible
                    chk4.Visibility = Windows.Visibility.Visible

                    chk1.IsChecked = False
                    chk2.IsChecked = False
                    chk3.IsChecked = False
                    chk4.IsChecked = False

                    If .Parts.Contains("1") Then chk1.IsChecked = True
                    If .Parts.Contains("2") Then chk2.IsChecked = True
                    If .Parts.Contains("3") Then chk3.IsChecked = True
                    If .Parts.Contains("4") Then chk4.IsChecked = True

                    rdb4.IsChecked = True

                    Image1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/MaxiMat4.png", UriKind.Relative))
                End If
            End With

        Else
            ' No saved file: mode and sizes keep their XAML values and only the icons for the
            ' default tool codes are loaded.
            imgET.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(extToolCode) & ".ico", UriKind.Relative))
            imgOT.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(opeToolCode) & ".ico", UriKind.Relative))
            imgBT.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(bordToolCode) & ".ico", UriKind.Relative))
        End If
    End Sub

    Private Sub SaveValue()
        With MaxiMatPar
            ' If no mode button is checked, Mode keeps its previous value.
            If rdbEB.IsChecked Then .Mode = "A"
            If rdbOB.IsChecked Then .Mode = "B"
            If rdbOE.IsChecked Then .Mode = "C"

            .Ow = updWO.Text
            .Oh = updHO.Text
            .Ew = updWE.Text
            .Eh = updHE.Text
            .Bw = updWB.Text
            .Bh = updHB.Text

            .ET = extToolCode
            .OT = opeToolCode
            .BT = bordToolCode

            ' Parts is rebuilt in ascending digit order, e.g. chk1 and chk4 in four-part mode give
            ' "14". In two-part mode chk3 and chk4 are ignored even if they are still ticked.
            .Parts = ""
            If rdb2.IsChecked = True Then
                If chk1.IsChecked = True Then .Parts = .Parts & "1"
                If chk2.IsChecked = True Then .Parts = .Parts & "2"

                .Division = "2"
            Else
                If chk1.IsChecked = True Then .Parts = .Parts & "1"
                If chk2.IsChecked = True Then .Parts = .Parts & "2"
                If chk3.IsChecked = True Then .Parts = .Parts & "3"
                If chk4.IsChecked = True Then .Parts = .Parts & "4"

                .Division = "4"
            End If
        End With

        MaxiMatPar.Save()
    End Sub

    ''' <summary>
    ''' Fills the group that is disabled in the current mode from the two enabled ones, opening =
    ''' external - 2 * border. E.g. external width 100 and border 10 give opening 80 (mode A),
    ''' opening 80 and border 10 give external 100 (mode B), external 100 and opening 80 give border
    ''' 10 (mode C). Nothing changes if CheckValue fails.
    ''' </summary>
    Private Sub CalculateParameter()
        If CheckValue() Then
            If rdbEB.IsChecked Then
                updWO.Text = Format$(CDbl(updWE.Text) - (CDbl(updWB.Text) * 2), VSettings.FormatString)
                updHO.Text = Format$(CDbl(updHE.Text) - (CDbl(updHB.Text) * 2), VSettings.FormatString)
            End If
            If rdbOB.IsChecked Then
                updWE.Text = Format$(CDbl(updWO.Text) + (CDbl(updWB.Text) * 2), VSettings.FormatString)
                updHE.Text = Format$(CDbl(updHO.Text) + (CDbl(updHB.Text) * 2), VSettings.FormatString)
            End If
            If rdbOE.IsChecked Then
                updWB.Text = Format$((CDbl(updWE.Text) - CDbl(updWO.Text)) / 2, VSettings.FormatString)
                updHB.Text = Format$((CDbl(updHE.Text) - CDbl(updHO.Text)) / 2, VSettings.FormatString)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False when any text cannot be converted by CDbl, such as an empty box, and also when
    ''' no mode button is checked, since no branch assigns the result.
    ''' </summary>
    Private Function CheckValue() As Boolean
        Try
            If rdbEB.IsChecked Then
                ' Twice the border must be strictly smaller than the external size, so the derived
                ' opening is always greater than zero.
                If CDbl(updWB.Text) > 0 And CDbl(updHB.Text) > 0 And CDbl(updWE.Text) > 0 And CDbl(updHE.Text) > 0 And CDbl(updWB.Text) * 2 < CDbl(updWE.Text) And CDbl(updHB.Text) * 2 < CDbl(updHE.Text) Then
                    CheckValue = True
                Else
                    CheckValue = False
                End If
            ElseIf rdbOB.IsChecked Then
                ' No size comparison is needed here because the external size is derived by adding
                ' the border, so it is always larger than the opening.
                If CDbl(updWB.Text) > 0 And CDbl(updHB.Text) > 0 And CDbl(updWO.Text) > 0 And CDbl(updHO.Text) > 0 Then
                    CheckValue = True
                Else
                    CheckValue = False
                End If
            ElseIf rdbOE.IsChecked Then
                ' The opening must be strictly smaller than the external size so the derived
                ' border is greater than zero; equal sizes are rejected.
                If CDbl(updWE.Text) > 0 And CDbl(updHE.Text) > 0 And CDbl(updWO.Text) > 0 And CDbl(updHO.Text) > 0 And CDbl(updWO.Text) < CDbl(updWE.Text) And CDbl(updHO.Text) < CDbl(updHE.Text) Then
                    CheckValue = True
                Else
                    CheckValue = False
                End If
            End If
        Catch ex As Exception
            CheckValue = False
        End Try
    End Function

    ''' <summary>
    ''' An empty ChosenCode leaves the current code and icon untouched; the same pattern is repeated
    ''' for the opening and border tools below.
    ''' </summary>
    Private Sub cmdET_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdET.Click
        Dim frm As New SceltaTool
        With frm
            .OldTool = extToolCode
            .TipoDiTaglio = "*"
            .ShowDialog()
            If .ChosenCode <> "" Then
                extToolCode = .ChosenCode
                imgET.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(.ChosenCode) & ".ico", UriKind.Relative))
            End If
        End With
    End Sub

    Private Sub cmdOT_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOT.Click
        Dim frm As New SceltaTool
        With frm
            .OldTool = opeToolCode
            .TipoDiTaglio = "*"
            .ShowDialog()
            If .ChosenCode <> "" Then
                opeToolCode = .ChosenCode
                imgOT.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(.ChosenCode) & ".ico", UriKind.Relative))
            End If
        End With
    End Sub

    Private Sub cmdBT_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdBT.Click
        Dim frm As New SceltaTool
        With frm
            .OldTool = bordToolCode
            .TipoDiTaglio = "*"
            .ShowDialog()
            If .ChosenCode <> "" Then
                bordToolCode = .ChosenCode
                imgBT.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & GetToolIconName(.ChosenCode) & ".ico", UriKind.Relative))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Enables the two input groups for this mode and disables the derived opening group, which
    ''' CalculateParameter fills.
    ''' </summary>
    Private Sub rdbEB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdbEB.Click
        grpExternal.IsEnabled = True
        grpBorder.IsEnabled = True
        grpOpening.IsEnabled = False
    End Sub

    Private Sub rdbOB_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdbOB.Click
        grpExternal.IsEnabled = False
        grpBorder.IsEnabled = True
        grpOpening.IsEnabled = True
    End Sub

    Private Sub rdbOE_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdbOE.Click
        grpExternal.IsEnabled = True
        grpBorder.IsEnabled = False
        grpOpening.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Shared by all six spinners; Tab also recalculates, so the derived group is updated as focus
    ''' leaves a box.
    ''' </summary>
    Private Sub updHB_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updWB.KeyDown, updHB.KeyDown, updWO.KeyDown, updHO.KeyDown, updWE.KeyDown, updHE.KeyDown
        If e.Key = Windows.Input.Key.Enter Or e.Key = Windows.Input.Key.Tab Then
            CalculateParameter()
        End If
    End Sub

    Private Sub updHB_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles updWB.ButtonClick, updHB.ButtonClick, updWO.ButtonClick, updHO.ButtonClick, updWE.ButtonClick, updHE.ButtonClick
        CalculateParameter()
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' And does not short-circuit, so both checks always run. CalculateParameter runs before
        ' SaveValue so the derived group matches the inputs even if the user never confirmed a
        ' spinner.
        If CheckValue() And CheckSpunte() Then
            CalculateParameter()
            SaveValue()
            Ok = True
            Close()
        Else
            ' The dialog stays open so the values can be corrected.
            MsgBox(MLingua(129, "Not Valid Parameter"), MsgBoxStyle.Critical)
        End If
    End Sub

    ''' <summary>
    ''' At least one visible part box must be ticked; in two-part mode a tick left on chk3 or chk4
    ''' from the four-part layout does not count.
    ''' </summary>
    Private Function CheckSpunte() As Boolean
        If rdb2.IsChecked = True Then
            If chk1.IsChecked = True Or chk2.IsChecked = True Then
                CheckSpunte = True
            Else
                CheckSpunte = False
            End If
        Else
            If chk1.IsChecked = True Or chk2.IsChecked = True Or chk3.IsChecked = True Or chk4.IsChecked = True Then
                CheckSpunte = True
            Else
                CheckSpunte = False
            End If
        End If
    End Function

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' Closes without calling SaveValue, so MaxiMatPar is not saved.
        Ok = False
        Close()
    End Sub

    ''' <summary>
    ''' chk3 and chk4 are hidden but keep their check state, so switching back to rdb4 shows the
    ''' earlier ticks again.
    ''' </summary>
    Private Sub rdb2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdb2.Click
        chk1.Visibility = Windows.Visibility.Visible
        chk2.Visibility = Windows.Visibility.Visible
        chk3.Visibility = Windows.Visibility.Hidden
        chk4.Visibility = Windows.Visibility.Hidden

        Image1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/MaxiM.png", UriKind.Relative))
    End Sub

    Private Sub rdb4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdb4.Click
        chk1.Visibility = Windows.Visibility.Visible
        chk2.Visibility = Windows.Visibility.Visible
        chk3.Visibility = Windows.Visibility.Visible
        chk4.Visibility = Windows.Visibility.Visible

        Image1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/MaxiMat4.png", UriKind.Relative))
    End Sub

    Private Sub Window_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Windows.Input.Key.F1 Then Call OpenHelp(34)
    End Sub
End Class
