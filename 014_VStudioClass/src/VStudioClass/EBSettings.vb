Imports System.Xml.XPath
Imports System.Xml.Linq
Imports System.IO
Namespace VStudioClass
    ''' <summary>
    ''' Holds the editor settings read from one XML file. It keeps the file path so that WriteToXml
    ''' can overwrite the same file later.
    ''' </summary>
    Public Class EBSettings
        ''' <summary>
        ''' File the settings were loaded from and the file WriteToXml writes to. Only the path
        ''' constructor sets it, so an instance made with the empty constructor has no target file
        ''' until this is assigned.
        ''' </summary>
        Property pathV As String
        ''' <summary>
        ''' Border values are parsed with Val on load and written back with Str. Both use a period
        ''' as the decimal separator, whatever the culture.
        ''' </summary>
        Property TopBorder As Double
        Property BottomBorder As Double
        Property LeftBorder As Double
        Property RightBorder As Double
        Property SelectionWithClick As Boolean
        Property Precision As String
        Property CutTool As String
        Property HalfCutTool As String
        Property CreasingTool As String
        Property PerforatingCutTool As String
        Property OscillatingCutTool As String
        Property VCutTool As String
        Property InnerCutTool As String
        Property BevelCutTool As String
        Property DecorTool As String
        Property M3Path As String
        Property ContainsOIntersect As String
        Property ReverseCutTool As String
        Property DebossingTool As String
        Property EnableUnknownCutType As Boolean
        Property ImportDefaultPath As String
        Property KissCutTool As String
        Property DropTool As String

        ''' <summary>
        ''' Leaves every property at its default value and pathV empty.
        ''' </summary>
        Sub New()

        End Sub
        ''' <summary>
        ''' Loads the file in two passes. First it adds any missing newer keys with defaults and
        ''' saves the file. Then it reads every value back through a DataSet from the first Settings
        ''' row. The path must point to an existing, readable XML file, and load and parse errors
        ''' are not caught here.
        ''' </summary>
        Sub New(ByRef path As String)
            Dim aggiorna As Boolean = False
            ' XDocument is used only to patch the file; the values are read later from the saved
            ' file.
            Dim Xdoc As XDocument = XDocument.Load(path)

            ' Each block below repeats one check for one key. Every Settings element, at any
            ' depth, that has no direct child with that name gets one appended with a default, and
            ' aggiorna records that the file changed. For example, an older file without DropTool
            ' gains a DropTool element holding T40GREEN. Without these blocks, the reads at the
            ' end would fail on a missing column.
            For Each item In Xdoc.Descendants("Settings")
                Dim trovato As Boolean = False
                For Each elem In item.Elements
                    If elem.Name.ToString = "ContainsOIntersect" Then
                        trovato = True
                    End If
                Next
                If trovato = False Then
                    aggiorna = True
                    item.SetElementValue("ContainsOIntersect", "C")
                Else
                    trovato = False
                End If
            Next
            For Each item In Xdoc.Descendants("Settings")
                Dim trovato As Boolean = False
                For Each elem In item.Elements
                    If elem.Name.ToString = "M3Path" Then
                        trovato = True
                    End If
                Next
                If trovato = False Then
                    aggiorna = True
                    item.SetElementValue("M3Path", "")
                Else
                    trovato = False
                End If
            Next
            For Each item In Xdoc.Descendants("Settings")
                Dim trovato As Boolean = False
                For Each elem In item.Elements
                    If elem.Name.ToString = "ReverseCutTool" Then
                        trovato = True
                    End If
                Next
                If trovato = False Then
                    aggiorna = True
                    item.SetElementValue("ReverseCutTool", "T40GREEN")
                Else
                    trovato = False
                End If
            Next
            For Each item In Xdoc.Descendants("Settings")
                Dim trovato As Boolean = False
                For Each elem In item.Elements
                    If elem.Name.ToString = "DebossingTool" Then
                        trovato = True
                    End If
                Next
                If trovato = False Then
                    aggiorna = True
                    item.SetElementValue("DebossingTool", "T40GREEN")
                Else
                    trovato = False
                End If
            Next
            For Each item In Xdoc.Descendants("Settings")
                Dim trovato As Boolean = False
                For Each elem In item.Elements
                    If elem.Name.ToString = "EnableUnknownCutType" Then
                        trovato = True
                    End If
                Next
                If trovato = False Then
                    aggiorna = True
                    ' The Boolean is stored in its XML text form, which the later Boolean
                    ' assignment accepts.
                    item.SetElementValue("EnableUnknownCutType", True)
                Else
                    trovato = False
                End If
            Next
            For Each item In Xdoc.Descendants("Settings")
                Dim trovato As Boolean = False
                For Each elem In item.Elements
                    If elem.Name.ToString = "ImportDefaultPath" Then
                        trovato = True
                    End If
                Next
                If trovato = False Then
                    aggiorna = True
                    item.SetElementValue("ImportDefaultPath", "C:\Selnovel\VStudio")
                Else
                    trovato = False
                End If
            Next
            For Each item In Xdoc.Descendants("Settings")
                Dim trovato As Boolean = False
                For Each elem In item.Elements
                    If elem.Name.ToString = "BevelCutTool" Then
                        trovato = True
                    End If
                Next
                If trovato = False Then
                    aggiorna = True
                    item.SetElementValue("BevelCutTool", "TVCYAN")
                Else
                    trovato = False
                End If
            Next
            For Each item In Xdoc.Descendants("Settings")
                Dim trovato As Boolean = False
                For Each elem In item.Elements
                    If elem.Name.ToString = "KissCutTool" Then
                        trovato = True
                    End If
                Next
                If trovato = False Then
                    aggiorna = True
                    item.SetElementValue("KissCutTool", "T90GREY")
                Else
                    trovato = False
                End If
            Next
            For Each item In Xdoc.Descendants("Settings")
                Dim trovato As Boolean = False
                For Each elem In item.Elements
                    If elem.Name.ToString = "DropTool" Then
                        trovato = True
                    End If
                Next
                If trovato = False Then
                    aggiorna = True
                    item.SetElementValue("DropTool", "T40GREEN")
                Else
                    trovato = False
                End If
            Next
            ' The file is rewritten only when at least one key was added, so an up-to-date file is
            ' left untouched. The save must come before the DataSet read so that the read sees the
            ' added keys.
            If aggiorna Then
                Xdoc.Save(path)
            End If
            pathV = path
            ' ReadXml infers the schema from the file, so each Settings element becomes a row of
            ' the Settings table and its children become columns. Only row 0 is used, so a second
            ' Settings element is patched above but otherwise ignored.
            Dim DS As New DataSet
            DS.ReadXml(path)
            ' Val reads the leading number and stops at the first character it can't use. So "
            ' 12.5" gives 12.5, and text with no leading digits gives 0 instead of an error.
            TopBorder = Val(DS.Tables("Settings").Rows(0).Item("TopBorder"))
            RightBorder = Val(DS.Tables("Settings").Rows(0).Item("RightBorder"))
            BottomBorder = Val(DS.Tables("Settings").Rows(0).Item("BottomBorder"))
            LeftBorder = Val(DS.Tables("Settings").Rows(0).Item("LeftBorder"))
            ' The column value is converted to Boolean at run time. Text such as "True" or "true"
            ' converts; anything else throws.
            SelectionWithClick = DS.Tables("Settings").Rows(0).Item("SelectionWithClick")
            Precision = DS.Tables("Settings").Rows(0).Item("Precision")
            ' Tool values pass through Utility.ConvertiToolCode on load, but WriteToXml stores the
            ' properties as they are, with no reverse step.
            CutTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("CutTool"))
            HalfCutTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("HalfCutTool"))
            CreasingTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("CreasingTool"))
            PerforatingCutTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("PerforatingCutTool"))
            OscillatingCutTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("OscillatingCutTool"))
            VCutTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("VCutTool"))
            InnerCutTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("InnerCutTool"))
            DecorTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("DecorTool"))
            M3Path = DS.Tables("Settings").Rows(0).Item("M3Path")
            ContainsOIntersect = DS.Tables("Settings").Rows(0).Item("ContainsOIntersect")
            DebossingTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("DebossingTool"))
            ReverseCutTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("ReverseCutTool"))
            EnableUnknownCutType = DS.Tables("Settings").Rows(0).Item("EnableUnknownCutType")
            ImportDefaultPath = DS.Tables("Settings").Rows(0).Item("ImportDefaultPath")
            BevelCutTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("BevelCutTool"))
            KissCutTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("KissCutTool"))
            DropTool = Utility.ConvertiToolCode(DS.Tables("Settings").Rows(0).Item("DropTool"))
        End Sub
        ''' <summary>
        ''' Rebuilds the file from the current property values. The schema is inferred from the
        ''' existing file at pathV, so the file must exist and pathV must be set. One new row is
        ''' added and filled, and WriteXml then replaces the whole file with that single row.
        ''' </summary>
        Public Sub WriteToXml()
            Dim DS As New DataSet
            ' ReadXmlSchema loads table and column definitions but no data, which is why the row
            ' added next is row 0.
            DS.ReadXmlSchema(pathV)
            DS.Tables("Settings").Rows.Add()
            ' Str gives non-negative numbers a leading space, so 12.5 becomes " 12.5", which Val
            ' reads back as 12.5 on the next load.
            DS.Tables("Settings").Rows(0).Item("TopBorder") = Str(TopBorder)
            DS.Tables("Settings").Rows(0).Item("RightBorder") = Str(RightBorder)
            DS.Tables("Settings").Rows(0).Item("BottomBorder") = Str(BottomBorder)
            DS.Tables("Settings").Rows(0).Item("LeftBorder") = Str(LeftBorder)
            DS.Tables("Settings").Rows(0).Item("SelectionWithClick") = (SelectionWithClick)
            DS.Tables("Settings").Rows(0).Item("Precision") = Precision
            DS.Tables("Settings").Rows(0).Item("CutTool") = CutTool
            DS.Tables("Settings").Rows(0).Item("HalfCutTool") = HalfCutTool
            DS.Tables("Settings").Rows(0).Item("CreasingTool") = CreasingTool
            DS.Tables("Settings").Rows(0).Item("PerforatingCutTool") = PerforatingCutTool
            DS.Tables("Settings").Rows(0).Item("OscillatingCutTool") = OscillatingCutTool
            DS.Tables("Settings").Rows(0).Item("VCutTool") = VCutTool
            DS.Tables("Settings").Rows(0).Item("InnerCutTool") = InnerCutTool
            DS.Tables("Settings").Rows(0).Item("DecorTool") = DecorTool
            DS.Tables("Settings").Rows(0).Item("M3Path") = M3Path
            DS.Tables("Settings").Rows(0).Item("ContainsOIntersect") = ContainsOIntersect
            DS.Tables("Settings").Rows(0).Item("DebossingTool") = DebossingTool
            DS.Tables("Settings").Rows(0).Item("ReverseCutTool") = ReverseCutTool
            DS.Tables("Settings").Rows(0).Item("EnableUnknownCutType") = EnableUnknownCutType
            DS.Tables("Settings").Rows(0).Item("ImportDefaultPath") = ImportDefaultPath
            DS.Tables("Settings").Rows(0).Item("BevelCutTool") = BevelCutTool
            DS.Tables("Settings").Rows(0).Item("KissCutTool") = KissCutTool
            DS.Tables("Settings").Rows(0).Item("DropTool") = DropTool

            ' Columns in the file's schema that are not set above stay null in the new row and are
            ' left out of the written XML. Any other rows or data in the old file are not written
            ' back.
            DS.WriteXml(pathV)
        End Sub

    End Class
End Namespace
