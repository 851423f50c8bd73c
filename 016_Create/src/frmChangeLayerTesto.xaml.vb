Public Class frmChangeLayerTesto
    ''' <summary>
    ''' Set to True only by a validated OK click; callers read it and the layer and cut fields after
    ''' apri returns, because ShowDialog blocks until the window closes.
    ''' </summary>
    Public ok As Boolean = False
    Public layerInt As Integer = 0
    Public layerExt As Integer = 0
    Public tipoLavorazioneInt As VStudioClass.EnumClass.TypeOfCut
    Public tipoLavorazioneExt As VStudioClass.EnumClass.TypeOfCut
    ''' <summary>
    ''' Holds the incoming inner layer; a value of 0 means the inner controls are hidden and are
    ''' skipped both in validation and when results are stored.
    ''' </summary>
    Dim _orglayerInt As Integer

    Public Sub apri(ByVal orglayerInt As Integer, ByVal orglayerExt As Integer, ByVal tipolavInt As VStudioClass.EnumClass.TypeOfCut, ByVal tipolavExt As VStudioClass.EnumClass.TypeOfCut)
        _orglayerInt = orglayerInt
        ' An inner layer of 0 hides the inner controls, while -1 keeps them visible with an empty
        ' text box; for example, -1 shows the inner combo with blank layer text.
        If orglayerInt <> 0 Then
            ' NONE leaves the combo unselected; any other value selects the item whose index
            ' equals the enum's integer value, so combo order must match TypeOfCut.
            If tipolavInt = TypeOfCut.NONE Then
                cboTipoLavI.SelectedIndex = -1
            Else
                cboTipoLavI.SelectedIndex = CType(tipolavInt, Integer)
            End If
            If orglayerInt <> -1 Then
                txtLI.Text = orglayerInt
            End If
        Else
            cboTipoLavI.Visibility = Windows.Visibility.Hidden
            txtLI.Visibility = Windows.Visibility.Hidden
            lblTextInt.Visibility = Windows.Visibility.Hidden
        End If
        If tipolavExt = TypeOfCut.NONE Then
            cboTipoLavE.SelectedIndex = -1
        Else
            cboTipoLavE.SelectedIndex = CType(tipolavExt, Integer)
        End If
        If orglayerExt <> -1 Then
            txtLE.Text = orglayerExt
        End If
        ' The call is modal and returns once OK, Cancel or deactivation closes the window.
        Me.ShowDialog()
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ok = False
        Me.Close()
    End Sub


    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click

        ' The external fields are always checked, but the inner ones only when _orglayerInt is not
        ' 0; if a check fails, the dialog stays open and ok is unchanged.
        If (IsNumeric(txtLE.Text) And (IsNumeric(txtLI.Text) Or _orglayerInt = 0) And (cboTipoLavI.SelectedIndex <> -1 Or _orglayerInt = 0) And cboTipoLavE.SelectedIndex <> -1) Then
            layerExt = txtLE.Text
            ' Converts the selected index back to TypeOfCut, mirroring the mapping in apri.
            tipoLavorazioneExt = cboTipoLavE.SelectedIndex
            If _orglayerInt <> 0 Then
                layerInt = txtLI.Text
                tipoLavorazioneInt = cboTipoLavI.SelectedIndex
            End If
            ok = True
            Me.Close()
        End If
    End Sub

    Private Sub frmChangeLayerTesto_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        If MyPassP.isBox = False Then
            For i = 6 To 10
                cboTipoLavE.Items(i).visibility = FileAttribute.Hidden
                cboTipoLavI.Items(i).visibility = FileAttribute.Hidden
            Next
        End If
    End Sub

    ''' <summary>
    ''' Losing focus closes the dialog, so ok stays False unless OK already set it; any exception
    ''' from Close is swallowed.
    ''' </summary>
    Private Sub frmChangeLayer_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivated
        Try
            Me.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub frmChangeLayerTesto_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        ' Places and sizes the window over frmM.GrdRif, offset by 10 and 30, before it is first
        ' shown.
        Me.Left = frmM.GrdRif.TransformToAncestor(frmM).Transform(New Windows.Point(frmM.Left, 0)).X + 10
        Me.Top = frmM.GrdRif.TransformToAncestor(frmM).Transform(New Windows.Point(0, frmM.Top)).Y + 30
        Me.Width = frmM.GrdRif.ActualWidth
        Me.Height = frmM.GrdRif.ActualHeight
    End Sub

End Class
