' Dialog that collects a chevron's dimension, depth, corner type and inner and outer tool codes,
' and exposes them as public fields for the caller to read after it closes. Loading shows default
' sizes and tool icons. The 90 and 45 options swap the preview image and set Terminal. Each tool
' button opens a SceltaTool picker and keeps the previous code if none is chosen. OK becomes True
' only when OK is pressed with both sizes positive.
Imports System.Windows.Markup
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Partial Public Class frmChevron
    ''' <summary>
    ''' Filled from the text boxes only on a successful OK, so callers should check OK before
    ''' reading them.
    ''' </summary>
    Public Dimension As Double
    Public Depth As Double
    Public InToolCode As String = GetDefautlToolCode()
    Public OutToolCode As String = GetDefautlToolCode()
    Public OK As Boolean
    ''' <summary>
    ''' 0 for the 90 option and 1 for the 45 option; it stays 0 until either option is checked.
    ''' </summary>
    Public Terminal As Int32

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OK = False
        Me.Close()
    End Sub


    Private Sub opt90_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles opt90.Checked
        Try
            imgche.Source = New BitmapImage(New Uri("/immagini/angolo.png", UriKind.Relative))
        Catch ex As Exception

        End Try
        Terminal = 0
    End Sub
    Private Sub opt45_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles opt45.Checked
        Try
            imgche.Source = New BitmapImage(New Uri("/immagini/angoloqa.png", UriKind.Relative))
        Catch ex As Exception

        End Try
        Terminal = 1
    End Sub

    Private Sub cmdOutTool_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOutTool.Click
        Dim St As New SceltaTool
        St.OldTool = OutToolCode
        St.TipoDiTaglio = "*"
        ' With 90 checked, the outer tool picker also gets T90TRIM through ShowAlways; the inner
        ' tool picker never does.
        If opt90.IsChecked = True Then
            St.ShowAlways = "T90TRIM"
        End If
        St.ShowDialog()
        ' An empty ChosenCode leaves the current tool code and its icon unchanged.
        If St.ChosenCode <> "" Then
            OutToolCode = St.ChosenCode
            imgOutTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(St.ChosenCode) & ".ico", UriKind.Relative))
        End If
    End Sub


    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        imgche.Source = New BitmapImage(New Uri("/immagini/Angolo.png", UriKind.Relative))
        imgOutTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(OutToolCode) & ".ico", UriKind.Relative))
        imgInTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(InToolCode) & ".ico", UriKind.Relative))
        ' The defaults of 120 and 40 are given in mm and passed through ConvertUM before display.
        txtDim.Text = ConvertUM("mm", 120)
        txtDepth.Text = ConvertUM("mm", 40)
        ImpostaLingua(Me, Title)

    End Sub

    Private Sub cmdInTool_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdInTool.Click
        Dim St As New SceltaTool
        St.OldTool = InToolCode
        St.TipoDiTaglio = "*"
        St.ShowDialog()
        If St.ChosenCode <> "" Then
            InToolCode = St.ChosenCode
            imgInTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(St.ChosenCode) & ".ico", UriKind.Relative))
        End If
    End Sub

    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' Both sizes must be above zero; otherwise the dialog stays open and OK keeps its previous
        ' value.
        If txtDim.Text > 0 AndAlso txtDepth.Text > 0 Then
            Dimension = txtDim.Text
            Depth = txtDepth.Text
            OK = True
            Me.Close()
        End If
    End Sub

    Private Sub Window_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown

        If e.Key = Key.F1 Then
                Call OpenHelp(32)
        End If
    End Sub
End Class
