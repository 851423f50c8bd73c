' Loads cutting settings from an XML file, writes them back, and adds defaults for any missing
' keys. The loading constructor first edits the document with LINQ to XML, adding each missing key
' under every Settings element. If anything was added, it saves the file, then reads it again
' through a DataSet and copies the first Settings row into the properties. It also stores the path
' in pathV, which WriteToXml later reuses to rebuild a single-row table and overwrite the same
' file. So WriteToXml depends on an object built by the path constructor, or on pathV being set by
' hand.
Option Explicit On

Imports System.Xml.Linq
Imports System.Xml
Imports ReadMyPlt.Utility
Imports System.Data
Imports System.Data.OleDb


Namespace VStudioClass
Public Class ICSettings
    ''' <summary>
    ''' File path kept by the loading constructor; WriteToXml takes both the table layout and the
    ''' output target from it, and it stays Nothing after the parameterless constructor.
    ''' </summary>
    Property pathV As String
    Property SelectionWithClick As Boolean
    ''' <summary>
    ''' Copied as read, with no conversion, unlike the tool fields below, which pass through
    ''' Utility.ConvertiToolCode.
    ''' </summary>
    Property Precision As String
    Property CutTool As String
    Property HalfCutTool As String
    Property CreasingTool As String
    Property PerforatingCutTool As String
    Property OscillatingCutTool As String
    Property VCutTool As String
    Property InnerCutTool As String
    Property DecorTool As String
    Property BevelCutTool As String
    Property KissCutTool As String
    Property DropTool As String
    ''' <summary>
    ''' Filled with Val, which returns a Double, so the assignment rounds it to Integer; for example
    ''' "2.6" becomes 3.
    ''' </summary>
    Property SearchSpeed As Integer
    Property SearchSpeedNext As Integer
    Property ExternalSoftwarePath As String
    Property DriverCameraPath As String
    ''' <summary>
    ''' Stored as the raw string from the file; a file lacking this key gets the default "C" before
    ''' reading.
    ''' </summary>
    Property ContainsOIntersect As String
    Property ReverseCutTool As String
    Property DebossingTool As String
    Property EnableUnknownCutType As Boolean
    Property CutAfterReading As Boolean
    Property AutoStartReading As Boolean
    ''' <summary>
    ''' Parsed with Val and written back with Str; both use a period as the decimal separator
    ''' whatever the culture, so 12.5 is saved as " 12.5" (Str adds a leading space for non-negative
    ''' values) and Val reads it back as 12.5.
    ''' </summary>
    Property PosizioneFoglioX As Double
    Property PosizioneFoglioY As Double
    Property PosizioneFoglioX2 As Double
    Property PosizioneFoglioY2 As Double
    Property EnableLocalCutting As Boolean


    ''' <summary>
    ''' Leaves every property at its type default and pathV at Nothing, so WriteToXml has no file to
    ''' work with unless pathV is assigned first.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The file must contain at least one Settings element; otherwise the default-filling loops add
    ''' nothing, the DataSet has no Settings table and the first property read fails.
    ''' </summary>
    Public Sub New(ByRef path As String)
        Dim changeDetected As Boolean = False
        Dim xDoc As XDocument = XDocument.Load(path)
        ' Descendants finds Settings elements at any depth. Only their direct children are
        ' checked, so a key nested deeper does not count as present.
        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "ContainsOIntersect" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                ' SetElementValue adds the missing child element with the default value; this
                ' marks the document as changed so it is saved before the DataSet reads it.
                xSector.SetElementValue("ContainsOIntersect", "C")
            Else
                exist = False
            End If
        Next

        ' Every key added after the original set gets its own pass of the same check-and-add
        ' pattern. Without the default, the later Item lookup for that column would throw, because
        ' the column would not exist in the DataSet.
        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "ReverseCutTool" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("ReverseCutTool", "T40GREEN")
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "DebossingTool" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("DebossingTool", "T40GREEN")
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "EnableUnknownCutType" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                ' Boolean and numeric defaults are stored as their text form ("true", "false",
                ' "0"); the assignments further down convert that text back through Visual Basic's
                ' implicit conversion.
                xSector.SetElementValue("EnableUnknownCutType", True)
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "CutAfterReading" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("CutAfterReading", False)
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "BevelCutTool" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("BevelCutTool", "TVCYAN")
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "AutoStartReading" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("AutoStartReading", False)
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "PosizioneFoglioX" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("PosizioneFoglioX", 0)
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "PosizioneFoglioY" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("PosizioneFoglioY", 0)
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "KissCutTool" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("KissCutTool", "T90GREY")
            Else
                exist = False
            End If
        Next


        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "DropTool" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("DropTool", "T40GREEN")
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "PosizioneFoglioX2" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("PosizioneFoglioX2", 0)
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "PosizioneFoglioY2" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("PosizioneFoglioY2", 0)
            Else
                exist = False
            End If
        Next

        For Each xSector As XElement In xDoc.Descendants("Settings")
            Dim exist As Boolean = False
            For Each el As XElement In xSector.Elements
                If el.Name.ToString = "EnableLocalCutting" Then
                    exist = True
                End If
            Next
            If exist = False Then
                changeDetected = True
                xSector.SetElementValue("EnableLocalCutting", False)
            Else
                exist = False
            End If
        Next

        ' Must run before ds.ReadXml, because the DataSet reads the file from disk, not the edited
        ' xDoc; an unchanged file is not rewritten.
        If changeDetected = True Then xDoc.Save(path)
        pathV = path
        '/// Apertura file
        Dim ds As New DataSet
        ' Without an inline schema, the DataSet infers tables from the element structure, and each
        ' child of Settings becomes a column of the Settings table.
        ds.ReadXml(path)

        ' Only row 0 is used; if the file holds several Settings elements, all of them got
        ' defaults above, but only the first one's values are loaded.
        SelectionWithClick = ds.Tables("Settings").Rows(0).Item("SelectionWithClick")
        Precision = ds.Tables("Settings").Rows(0).Item("Precision")
        ' The tool values kept in the properties are the results of ConvertiToolCode, and
        ' WriteToXml saves those results, not the original file text.
        CutTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("CutTool")))
        HalfCutTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("HalfCutTool")))
        CreasingTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("CreasingTool")))
        PerforatingCutTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("PerforatingCutTool")))
        OscillatingCutTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("OscillatingCutTool")))
        VCutTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("VCutTool")))
        InnerCutTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("InnerCutTool")))
        DecorTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("DecorTool")))
        SearchSpeed = Val(ds.Tables("Settings").Rows(0).Item("SearchSpeed"))
        SearchSpeedNext = Val(ds.Tables("Settings").Rows(0).Item("SearchSpeedNext"))
        ExternalSoftwarePath = CStr(ds.Tables("Settings").Rows(0).Item("ExternalSoftwarePath"))
        DriverCameraPath = CStr(ds.Tables("Settings").Rows(0).Item("DriverCameraPath"))
        ContainsOIntersect = CStr(ds.Tables("Settings").Rows(0).Item("ContainsOIntersect"))
        DebossingTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("DebossingTool")))
        ReverseCutTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("ReverseCutTool")))
        ' The text is assigned straight to a Boolean, relying on implicit conversion, so "true"
        ' and "false" convert while other text raises a conversion error here.
        EnableUnknownCutType = ds.Tables("Settings").Rows(0).Item("EnableUnknownCutType")
        CutAfterReading = ds.Tables("Settings").Rows(0).Item("CutAfterReading")
        BevelCutTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("BevelCutTool")))
        AutoStartReading = ds.Tables("Settings").Rows(0).Item("AutoStartReading")
        PosizioneFoglioX = Val(ds.Tables("Settings").Rows(0).Item("PosizioneFoglioX"))
        PosizioneFoglioY = Val(ds.Tables("Settings").Rows(0).Item("PosizioneFoglioY"))
        KissCutTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("KissCutTool")))
        DropTool = Utility.ConvertiToolCode(CStr(ds.Tables("Settings").Rows(0).Item("DropTool")))

        PosizioneFoglioX2 = Val(ds.Tables("Settings").Rows(0).Item("PosizioneFoglioX2"))
        PosizioneFoglioY2 = Val(ds.Tables("Settings").Rows(0).Item("PosizioneFoglioY2"))
        ' Like the other positions and speeds, this key is guaranteed to exist, because the
        ' constructor added it if it was missing.
        EnableLocalCutting = ds.Tables("Settings").Rows(0).Item("EnableLocalCutting")
    End Sub

    ''' <summary>
    '''  Create Rows And Write To XML
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteToXml()
        Dim ds As New DataSet
        ' Takes only the table and column layout from the current file and loads no rows, so the
        ' Settings table starts empty.
        ds.ReadXmlSchema(pathV)
        ' The new empty row is the only row, which is why every assignment below addresses
        ' Rows(0); all other Settings rows in the old file are dropped.
        ds.Tables("Settings").Rows.Add()
        ds.Tables("Settings").Rows(0).Item("SelectionWithClick") = SelectionWithClick
        ds.Tables("Settings").Rows(0).Item("Precision") = Precision
        ds.Tables("Settings").Rows(0).Item("CutTool") = CutTool
        ds.Tables("Settings").Rows(0).Item("HalfCutTool") = HalfCutTool
        ds.Tables("Settings").Rows(0).Item("CreasingTool") = CreasingTool
        ds.Tables("Settings").Rows(0).Item("PerforatingCutTool") = PerforatingCutTool
        ds.Tables("Settings").Rows(0).Item("OscillatingCutTool") = OscillatingCutTool
        ds.Tables("Settings").Rows(0).Item("VCutTool") = VCutTool
        ds.Tables("Settings").Rows(0).Item("InnerCutTool") = InnerCutTool
        ds.Tables("Settings").Rows(0).Item("DecorTool") = DecorTool
        ' Str turns the numbers into culture-independent text with a leading space for
        ' non-negative values, matching the Val parsing used when loading.
        ds.Tables("Settings").Rows(0).Item("SearchSpeed") = Str(SearchSpeed)
        ds.Tables("Settings").Rows(0).Item("SearchSpeedNext") = Str(SearchSpeedNext)
        ds.Tables("Settings").Rows(0).Item("ExternalSoftwarePath") = ExternalSoftwarePath
        ds.Tables("Settings").Rows(0).Item("DriverCameraPath") = DriverCameraPath
        ds.Tables("Settings").Rows(0).Item("ContainsOIntersect") = ContainsOIntersect
        ds.Tables("Settings").Rows(0).Item("DebossingTool") = DebossingTool
        ds.Tables("Settings").Rows(0).Item("ReverseCutTool") = ReverseCutTool
        ' Booleans are assigned directly; the column type inferred from the file decides how they
        ' are stored as text.
        ds.Tables("Settings").Rows(0).Item("EnableUnknownCutType") = EnableUnknownCutType
        ds.Tables("Settings").Rows(0).Item("CutAfterReading") = CutAfterReading
        ds.Tables("Settings").Rows(0).Item("BevelCutTool") = BevelCutTool
        ds.Tables("Settings").Rows(0).Item("AutoStartReading") = AutoStartReading
        ds.Tables("Settings").Rows(0).Item("PosizioneFoglioX") = Str(PosizioneFoglioX)
        ds.Tables("Settings").Rows(0).Item("PosizioneFoglioY") = Str(PosizioneFoglioY)

        ds.Tables("Settings").Rows(0).Item("KissCutTool") = KissCutTool
        ds.Tables("Settings").Rows(0).Item("DropTool") = DropTool

        ds.Tables("Settings").Rows(0).Item("PosizioneFoglioX2") = Str(PosizioneFoglioX2)
        ds.Tables("Settings").Rows(0).Item("PosizioneFoglioY2") = Str(PosizioneFoglioY2)
        ds.Tables("Settings").Rows(0).Item("EnableLocalCutting") = EnableLocalCutting

        ' Overwrites the file at pathV with the single rebuilt row; columns in the schema that
        ' none of these assignments set remain empty in that row.
        ds.WriteXml(pathV)
    End Sub

End Class
End Namespace
