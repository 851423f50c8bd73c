' These routines carry tool and machine settings into an XML structure file. SaveUpgToolsList
' writes each tool's values into the matching "Tools" element and saves the file in place.
' RestoreMachines reads machine lists from a structure file and a value file and copies the stored
' values onto the matching structure entries. It then hands the merged list to SaveUpgMachineList.
Imports System.Windows.Markup
Imports VStudioClass
Imports System.Xaml
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Xml.Serialization
Imports dorvoNix


Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Sub Save\Read Value"

    ''' <summary>
    ''' Tools are matched by ToolCode, and only existing "Tools" elements are updated. A tool with
    ''' no matching element is skipped, so no new element is ever added. Any matched element must
    ''' already contain every child named below, because Element returns Nothing for a missing child
    ''' and the SetValue call on it then throws.
    ''' </summary>
    Public Sub SaveUpgToolsList(ByVal lstTools As List(Of Tools), ByVal StructurePath As String, ByVal ValuePath As String)
        ' The whole document is loaded once and reused for every tool in the list, so each save
        ' also keeps the earlier tools' changes.
        Dim doc As XDocument = XDocument.Load(StructurePath)
        For Each utmp As Tools In lstTools
            ' Element("ToolCode") is read from every "Tools" descendant until a match is found, so
            ' each one scanned must have a ToolCode child.
            For Each da In doc.Descendants("Tools")  'ricerca nell'xml corrente
                ' The comparison is an exact, case-sensitive string match between the element text
                ' and the tool's code.
                If da.Element("ToolCode").Value = utmp.ToolCode Then
                    da.Element("ToolCode").SetValue(utmp.ToolCode)
                    da.Element("IsDefault").SetValue(utmp.IsDefault)
                    da.Element("Enabled").SetValue(utmp.Enabled)
                    ' Str always writes a period as the decimal separator and puts a leading space
                    ' before non-negative numbers. For example, 1.5 is stored as " 1.5" and -2 is
                    ' stored as "-2".
                    da.Element("VGrooveOffsetA").SetValue(Str(utmp.VGrooveOffsetA))
                    da.Element("VGrooveOffsetR").SetValue(Str(utmp.VGrooveOffsetR))
                    da.Element("BorderDistancesCW").SetValue(Str(utmp.BorderDistancesCW))
                    da.Element("BorderDistancesCCW").SetValue(Str(utmp.BorderDistancesCCW))
                    da.Element("OvercutActivationHeight").SetValue(Str(utmp.OvercutActivationHeight))
                    da.Element("StopAnticipatoOvercut").SetValue(Str(utmp.StopAnticipatoOvercut))
                    da.Element("RoxyZCorrection").SetValue(Str(utmp.RoxyZCorrection))
                    da.Element("RoxyZCorrection2").SetValue(Str(utmp.RoxyZCorrection2))
                    da.Element("ZeroBlade").SetValue(Str(utmp.ZeroBlade))
                    da.Element("KResizingDiritto").SetValue(Str(utmp.KResizingDiritto))
                    da.Element("KResizingRovescio").SetValue(Str(utmp.KResizingRovescio))
                    da.Element("CorrectionStart").SetValue(Str(utmp.CorrectionStart))
                    da.Element("CorrectionEnd").SetValue(Str(utmp.CorrectionEnd))
                    da.Element("CorrectionStartVGCW").SetValue(Str(utmp.correctionStartVGCW))
                    da.Element("CorrectionEndVGCW").SetValue(Str(utmp.CorrectionEndVGCW))
                    da.Element("CorrectionStartVGCCW").SetValue(Str(utmp.CorrectionStartVGCCW))
                    da.Element("CorrectionEndVGCCW").SetValue(Str(utmp.CorrectionEndVGCCW))
                    da.Element("OffsetX").SetValue(Str(utmp.OffsetX))
                    da.Element("OffsetY").SetValue(Str(utmp.OffsetY))
                    da.Element("WaitToolDown").SetValue(Str(utmp.WaitToolDown))
                    da.Element("OpenAngleCorrection").SetValue(Str(utmp.OpenAngleCorrection))
                    ' Values that are not passed through Str are converted by SetValue itself. A
                    ' Boolean, for example, becomes "true" or "false".
                    da.Element("DefaultOutside").SetValue(utmp.DefaultOutside)
                    da.Element("BladeAdjustMessage").SetValue(utmp.BladeAdjustMessage)
                    da.Element("TipCorrection").SetValue(Str(utmp.TipCorrection))
                    da.Element("CorrectionStartReverseCut").SetValue(Str(utmp.CorrectionStartReverseCut))
                    da.Element("CorrectionEndReverseCut").SetValue(Str(utmp.CorrectionEndReverseCut))
                    da.Element("OpenAngleCorrectionEnd").SetValue(Str(utmp.OpenAngleCorrectionEnd))
                    da.Element("OpenAngleCorrectionRevC").SetValue(Str(utmp.OpenAngleCorrectionRevC))
                    da.Element("OpenAngleCorrectionEndRevC").SetValue(Str(utmp.OpenAngleCorrectionEndRevC))
                    da.Element("VCutOffset").SetValue(Str(utmp.VCutOffset))
                    da.Element("ZeroHeadDepth").SetValue(Str(utmp.ZeroHeadDepth))
                    da.Element("BitCode").SetValue(utmp.BitCode)
                    da.Element("Tempo_Attesa_Lama_Alta").SetValue(Str(utmp.Tempo_Attesa_Lama_Alta))
                    da.Element("Tempo_Attesa_Lama_Bassa").SetValue(Str(utmp.Tempo_Attesa_Lama_Bassa))
                    da.Element("Tempo_Attesa_Lama_Bassa_Corners").SetValue(Str(utmp.Tempo_Attesa_Lama_Bassa_Corners))
                    da.Element("ExternalAdjustmentX").SetValue(Str(utmp.ExternalAdjustmentX))
                    da.Element("ExternalAdjustmentY").SetValue(Str(utmp.ExternalAdjustmentY))
                    da.Element("DefaultSideCut").SetValue(utmp.DefaultSideCut)


                    ' The file is saved after each matched tool rather than once at the end. If a
                    ' later tool throws, the earlier tools' changes are already on disk. If no
                    ' tool matches, the file is never rewritten.
                    doc.Save(StructurePath)
                    ' Leaving the inner loop means only the first element with this ToolCode is
                    ' updated. Any later duplicates keep their old values.
                    Exit For
                End If
            Next
        Next

    End Sub

    Private Sub RestoreMachines(ByVal StructurePath As String, ByVal ValuePath As String)
        Dim lstDefMachine As List(Of MachineModel) = MachineModel.GetMachineList(StructurePath)
        Dim lstValuesMachine As List(Of MachineModel) = MachineModel.GetMachineList(ValuePath)

        ' For each stored machine, only the first structure entry with the same Model takes its
        ' values. A stored machine with no match is dropped. A structure machine with no stored
        ' counterpart keeps its structure values. If the value file repeats a Model, the later
        ' entry overwrites the earlier one.
        For Each mvalue As MachineModel In lstValuesMachine
            For Each mdef As MachineModel In lstDefMachine
                If mdef.Model = mvalue.Model Then
                    mdef.Selected = mvalue.Selected

                    mdef.ZeroPezzo = mvalue.ZeroPezzo
                    mdef.X_ZeroPezzoDX = mvalue.X_ZeroPezzoDX
                    mdef.Z_ZeroPezzo = mvalue.Z_ZeroPezzo
                    mdef.DistanzaBattutaCW = mvalue.DistanzaBattutaCW
                    mdef.DistanzaBattutaCCW = mvalue.DistanzaBattutaCCW
                    mdef.ZeroLama = mvalue.ZeroLama
                    mdef.ProfonditàIncisione = mvalue.ProfonditàIncisione
                    mdef.OffsetTesta2 = mvalue.OffsetTesta2
                    mdef.OffsetCamera = mvalue.OffsetCamera
                    mdef.Tempo_Attesa_Lama_Alta = mvalue.Tempo_Attesa_Lama_Alta
                    mdef.Tempo_Attesa_Lama_Bassa = mvalue.Tempo_Attesa_Lama_Bassa
                    mdef.Tempo_Attesa_Testa_Alta = mvalue.Tempo_Attesa_Testa_Alta
                    mdef.Tempo_Attesa_Testa_Bassa = mvalue.Tempo_Attesa_Testa_Bassa
                    Exit For
                End If
            Next
        Next
        ' The list saved here is the structure list with the stored values merged in. Its order
        ' and membership therefore follow the structure file, not the value file.
        SaveUpgMachineList(lstDefMachine, StructurePath, ValuePath)
    End Sub


#End Region

End Class
