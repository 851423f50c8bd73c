' Shows a modal dialog for editing a width and height pair. The caller presets w and h, which are
' copied into the input boxes when the window's handle is created. OK or Enter in either box
' copies the edited values back into w and h and sets ok, unless either value is zero. Cancel or
' losing focus closes the window and leaves ok False.
Imports System.Windows
Imports System.Windows.Input

Public Class frmChangeSize
    Public ok As Boolean = False
    ''' <summary>
    ''' The caller sets these before showing the window. They are overwritten only on a confirmed,
    ''' nonzero OK.
    ''' </summary>
    Public w As Double
    Public h As Double

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' Or evaluates both sides, so a zero in either dimension, such as 120 by 0, closes without
        ' accepting.
        If updWidht.Text = 0 Or updHeight.Text = 0 Then
            Me.Close()
            Exit Sub

        End If
        w = updWidht.Text
        h = updHeight.Text
        ok = True
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' One handler serves both boxes, so Enter in either one confirms the pair.
    ''' </summary>
    Private Sub updHeight_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updWidht.KeyDown, updHeight.KeyDown
        If e.Key = Key.Enter Then
            If updWidht.Text = 0 Or updHeight.Text = 0 Then
                Me.Close()
                Exit Sub
            End If
            w = updWidht.Text
            h = updHeight.Text
            ok = True
            Me.Close()
        End If
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Lingua.GeneraFileLingua(Me, Me.Title)
        Dim ff As System.Windows.Media.Visual = Me
        Lingua.ImpostaLingua(ff, Me.Title)
        ' Focus starts in the width box, so typing or Enter goes there first.
        updWidht.Focus()
        updWidht.internalFocus()
    End Sub

    Private Sub cmdSwapMat_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdSwapMat.Click
        ' Width is held as a Double while the height text moves over, so 200 by 50 becomes 50 by
        ' 200.
        Dim appo As Double

        appo = updWidht.Text

        updWidht.Text = updHeight.Text
        updHeight.Text = appo

    End Sub

    Private Sub Window_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(27)
        End If
    End Sub

    ''' <summary>
    ''' Deactivation closes the window as a cancel, and the empty Catch ignores any failure from
    ''' Close.
    ''' </summary>
    Private Sub frmChangeLayer_Deactivated(sender As Object, e As System.EventArgs) Handles Me.Deactivated
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub frmChangeSize_SourceInitialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SourceInitialized
        Me.Width = VariabiliGlobali.frmM.GrdRif.ActualWidth
        Me.Height = VariabiliGlobali.frmM.GrdRif.ActualHeight
        Me.Left = VariabiliGlobali.frmM.GrdRif.TransformToAncestor(VariabiliGlobali.frmM).Transform(New Point(VariabiliGlobali.frmM.Left, 0)).X + 10
        Me.Top = VariabiliGlobali.frmM.GrdRif.TransformToAncestor(VariabiliGlobali.frmM).Transform(New Point(0, VariabiliGlobali.frmM.Top)).Y + 30
        ' If the caller never set w and h, both boxes show 0, and OK would then close without
        ' accepting.
        updWidht.Text = w
        updHeight.Text = h

    End Sub
End Class
