' A dialog that collects outline settings for a list of pass elements: mode, style, cut type,
' layer, distance and tool code. The caller reads these from the public fields after the dialog
' closes. On load it fills the controls from settings and from the selection, and it keeps a tool
' and cut type only when every aperture of every selected element agrees on it. Changing the cut
' type checks the current tool against ListaTool and may replace it, either automatically or
' through the SceltaTool dialog.
Imports System.Windows.Media.Imaging
Imports System.Windows.Markup


Public Class frmOutLine
    Inherits System.Windows.Window

    ''' <summary>
    ''' Replaced on load when all apertures share one tool code, and updated whenever a tool is
    ''' chosen or substituted.
    ''' </summary>
    Public ToolCode As String = GetDefautlToolCode()
    Public Mode As Integer
    Public Stile As Integer
    Public TypeOfCut As Integer
    Public Layer As Integer
    ''' <summary>
    ''' OK sets this to -10000 when the distance text is not numeric, and Cancel always sets it to
    ''' -10000.
    ''' </summary>
    Public Distanza As Double
    ''' <summary>
    ''' Must be set before the window loads, with at least one element whose Apertures list is not
    ''' empty, because loading reads Item(0).Apertures(0).
    ''' </summary>
    Public SelectedPel As List(Of PassElement)

#Region "Init and Load"
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Dim i As Integer
        Dim lApertures As Apertura
        Dim OldUtensil As String

        ImpostaLingua(Me, Me.Title)
        updDistance.Text = VSettings.LayerDistances
        cboMode.SelectedIndex = 1
        cboStyle.SelectedIndex = 0
        ' Proposes one layer above the highest in use, capped at 9: a max of 4 gives 5, and a max
        ' of 9 gives 10, which becomes 9.
        updLayer.Text = GetMaxLayer(SelectedPel) + 1
        If updLayer.Text > 9 Then updLayer.Text = 9

        ' The first aperture's tool is the reference. If any aperture differs, the marker
        ' "different" stops both loops and ToolCode keeps its default.
        OldUtensil = SelectedPel.Item(0).Apertures(0).UtensileCode
        For i = 0 To SelectedPel.Count - 1
            For Each lApertures In SelectedPel.Item(i).Apertures
                If lApertures.UtensileCode <> OldUtensil Then
                    OldUtensil = "different"
                    Exit For
                End If
            Next
            If OldUtensil = "different" Then Exit For
        Next
        If Not OldUtensil = "different" Then
            ToolCode = OldUtensil
        End If
        imgL3.Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri("/immagini/" + GetToolIconName(ToolCode) + ".ico", UriKind.Relative))
        If MyPassP.isBox = False Then
            For i = 6 To 10
                cboL3.Items(i).visibility = FileAttribute.Hidden
            Next
        End If
        ' Changing SelectedIndex raises SelectionChanged, so this can already swap ToolCode before
        ' the stored cut type is applied below.
        cboL3.SelectedIndex = 0

        Dim OldTIpoTaglio As VStudioClass.EnumClass.TypeOfCut
        OldTIpoTaglio = SelectedPel.Item(0).Apertures(0).CutType
        ' Same agreement test as for tools, using TypeOfCut.NONE as the mismatch marker.
        For i = 0 To SelectedPel.Count - 1
            For Each lApertures In SelectedPel.Item(i).Apertures
                If lApertures.CutType <> OldTIpoTaglio Then
                    OldTIpoTaglio = EnumClass.TypeOfCut.NONE
                    Exit For
                End If
            Next
            If OldTIpoTaglio = EnumClass.TypeOfCut.NONE Then Exit For
        Next
        If Not OldTIpoTaglio = EnumClass.TypeOfCut.NONE Then
            ' Uses the enum value directly as the combo index, so the item order must follow the
            ' enum values.
            cboL3.SelectedIndex = OldTIpoTaglio
        End If
    End Sub
#End Region

#Region "Command button"
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Distanza = -10000
        Me.Close()
    End Sub

    Private Sub cmdL3_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdL3.Click
        Dim frmToolChoose As New SceltaTool
        frmToolChoose.TipoDiTaglio = cboL3.Text
        If frmToolChoose.TipoDiTaglio = "" Then Exit Sub
        frmToolChoose.OldTool = ToolCode
        frmToolChoose.ShowDialog()
        If frmToolChoose.ChosenCode = "" Then Exit Sub
        imgL3.Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri("/immagini/" + GetToolIconName(frmToolChoose.ChosenCode) + ".ico", UriKind.Relative))
        ToolCode = frmToolChoose.ChosenCode
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        TypeOfCut = cboL3.SelectedIndex
        Mode = cboMode.SelectedIndex
        Stile = cboStyle.SelectedIndex
        ' A non-numeric layer leaves Layer at its previous value.
        If IsNumeric(updLayer.Text) Then Layer = CInt(updLayer.Text)
        If IsNumeric(updDistance.Text) Then
            Distanza = updDistance.Text
        Else
            Distanza = -10000
        End If
        Me.Close()
    End Sub
#End Region

    ''' <summary>
    ''' Runs only when the current tool cannot make the selected cut. A single capable tool is taken
    ''' directly. With several, the user picks one, and cancelling falls back to GetDefautlToolCode.
    ''' Exceptions are caught and ignored.
    ''' </summary>
    Private Sub cboL3_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboL3.SelectionChanged
        Dim lngLoc As Integer

        lngLoc = sender.tag
        Dim strNewUtensile As String = ""
        Try
            If Not IsCorrectTypeOfCut(ToolCode, cboL3.SelectedIndex) Then
                strNewUtensile = ToolForTypeOfCut(CType(GeEnumtCode(cboL3.SelectedItem.tag), VStudioClass.EnumClass.TypeOfCut))
                If strNewUtensile = "" Then MsgBox(MLingua(76, "This type of cut is not correct with this utensile"))
                If strNewUtensile = "?" Then
                    Dim frmToolChoose As New SceltaTool
                    frmToolChoose.OldTool = ToolCode
                    frmToolChoose.TipoDiTaglio = cboL3.SelectedIndex
                    frmToolChoose.ShowDialog()
                    strNewUtensile = frmToolChoose.ChosenCode
                    If strNewUtensile = "" Then
                        MsgBox(MLingua(76, "This type of cut is not correct with this utensile"))
                        strNewUtensile = GetDefautlToolCode()
                    End If
                End If
            End If
            If strNewUtensile <> "" Then
                imgL3.Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri("/immagini/" + GetToolIconName(strNewUtensile) + ".ico", UriKind.Relative))
                ToolCode = strNewUtensile
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Function IsCorrectTypeOfCut(ByVal ToolCode As String, ByVal TipoTaglio As VStudioClass.EnumClass.TypeOfCut) As Boolean
        ' Only the part before the first hyphen is matched, so "T12-3" is looked up as "T12". The
        ' first tool with that code decides the result, and an unknown code gives False.
        ToolCode = ToolCode.Split("-"c)(0)
        For Each lTool As VStudioClass.Tools In ListaTool
            If lTool.ToolCode = ToolCode Then
                If VStudioClass.Utility.CanCut(lTool, TipoTaglio) Then
                    Return True
                End If
                Return False
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Prefers the default tool when it can make the cut. Otherwise it counts the enabled tools
    ''' that can: none gives "", exactly one gives that code, and two or more give "?", which tells
    ''' the caller to ask the user.
    ''' </summary>
    Private Function ToolForTypeOfCut(ByVal TipoTaglio As VStudioClass.EnumClass.TypeOfCut) As String
        Dim strTool As String
        Dim intCount As Integer

        For Each lTool As VStudioClass.Tools In ListaTool
            If lTool.ToolCode = GetDefautlToolCode() AndAlso VStudioClass.Utility.CanCut(lTool, TipoTaglio) Then
                Return lTool.ToolCode
            End If
        Next
        strTool = ""
        intCount = 0
        For Each lTool As VStudioClass.Tools In ListaTool
            If VStudioClass.Utility.CanCut(lTool, TipoTaglio) And lTool.Enabled Then
                strTool = lTool.ToolCode
                intCount = intCount + 1
            End If
        Next
        Select Case intCount
            Case 0
                Return ""
            Case 1
                Return strTool
            Case Else
                Return "?"
        End Select
    End Function

End Class
