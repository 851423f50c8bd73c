' Loads a crop-mark settings XML file and adds any missing newer keys with default values, so that
' files from older versions still load. It then reads the first Settings record through a DataSet
' into public fields. The fields can be edited in memory, and WriteToXml rebuilds the file from
' them. The constructor must run first because it stores the path that WriteToXml writes to.
Imports System.Data
Imports System.IO
Imports System
Imports System.Data.OleDb
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports System.Xml.Linq

Namespace VStudioClass
#Region "Structures"
Public Class CropMarkSettings

    ''' <summary>
    ''' File path captured by the constructor and reused by WriteToXml as the file that gets
    ''' overwritten.
    ''' </summary>
    Public pathV As String
    Public UseIntegrateCropMark As Boolean
    Public CropMarkDimensionMM As Double
    Public CropMarkType As String
    Public BMPResXpixel As Long
    Public BMPResYpixel As Long
    Public MMShotX As Double
    Public MMShotY As Double
    Public BlackTreshold As Long
    Public BlackTolerance As Long
    Public CircleTolerancePixel As Long
    Public SquareTolerancePixel As Long
    Public SVGDefaultPath As String
    Public MMShotXThickMat As Double
    Public MMShotYThickMat As Double
    Public Delay As Double
    Public DelayFoto As Double
    Public Property FastDetection As String
    Public Property ReversedColor As String

    ''' <summary>
    ''' XDocument.Load throws if the file is missing or is not well-formed XML, so nothing is read
    ''' or upgraded in that case.
    ''' </summary>
    Public Sub New(ByRef path As String)
        Dim anyChangesMade As Boolean = False
        Dim xmlDoc As XDocument = XDocument.Load(path)


        'Check If All Variable Exist in Settings for compatibility with old version
        For Each element As XElement In xmlDoc.Descendants("Settings")
            ' Each Settings element is checked on its own, so a file with several Settings
            ' elements gets the missing key added to every one of them.
            Dim VariableFound As Boolean = False
            For Each subElement As XElement In element.Elements()
                If subElement.Name.ToString() = "SVGDefaultPath" Then VariableFound = True
            Next
            If VariableFound = False Then
                anyChangesMade = True
                ' SetElementValue adds a new child element with this text, because the name was
                ' not found among the existing children.
                element.SetElementValue("SVGDefaultPath", "C:\selnovel\vstudio")
            Else
                VariableFound = False
            End If
        Next
        'Save changes
        If anyChangesMade = True Then
            ' anyChangesMade is never cleared, so once any key has been added, each later save
            ' check writes the file again.
            xmlDoc.Save(path)
        End If
        For Each element As XElement In xmlDoc.Descendants("Settings")
            Dim VariableFound As Boolean = False

            For Each subElement As XElement In element.Elements()
                If subElement.Name.ToString() = "MMShotXThickMat" Then VariableFound = True
            Next
            If VariableFound = False Then
                anyChangesMade = True
                ' A stored zero is not a real value here: the load step below replaces it with the
                ' matching MMShotX or MMShotY value.
                element.SetElementValue("MMShotXThickMat", "0")
            Else : VariableFound = False
            End If
        Next
        For Each element As XElement In xmlDoc.Descendants("Settings")
            Dim VariableFound As Boolean = False
            For Each subElement As XElement In element.Elements()
                If subElement.Name.ToString() = "MMShotYThickMat" Then VariableFound = True
            Next
            If VariableFound = False Then
                anyChangesMade = True
                element.SetElementValue("MMShotYThickMat", "0")
            Else : VariableFound = False
            End If
        Next
        If anyChangesMade = True Then
            xmlDoc.Save(path)
        End If
        For Each element As XElement In xmlDoc.Descendants("Settings")
            Dim VariableFound As Boolean = False
            For Each subElement As XElement In element.Elements()
                If subElement.Name.ToString() = "Delay" Then VariableFound = True
            Next
            If VariableFound = False Then
                anyChangesMade = True
                ' Delay defaults to 1.3, and the next loops default DelayFoto to 0.2 and
                ' FastDetection and ReversedColor to "N".
                element.SetElementValue("Delay", "1.3")
            Else : VariableFound = False
            End If
        Next
        For Each element As XElement In xmlDoc.Descendants("Settings")
            Dim VariableFound As Boolean = False
            For Each subElement As XElement In element.Elements()
                If subElement.Name.ToString() = "DelayFoto" Then VariableFound = True
            Next
            If VariableFound = False Then
                anyChangesMade = True
                element.SetElementValue("DelayFoto", "0.2")
            Else : VariableFound = False
            End If
        Next
        For Each element As XElement In xmlDoc.Descendants("Settings")
            Dim VariableFound As Boolean = False
            For Each subElement As XElement In element.Elements()
                If subElement.Name.ToString() = "FastDetection" Then VariableFound = True
            Next
            If VariableFound = False Then
                anyChangesMade = True
                element.SetElementValue("FastDetection", "N")
            Else : VariableFound = False
            End If
        Next
        For Each element As XElement In xmlDoc.Descendants("Settings")
            Dim VariableFound As Boolean = False
            For Each subElement As XElement In element.Elements()
                If subElement.Name.ToString() = "ReversedColor" Then VariableFound = True
            Next
            If VariableFound = False Then
                anyChangesMade = True
                element.SetElementValue("ReversedColor", "N")
            Else : VariableFound = False
            End If
        Next
        'Save changes
        If anyChangesMade = True Then
            ' The DataSet below reads the file from disk, not xmlDoc, so this save must happen
            ' first. Otherwise the added columns would be missing and the Item lookups for them
            ' would fail.
            xmlDoc.Save(path)
        End If

        pathV = path
        Dim SettingsDS As New DataSet
        ' The schema is inferred from the file, and only Rows(0) is used, which is the first
        ' Settings element.
        SettingsDS.ReadXml(path)
        ' Implicit conversions from the column strings apply here. A non-numeric text in a Boolean
        ' or Long field throws, while Val fields parse the leading number and give 0 for text with
        ' no leading number, for example Val("12.5mm") = 12.5.
        UseIntegrateCropMark = SettingsDS.Tables("Settings").Rows(0).Item("UseIntegrateCropMark")
        CropMarkDimensionMM = Val(SettingsDS.Tables("Settings").Rows(0).Item("CropMarkDimensionMM"))
        CropMarkType = SettingsDS.Tables("Settings").Rows(0).Item("CropMarkType")
        BMPResXpixel = SettingsDS.Tables("Settings").Rows(0).Item("BMPResXpixel")
        BMPResYpixel = SettingsDS.Tables("Settings").Rows(0).Item("BMPResYpixel")
        MMShotX = Val(SettingsDS.Tables("Settings").Rows(0).Item("MMShotX"))
        MMShotY = Val(SettingsDS.Tables("Settings").Rows(0).Item("MMShotY"))
        BlackTreshold = SettingsDS.Tables("Settings").Rows(0).Item("BlackTreshold")
        BlackTolerance = SettingsDS.Tables("Settings").Rows(0).Item("BlackTolerance")
        CircleTolerancePixel = SettingsDS.Tables("Settings").Rows(0).Item("CircleTolerancePixel")
        SquareTolerancePixel = SettingsDS.Tables("Settings").Rows(0).Item("SquareTolerancePixel")
        SVGDefaultPath = SettingsDS.Tables("Settings").Rows(0).Item("SVGDefaultPath")
        MMShotXThickMat = Val(SettingsDS.Tables("Settings").Rows(0).Item("MMShotXThickMat"))
        MMShotYThickMat = Val(SettingsDS.Tables("Settings").Rows(0).Item("MMShotYThickMat"))
        ' Example: MMShotXThickMat "0" with MMShotX 25.4 gives 25.4. A later WriteToXml then
        ' stores 25.4 in the file instead of 0.
        If MMShotXThickMat = 0 Then MMShotXThickMat = MMShotX
        If MMShotYThickMat = 0 Then MMShotYThickMat = MMShotY
        Delay = Val(SettingsDS.Tables("Settings").Rows(0).Item("Delay"))
        FastDetection = SettingsDS.Tables("Settings").Rows(0).Item("FastDetection")
        ReversedColor = SettingsDS.Tables("Settings").Rows(0).Item("ReversedColor")
        DelayFoto = Val(SettingsDS.Tables("Settings").Rows(0).Item("DelayFoto"))
    End Sub

    ''' <summary>
    ''' Builds a fresh DataSet with the same inferred table layout as the file, fills one row from
    ''' the fields, and replaces the file. Any other Settings records in the file are not written
    ''' back.
    ''' </summary>
    Public Sub WriteToXml()

        Dim SettingsDS As New DataSet
        SettingsDS.ReadXmlSchema(pathV)

        ' Rows.Add() with no arguments creates the empty row that the Rows(0) assignments below
        ' fill in.
        SettingsDS.Tables("Settings").Rows.Add()
        SettingsDS.Tables("Settings").Rows(0).Item("UseIntegrateCropMark") = UseIntegrateCropMark
        ' Str always uses a dot as the decimal separator and puts a leading space before
        ' non-negative numbers. For example, Str(1.3) gives " 1.3", and Val in the constructor
        ' reads that back as 1.3 whatever the culture.
        SettingsDS.Tables("Settings").Rows(0).Item("CropMarkDimensionMM") = Str(CropMarkDimensionMM)
        SettingsDS.Tables("Settings").Rows(0).Item("CropMarkType") = CropMarkType
        SettingsDS.Tables("Settings").Rows(0).Item("BMPResXpixel") = Str(BMPResXpixel)
        SettingsDS.Tables("Settings").Rows(0).Item("BMPResYpixel") = Str(BMPResYpixel)
        SettingsDS.Tables("Settings").Rows(0).Item("MMShotX") = Str(MMShotX)
        SettingsDS.Tables("Settings").Rows(0).Item("MMShotY") = Str(MMShotY)
        ' These Long values are assigned without Str, so their text comes from the column type
        ' conversion rather than from Str.
        SettingsDS.Tables("Settings").Rows(0).Item("BlackTreshold") = BlackTreshold
        SettingsDS.Tables("Settings").Rows(0).Item("BlackTolerance") = BlackTolerance
        SettingsDS.Tables("Settings").Rows(0).Item("CircleTolerancePixel") = CircleTolerancePixel
        SettingsDS.Tables("Settings").Rows(0).Item("SquareTolerancePixel") = SquareTolerancePixel
        SettingsDS.Tables("Settings").Rows(0).Item("SVGDefaultPath") = SVGDefaultPath
        SettingsDS.Tables("Settings").Rows(0).Item("MMShotXThickMat") = Str(MMShotXThickMat)
        SettingsDS.Tables("Settings").Rows(0).Item("MMShotYThickMat") = Str(MMShotYThickMat)
        SettingsDS.Tables("Settings").Rows(0).Item("Delay") = Str(Delay)
        SettingsDS.Tables("Settings").Rows(0).Item("DelayFoto") = Str(DelayFoto)
        SettingsDS.Tables("Settings").Rows(0).Item("FastDetection") = FastDetection
        SettingsDS.Tables("Settings").Rows(0).Item("ReversedColor") = ReversedColor
        ' WriteXml overwrites the file at pathV with the single row built here.
        SettingsDS.WriteXml(pathV)

    End Sub
End Class
#End Region
End Namespace
