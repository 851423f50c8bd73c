' A dialog for editing one cycle entry: the source file name, the quantity and the count already
' done. The caller sets FileName, Qty and Done, shows the window, then reads CancelPressed and the
' same fields back. The file name comes from typing, from a file picker that reopens in the last
' used folder and format, or from exporting the current pass as a VXML file.
Imports System.Windows
Imports VStudioWDLL
Imports VStudioClass

Public Class frmEditCiclo
    Public N As Integer
    Public FileName As String
    Public Qty As Integer
    Public Done As Integer
    ''' <summary>
    ''' Starts True, so closing the window any way other than OK counts as a cancel.
    ''' </summary>
    Public CancelPressed As Boolean = True

    Private Sub frmEditCiclo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
        txtFilename.Text = FileName
        txtQty.Text = Qty
        txtDone.Text = Done
        ' With no pass elements there is nothing to export, so the current-pass button is
        ' disabled.
        If MyPassP.PassElements.Count = 0 Then cmdCurrent.IsEnabled = False
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles cmdAnnulla.Click
        CancelPressed = True
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        ' If any check fails, nothing happens and the dialog stays open for correction.
        If txtFilename.Text.Trim.Length > 0 And IsNumeric(txtDone.Text) And IsNumeric(txtQty.Text) Then
            FileName = txtFilename.Text.Trim
            Qty = txtQty.Text
            Done = txtDone.Text
            CancelPressed = False
            Me.Close()
        End If
    End Sub

    Private Sub cmdfileName_Click(sender As Object, e As RoutedEventArgs) Handles cmdfileName.Click
        Dim dlg As New System.Windows.Forms.OpenFileDialog
        dlg.Filter = "SVG files|*.SVG|DXF files|*.DXF" &
        "|CFF2 files|*.CF2|Caldera files|*.XML|Selnovel VXML files|*.VXML|PDF files|*.PDF"

        ' The first line of the recents file is a full path. For example, "C:\a\b.DXF" gives
        ' InitialDirectory "C:\a" and FilterIndex 2.
        Dim recentsName As String = LavorazioneShared.PathSettings & "\RecentsImg.dat"
        If System.IO.File.Exists(recentsName) Then
            Try
                Dim fromXml() As String
                fromXml = System.IO.File.ReadAllLines(recentsName)
                dlg.InitialDirectory = fromXml(0).Substring(0, fromXml(0).LastIndexOf("\"))
                ' Filter indexes are 1-based and follow the order of entries in the Filter string.
                Select Case fromXml(0).Substring(fromXml(0).LastIndexOf(".") + 1).Replace("/n", "").ToUpper
                    Case "SVG"
                        dlg.FilterIndex = 1
                    Case "DXF"
                        dlg.FilterIndex = 2
                    Case "CF2"
                        dlg.FilterIndex = 3
                    Case "XML"
                        dlg.FilterIndex = 4
                    Case "PDF"
                        dlg.FilterIndex = 6
                End Select
            Catch ex As Exception
                ' Any failure while reading the recents file deletes it, so the next open falls
                ' back to the default SVG folder.
                System.IO.File.Delete(recentsName)
            End Try
        Else
            dlg.InitialDirectory = CRSettings.SVGDefaultPath
        End If
        dlg.ShowDialog()
        ' Cancelling leaves FileName empty and keeps the old text. A VXML name passes the check
        ' because it ends in "XML".
        If dlg.FileName = "" Or (Not dlg.FileName.ToUpper.EndsWith("SVG") And Not dlg.FileName.ToUpper.EndsWith("DXF") And Not dlg.FileName.ToUpper.EndsWith("CF2") And Not dlg.FileName.ToUpper.EndsWith("XML") And Not dlg.FileName.ToUpper.EndsWith("PDF")) Then Exit Sub
        txtFilename.Text = dlg.FileName
    End Sub

    Private Sub cmdCurrent_Click(sender As Object, e As RoutedEventArgs) Handles cmdCurrent.Click
        Dim xmlName As String
        Dim pathName As String
        Try
            ' "Job1.svg" gives "Job1". A name with no dot makes Substring throw, so "Template" is
            ' used.
            xmlName = frmI.dopNamePass.Content.ToString.Substring(0, frmI.dopNamePass.Content.ToString.LastIndexOf("."))
        Catch ex As Exception
            xmlName = "Template"
        End Try
        pathName = LavorazioneShared.VSettings.VXMLDefaultPAth & "\" & xmlName & ".VXML"
        If System.IO.File.Exists(pathName) Then
            Dim r As MsgBoxResult = MsgBox(MLingua(7, "Sure to save and overwrite the file?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question)
            If r = MsgBoxResult.No Then Return
        End If
        frmI.XMLExport(pathName, Nothing)
        txtFilename.Text = pathName
    End Sub
End Class
