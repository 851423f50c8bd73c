' A dialog for editing a lift-blade flag, a cut order and an oval overcut. The caller sets the
' public fields before showing it, and Window_Loaded copies them into the controls. Only the OK
' handler writes the parsed values back and sets ok to True. Cancel, or losing activation, closes
' the dialog without touching the fields, so callers should read them only when ok is True.
Imports System.Windows.Forms
Imports System.Windows.Media
Imports System.Windows
Imports VB = Microsoft.VisualBasic


Partial Public Class frmCutPropertyMulti

    Public ok As Boolean = False
    Public liftBlade As Boolean
    Public CutOrder As Integer
    Public OvalOvercut As Double
    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ok = False
        Close()
    End Sub
    Private Sub cmdOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        Dim newCutOrder As Integer
        Dim newOvalOvercut As Double
        ' Both texts are parsed before any field is assigned. A bad entry such as "abc", or an
        ' overflowing number, returns early, so no field changes and the dialog stays open.
        Try
            newCutOrder = CInt(updCutOrder.Text)
            newOvalOvercut = CDbl(updOvalOvercut.Text)
        Catch ex As System.InvalidCastException
            Return
        Catch ex As System.OverflowException
            Return
        End Try
        ok = True
        liftBlade = chkLiftBlade.IsChecked.Value
        CutOrder = newCutOrder
        OvalOvercut = newOvalOvercut
        Close()
    End Sub
    Private Sub Window_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = System.Windows.Input.Key.F1 Then 'F1 key
            OpenHelp(30)
        End If
    End Sub
    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Dim vis As Visual = Me
        ImpostaLingua(vis, Title)

        chkLiftBlade.IsChecked = liftBlade
        updCutOrder.Text = CStr(CutOrder)
        updOvalOvercut.Text = CStr(OvalOvercut)

        updCutOrder.Focus()
        updCutOrder.internalFocus()

        ' The position adds GrdRif's transformed offset within frmM to frmM's own position, plus
        ' 10 and 30. The size copies the grid's actual size.
        Left = frmM.GrdRif.TransformToAncestor(frmM).Transform(New System.Windows.Point(frmM.Left, 0)).X + 10
        Top = frmM.GrdRif.TransformToAncestor(frmM).Transform(New System.Windows.Point(0, frmM.Top)).Y + 30
        Width = frmM.GrdRif.ActualWidth
        Height = frmM.GrdRif.ActualHeight

    End Sub
    ''' <summary>
    ''' Losing focus dismisses the dialog but leaves ok as it was. Any exception from Close is
    ''' swallowed.
    ''' </summary>
    Private Sub frmChangeLayer_Deactivated(sender As Object, e As System.EventArgs) Handles Me.Deactivated
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

End Class
