' Dialog that turns an expected and a measured reading into a correction value for the caller. The
' caller sets ApertoDa before showing it, then reads Canceled and AdjustValue after it closes.
' Canceled starts True, so closing the window any way other than the adjust button reports a
' cancel.
Imports System.Windows
Public Class AdjustmentWindow
    Public ApertoDa As String
    Public AdjustValue As Double
    Public Canceled As Boolean = True

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdCancel.Click
        Canceled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Non-numeric input exits without closing, so the user can correct it. For example, expected
    ''' 10 and measured 9.5 pass 0.5 to Millimetri.
    ''' </summary>
    Private Sub cmdAdjust_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdAdjust.Click
        If Not IsNumeric(updExpected.Text) Or Not IsNumeric(updMeasured.Text) Then Exit Sub

        Select Case ApertoDa
            Case "HOMEX"
                AdjustValue = Millimetri(CDbl(updExpected.Text) - CDbl(updMeasured.Text))
            Case "HOMEY"
                AdjustValue = Millimetri(CDbl(updExpected.Text) - CDbl(updMeasured.Text))

            Case "TOOLOFFX"
                AdjustValue = Millimetri(CDbl(updExpected.Text) - CDbl(updMeasured.Text))

            Case "TOOLOFFY"
                AdjustValue = Millimetri(CDbl(updExpected.Text) - CDbl(updMeasured.Text))

            ' This case reverses the sign, so the same readings pass -0.5 instead.
            Case "HOMEXDX"
                AdjustValue = Millimetri(-1 * (CDbl(updExpected.Text) - CDbl(updMeasured.Text)))
            ' An unmatched ApertoDa leaves AdjustValue as it was, yet still reports success below.
            Case Else

        End Select
        Canceled = False

        Me.Close()
    End Sub

    Private Sub frmCorrezione_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Dim Impostazioni As New VStudioClass.Setting(My.Application.Info.DirectoryPath & "\settings\settings.xml")

        ' The spinner step is a tenth of the configured increment, so a setting of 1 gives steps
        ' of 0.1.
        updMeasured.StepValue = Impostazioni.UpDownIncrement / 10
        updExpected.StepValue = Impostazioni.UpDownIncrement / 10
    End Sub
End Class
