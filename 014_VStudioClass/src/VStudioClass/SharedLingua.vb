' Loads message translations from a semicolon-separated file into a shared DataTable and looks
' them up by numeric code. MLingua fills the table on first use through riempiTabLinguaMessaggi.
' That loader picks a base folder, reads the language from settings\settings.xml, and reads
' lang\<language>\langCutMess.csv under that base. The table is shared by all callers.
Imports System.IO
Imports System.IO.MemoryMappedFiles
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Net.Mail

Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Configuration

Imports Microsoft.Win32
Imports System.Data
Namespace VStudioClass
Public Class SharedLingua
    Public Shared tabLinguaMessaggi As New DataTable
    ''' <summary>
    ''' originalText is not used, and an unmatched code returns "language missing". If the file is
    ''' absent, the table stays empty and every call tries to load again.
    ''' </summary>
    Public Shared Function MLingua(codice As Integer, originalText As String) As String
        If (tabLinguaMessaggi.Rows.Count = 0) Then riempiTabLinguaMessaggi()
        For Each Row As DataRow In tabLinguaMessaggi.Rows
            ' The ID column holds text, and VB late-bound comparison lets the stored "12" match
            ' code 12. The first matching row wins.
            If Row("ID") = codice Then
                Return Row("Text")
            End If
        Next
        Return "language missing"
    End Function
    Public Shared Sub riempiTabLinguaMessaggi(Optional path As String = "")
        Dim gTabZenviTro As Integer
        Dim mySetting As Setting
        Dim percordo As String
        If Debugger.IsAttached = True Then
            ' Under a debugger the base goes three folders up. For example, X\proj\bin\Debug gives
            ' X, then X\VirtualApplicationPath.
            percordo = (Directory.GetParent((Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName)).FullName)
            percordo = percordo & "\VirtualApplicationPath"

        Else
            percordo = My.Application.Info.DirectoryPath
        End If
        mySetting = New Setting(percordo & "\settings\settings.xml")
        If Not (mySetting Is Nothing) Then
            If Not (mySetting.Language Is Nothing) Then


                ' A caller-supplied path skips the language folder, but it is still read only when
                ' settings has a non-null Language.
                If path = "" Then
                    path = percordo & "\lang\" & mySetting.Language & "\langCutMess.csv"
                End If
                If tabLinguaMessaggi.Columns.Count = 0 Then
                    tabLinguaMessaggi.Columns.Add("Text")
                    tabLinguaMessaggi.Columns.Add("ID")
                    tabLinguaMessaggi.Columns.Add("Notes")
                End If
                ' Columns are created once, and rows are cleared so that a reload replaces the
                ' contents instead of appending to them.
                tabLinguaMessaggi.Rows.Clear()
                If File.Exists(path) = True Then
                    gTabZenviTro = FreeFile()
                    FileOpen(gTabZenviTro, path, OpenMode.Input)
                    Do While Not EOF(gTabZenviTro)
                        ' Each line must hold at least three fields, "text;id;notes"; other lines are skipped.
                        Dim arr() As String = Split(LineInput(gTabZenviTro), ";")
                        ' Fields after the third are ignored, and text containing ";" would be
                        ' split across fields.
                        If arr.Length >= 3 Then
                            tabLinguaMessaggi.Rows.Add()
                            tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1)("Text") = arr(0)
                            tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1)("ID") = arr(1)
                            tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1)("Notes") = arr(2)
                        End If
                    Loop
                    FileClose(gTabZenviTro)
                End If
            End If
        End If
    End Sub
End Class
End Namespace
