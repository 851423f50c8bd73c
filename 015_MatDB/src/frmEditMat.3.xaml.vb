' Maintains the cutting-parameter records kept in the settings file cuttingparameter.xml for the
' material open in the form: it appends a record with default values, writes the edited form
' fields back into the matching record, deletes a record, and copies the current record to a tool
' picked in a dialog. Records are matched on Key against CurrentCutPar and on MatCode against
' CurrentMat, which is form state shared by all these methods. Every change loads the whole file,
' edits it in memory and saves it back. Save and delete set MirrorNeeded, and the click handlers
' reload the grid through LoadDetail afterwards.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Xml
Imports System.IO
Imports VStudioClass

Partial Public Class frmEditMat
    Inherits System.Windows.Window

    ''' <summary>
    ''' Builds a complete CuttingParameter element for the current material and appends it to the
    ''' file. Key and Description both take DetCode, Icon takes IconVal, the numeric fields start at
    ''' 0, BitCode starts as "-----" and the two slow-drop flags start as "False".
    ''' </summary>
    Private Sub InsertDet(DetCode As String, IconVal As String)
        Dim MyText As System.IO.FileStream = New System.IO.FileStream(pathSettings & "\settings\cuttingparameter.xml", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim oDoc As New XmlDocument()
        ' The read stream is closed in Finally so that a failed Load does not leave the file open.
        ' It also has to be closed before the same file is reopened for truncation further down.
        Try
            oDoc.Load(MyText)
        Finally
            MyText.Close()
        End Try
        Dim MyNode As XmlNode
        Dim oNode As XmlElement = oDoc.CreateElement("CuttingParameter")
        Dim oElem As XmlElement = oDoc.CreateElement("Key")
        oElem.InnerText = DetCode
        oNode.AppendChild(oElem)
        oElem = oDoc.CreateElement("Description")
        oElem.InnerText = DetCode
        oNode.AppendChild(oElem)
        oElem = oDoc.CreateElement("ToolCode")
        ' ToolCode is DetCode with its suffix removed. "T10_N" ends in N, so "_N" is removed and
        ' the result is "T10". "T10_R" takes the other branch and also gives "T10". Replace
        ' removes every occurrence of the suffix, not just the last one.
        If DetCode.EndsWith("N") Then
            oElem.InnerText = DetCode.Replace("_N", "")
        Else
            oElem.InnerText = DetCode.Replace("_R", "")
        End If
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("Icon")
        oElem.InnerText = IconVal
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("MatCode")
        oElem.InnerText = CurrentMat.MatCode
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("OffsetZCWCorner")
        ' The integer 0 is implicitly converted, so the element text is "0".
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("OffsetZCCWCorner")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("OffsetZCWNoCorner")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("OffsetZCCWNoCorner")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("KnobDepth")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("HeadKnobDepth")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("PerforatingCutL")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("PerforatingSpaceL")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("BladeExitRotation")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("StartAdjustment")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("EndAdjustment")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("SpeedReduction")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("InternalAdjustmentX")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("InternalAdjustmentY")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("ExternalAdjustmentX")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("ExternalAdjustmentY")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("ExternalAdjustmentXFDCut")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("ExternalAdjustmentYFDCut")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("StartAdjustmentReverse")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("EndAdjustmentReverse")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("HeadDepthOffset")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("BitCode")
        oElem.InnerText = "-----"
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("TempoAttesaLamaBASSA")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("TempoAttesaLamaALTA")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("TempoAttesaTestaBASSA")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("TempoAttesaTestaALTA")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("UseSlowDropDownSquare")
        oElem.InnerText = "False"
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("DisableSlowDropDownCircle")
        oElem.InnerText = "False"
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("VCutOffset")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("TipCorrection")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        oElem = oDoc.CreateElement("TempoAttesaLamaBASSACorner")
        oElem.InnerText = 0
        oNode.AppendChild(oElem)

        ' Passing LastChild as the reference node appends the new record at the end. If the root
        ' has no children, LastChild is Nothing, and InsertAfter then places the node first, which
        ' is still the only position.
        MyNode = oDoc.DocumentElement
        MyNode.InsertAfter(oNode, MyNode.LastChild)

        ' Truncate empties the existing file before the whole document is written back. Until this
        ' save completes, the new record exists only in memory.
        Dim MyNewText As System.IO.FileStream = New System.IO.FileStream(pathSettings & "\settings\cuttingparameter.xml", FileMode.Truncate, FileAccess.Write, FileShare.ReadWrite)
        oDoc.Save(MyNewText)
        MyNewText.Close()
    End Sub

    ''' <summary>
    ''' Copies the edited form fields into CurrentCutPar and into the matching XML record, then
    ''' optionally saves the material. The XML part runs only when a record is selected, but saveMat
    ''' runs whenever SaveMatTo is True, even with no selection.
    ''' </summary>
    Private Sub SaveDet(Optional SaveMatTo As Boolean = True)
        If CurrentCutPar IsNot Nothing Then
            Dim doc As XDocument = XDocument.Load(pathSettings + "\settings\" + "cuttingparameter.xml")
            For Each itm In doc.Descendants("CuttingParameter")
                ' The record is matched on the selected Key together with CurrentMat.MatCode, so
                ' the same Key under another material is left untouched.
                If itm.Element("Key").Value = CurrentCutPar.Key And itm.Element("MatCode").Value = CurrentMat.MatCode Then
                    CurrentCutPar.OffsetZCWCorner = updOffsetZCWCorner.Text
                    CurrentCutPar.OffsetZCCWCorner = updOffsetZCCWCorner.Text
                    CurrentCutPar.OffsetZCWNoCorner = updOffsetZCWNoCorner.Text
                    CurrentCutPar.OffsetZCCWNoCorner = updOffsetZCCWNoCorner.Text
                    CurrentCutPar.ExternalAdjustmentX = updExternalAdjustmentX.Text
                    CurrentCutPar.ExternalAdjustmentY = updExternalAdjustmentY.Text
                    CurrentCutPar.ExternalAdjustmentXFDCut = updExternalAdjustmentXFD.Text
                    CurrentCutPar.ExternalAdjustmentYFDCut = updExternalAdjustmentYFD.Text
                    CurrentCutPar.HeadDepthOffset = updHeadDepthOffset.Text
                    CurrentCutPar.BladeDepthOffset = updBladeDepthOffset.Text
                    CurrentCutPar.BitCode = cbxBladeCodeOld.Text
                    CurrentCutPar.TempoAttesaLamaBASSA = updLamaBassa.Text
                    CurrentCutPar.TempoAttesaLamaALTA = updLamaAlta.Text
                    CurrentCutPar.TempoAttesaTestaBASSA = updTestaBassa.Text
                    CurrentCutPar.TempoAttesaTestaALTA = UpdTestaAlta.Text
                    CurrentCutPar.UseSlowDropDownSquare = chkUseSlow.IsChecked
                    CurrentCutPar.DisableSlowDropDownCircle = chkDisableSlow.IsChecked
                    CurrentCutPar.TempoAttesaLamaBASSACorner = updLamaBassaCorner.Text
                    CurrentCutPar.PerforatingCutL = updPerforatingCutL.Text
                    CurrentCutPar.PerforatingSpaceL = updPerforatingSpaceL.Text

                    ' Str formats each field as a number, with a leading space for non-negative
                    ' values, so "1.5" is stored as " 1.5".
                    itm.Element("OffsetZCWCorner").SetValue(Str(updOffsetZCWCorner.Text))
                    itm.Element("OffsetZCCWCorner").SetValue(Str(updOffsetZCCWCorner.Text))
                    itm.Element("OffsetZCWNoCorner").SetValue(Str(updOffsetZCWNoCorner.Text))
                    itm.Element("OffsetZCCWNoCorner").SetValue(Str(updOffsetZCCWNoCorner.Text))
                    itm.Element("ExternalAdjustmentX").SetValue(Str(updExternalAdjustmentX.Text))
                    itm.Element("ExternalAdjustmentY").SetValue(Str(updExternalAdjustmentY.Text))
                    itm.Element("ExternalAdjustmentXFDCut").SetValue(Str(updExternalAdjustmentXFD.Text))
                    itm.Element("ExternalAdjustmentYFDCut").SetValue(Str(updExternalAdjustmentYFD.Text))
                    itm.Element("HeadDepthOffset").SetValue(Str(updHeadDepthOffset.Text))
                    itm.Element("BitCode").SetValue(cbxBladeCodeOld.Text)
                    itm.Element("TempoAttesaLamaBASSA").SetValue(Str(updLamaBassa.Text))
                    itm.Element("TempoAttesaLamaALTA").SetValue(Str(updLamaAlta.Text))
                    itm.Element("TempoAttesaTestaBASSA").SetValue(Str(updTestaBassa.Text))
                    itm.Element("TempoAttesaTestaALTA").SetValue(Str(UpdTestaAlta.Text))
                    ' IsChecked is a nullable Boolean and is written through XElement's own value
                    ' conversion, not through Str.
                    itm.Element("UseSlowDropDownSquare").SetValue(chkUseSlow.IsChecked)
                    itm.Element("DisableSlowDropDownCircle").SetValue(chkDisableSlow.IsChecked)
                    itm.Element("TempoAttesaLamaBASSACorner").SetValue(Str(updLamaBassaCorner.Text))
                    itm.Element("PerforatingCutL").SetValue(Str(updPerforatingCutL.Text))
                    itm.Element("PerforatingSpaceL").SetValue(Str(updPerforatingSpaceL.Text))
                    itm.Element("BladeDepthOffset").SetValue(Str(updBladeDepthOffset.Text))
                    ' The file is saved only when a matching record is found. Exit For then stops
                    ' the search after the first match.
                    doc.Save(pathSettings + "\settings\" + "cuttingparameter.xml")

                    Exit For
                End If
            Next
            ' MirrorNeeded is set whenever a record was selected, even if no XML record matched.
            MirrorNeeded = True
        End If

        If SaveMatTo Then
            saveMat()
        End If

    End Sub


    ''' <summary>
    ''' After deleting, the grid is reloaded and the selection moves to the row above the deleted
    ''' one. For example, deleting row 3 selects row 2, and deleting row 0 selects row 0. If nothing
    ''' was selected, the index is -1, the test sees -2, and the selection becomes 0. The editing
    ''' fields stay enabled only while listaCutPar still has entries.
    ''' </summary>
    Private Sub cmdDeleteDet_Click(sender As Object, e As RoutedEventArgs) Handles cmdDeleteDet.Click
        Dim IndexSel As Integer = DataGridDettaglio.SelectedIndex
        DeleteSelectedDet()
        LoadDetail()
        If IndexSel - 1 < 0 Then
            DataGridDettaglio.SelectedIndex = 0
        Else
            DataGridDettaglio.SelectedIndex = IndexSel - 1
        End If
        If listaCutPar.Count <= 0 Then
            AbilitaDisabiltaCampi(False)
        Else
            AbilitaDisabiltaCampi(True)
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation and then removes the related entries through DeleteMatDBCorr before
    ''' removing the XML record. CurrentCutPar is cleared on both answers, so after "No" the record
    ''' remains in the file but none is current.
    ''' </summary>
    Private Sub DeleteSelectedDet()
        If CurrentCutPar IsNot Nothing Then
            If MsgBox(MLingua(5, "Sure to delete selected item?"), vbYesNo) = MsgBoxResult.Yes Then
                MirrorNeeded = True
                DeleteMatDBCorr(CurrentCutPar.MatCode, CurrentCutPar.ToolCode)
                Dim doc As XDocument = XDocument.Load(pathSettings + "\settings\" + "cuttingparameter.xml")
                For Each itm In doc.Descendants("CuttingParameter")
                    If itm.Element("Key").Value = CurrentCutPar.Key And itm.Element("MatCode").Value = CurrentMat.MatCode Then
                        ' The parent of Key is the CuttingParameter element itself, so the whole
                        ' record is removed. Exit For follows immediately, so enumeration of the
                        ' modified tree does not continue.
                        itm.Element("Key").Parent.Remove()
                        doc.Save(pathSettings + "\settings\" + "cuttingparameter.xml")
                        Exit For
                    End If
                Next
                CurrentCutPar = Nothing
            Else
                CurrentCutPar = Nothing
            End If

        End If
    End Sub

    ''' <summary>
    ''' Copies the current record's parameters to a new tool chosen in the SceltaTool dialog.
    ''' </summary>
    Private Sub cmdCopyMat_Click(sender As Object, e As RoutedEventArgs) Handles cmdCopyMat.Click
        If CurrentCutPar IsNot Nothing Then
            ' The old material and tool codes are captured before SaveDet and LoadDetail run,
            ' because DuplicaMatDBCorr needs them as the copy source.
            Dim OldMatCode As String = CurrentCutPar.MatCode
            Dim OldToolCode As String = CurrentCutPar.ToolCode
            ' Saves pending edits and the material first, so the copy is made from the values on
            ' screen.
            SaveDet(True)
            Dim NewTool As SceltaTool = New SceltaTool
            ' The dialog receives the current list of records as the tools already in use.
            NewTool.listaToolGiaUsati = listaCutPar
            NewTool.ShowInTaskbar = False
            NewTool.ShowDialog()
            ' An empty ChosenCode means no tool was chosen, so nothing is copied.
            If NewTool.ChosenCode <> "" Then
                DuplicateDet(NewTool.ChosenCode, NewTool.ChosenIcon)
                LoadDetail()
                DuplicaMatDBCorr(OldMatCode, OldToolCode, CurrentCutPar.MatCode, NewTool.ChosenCode)
                ' After the reload, the last row of the grid is selected.
                DataGridDettaglio.SelectedIndex = listaCutPar.Count - 1
            End If
        End If
    End Sub

End Class
