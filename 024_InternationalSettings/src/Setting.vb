''' <summary>
''' Loads one set of unit and layout settings from an XML file into public fields and writes them
''' back to it. The constructor reads the first Settings row and keeps the path, which WriteToXml
''' reuses to reload the file, overwrite the first Settings element's values from the fields, and
''' save.
''' </summary>
Public Class Setting
    Public pathV As String
    Public Language As String
    Public UM As String
    Public ConvertFactor As Double
    Public FormatString As String
    Public UpDownIncrement As Double
    Public LayerDistances As Double
    Public TopBorder As Double
    Public RightBorder As Double
    Public BottomBorder As Double
    Public LeftBorder As Double

    Public Sub New(ByRef path As String)
        pathV = path
        Dim Ds As New DataSet
        Ds.ReadXml(path)
        Language = CStr(Ds.Tables("Settings").Rows(0)("Language"))
        UM = CStr(Ds.Tables("Settings").Rows(0)("UM"))
        ' Val parses with a period decimal separator regardless of culture and yields 0 for
        ' non-numeric text.
        ConvertFactor = Val(Ds.Tables("Settings").Rows(0)("ConvertFactor"))
        FormatString = CStr(Ds.Tables("Settings").Rows(0)("FormatString"))
        UpDownIncrement = Val(Ds.Tables("Settings").Rows(0)("UpDownIncrement"))
        LayerDistances = Val(Ds.Tables("Settings").Rows(0)("LayerDistances"))
        TopBorder = Val(Ds.Tables("Settings").Rows(0)("TopBorder"))
        RightBorder = Val(Ds.Tables("Settings").Rows(0)("RightBorder"))
        BottomBorder = Val(Ds.Tables("Settings").Rows(0)("BottomBorder"))
        LeftBorder = Val(Ds.Tables("Settings").Rows(0)("LeftBorder"))
    End Sub

    Public Sub WriteToXml()
        Dim doc As XDocument = XDocument.Load(pathV)
        For Each Row As Object In doc.Descendants("Settings")
            Row.Element("Language").value = Language
            Row.Element("UM").value = UM
            ' Str also uses a period and puts a space before non-negative numbers, e.g. 2.54
            ' becomes " 2.54", which Val reads back unchanged.
            Row.Element("ConvertFactor").value = Str(ConvertFactor)
            Row.Element("FormatString").value = FormatString
            Row.Element("UpDownIncrement").value = Str(UpDownIncrement)
            Row.Element("TopBorder").value = Str(TopBorder)
            Row.Element("RightBorder").value = Str(RightBorder)
            Row.Element("BottomBorder").value = Str(BottomBorder)
            Row.Element("LeftBorder").value = Str(LeftBorder)
            Row.Element("LayerDistances").value = Str(LayerDistances)
            ' Saving and then exiting inside the loop updates only the first Settings element;
            ' with none, nothing is saved.
            doc.Save(pathV)
            Exit Sub
        Next
    End Sub

End Class
