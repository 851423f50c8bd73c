' Shows a modal dialog for picking a layer number and a cut type for clip art. It sizes and
' positions itself over the main window's GrdRif panel and applies the current language on load.
' apri fills the controls and blocks until the window closes. The caller then reads ok, layer and
' tipoLavorazione. OK, Enter and losing focus all close the window, and only a nonzero layer sets
' ok to True.
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Windows
Imports System.Windows.Input
Imports VStudioClass

Public Class frmChangeLayerClipArt
    Public ok As Boolean = False
    Public layer As Integer = 0
    Public tipoLavorazione As EnumClass.TypeOfCut

    ''' <summary>
    ''' The combo entry whose index equals the cut-type value is preselected. ShowDialog blocks, so
    ''' the public fields are final once this returns.
    ''' </summary>
    Public Sub apri(ByVal layer As Integer, ByVal tipolav As EnumClass.TypeOfCut)
        cboTipoLav.SelectedIndex = tipolav
        updLayer.Text = layer
        Me.ShowDialog()
    End Sub


    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click

        ' A layer of 0 closes with ok still False, so the caller treats it like Cancel.
        If CInt(updLayer.Text) = 0 Then
            Me.Close()
            Exit Sub
        End If
        layer = updLayer.Text
        ' The combo index is stored back as the enum value, so the item order must match
        ' EnumClass.TypeOfCut.
        tipoLavorazione = cboTipoLav.SelectedIndex
        ok = True
        Me.Close()

    End Sub

    Private Sub updLayer_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updLayer.KeyDown
        ' Enter in the layer box repeats the OK button's logic exactly.
        If e.Key = Key.Enter Then
            If CInt(updLayer.Text) = 0 Then
                Me.Close()
                Exit Sub
            End If
            layer = updLayer.Text
            tipoLavorazione = cboTipoLav.SelectedIndex
            ok = True
            Me.Close()
        End If
    End Sub

    Private Sub Window_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(29)
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub frmChangeLayerClipArt_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Dim ff As System.Windows.Media.Visual = Me
        Lingua.ImpostaLingua(ff, Me.Title)
        ' Items 6 to 10 stay visible only when isBox is set, and otherwise those cut types cannot
        ' be chosen.
        If VariabiliGlobali.MyPassP.isBox Then
        Else
            For k = 6 To 10
                cboTipoLav.Items(k).visibility = vbHidden

            Next

        End If

    End Sub


    ''' <summary>
    ''' Losing focus closes the dialog without setting ok, counting as a cancel. The empty Catch
    ''' swallows any exception Close raises, for example when the window is already closing.
    ''' </summary>
    Private Sub frmChangeLayer_Deactivated(sender As Object, e As System.EventArgs) Handles Me.Deactivated
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub frmChangeLayerClipArt_SourceInitialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SourceInitialized
        ' The position is the main window's Left and Top transformed through GrdRif into
        ' main-window coordinates, offset by 10 and 30, and the size matches GrdRif's rendered
        ' size.
        Me.Left = VariabiliGlobali.frmM.GrdRif.TransformToAncestor(VariabiliGlobali.frmM).Transform(New Point(VariabiliGlobali.frmM.Left, 0)).X + 10
        Me.Top = VariabiliGlobali.frmM.GrdRif.TransformToAncestor(VariabiliGlobali.frmM).Transform(New Point(0, VariabiliGlobali.frmM.Top)).Y + 30
        Me.Width = VariabiliGlobali.frmM.GrdRif.ActualWidth
        Me.Height = VariabiliGlobali.frmM.GrdRif.ActualHeight

    End Sub

End Class
