' A WPF dialog that gathers strip width, height and count, a main tool and an optional alternate
' tool with its thickness and reverse-cut flag. The caller reads the public fields after the
' dialog closes, and OK tells whether they were confirmed. Both tool buttons open the SceltaTool
' picker and update the matching icon. The main tool's Bilama flag controls whether the alternate
' option is allowed, and the alternate checkbox enables or disables the second-tool controls.
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Input

Public Class frmStrips

    Public StripsWidth As Double
    Public StripsHeight As Double
    Public NumStrips As Integer
    ''' <summary>
    ''' Both tool codes start at the default tool, so the caller gets a valid code even if no picker
    ''' is opened.
    ''' </summary>
    Public ToolCode As String = GetDefautlToolCode()
    ''' <summary>
    ''' This stays False unless cmdOk_Click accepts the input, so closing the window any other way
    ''' reads as cancelled.
    ''' </summary>
    Public OK As Boolean
    Public ToolCode2 As String = GetDefautlToolCode()
    Public AlternateTool As Boolean = False
    Public Tickness As Double
    Public Rovescio As Boolean
    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OK = False
        Me.Close()
    End Sub


    Private Sub cmdOutTool_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOutTool.Click
        Dim fs As New SceltaTool
        fs.OldTool = ToolCode
        fs.TipoDiTaglio = "*"
        fs.ShowAlways = "T90TRIM"
        fs.ShowDialog()
        ' An empty ChosenCode means the picker was left without a choice, so the previous tool and
        ' icon are kept.
        If fs.ChosenCode <> "" Then
            ToolCode = fs.ChosenCode
            imgOutTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(fs.ChosenCode) & ".ico", UriKind.Relative))
            ' A Bilama main tool clears the alternate option and locks it; choosing any other tool
            ' unlocks it again.
            If GetToolByCode(ToolCode).Bilama = True Then
                chkAlternate.IsChecked = False
                chkAlternate.IsEnabled = False
            Else
                chkAlternate.IsEnabled = True
            End If
        End If
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        imgOutTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ToolCode) & ".ico", UriKind.Relative))
        imgTool2.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ToolCode) & ".ico", UriKind.Relative))
        Lingua.ImpostaLingua(Me, Me.Title)
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        Dim h As Double, w As Double
        ' Both sizes must parse and be greater than zero; for example, a width of 0 leaves the
        ' dialog open with nothing stored.
        If Double.TryParse(txtH.Text, h) AndAlso Double.TryParse(txtW.Text, w) AndAlso h > 0 AndAlso w > 0 Then
            StripsWidth = txtW.Text
            StripsHeight = txtH.Text
            NumStrips = txtNStrips.Text
            AlternateTool = chkAlternate.IsChecked
            Tickness = updTick.Text
            Rovescio = chkTaglioRovescio.IsChecked
            OK = True
            Close()
        End If

    End Sub

    Private Sub Window_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(31)
        End If
    End Sub

    Private Sub cmdTool2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdTool2.Click
        Dim fs As New SceltaTool
        fs.OldTool = ToolCode2
        fs.TipoDiTaglio = "*"
        fs.ShowDialog()
        If fs.ChosenCode <> "" Then
            ToolCode2 = fs.ChosenCode
            imgTool2.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(fs.ChosenCode) & ".ico", UriKind.Relative))
            ' A second tool whose TopSideCut is False forces reverse cutting on, though the user
            ' can still uncheck it.
            If GetToolByCode(ToolCode2).TopSideCut = False Then
                chkTaglioRovescio.IsChecked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The second tool, thickness and reverse-cut controls can be used only while the alternate
    ''' option is checked.
    ''' </summary>
    Private Sub chkAlternate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkAlternate.Click
        If chkAlternate.IsChecked Then
            cmdTool2.IsEnabled = True
            updTick.IsEnabled = True
            chkTaglioRovescio.IsEnabled = True
        Else
            cmdTool2.IsEnabled = False
            updTick.IsEnabled = False
            chkTaglioRovescio.IsEnabled = False
        End If
    End Sub
End Class
