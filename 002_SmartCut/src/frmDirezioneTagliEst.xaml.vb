' Dialog for picking the horizontal and vertical external cut directions, held as combo-box
' indices in LavorazioneShared.HExtDir and VExtDir; these are read on load and written back only
' on OK.
Imports VStudioWDLL

Imports System.Windows
Imports System.Windows.Controls


Partial Public Class CutDirectionWindow

    Public Property BilamaTool As Boolean
    Private Sub frmDirezioneTagliEst_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Title)
        cboHCuts.SelectedIndex = LavorazioneShared.HExtDir
        cboVCuts.SelectedIndex = LavorazioneShared.VExtDir

        ' BilamaTool must be set by the caller before the window loads; when it is set, the item
        ' at index 1 in both lists is disabled.
        If BilamaTool Then
            cboHCuts.Items(1).isenabled = False
            cboVCuts.Items(1).isenabled = False
        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        LavorazioneShared.HExtDir = cboHCuts.SelectedIndex
        LavorazioneShared.VExtDir = cboVCuts.SelectedIndex


        Me.Close()

    End Sub
End Class
