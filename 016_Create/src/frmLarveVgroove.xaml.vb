' Collects the reveal, the four side distances (top, bottom, left, right) and a template code for
' a V-groove through a modal dialog. Open fills the controls from its arguments or from the global
' layer distance, keeps the passed values, then blocks in ShowDialog. OK copies the controls into
' the public fields and sets ok. Cancel restores the values given to Open. Key and selection
' handlers keep the side fields tied to the top distance and to the chosen template.
Imports System.Windows
Imports System.Windows.Controls.ButtonBase
Imports System.Windows.Input

Partial Public Class frmLarveVgroove
    ''' <summary>
    ''' Stays False unless OK is accepted, so callers can check it after Open returns.
    ''' </summary>
    Public ok As Boolean = False
    Public distance As Double
    Public distanceR As Double
    Public distanceB As Double
    Public distanceL As Double
    Public reveal As Double
    Public Template As String = "S001"
    ''' <summary>
    ''' Values passed to Open, kept so Cancel can restore them.
    ''' </summary>
    Private Pdistance As Double
    Private PdistanceR As Double
    Private PdistanceB As Double
    Private PdistanceL As Double
    Private Preveal As Double
    Private PTemplate As String = "S001"
    ''' <summary>
    ''' Parameter order is reveal, top, bottom, right, left, so Open(0, 5, 6, 7, 8) shows the
    ''' default reveal with T=5, B=6, R=7, L=8.
    ''' </summary>
    Public Sub Open(Optional Reveal As Double = 0, Optional xDistance As Double = 0, Optional xDistanceB As Double = 0, Optional xDistanceR As Double = 0, Optional xDistanceL As Double = 0, Optional Template As String = "S001")

        ' Zero means no value was given, so the global layer distance is shown instead.
        If Reveal = 0 Then
            updReveal.Text = VariabiliGlobali.VSettings.LayerDistances
        Else
            updReveal.Text = Reveal
        End If
        ' Only the top distance is tested: a nonzero top uses all four arguments as given, even
        ' sides left at zero.
        If xDistance = 0 Then
            updDistanceT.text = VariabiliGlobali.VSettings.LayerDistances
            updDistanceR.text = VariabiliGlobali.VSettings.LayerDistances
            updDistanceL.text = VariabiliGlobali.VSettings.LayerDistances
            updDistanceB.text = VariabiliGlobali.VSettings.LayerDistances
        Else
            updDistanceT.text = xDistance
            updDistanceB.text = xDistanceB
            updDistanceL.text = xDistanceL
            updDistanceR.text = xDistanceR
        End If
        ' The match ignores case, so "s002" selects index 1, and any code other than the first two
        ' selects index 2.
        If Template.ToUpper = "S001" Then
            cboTemplate.SelectedIndex = 0
        ElseIf Template.ToUpper = "S002" Then
            cboTemplate.SelectedIndex = 1
        Else
            cboTemplate.SelectedIndex = 2
        End If
        ' The raw arguments are stored, not the defaults shown, so Cancel after Open() restores
        ' zeros.
        Pdistance = xDistance
        PdistanceB = xDistanceB
        PdistanceR = xDistanceR
        PdistanceL = xDistanceL
        Preveal = Reveal
        PTemplate = Template

        Me.ShowDialog()
    End Sub

    Private Sub cmdOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' The dialog stays open only when both reveal and top are negative.
        If CDbl(updReveal.text) < 0 And CDbl(updDistanceT.text) < 0 Then Exit Sub
        ok = True
        reveal = CDbl(updReveal.text)
        distance = CDbl(updDistanceT.text)
        distanceB = CDbl(updDistanceB.text)
        distanceR = CDbl(updDistanceR.text)
        distanceL = CDbl(updDistanceL.text)
        ' The template comes from the selected item's content text, not from its index.
        Template = cboTemplate.SelectedItem.content.ToString
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        reveal = Preveal
        distance = Pdistance
        distanceB = PdistanceB
        distanceR = PdistanceR
        distanceL = PdistanceL
        Template = PTemplate
        Me.Close()
    End Sub

    Private Sub frmLargeVgroove_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        Lingua.GeneraFileLingua(Me, Me.Title)
        Lingua.ImpostaLingua(Me, Me.Title)
        ' Puts the cursor in the reveal field when the window opens.
        updReveal.internalFocus()
    End Sub

    Private Sub updDistance_KeyDown_1(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles updDistanceT.KeyDown, updReveal.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(10)
        End If
        ' Pressing Tab in the top field copies its text to the other three sides.
        If e.Key = Key.Tab And sender Is updDistanceT Then
            updDistanceB.text = sender.text
            updDistanceL.text = sender.text
            updDistanceR.text = sender.text
        End If
    End Sub

    Private Sub cboTemplate_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboTemplate.SelectionChanged
        Try
            ' Only the first template lets the bottom, left and right distances be edited. The
            ' others use the top value alone.
            If cboTemplate.SelectedIndex = 0 Then
                updDistanceB.IsEnabled = True
                updDistanceL.IsEnabled = True
                updDistanceR.IsEnabled = True
            Else
                updDistanceB.IsEnabled = False
                updDistanceL.IsEnabled = False
                updDistanceR.IsEnabled = False
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Does the same Tab copy in the preview phase, before the control handles the key.
    ''' </summary>
    Private Sub updDistT_PreviewKeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updDistanceT.PreviewKeyDown
        If e.Key = Key.Tab Then
            updDistanceB.Text = sender.text
            updDistanceL.Text = sender.text
            updDistanceR.Text = sender.text
        End If
    End Sub


    Private Sub cboTemplate_DropDownOpened(sender As System.Object, e As System.EventArgs) Handles cboTemplate.DropDownOpened
        ' The outline item can be picked only while all four sides equal the top distance.
        If updDistanceB.text <> updDistanceT.text Or updDistanceL.Text <> updDistanceT.Text Or updDistanceR.Text <> updDistanceT.Text Then
            cbiOutline.IsEnabled = False
        Else
            cbiOutline.IsEnabled = True
        End If

    End Sub
End Class
