' Asks for a nesting name and hands it back in dirName. The caller reads dirName after the dialog
' closes. A name whose folder already exists under PathSettings\mop is accepted only after the
' user agrees to delete that folder.
Imports VStudioClass
Imports VStudioWDLL

Public Class SaveNestingDialog
    Public dirName As String

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        dirName = ""
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        If System.IO.Directory.Exists(PathSettings & "\mop\" & txtName.Text) = False Then
            dirName = txtName.Text
            Me.Close()
        Else
            ' Both paths are resolved and stripped of a trailing backslash so they compare in the
            ' same form. For names such as "a\b" or "..\x" the target's parent is not the mop
            ' folder, so the handler returns without asking or deleting.
            Dim mopDir As String = System.IO.Path.GetFullPath(PathSettings & "\mop").TrimEnd("\"c)
            Dim target As String = System.IO.Path.GetFullPath(PathSettings & "\mop\" & txtName.Text).TrimEnd("\"c)
            If Not String.Equals(System.IO.Path.GetDirectoryName(target), mopDir, StringComparison.OrdinalIgnoreCase) Then Exit Sub
            If MsgBox(MLingua(44, "This name is already use. Want to overwrite?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The existing folder and all its contents are removed before the name is
                ' returned.
                System.IO.Directory.Delete(PathSettings & "\mop\" & txtName.Text, True)
                dirName = txtName.Text
                Me.Close()
            End If
        End If
    End Sub

    Private Sub frmSaveNesting_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
    End Sub
End Class
