' Dialog that collects the dimensions of a corner protection and the cut and crease tools used for
' it. On load it restores the last accepted values from CornerProt.dat in the settings folder. On
' OK it validates the inputs, copies them into the public properties, rewrites that file and sets
' OK so the caller can read the results after the window closes. The tool buttons open SceltaTool
' to pick a tool code, and changing the crease type in cboL1 resets the crease tool to that type's
' default.
Imports VStudioClass.clsInch
Imports System.IO
Public Class frmProtectionCorner
    Property A As Double
    Property B As Double
    Property G As Double
    Property sp As Double
    Property x1 As Double
    Property L As Double
    Property C As Double
    Property Thickness As Double
    ''' <summary>
    ''' Default tool codes, used when no saved file exists or it cannot be read.
    ''' </summary>
    Property CutTCode As String = ToolForTypeOfCut(VStudioClass.EnumClass.TypeOfCut.Cut)
    Property CreaseTCode As String = ToolForTypeOfCut(VStudioClass.EnumClass.TypeOfCut.Crease)
    ''' <summary>
    ''' Selected index of cboL1, saved as the eleventh line of the file.
    ''' </summary>
    Property CreasingCut As Integer
    ''' <summary>
    ''' Set to True only after a successful save in cmdOk_Click and to False on cancel.
    ''' </summary>
    Public OK As Boolean

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Lingua.ImpostaLingua(Me, Me.Title)

        ' The file holds one value per line in the order A, B, G, sp, L, C, x1, thickness, cut
        ' code, crease code, crease index, matching the write order in cmdOk_Click.
        If File.Exists(PathSettings & "\CornerProt.dat") Then
            Try
                ' If the file is short or a line is malformed, the exception is swallowed, so
                ' values read before the failure stay and the rest keep their defaults.
                Dim words() As String = File.ReadAllLines(PathSettings & "\CornerProt.dat")
                updA.Text = Val(words(0))
                updB.Text = Val(words(1))
                updG.Text = Val(words(2))
                updSP.Text = Val(words(3))
                updL.Text = Val(words(4))
                updC.Text = Val(words(5))
                updX1.Text = Val(words(6))
                updTick.Text = Val(words(7))
                CutTCode = words(8)
                CreaseTCode = words(9)
                CreasingCut = CInt(words(10))
            Catch ex As Exception

            End Try
        End If

        ' If this changes the selection, cboL1_SelectionChanged runs and replaces CreaseTCode with
        ' the default tool for that type, so a code loaded from the file is put back afterwards.
        Dim loadedCreaseTCode As String = CreaseTCode
        cboL1.SelectedIndex = CreasingCut
        If File.Exists(PathSettings & "\CornerProt.dat") Then CreaseTCode = loadedCreaseTCode

        imgCutTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(CutTCode) & ".ico", UriKind.Relative))
        imgCrTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(CreaseTCode) & ".ico", UriKind.Relative))

        CType(updA, UIElement).Focus()
        updA.internalFocus()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OK = False
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click

        ' Any non-positive dimension, or a negative sp, ends the handler without a message and the
        ' dialog stays open; sp may be zero and thickness is not checked.
        If updA.Text <= 0 Or
            updB.Text <= 0 Or
            updG.Text <= 0 Or
            updSP.Text < 0 Or
            updL.Text <= 0 Or
            updC.Text <= 0 Or
            updX1.Text <= 0 Then Exit Sub

        A = updA.Text
        B = updB.Text
        G = updG.Text
        sp = updSP.Text
        x1 = updX1.Text
        L = updL.Text
        C = updC.Text
        Thickness = updTick.Text
        CreasingCut = cboL1.SelectedIndex


        ' WriteAllText replaces the old file, then each later value is appended; Str writes a
        ' leading space before positive numbers, which Val ignores when reading back.
        File.WriteAllText(PathSettings & "\CornerProt.dat", Str(A) & vbCrLf)
        File.AppendAllText(PathSettings & "\CornerProt.dat", Str(B) & vbCrLf)
        File.AppendAllText(PathSettings & "\CornerProt.dat", Str(G) & vbCrLf)
        File.AppendAllText(PathSettings & "\CornerProt.dat", Str(sp) & vbCrLf)
        File.AppendAllText(PathSettings & "\CornerProt.dat", Str(L) & vbCrLf)
        File.AppendAllText(PathSettings & "\CornerProt.dat", Str(C) & vbCrLf)
        File.AppendAllText(PathSettings & "\CornerProt.dat", Str(x1) & vbCrLf)
        File.AppendAllText(PathSettings & "\CornerProt.dat", Str(Thickness) & vbCrLf)
        File.AppendAllText(PathSettings & "\CornerProt.dat", CutTCode & vbCrLf)
        File.AppendAllText(PathSettings & "\CornerProt.dat", CreaseTCode & vbCrLf)
        File.AppendAllText(PathSettings & "\CornerProt.dat", CreasingCut & vbCrLf)
        OK = True
        Me.Close()
    End Sub

    Private Sub cmdcutTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCutTool.Click
        Dim scelta As New SceltaTool

        scelta.OldTool = CutTCode
        ' The cut tool list is always filtered as a normal cut, while the crease list below uses
        ' the crease type shown in cboL1.
        scelta.TipoDiTaglio = "normalCut"
        scelta.ShowDialog()

        ' An empty code means nothing was chosen, so the current tool and icon are kept.
        If scelta.ChosenCode <> "" Then
            CutTCode = scelta.ChosenCode
            imgCutTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(scelta.ChosenCode) & ".ico", UriKind.Relative))
        End If
    End Sub

    Private Sub cmdCreaseTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCreaseTool.Click
        Dim scelta As New SceltaTool

        scelta.OldTool = CreaseTCode
        scelta.TipoDiTaglio = cboL1.Text
        scelta.ShowDialog()

        If scelta.ChosenCode <> "" Then
            CreaseTCode = scelta.ChosenCode
            imgCrTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(scelta.ChosenCode) & ".ico", UriKind.Relative))
        End If
    End Sub

    Private Sub cboL1_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles cboL1.SelectionChanged
        Try
            ' The combo's index is passed as the cut type, so the item order is taken as the
            ' TypeOfCut numbering; failures leave the previous tool in place.
            CreaseTCode = ToolForTypeOfCut(cboL1.SelectedIndex)
            imgCrTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(CreaseTCode) & ".ico", UriKind.Relative))
        Catch ex As Exception

        End Try
    End Sub
End Class
