' Gathers a problem type, material, tool, cut type, side and holder for a calibration test and
' checks that they fit together. The tool and material buttons open selection dialogs: the chosen
' tool code is kept in imgTool.ToolTip and the material code in txtL9, and CheckAll reads both
' back. Each failed check paints its label orange-red and shows lblError. A later pick or
' selection change paints that label neutral again and hides lblError.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports dorvoNix
Imports VStudioWDLL.LavorazioneShared
Imports VStudioClass.EnumClass
Imports VStudioClass.InputBoxWPF
Imports VStudioClass.Utility

''' <summary>
''' Logica di interazione per frmCalibrationTests.xaml
''' </summary>
Partial Public Class frmCalibrationTests
    Inherits Window

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Opens the tool picker with no-accessories selection turned off.
    ''' </summary>
    Private Sub cmdTool_Click(sender As Object, e As RoutedEventArgs) Handles cmdTool.Click
        Dim FSel As New SceltaToolDet()
        FSel.AllowNoAccessoriesSelect = False
        FSel.ShowDialog()

        ' An empty ChosenCode leaves the previous tool, icon and error state unchanged.
        If FSel.ChosenCode <> "" Then
            ' The icon is loaded through a relative URI under /immagini/, named by GetToolIconName
            ' for the chosen code.
            imgTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(FSel.ChosenCode) & ".ico", UriKind.Relative))
            ' The tooltip also stores the chosen code, so CheckAll treats a Nothing tooltip as no
            ' tool chosen and later checks resolve the tool from it.
            imgTool.ToolTip = FSel.ChosenCode
            lblTool.Foreground = New SolidColorBrush(Colors.Gainsboro)
            lblTool.FontWeight = FontWeights.Normal
            lblError.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub cmdMat9_Click(sender As Object, e As RoutedEventArgs) Handles cmdMat9.Click
        Dim f9 As New MaterialSelectionWindow
        f9.ShowDialog()
        ' MatSel stays Nothing when no material was chosen, so the text box and label keep their
        ' state.
        If f9.MatSel IsNot Nothing Then
            txtL9.Text = f9.MatSel.MatCode
            lblMAterial.Foreground = New SolidColorBrush(Colors.Gainsboro)
            lblMAterial.FontWeight = FontWeights.Normal
            lblError.Visibility = Visibility.Hidden
        End If
    End Sub

    Private Sub cmdTest_Click(sender As Object, e As RoutedEventArgs) Handles cmdTest.Click
        CheckAll()
    End Sub

    ''' <summary>
    ''' Runs the checks in a fixed order and returns False at the first failure, so one click flags
    ''' at most one label.
    ''' </summary>
    Private Function CheckAll() As Boolean
        ' Index 0 counts as no problem type chosen.
        If cboProblemType.SelectedIndex = 0 Then
            lblProblem.Foreground = New SolidColorBrush(Colors.OrangeRed)
            lblProblem.FontWeight = FontWeights.DemiBold
            lblError.Visibility = Visibility.Visible
            Return False
        End If

        If txtL9.Text.Trim = "" Then
            lblMAterial.Foreground = New SolidColorBrush(Colors.OrangeRed)
            lblMAterial.FontWeight = FontWeights.DemiBold
            lblError.Visibility = Visibility.Visible
            Return False
        End If

        ' Lines up with the tool picker, which sets the tooltip only after a non-empty choice.
        If imgTool.ToolTip Is Nothing Then
            lblTool.Foreground = New SolidColorBrush(Colors.OrangeRed)
            lblTool.FontWeight = FontWeights.DemiBold
            lblError.Visibility = Visibility.Visible
            Return False
        End If

        'controllo con correttezza rispetto all'utensile scelto e non traddatrice sbagliata
        If cboL1.SelectedIndex = -1 Or Not CanCut(GetToolByCode(imgTool.ToolTip.ToString), cboL1.SelectedIndex) Then
            ' Reached when no cut type is selected or CanCut rejects the selected cut-type index
            ' for the tool found by the stored code.
            lblCutType.Foreground = New SolidColorBrush(Colors.OrangeRed)
            lblCutType.FontWeight = FontWeights.DemiBold
            lblError.Visibility = Visibility.Visible
            Return False
        End If

        'controllo con correttezza rispetto all'utensile scelto e non traddatrice sbagliata
        If cboSideT.SelectedIndex = -1 Or (cboSideT.Text = "FaceUP" And Not GetToolByCode(imgTool.ToolTip.ToString).TopSideCut) Or (cboSideT.Text = "FaceDOWN" And Not GetToolByCode(imgTool.ToolTip.ToString).ReverseCut) Then
            ' A FaceUP side needs a tool with TopSideCut and FaceDOWN needs ReverseCut; any other
            ' side text passes once something is selected.
            lblSide.Foreground = New SolidColorBrush(Colors.OrangeRed)
            lblSide.FontWeight = FontWeights.DemiBold
            lblError.Visibility = Visibility.Visible
            Return False
        End If

        'controllo con correttezza rispetto all'utensile scelto e non traddatrice sbagliata
        If cboHolder.SelectedIndex = -1 OrElse Not Machine.Tool_Head(cboHolder.SelectedIndex).Contains(ToolCodeBase(imgTool.ToolTip.ToString)) Then
            lblHolder.Foreground = New SolidColorBrush(Colors.OrangeRed)
            lblHolder.FontWeight = FontWeights.DemiBold
            lblError.Visibility = Visibility.Visible
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Each selection handler paints only its own label neutral again and hides lblError, undoing a
    ''' flag set by CheckAll.
    ''' </summary>
    Private Sub cboProblemType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboProblemType.SelectionChanged
        Try
            lblProblem.Foreground = New SolidColorBrush(Colors.LightGray)
            lblProblem.FontWeight = FontWeights.Normal
            lblError.Visibility = Visibility.Hidden
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cboCutType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboL1.SelectionChanged
        Try
            lblCutType.Foreground = New SolidColorBrush(Colors.LightGray)
            lblCutType.FontWeight = FontWeights.Normal
            lblError.Visibility = Visibility.Hidden
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cboSideT_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboSideT.SelectionChanged
        Try
            lblSide.Foreground = New SolidColorBrush(Colors.LightGray)
            lblSide.FontWeight = FontWeights.Normal
            lblError.Visibility = Visibility.Hidden
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cboHolder_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboHolder.SelectionChanged
        Try
            lblHolder.Foreground = New SolidColorBrush(Colors.LightGray)
            lblHolder.FontWeight = FontWeights.Normal
            lblError.Visibility = Visibility.Hidden
        Catch ex As Exception
        End Try
    End Sub
End Class
