' Holds a machine's head-and-tool setup and saves it as XML in the application folder. HeadConfig
' describes one head: its number, tool codes, colour, knob positions and two flags. HeadsConfig
' keeps a list of these plus a configuration code. WriteXML serializes the whole HeadsConfig
' through one cached XmlSerializer, and ReadXML builds it back from machinepreset.xml, or returns
' an empty set when that file is absent. The lookup methods scan the list in order and act on the
' first head whose number or tool code matches; those that return a HeadConfig give a clone by
' default.
Imports VStudioWDLL
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Windows.Media
Imports VStudioClass

Namespace Global.VStudioWDLL
Public Class HeadConfig
    Public Property HeadNumber As Integer
    Public Property HeadType As String
    Public Property ToolColor As Color
    Public Property FullToolCode As String
    Public Property ToolCode As String
    Public Property AccessoryToolCode As String
    Public Property ToolDescription As String
    Public Property HeadKnobPosition As Double
    Public Property BladeKnobPosition As Double
    Public Property MontatoTool As Boolean = False
    Public Property Used As Boolean = True

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to build each HeadConfig while
    ''' reading. Used then starts as True and MontatoTool as False until the file sets them.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Leaves Used at its True default and is otherwise the same as the next overload. The colour
    ''' arrives as text and is turned into a Color by Hex2RGB.
    ''' </summary>
    Public Sub New(HeadN As Integer, HeadT As String, TColor As String, FToolcC As String, ToolC As String, AToolC As String, ToolDesc As String, HPos As Double, BPos As Double, MontaTool As Boolean)
        HeadNumber = HeadN
        HeadType = HeadT
        ToolColor = Hex2RGB(TColor)
        FullToolCode = FToolcC
        ToolCode = ToolC
        AccessoryToolCode = AToolC
        ToolDescription = ToolDesc
        HeadKnobPosition = HPos
        BladeKnobPosition = BPos
        MontatoTool = MontaTool
    End Sub


    Public Sub New(HeadN As Integer, HeadT As String, TColor As String, FToolcC As String, ToolC As String, AToolC As String, ToolDesc As String, HPos As Double, BPos As Double, MontaTool As Boolean, Use As Boolean)
        HeadNumber = HeadN
        HeadType = HeadT
        ToolColor = Hex2RGB(TColor)
        FullToolCode = FToolcC
        ToolCode = ToolC
        AccessoryToolCode = AToolC
        ToolDescription = ToolDesc
        HeadKnobPosition = HPos
        BladeKnobPosition = BPos
        MontatoTool = MontaTool
        Used = Use
    End Sub

    Public Function clone() As HeadConfig
        ' The colour is passed as the text from Color.ToString, which WPF writes as #AARRGGBB, so
        ' the copy's colour depends on Hex2RGB reading that form back. Every other field is a
        ' string, number or Boolean, so the copy shares no mutable state with the original.
        Dim hc As New HeadConfig(HeadNumber, HeadType, ToolColor.ToString, FullToolCode, ToolCode, AccessoryToolCode, ToolDescription, HeadKnobPosition, BladeKnobPosition, MontatoTool, Used)
        Return hc
    End Function

    Public Function IsEquivalent(horg As HeadConfig) As Boolean
        ' Only the head number, the full tool code and the two knob positions count. Colour,
        ' description, ToolCode, the accessory code and both flags are ignored. And evaluates
        ' every comparison, and a null horg throws NullReferenceException. The Doubles are
        ' compared exactly, so 10.0 and 10.0000001 differ.
        If HeadNumber = horg.HeadNumber And FullToolCode = horg.FullToolCode And HeadKnobPosition = horg.HeadKnobPosition And BladeKnobPosition = horg.BladeKnobPosition Then
            Return True
        Else
            Return False
        End If
    End Function
End Class

<Serializable()>
Public Class HeadsConfig
    ''' <summary>
    ''' XmlElement places each HeadConfig directly under the root as a repeated HeadsConfiguration
    ''' element, with no wrapping list element.
    ''' </summary>
    <XmlElement("HeadsConfiguration")>
    Public Property HeadsConfiguration As New List(Of HeadConfig)
    Public Property HeadsConfigCode As Integer

    Private Shared cachedSerializer As XmlSerializer

    ''' <summary>
    ''' ReadXML and both WriteXML use this one serializer, built on first use with an empty root
    ''' override, so a saved file reads back.
    ''' </summary>
    Private Shared Function SharedSerializer() As XmlSerializer
        ' A serializer built with overrides is not reused by the framework, so creating one per
        ' call would generate a new assembly each time. Caching keeps a single instance for all
        ' reads and writes.
        If cachedSerializer Is Nothing Then
            Dim attrs As New XmlAttributes()
            ' A blank XmlRootAttribute sets no element name or namespace, so the root element is
            ' named after the type.
            attrs.XmlRoot = New XmlRootAttribute()
            Dim [overrides] As New XmlAttributeOverrides()
            [overrides].Add(GetType(HeadsConfig), attrs)
            cachedSerializer = New XmlSerializer(GetType(HeadsConfig), [overrides])
        End If
        Return cachedSerializer
    End Function

    Public Sub New()
        HeadsConfiguration = New List(Of HeadConfig)
    End Sub

    Public Sub WriteXML()
        Dim ser As XmlSerializer = SharedSerializer()
        Dim namespaces As New XmlSerializerNamespaces()

        ' The folder is BaseDirectory with its last backslash removed, and then a backslash and
        ' the file name are added back: "C:\app\" becomes "C:\app\machinepreset.xml". File.Create
        ' replaces any existing file. If BaseDirectory has no backslash, LastIndexOf returns -1
        ' and Remove throws.
        Dim fs As FileStream = System.IO.File.Create(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\machinepreset.xml")
        ser.Serialize(New StreamWriter(fs, New System.Text.UTF8Encoding), Me, namespaces)

        fs.Close()
    End Sub

    Public Sub WriteXML(filename As String)
        Dim ser As XmlSerializer = SharedSerializer()
        Dim namespaces As New XmlSerializerNamespaces()

        ' Saves to the same folder as the default save, with the caller's name appended as given.
        ' ReadXML reads only machinepreset.xml, so it does not load a file saved under another
        ' name.
        Dim fs As FileStream = System.IO.File.Create(AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\" & filename)
        ser.Serialize(New StreamWriter(fs, New System.Text.UTF8Encoding), Me, namespaces)

        fs.Close()
    End Sub

    Shared Function ReadXML() As HeadsConfig
        ' Starts as an empty configuration, with code 0 and no heads, which is what the caller
        ' gets when the file does not exist.
        Dim hc As New HeadsConfig

        Dim ser As XmlSerializer = SharedSerializer()
        Dim namespaces As New XmlSerializerNamespaces()

        Dim filename As String = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1) & "\machinepreset.xml"
        Dim fs As FileStream
        If System.IO.File.Exists(filename) Then
            ' FileShare.Read lets other readers open the file at the same time but blocks writers.
            ' Finally closes the stream even when Deserialize throws, for example
            ' InvalidOperationException on malformed XML, and the exception then reaches the
            ' caller.
            fs = System.IO.File.Open(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
            Try
                ' Deserialize returns Object, and the assignment converts it to HeadsConfig at run
                ' time, replacing the empty default.
                hc = ser.Deserialize(fs)
            Finally
                fs.Close()
            End Try
        End If


        Return hc
    End Function

    Function ContieneTesta(head As Integer) As Boolean
        ' A linear scan that returns True as soon as any head has this number. An empty list gives
        ' False.
        For Each h As HeadConfig In HeadsConfiguration
            If h.HeadNumber = head Then Return True
        Next

        Return False
    End Function

    Function ContieneTool(toolc As String) As Boolean
        ' When the accessory code looked up for toolc is empty, heads are matched on ToolCode.
        ' Otherwise they are matched on FullToolCode, so a code with an accessory part matches
        ' only a head whose full code is that exact string.
        If Utility.GetAccessoryCodeByToolCode(toolc) = "" Then
            For Each h As HeadConfig In HeadsConfiguration
                If h.ToolCode = toolc Then Return True
            Next
        Else
            For Each h As HeadConfig In HeadsConfiguration
                If h.FullToolCode = toolc Then Return True
            Next
        End If

        Return False
    End Function

    Function MontatoTool() As Boolean
        ' Returns True if at least one head has MontatoTool set; an empty list gives False.
        For Each h As HeadConfig In HeadsConfiguration
            If h.MontatoTool Then Return True
        Next

        Return False
    End Function

    Function ConfigurazioneTesta(hn As Integer, Optional doclone As Boolean = True) As HeadConfig
        For Each h As HeadConfig In HeadsConfiguration
            If h.HeadNumber = hn Then
                ' With doclone False, the caller gets the stored object, so edits to it change
                ' this configuration; the default returns a copy. Duplicate head numbers resolve
                ' to the first in list order, and no match gives Nothing.
                If doclone Then
                    Return h.clone
                Else
                    Return h
                End If

            End If
        Next

        Return Nothing
    End Function

    Function ConfigurazioneTool(tc As String) As HeadConfig
        ' Makes the same ToolCode-or-FullToolCode choice as ContieneTool. It returns a clone of
        ' the first match, or Nothing.
        If Utility.GetAccessoryCodeByToolCode(tc) = "" Then
            For Each h As HeadConfig In HeadsConfiguration
                If h.ToolCode = tc Then Return h.clone
            Next
        Else
            For Each h As HeadConfig In HeadsConfiguration
                If h.FullToolCode = tc Then Return h.clone
            Next
        End If

        Return Nothing
    End Function

    Function clone() As HeadsConfig
        ' A deep copy: a new list of cloned heads, so edits to the copy never reach this instance.
        Dim hc As New HeadsConfig
        hc.HeadsConfigCode = HeadsConfigCode
        For Each h0 As HeadConfig In HeadsConfiguration
            hc.HeadsConfiguration.Add(h0.clone)
        Next

        Return hc
    End Function
End Class

End Namespace
