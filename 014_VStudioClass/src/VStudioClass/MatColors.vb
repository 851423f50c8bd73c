' Holds records that map a material to a colour and stores lists of them in an XML file. The
' string constructor turns a nine-character colour code into R, G and B through TryHexByte.
' LoadFromFile reads records back with LINQ to XML, optionally filtered by material code.
' WriteToXml merges one material's list into the file through a DataSet. The element names set up
' by CreaDataTableMatColors are the ones LoadFromFile reads, which lets a written file be loaded
' again.
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Namespace VStudioClass
Public Class MatColors

    Public Property MatCode As String = ""
    Public Property ColorCode As String = ""
    Public Property R As Integer
    Public Property G As Integer
    Public Property B As Integer
    Public Property Code As String = ""
    Public Property Name As String = ""

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Zero-based characters 3-4, 5-6 and 7-8 are read as red, green and blue, and characters 1-2
    ''' are skipped. For "#FF102030" this gives R=16, G=32 and B=48, while MatCode, Code and Name
    ''' stay empty.
    ''' </summary>
    Public Sub New(ByVal colorcode As String)
        ' A code of the wrong length becomes opaque white before any parsing.
        If colorcode.Length <> 9 Then
            colorcode = "#FFFFFFFF"
        End If

        Dim r2 As Integer
        If Not TryHexByte(colorcode.Substring(3, 2), r2) Then
            r2 = -1
        End If

        Dim g2 As Integer
        If Not TryHexByte(colorcode.Substring(5, 2), g2) Then
            g2 = -1
        End If

        Dim b2 As Integer
        If Not TryHexByte(colorcode.Substring(7, 2), b2) Then
            b2 = -1
        End If

        ' If any pair fails to parse, the whole code is replaced and all three channels are set to
        ' 255, so parsed and default channels are never mixed.
        If r2 < 0 Or g2 < 0 Or b2 < 0 Then
            colorcode = "#FFFFFFFF"
            r2 = 255
            g2 = 255
            b2 = 255
        End If

        Me.ColorCode = colorcode
        Me.R = r2
        Me.G = g2
        Me.B = b2
    End Sub


    Public Shared Function LoadFromFile(ByVal NomeFile As String, Optional MC As String = "") As List(Of MatColors)

        If Not File.Exists(NomeFile) Then
            Return New List(Of MatColors)
        End If

        'LOAD MATERIALS
        AggiornaStruttura(NomeFile)
        Dim result As New List(Of MatColors)
        Try
            result.Clear()

            ' Any failure while loading shows the message and returns an empty list, because
            ' result is only replaced once ToList finishes. This includes a record missing one of
            ' the seven child elements, since Element returns Nothing and .Value then throws.
            Dim xDocc As XDocument = XDocument.Load(NomeFile)

            'load mat
            If MC <> "" Then
                ' Descendants matches MatColors elements at any depth, such as the rows
                ' DataSet.WriteXml places under its root. Val takes the leading number of R, G and
                ' B, so non-numeric text becomes 0.
                result = (From colorMat In xDocc.Descendants("MatColors")
                           Where colorMat.Element("MatCode").Value = MC
                           Select New MatColors With {
                                               .MatCode = colorMat.Element("MatCode").Value,
                                               .ColorCode = colorMat.Element("ColorCode").Value,
                                               .R = CInt(Val(colorMat.Element("R").Value)),
                                               .G = CInt(Val(colorMat.Element("G").Value)),
                                               .B = CInt(Val(colorMat.Element("B").Value)),
                                               .Name = colorMat.Element("Name").Value,
                                               .Code = colorMat.Element("Code").Value
                            }).ToList

            Else
                result = (From colorMat In xDocc.Descendants("MatColors")
                            Select New MatColors With {
                                               .MatCode = colorMat.Element("MatCode").Value,
                                               .ColorCode = colorMat.Element("ColorCode").Value,
                                               .R = CInt(Val(colorMat.Element("R").Value)),
                                               .G = CInt(Val(colorMat.Element("G").Value)),
                                               .B = CInt(Val(colorMat.Element("B").Value)),
                                               .Name = colorMat.Element("Name").Value,
                                               .Code = colorMat.Element("Code").Value
                            }).ToList
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


        Return result

    End Function


    Public Shared Sub WriteToXml(ByVal nomeFile As String, ByVal listNew As List(Of MatColors), MatCode As String)
        Dim xmlres As New DataSet()
        Dim materialsTable As DataTable

        '' Se esite il file lo carica, altrimenti la tabella è vuota e la crea
        If File.Exists(nomeFile) Then
            xmlres.ReadXml(nomeFile)
            If xmlres.Tables.Contains("MatColors") Then
                materialsTable = xmlres.Tables("MatColors")
            Else
                materialsTable = CreaDataTableMatColors()
                xmlres.Tables.Add(materialsTable)
            End If
        Else
            materialsTable = CreaDataTableMatColors()
            xmlres.Tables.Add(materialsTable)
        End If

        'rimuove eventuali codici colore inesistenti
        For i As Integer = materialsTable.Rows.Count - 1 To 0 Step -1
            Dim rowMC = materialsTable.Rows(i)
            If CStr(rowMC("MatCode")) = MatCode Then
                Dim isIn = False
                For Each mc In listNew
                    If mc.ColorCode = CStr(rowMC("ColorCode")) Then
                        isIn = True
                        Exit For
                    End If
                Next
                If Not isIn Then
                    materialsTable.Rows.RemoveAt(i)
                End If
            End If


        Next

        'gestisce aggiornamento, inserimento codici colore

        For Each mc In listNew
            Dim rc As DataRow = Nothing
            For Each ele As DataRow In materialsTable.Rows
                If CStr(ele("MatCode")) = mc.MatCode AndAlso CStr(ele("ColorCode")) = mc.ColorCode Then
                    rc = ele
                    Exit For
                End If
            Next

            If rc Is Nothing Then
                rc = materialsTable.NewRow()
                materialsTable.Rows.Add(rc)
            End If
            rc("MatCode") = mc.MatCode
            rc("ColorCode") = mc.ColorCode
            rc("R") = mc.R
            rc("G") = mc.G
            rc("B") = mc.B
            rc("Name") = mc.Name
            rc("Code") = mc.Code

        Next

        ' The whole DataSet is written over the file, including the untouched rows of every other
        ' material.
        xmlres.WriteXml(nomeFile)


    End Sub

    ''' <summary>
    ''' The table name becomes the row element name LoadFromFile searches for, and the column names
    ''' become the child elements it reads.
    ''' </summary>
    Private Shared Function CreaDataTableMatColors() As DataTable
        Dim materialsTable As New DataTable("MatColors")
        With materialsTable
            .Columns.Add("MatCode", GetType(String))
            .Columns.Add("ColorCode", GetType(String))
            .Columns.Add("R", GetType(Integer))
            .Columns.Add("G", GetType(Integer))
            .Columns.Add("B", GetType(Integer))
            .Columns.Add("Name", GetType(String))
            .Columns.Add("Code", GetType(String))
        End With


        Return materialsTable
    End Function

    ''' <summary>
    ''' value is reset to 0 before any check. Callers pass two characters, so a successful hex parse
    ''' is at most FF (255) and the range check only matters for longer input.
    ''' </summary>
    Private Function TryHexByte(ByVal hex As String, ByRef value As Integer) As Boolean
        value = 0
        If (hex Is Nothing) Or (hex = "") Then
            Return False
        End If

        If Not Integer.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, value) Then
            Return False
        End If

        Return value >= 0 AndAlso Not (value > &HFF)
    End Function
    ''' <summary>
    ''' Returns a new instance with all seven properties copied.
    ''' </summary>
    Public Function clone() As MatColors
        Return New MatColors() With {
            .MatCode = Me.MatCode,
            .ColorCode = Me.ColorCode,
            .R = Me.R,
            .G = Me.G,
            .B = Me.B,
            .Name = Me.Name,
            .Code = Me.Code
            }
    End Function


    'AGGIORNAMENTI STRUTTURA

    Private Shared Sub AggiornaStruttura(ByVal nomeFile As String)
        '' Non ci sono aggiornamenti
    End Sub


End Class
End Namespace
