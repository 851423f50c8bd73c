' Helper functions shared across the program. Cut types convert between their display names,
' integer codes and enum values. Several lookups find a tool in ParametriMacchina.listaTools by
' the part of its code before the first hyphen and return its icon, description, enabled flag or
' cut ability. Other helpers write debug text, format lengths using the unit settings in
' settings.xml, and turn hex strings into WPF colours.
Imports System
Imports System.Windows.Media
Imports VStudioClass
Imports System.IO

Module Utility


    ''' <summary>
    ''' The first three cut types accept both the compact and the spaced spelling, so the names
    ''' GetCutTypeName returns map back to a code. Any unlisted name gives -1.
    ''' </summary>
    Public Function GeEnumtCode(ByVal name As String) As Integer

        Select Case name

            Case "normalCut", "Normal Cut"
                Return 0
            Case "ReverseCut", "Reverse Cut"
                Return 1
            Case "VGroove", "V-Groove"
                Return 2
            Case "Decor"
                Return 3
            Case "Creasing"
                Return 4
            Case "Debossing"
                Return 5
            Case "InnerCut"
                Return 6
            Case "HalfCut"
                Return 7
            Case "PerforatingCut"
                Return 8
            Case "VCut"
                Return 9
            Case "OscillatingCut"
                Return 10
            Case "BevelCut"
                Return 11
            Case "KissCut"
                Return 12
            Case "Drop"
                Return 13
            Case Else
                Return -1
        End Select

    End Function
    Public Function GetToolIconName(ByVal ToolCode As String) As String

        If ToolCode Is Nothing Then Return vbNullString

        ' Only the text before the first hyphen is compared, so "T12-3" looks up tool "T12". A
        ' code with no hyphen is used whole.
        ToolCode = ToolCode.Split(New Char() {"-"c})(0)

        ' The first tool with a matching code wins, and any later duplicates are ignored.
        For Each t As Tools In ParametriMacchina.listaTools
            If t.ToolCode = ToolCode Then
                Return t.Icon
            End If
        Next

        ' If no tool matches, vbNullString is returned, the same result as a Nothing input.
        Return vbNullString

    End Function
    Public Function IsCorrectTypeOfCut(ByVal ToolCode As String, ByVal TipoTaglio As EnumClass.TypeOfCut) As Boolean

        ' ToolCode must not be Nothing, because Split is called on it without a check.
        ToolCode = ToolCode.Split(New Char() {"-"c})(0)

        For Each t As Tools In ParametriMacchina.listaTools
            If t.ToolCode = ToolCode Then

                ' The CanCut result for the first matching tool decides the answer. An unknown
                ' code gives False.
                If VStudioClass.Utility.CanCut(t, TipoTaglio) Then Return True
                Return False
            End If
        Next
        Return False
    End Function

    Public Function getToolDescriptionByCode(ByVal ToolCode As String) As String

        If ToolCode Is Nothing Then Return vbNullString

        ToolCode = ToolCode.Split(New Char() {"-"c})(0)

        For Each t As Tools In ParametriMacchina.listaTools
            If t.ToolCode = ToolCode Then
                Return t.ToolDescription
            End If
        Next

        Return vbNullString

    End Function
    Public Function ToolEnabled(ByVal ToolCode As String) As Boolean

        If ToolCode Is Nothing Then Return False

        ToolCode = ToolCode.Split(New Char() {"-"c})(0)

        For Each t As Tools In ParametriMacchina.listaTools
            If t.ToolCode = ToolCode Then
                Return t.Enabled
            End If
        Next
        ' An unknown tool code counts as disabled.
        Return False
    End Function

    ''' <summary>
    ''' An empty FilePath shows the text in a message box instead of writing it to a file. Any
    ''' exception from either path is swallowed.
    ''' </summary>
    Public Sub WriteDebug(plotStr As String, Optional FilePath As String = "")
        Try
            If FilePath <> "" Then
                File.AppendAllText(FilePath, plotStr)
            Else
                MsgBox(plotStr)
            End If
        Catch ex As Exception

        End Try

    End Sub
    Public Function Millimetri(ByVal Value As Double) As Double

        ' Settings are read again from PathSettings on every call, so PathSettings must be set
        ' before the first conversion.
        Dim currentSetting As Setting = New Setting(Path.Combine(PathSettings, "settings\settings.xml"))
        Dim outValue As Double

        Select Case currentSetting.UM
            Case "inch"
                ' Format rounds the scaled value to a string and the assignment converts it back
                ' to Double. For example, factor 1, value 10.126 and format "0.00" give "10.13",
                ' then 10.13.
                outValue = Format(currentSetting.ConvertFactor * Value, currentSetting.FormatString)
            Case "mm"
                outValue = Format(currentSetting.ConvertFactor * Value, currentSetting.FormatString)
            Case "cm", "Cm"
                outValue = Format(currentSetting.ConvertFactor * Value, currentSetting.FormatString)
        End Select

        ' When UM matches none of the listed units, outValue was never assigned and 0 is returned.
        Return outValue

    End Function

    ''' <summary>
    ''' The names returned here are spellings that GeEnumtCode accepts. Enum values not listed
    ''' return Nothing.
    ''' </summary>
    Public Function GetCutTypeName(ByVal ToC As EnumClass.TypeOfCut) As String

        Select Case ToC
            Case EnumClass.TypeOfCut.NormalCut
                Return "Normal Cut"
            Case EnumClass.TypeOfCut.ReverseCut
                Return "Reverse Cut"
            Case EnumClass.TypeOfCut.VGroove
                Return "V-Groove"
            Case EnumClass.TypeOfCut.Decor
                Return "Decor"
            Case EnumClass.TypeOfCut.Creasing
                Return "Creasing"
            Case EnumClass.TypeOfCut.Debossing
                Return "Debossing"
            Case EnumClass.TypeOfCut.InnerCut
                Return "InnerCut"
            Case EnumClass.TypeOfCut.HalfCut
                Return "HalfCut"
            Case EnumClass.TypeOfCut.PerforatingCut
                Return "PerforatingCut"
            Case EnumClass.TypeOfCut.VCut
                Return "VCut"
            Case EnumClass.TypeOfCut.OscillatingCut
                Return "OscillatingCut"
            Case EnumClass.TypeOfCut.BevelCut
                Return "BevelCut"
            Case EnumClass.TypeOfCut.KissCut
                Return "KissCut"
            Case EnumClass.TypeOfCut.Drop
                Return "Drop"
            Case Else
                Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' converte una stringa rappresentativa di un colore rgb esadecimale in oggetto color
    ''' </summary>
    ''' <param name="hex">La stringa esadecimale ex #FF0011 oppure 12#FF0011 oppure 03#FF0011</param>
    ''' <returns>Un oggetto color</returns>
    ''' <remarks></remarks>
    Public Function Hex2RGB(ByVal hex As String) As Color
        ' In VB a Nothing string also equals "", so both give Transparent.
        If hex = "" Then
            Return Colors.Transparent
        End If

        Dim hashPos As Integer = hex.IndexOf("#"c)
        ' Anything before the '#' is dropped, so "12#FF0011" becomes "#FF0011". A leading or
        ' missing '#' leaves the string unchanged.
        If hashPos > 0 Then hex = hex.Substring(hashPos)

        Dim converter As ColorConverter = New ColorConverter
        ' ColorConverter also accepts named colours such as "Red". A string it cannot parse makes
        ' this call throw.
        Return CType(converter.ConvertFrom(hex), Color)

    End Function


End Module
