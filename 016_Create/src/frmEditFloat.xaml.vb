' Edits one tree node whose Header holds a comma-separated float-mat step: a distance, a cut type,
' a tool code and a mode. OpenEdit fills the controls with defaults for a node being added, or by
' splitting the existing header, then shows the window modally. The buttons set OK so the caller
' can check it after OpenEdit returns. Changing the cut type or pressing the tool button may swap
' the tool, whose code is kept in imgL.ToolTip and written back into the header by cmdOk.
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports VStudioClass

Public Class frmEditFloat
    Dim Tvi As TreeViewItem
    ''' <summary>
    ''' True when the node was opened in add mode, so cmdOk also gives it a new name.
    ''' </summary>
    Dim NewFM As Boolean
    ''' <summary>
    ''' Set only by the two buttons, so on a fresh instance it stays False if the window is closed
    ''' any other way.
    ''' </summary>
    Public OK As Boolean

    Public Sub OpenEdit(ByRef FM As TreeViewItem)
        If FM Is Nothing Then Return
        Tvi = FM
        If Tvi.Name.ToUpper.Contains("ADD") Then
            updL.Text = -VSettings.LayerDistances
            cboL.Text = "Normal Cut"
            imgL.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ToolForTypeOfCut(EnumClass.TypeOfCut.TaglioNormale)) & ".ico", UriKind.Relative))
            imgL.ToolTip = ToolForTypeOfCut(EnumClass.TypeOfCut.TaglioNormale)
            cboMode.Text = "Single Opening"
            NewFM = True
        Else
            ' Expects the layout cmdOk writes, "FloatMat, R <distance>, <cut>, <tool>, <mode>"; a
            ' header with fewer than five fields throws.
            Dim buff() As String = Split(Tvi.Header, ",")
            ' For example, " R 2.5" becomes "2.5" once the R is removed, and Val reads it as 2.5.
            updL.Text = Val(buff(1).Replace("R", "").Trim)
            cboL.Text = buff(2).Trim
            imgL.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(buff(3).Trim) & ".ico", UriKind.Relative))
            imgL.ToolTip = buff(3).Trim
            cboMode.Text = buff(4).Trim
            NewFM = False
        End If
        ShowDialog()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OK = False
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' The tool code is read back from the tooltip, because that is where every tool change
        ' stores it.
        Tvi.Header = "FloatMat, R " & Str(Format(CDbl(updL.Text), VSettings.FormatString)) & ", " & cboL.Text & ", " & imgL.ToolTip & ", " & cboMode.Text
        If NewFM Then
            ' The parent must be a TreeViewItem, otherwise the cast fails. For example, with three
            ' items under the parent and "1" as the fourth character of the old name, the new name
            ' is "LAY1FM3".
            Dim i As Integer = CType(Tvi.Parent, TreeViewItem).Items.Count
            Dim c As String = Tvi.Name.Substring(3, 1)
            Tvi.Name = "LAY" & c & "FM" & i
        End If
        OK = True
        Me.Close()
    End Sub

    Private Sub cboL_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboL.DropDownClosed

    End Sub

    Private Sub cboL_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboL.SelectionChanged
        Try
            ' *** se modifichi il tipo di taglio faccio in modo che l'utensile possa supportarlo altrimenti ne sguiuo un altro
            If Not IsCorrectTypeOfCut(imgL.ToolTip, GeEnumtCode(cboL.SelectedItem.tag)) Then
                Dim NewTool As String = ToolForTypeOfCut(GeEnumtCode(cboL.SelectedItem.tag))
                If NewTool = "" Then
                    MsgBox(Lingua.MLingua(76, "This type of cut is not correct with this utensile"))
                ElseIf NewTool <> "?" Then
                    imgL.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(NewTool) & ".ico", UriKind.Relative))
                    imgL.ToolTip = NewTool
                End If
                If NewTool = "?" Then
                    Dim ScegliTool As New SceltaTool
                    ScegliTool.OldTool = imgL.ToolTip
                    ScegliTool.TipoDiTaglio = cboL.SelectedItem.tag
                    ScegliTool.ShowDialog()
                    ' An empty choice means none was made, so the default tool is restored.
                    If ScegliTool.ChosenCode = "" Then
                        MsgBox(Lingua.MLingua(76, "This type of cut is not correct with this utensile"))
                        GetDefautlToolCode()
                    Else
                        imgL.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ScegliTool.ChosenCode) & ".ico", UriKind.Relative))
                        imgL.ToolTip = ScegliTool.ChosenCode
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdL_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdL.Click
        ' *** prendo il tool
        Dim Tol As New SceltaTool
        Tol.OldTool = imgL.ToolTip
        Tol.TipoDiTaglio = cboL.Text
        ' The picker opens only when a cut type is set, and the current tool stays if nothing is
        ' chosen.
        If Tol.TipoDiTaglio <> "" Then
            Tol.ShowDialog()
            If Tol.ChosenCode <> "" Then
                imgL.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(Tol.ChosenCode) & ".ico", UriKind.Relative))
                imgL.ToolTip = Tol.ChosenCode
            End If
        End If
    End Sub
End Class
