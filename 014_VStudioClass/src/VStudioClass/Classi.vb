' Keeps a list of tool accessories in an XML file. On first use the list is built from older blade
' and tool-detail files, and older files are upgraded in place. LoadFromFile drives the flow: a
' missing file is built with BuildFromOldMode and saved with WriteToXml. AggiornaStruttura then
' fills in missing numeric elements before the file is read, after which PLO and DUMMY entries are
' guaranteed and the list is narrowed to one tool code. ToolsDetail reads tool-detail entries,
' adding missing Offset and OffsetL the same way, and one of its overloads filters by tool code
' for BuildFromOldMode.
Imports System.Data
Imports System.IO
Imports System.Math
Imports System.Xml.Linq
Imports System.Xml.XPath
Namespace VStudioClass

''' <summary>
''' One accessory; ToolCodes holds the codes of the tools it fits, separated by ';', which
''' LoadFromFile uses to filter.
''' </summary>
Public Class ToolAccessories
    Public Property Code As String = ""
    Public Property Description As String = ""

    Public Property Lenght As Double = 0
    Public Property ToolCodes As String = ""
    Public Property Offset As Double = 0
    Public Property OffsetL As Double = 0
    Public Property Radius As Double = 0
    Public Property RadiusOffset As Double = 0
    ''' <summary>
    ''' Returns every accessory, or only those listing TCode when TCode is non-empty. Errors inside
    ''' the Try appear in a message box and the list as it stands is returned, empty if the read
    ''' failed; AggiornaStruttura runs outside the Try, so an unreadable file throws to the caller.
    ''' </summary>
    Public Shared Function LoadFromFile(ByVal NomeFile As String, Optional TCode As String = "") As List(Of ToolAccessories)
        If Not File.Exists(NomeFile) Then
            Dim ListaNew As New List(Of ToolAccessories)
            ' Upper-casing lets Replace match in any case: "C:\Data\ToolAccessories.xml" becomes
            ' "C:\DATA\TOOLS.XML", the name BuildFromOldMode derives the older files from.
            ListaNew = BuildFromOldMode(NomeFile.ToUpper.Replace("TOOLACCESSORIES", "TOOLS"))
            WriteToXml(NomeFile, ListaNew)
        End If
        ' Must run before the query, which reads .Value of every numeric element; a missing one
        ' would throw NullReferenceException.
        AggiornaStruttura(NomeFile)
        Dim Risultato As New List(Of ToolAccessories)
        Try
            Risultato.Clear()
            ' Val reads the leading number with '.' as decimal separator and gives 0 for
            ' non-numeric text. Code, Description and ToolCodes must exist or .Value throws and
            ' the catch returns an empty list.
            Dim Matric = From mats In XDocument.Load(NomeFile).Descendants("ToolAccessories") _
            Select New ToolAccessories With {.Code = mats.Element("Code").Value, _
            .Description = mats.Element("Description").Value, _
            .ToolCodes = mats.Element("ToolCodes").Value, _
            .Offset = Val(mats.Element("Offset").Value), _
            .OffsetL = Val(mats.Element("OffsetL").Value), _
        .Radius = Val(mats.Element("Radius").Value), _
        .RadiusOffset = Val(mats.Element("RadiusOffset").Value), _
        .Lenght = Val(mats.Element("Lenght").Value)}
            Risultato = Matric.ToList

            'Assicura la esistenza di PLO 
            Dim Trovato As Boolean = False
            For Each a In Risultato
                If a.Code = "PLO" Then Trovato = True : Exit For
            Next
            ' The added entry is saved at once, before the TCode filter runs, so the file keeps
            ' every entry and the next load finds PLO without adding it again.
            If Not Trovato Then
                Dim A As New ToolAccessories
                A.ToolCodes = "TPLOTGOLD"
                A.Code = "PLO"
                A.Description = "Generic Pen"
                Risultato.Add(A)
                WriteToXml(NomeFile, Risultato)
            End If
            'Assicura la esistenza di DUMMY
            Trovato = False
            For Each a In Risultato
                If a.Code = "DUMMY" Then Trovato = True : Exit For
            Next
            If Not Trovato Then
                Dim A As New ToolAccessories
                A.ToolCodes = "TDUMMY"
                A.Code = "DUMMY"
                A.Description = "Dummy Tool"
                Risultato.Add(A)
                WriteToXml(NomeFile, Risultato)
            End If
            ' Entries to drop are gathered first and removed afterwards, because removing from
            ' Risultato inside its own For Each would throw. With TCode "TVCYAN", ToolCodes
            ' "TPEN;TVCYAN" is kept.
            If TCode <> "" Then
                Dim listatemp As New List(Of ToolAccessories)
                For Each A In Risultato
                    ' TCode must be one of the ';'-separated codes, so a longer code that
                    ' merely contains TCode does not count.
                    If Array.IndexOf(A.ToolCodes.Split(";"), TCode) < 0 Then listatemp.Add(A)
                Next
                For Each A In listatemp
                    Risultato.Remove(A)
                Next
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return Risultato
    End Function
    ''' <summary>
    ''' Replaces the file through a DataSet; each accessory becomes a ToolAccessories element with
    ''' one child per column, the shape LoadFromFile and AggiornaStruttura read back. Numeric
    ''' columns are typed Double so they are written as plain numbers Val can parse.
    ''' </summary>
    Public Shared Sub WriteToXml(ByVal NomeFile As String, ByVal ListaAcc As List(Of ToolAccessories))
        Dim DsMain As New DataSet
        Dim TablePunch As New DataTable("ToolAccessories")
        'Columns
        TablePunch.Columns.Add("Code", GetType(String))
        TablePunch.Columns.Add("Description", GetType(String))
        TablePunch.Columns.Add("ToolCodes", GetType(String))
        TablePunch.Columns.Add("Offset", GetType(Double))
        TablePunch.Columns.Add("OffsetL", GetType(Double))
        TablePunch.Columns.Add("Radius", GetType(Double))
        TablePunch.Columns.Add("RadiusOffset", GetType(Double))
        TablePunch.Columns.Add("Lenght", GetType(Double))
        'End Columns

        DsMain.Tables.Add(TablePunch)
        'Add Rows
        Dim i As Integer = 0
        For Each Acc In ListaAcc
            ' Rows.Add with no values appends an empty row; i is its index, which holds because
            ' the table starts empty.
            DsMain.Tables("ToolAccessories").Rows.Add()
            DsMain.Tables("ToolAccessories").Rows(i)("Code") = Acc.Code
            DsMain.Tables("ToolAccessories").Rows(i)("Description") = Acc.Description
            DsMain.Tables("ToolAccessories").Rows(i)("ToolCodes") = Acc.ToolCodes
            DsMain.Tables("ToolAccessories").Rows(i)("Offset") = Acc.Offset
            DsMain.Tables("ToolAccessories").Rows(i)("OffsetL") = Acc.OffsetL
            DsMain.Tables("ToolAccessories").Rows(i)("Radius") = Acc.Radius
            DsMain.Tables("ToolAccessories").Rows(i)("RadiusOffset") = Acc.RadiusOffset
            DsMain.Tables("ToolAccessories").Rows(i)("Lenght") = Acc.Lenght
            i += 1
        Next

        DsMain.WriteXml(NomeFile)
    End Sub

    ''' <summary>
    ''' Builds the first accessory list from the older files named after ToolsFileName. Blades
    ''' become accessories carrying their length, and detail entries of four tool codes become
    ''' accessories with prefixes TV, PEN, PL and MK. Only the TVCYAN entries carry offsets; the
    ''' others keep 0 in every numeric field.
    ''' </summary>
    Private Shared Function BuildFromOldMode(ByVal ToolsFileName As String) As List(Of ToolAccessories)
        Tools.LoadToolsFromFile(ToolsFileName, False)
        Dim ListaAcc As New List(Of ToolAccessories)
        ' With "C:\DATA\TOOLS.XML" this reads "C:\DATA\Blades.XML"; the detail loads below read
        ' "C:\DATA\ToolsDetail.XML".
        Dim ListaBlades = Blades.LoadBladesFromFile(ToolsFileName.ToUpper.Replace("TOOLS", "Blades"), "")
        For Each BL In ListaBlades
            Dim ToolObj As New ToolAccessories
            ' A blade code "B-10" becomes "B.10".
            ToolObj.Code = BL.BladeCode.Replace("-", ".")
            ToolObj.Description = BL.BladeDescription
            ToolObj.Lenght = BL.BladeLenght
            ToolObj.ToolCodes = BL.ToolCodes
            ListaAcc.Add(ToolObj)
        Next
        Dim ListaTD As List(Of ToolsDetail) = ToolsDetail.LoadToolsDetails("TVCYAN", ToolsFileName.ToUpper.Replace("TOOLS", "ToolsDetail"))
        For Each TD In ListaTD
            Dim Tool As New ToolAccessories
            Tool.ToolCodes = "TVCYAN"
            ' The tool-code prefix is swapped for a short one: "TVCYAN-3" becomes "TV3", and the
            ' loops below turn "TPENGOLD-2" into "PEN2", "TPLOTGOLD-1" into "PL1" and
            ' "TMARKGOLD-4" into "MK4".
            Tool.Code = "TV" + TD.ToolsDetailCode.Replace("TVCYAN-", "")
            Tool.Description = TD.Description
            Tool.OffsetL = TD.OffsetL
            Tool.Offset = TD.Offset
            ListaAcc.Add(Tool)
        Next

        ListaTD = ToolsDetail.LoadToolsDetails("TPENGOLD", ToolsFileName.ToUpper.Replace("TOOLS", "ToolsDetail"))
        For Each TD In ListaTD
            Dim Tool As New ToolAccessories
            Tool.ToolCodes = "TPENGOLD"
            Tool.Code = "PEN" + TD.ToolsDetailCode.Replace("TPENGOLD-", "")
            Tool.Description = TD.Description
            ListaAcc.Add(Tool)
        Next

        ListaTD = ToolsDetail.LoadToolsDetails("TPLOTGOLD", ToolsFileName.ToUpper.Replace("TOOLS", "ToolsDetail"))
        For Each TD In ListaTD
            Dim Tool As New ToolAccessories
            Tool.ToolCodes = "TPLOTGOLD"
            Tool.Code = "PL" + TD.ToolsDetailCode.Replace("TPLOTGOLD-", "")
            Tool.Description = TD.Description
            ListaAcc.Add(Tool)
        Next

        ListaTD = ToolsDetail.LoadToolsDetails("TMARKGOLD", ToolsFileName.ToUpper.Replace("TOOLS", "ToolsDetail"))
        For Each TD In ListaTD
            Dim Tool As New ToolAccessories
            Tool.ToolCodes = "TMARKGOLD"
            Tool.Code = "MK" + TD.ToolsDetailCode.Replace("TMARKGOLD-", "")
            Tool.Description = TD.Description
            ListaAcc.Add(Tool)
        Next

        Return ListaAcc
    End Function

    ''' <summary>
    ''' Called by LoadFromFile before each read; a missing or malformed file throws from
    ''' XDocument.Load here.
    ''' </summary>
    Public Shared Sub AggiornaStruttura(ByVal NomeFile As String)
        ' Adds each numeric setting an older file lacks as 0, so the load finds every element. The
        ' file is saved only when something was added.
        Dim Modificato As Boolean = False
        Dim dox As XDocument = XDocument.Load(NomeFile)
        For Each acc In dox.Descendants("ToolAccessories")
            For Each campo In {"Offset", "OffsetL", "Radius", "RadiusOffset", "Lenght"}
                If acc.Element(campo) Is Nothing Then
                    Modificato = True
                    ' SetElementValue appends the child at the end of the entry with the text "0",
                    ' which Val reads as 0.
                    acc.SetElementValue(campo, 0)
                End If
            Next
        Next
        If Modificato Then dox.Save(NomeFile)
    End Sub
End Class
''' <summary>
''' One tool-detail entry; ToolsCode is read from the ToolCode element.
''' </summary>
Public Class ToolsDetail
    Public Property Offset As Double
    Public Property OffsetL As Double
    Public Property ToolsDetailCode As String
    Public Property ToolsCode As String
    Public Property Description As String
    ''' <summary>
    ''' Returns every entry in NomeFile after adding any missing Offset or OffsetL as 0 and saving
    ''' if anything changed, so the file is loaded twice per call. Read errors appear in a message
    ''' box and are then rethrown, unlike in ToolAccessories.LoadFromFile.
    ''' </summary>
    Public Shared Function LoadToolsDetails(ByVal NomeFile As String) As List(Of ToolsDetail)
        Dim ListaTD As New List(Of ToolsDetail)
        Dim Modificato As Boolean = False
        Dim dox As XDocument = XDocument.Load(NomeFile)
        For Each tde In dox.Descendants("ToolsDetail")
            Dim trovato As Boolean = False
            For Each Element In tde.Elements()
                If Element.Name.ToString = "Offset" Then
                    trovato = True
                End If
            Next
            If Not trovato Then
                Modificato = True
                tde.SetElementValue("Offset", 0)
            Else
                ' Reset so the OffsetL check below starts from False; when Offset was missing,
                ' trovato is already False.
                trovato = False
            End If
            For Each Element In tde.Elements()
                If Element.Name.ToString = "OffsetL" Then
                    trovato = True
                End If
            Next
            If Not trovato Then
                Modificato = True
                tde.SetElementValue("OffsetL", 0)
            Else
                trovato = False
            End If
        Next
        If Modificato Then dox.Save(NomeFile)

        Try
            ListaTD.Clear()
            ' ToolsDetailCode, ToolCode and Description must exist or .Value throws; Offset and
            ' OffsetL are guaranteed by the pass above.
            Dim Generatore = From tdet In XDocument.Load(NomeFile).Descendants("ToolsDetail") _
             Select New ToolsDetail With {.ToolsDetailCode = tdet.Element("ToolsDetailCode").Value, _
             .ToolsCode = tdet.Element("ToolCode").Value, .Offset = Val(tdet.Element("Offset").Value), _
             .OffsetL = Val(tdet.Element("OffsetL").Value), _
             .Description = tdet.Element("Description").Value}
            ListaTD = Generatore.ToList

        Catch ex As Exception
            MsgBox(ex.Message)
            Throw
        End Try
        Return ListaTD
    End Function
    ''' <summary>
    ''' Same upgrade and read as the overload above, but keeps only entries whose ToolCode text
    ''' equals code. BuildFromOldMode calls it once per tool code, so the file is checked and
    ''' reloaded on each call.
    ''' </summary>
    Public Shared Function LoadToolsDetails(ByVal code As String, ByVal NomeFile As String) As List(Of ToolsDetail)
        Dim ListaTD As New List(Of ToolsDetail)
        Dim Modificato As Boolean = False
        Dim dox As XDocument = XDocument.Load(NomeFile)
        For Each tde In dox.Descendants("ToolsDetail")
            Dim trovato As Boolean = False
            For Each Element In tde.Elements()
                If Element.Name.ToString = "Offset" Then
                    trovato = True
                End If
            Next
            If Not trovato Then
                Modificato = True
                tde.SetElementValue("Offset", 0)
            Else
                trovato = False
            End If
            For Each Element In tde.Elements()
                If Element.Name.ToString = "OffsetL" Then
                    trovato = True
                End If
            Next
            If Not trovato Then
                Modificato = True
                tde.SetElementValue("OffsetL", 0)
            Else
                trovato = False
            End If
        Next
        If Modificato Then dox.Save(NomeFile)

        Try
            ListaTD.Clear()
            Dim Generatore = From tdet In XDocument.Load(NomeFile).Descendants("ToolsDetail") _
            Where CStr(tdet.Element("ToolCode")) = code _
           Select New ToolsDetail With {.ToolsDetailCode = tdet.Element("ToolsDetailCode").Value, _
            .ToolsCode = tdet.Element("ToolCode").Value, .Offset = Val(tdet.Element("Offset").Value), _
             .OffsetL = Val(tdet.Element("OffsetL").Value), _
            .Description = tdet.Element("Description").Value}
            ListaTD = Generatore.ToList

        Catch ex As Exception
            MsgBox(ex.Message)
            Throw
        End Try
        Return ListaTD
    End Function
End Class

End Namespace
