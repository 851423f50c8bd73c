' Adds the selected machine model's OffsetTesta2 point to the OffsetX/OffsetY of each TPENGOLD
' tool, then saves the tools file.
Imports System.Windows
Imports System.Xml.Linq

Namespace VStudioClass
Partial Public Class MachineModel


    Private Shared Sub RecalcToolOffset(nomefile As String)
        Dim doc As XDocument = XDocument.Load(nomefile)
        For Each sel As XElement In doc.Descendants("MachineModels")
            If CBool(sel.<Selected>.Value) = True Then
                ' The path is uppercased first so "MACHINEMODELS" matches whatever case the
                ' original name used.
                Dim doct As XDocument = XDocument.Load(nomefile.ToUpper.Replace("MACHINEMODELS", "Tools"))
                For Each sell As XElement In doct.Descendants("Tools")
                    If sell.<ToolCode>.Value = "TPENGOLD" Then
                        Dim xprin As Double = getPoint(sel.Element("OffsetTesta2").Value).X
                        Dim yprin As Double = getPoint(sel.Element("OffsetTesta2").Value).Y
                        ' Val and Str use a period as decimal separator whatever the culture; for
                        ' example, X 10 plus OffsetX 2.5 stores 12.5.
                        Dim xsec As Double = Val(sell.Element("OffsetX").Value)
                        Dim ysec As Double = Val(sell.Element("OffsetY").Value)
                        sell.Element("OffsetX").Value = Str(xprin + xsec)
                        sell.Element("OffsetY").Value = Str(yprin + ysec)
                    End If
                Next
                doct.Save(nomefile.ToUpper.Replace("MACHINEMODELS", "Tools"))
                ' Only the first selected model is applied.
                Exit For
            End If
        Next
    End Sub
End Class
End Namespace
