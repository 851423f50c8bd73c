' Reads blade records from an XML file into Blades objects, after first bringing the file up to
' date. Any Blades element without a ToolCodes child gets an empty one, and the file is saved only
' if at least one was added. The file is then loaded again, and every Blades element, or only
' those whose BladeCode matches, becomes an object.
Namespace VStudioClass
Public Class Blades
    Public Property BladeCode As String
    Public Property BladeDescription As String
    Public Property BladeLenght As Double
    Public Property ToolCodes As String
    ''' <summary>
    ''' Caricamento dei dati delle lame da file XML.
    ''' </summary>
    ''' <param name="NomeFile">Nome del file dei materiali/utensili/lame</param>
    ''' <param name="BladeCode">Codice della lama da caricare. (Solo se diverso da "")</param>
    ''' <returns>Lista generica di oggetti Blades (Lame)</returns>
    Public Shared Function LoadBladesFromFile(NomeFile As String, Optional BladeCode As String = "") As List(Of Blades)
        Dim IsToUpdateFile As Boolean = False
        Dim doc As XDocument = XDocument.Load(NomeFile)
        Dim ToolsCodesFound As Boolean = False
        ' Every element named Blades at any depth is checked. SetElementValue adds the missing
        ' ToolCodes child so the later queries can read its Value.
        For Each punchs As XElement In doc.Descendants("Blades")
            ToolsCodesFound = False
            For Each rtool In punchs.Elements
                If rtool.Name.ToString = "ToolCodes" Then
                    ToolsCodesFound = True
                End If
            Next
            If ToolsCodesFound = False Then
                IsToUpdateFile = True
                punchs.SetElementValue("ToolCodes", "")
            Else
                ToolsCodesFound = False
            End If
        Next
        ' Writing back is skipped when nothing changed, so a file that already has every ToolCodes
        ' element is not rewritten.
        If IsToUpdateFile Then
            doc.Save(NomeFile)
        End If

        Dim ItemList = New List(Of Blades)()
        Try
            ItemList.Clear()
            Dim docMach As XDocument = XDocument.Load(NomeFile)
            ' An empty code, the default, returns all blades. BladeLenght goes through Val, so
            ' text that does not start with a number becomes 0.
            If BladeCode = "" Then
                ItemList = (From mats In docMach.Descendants("Blades")
                            Select New Blades With
                                   {.BladeCode = mats.Element("BladeCode").Value, .BladeDescription = mats.Element("BladeDescription").Value,
                                    .ToolCodes = mats.Element("ToolCodes").Value,
                                    .BladeLenght = Val(mats.Element("BladeLenght").Value)}).ToList
            Else
                ItemList = (From mats In docMach.Descendants("Blades")
                            Where mats.Element("BladeCode") = BladeCode
                            Select New Blades With
                       {.BladeCode = mats.Element("BladeCode").Value, .BladeDescription = mats.Element("BladeDescription").Value,
                        .ToolCodes = mats.Element("ToolCodes").Value,
                        .BladeLenght = Val(mats.Element("BladeLenght").Value)}).ToList
            End If
        Catch ex As Exception
            ' A missing BladeCode, BladeDescription, ToolCodes or BladeLenght element makes
            ' Element return Nothing and fails inside the query. The user sees the message and the
            ' exception still reaches the caller.
            MsgBox(ex.Message)
            Throw
        End Try

        Return ItemList

    End Function

End Class

End Namespace
