' Collects three numbers for a smoothing step, preset on load to 5, 2 and 0.5. OK converts the
' three text fields to the Double properties and sets Cancel to False. Cancel sets Cancel to True
' without touching the numbers, so the caller must check Cancel first.
Imports Microsoft.Win32

Partial Public Class SmoothResolutionWindow

    Public Property FinaleResolution As Double
    Public Property DetectingResolution As Double
    Public Property Linear As Double
    Public Property Cancel As Boolean

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Cancel = True
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        Cancel = False
        ' Text is converted to Double by Visual Basic's implicit string conversion.
        DetectingResolution = updDetRes.Text
        FinaleResolution = updFinalRes.Text
        Linear = updLinear.Text
        Me.Close()
    End Sub

    Private Sub frmSmooth_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        updDetRes.Text = 5
        updLinear.Text = 2
        updFinalRes.Text = 0.5
    End Sub

End Class
