' Translates the controls of WPF windows, and looks up message and help texts, from
' semicolon-separated files in a language folder chosen by the Language field of settings.xml
' under PathSettings. ImpostaLingua walks a window's visual tree recursively. For each control
' type it knows, it finds the tabLingua row whose window, control name and property match, then
' writes that row's text into Content, Header or ToolTip. The three module tables are filled
' lazily: tabLingua on the first ImpostaLingua call, tabLinguaMessaggi on the first MLingua call,
' and tabLinguaHelp on the first OpenHelp call. Option Compare Text makes every string equality
' below case-insensitive, so "Tooltip" in a file matches regardless of case.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Controls
Imports System.Windows.Media

Module Lingua
    ''' <summary>
    ''' Holds one row per translated property, with columns form, tipo, nome, proprieta and testo
    ''' filled by riempiTabLingua; the lookups in this module match on form, nome and proprieta
    ''' only.
    ''' </summary>
    Public tabLingua As New DataTable
    Public tabLinguaMessaggi As New DataTable
    Public tabLinguaHelp As New DataTable
    ''' <summary>
    ''' This module only ever sets this to True, when at least one translation has been applied; it
    ''' is never set back to False here.
    ''' </summary>
    Public linguaOk As Boolean

    ''' <summary>
    ''' frm is the window key compared with the form column; myVisual is only read, and each child
    ''' is passed back into this same Sub so controls nested in panels are reached.
    ''' </summary>
    Sub ImpostaLingua(ByRef myVisual As System.Windows.Media.Visual, ByVal frm As String)
        'TUTTI I CONTROLLI DELLA FINESTRA
        If tabLingua.Rows.Count = 0 Then
            ' If the language file is missing the table stays empty, so the load is retried on
            ' every call.
            riempiTabLingua()
        End If

        ' Only children present in the visual tree are visited, so content that has not been
        ' realized yet, such as an unopened tab, is not translated by this pass.
        For ix As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(myVisual) - 1
            ' myObj is typed Object so that name, content, tooltip and header are late-bound; the
            ' Select Case matches the exact runtime type name, so a subclass with another name is
            ' only recursed into.
            Dim myObj As Object = CType(VisualTreeHelper.GetChild(myVisual, ix), Visual)
            Select Case myObj.GetType().Name
                Case "Button"
                    'per ora salto il corpo dei bottoni
                    Try
                        ' Buttons showing the arrow glyphs are left alone; if a comparison throws,
                        ' for example because Content is not text, the Catch swallows it and the
                        ' button keeps its content.
                        If ((CType(myObj, Button)).Content <> "˄" And (CType(myObj, Button)).Content <> "˅") Then
                            For Each r As DataRow In tabLingua.Rows
                                If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Content" Then
                                    myObj.content = r("testo")
                                    linguaOk = True
                                    Exit For
                                End If
                            Next
                        End If
                    Catch ex As Exception
                    End Try

                    'tooltip del bottone
                    If myObj.tooltip <> "" Then
                        ' A button without a tooltip has Nothing, which VB compares equal to "",
                        ' so the check above skips it before this comparison runs.
                        If ((CType(myObj, Button)).ToolTip <> "˄" And (CType(myObj, Button)).ToolTip <> "˅") Then
                            For Each r As DataRow In tabLingua.Rows
                                If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Tooltip" Then
                                    myObj.tooltip = r("testo")
                                    linguaOk = True
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                ' Only the tooltip is translated, because a TextBox's text is user data.
                Case "TextBox"
                    If myObj.tooltip <> "" Then
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Tooltip" Then
                                myObj.tooltip = r("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If

                ' A GroupBox is translated through its Header, not Content.
                Case "GroupBox"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Header" Then
                            myObj.Header = r("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next

                Case "TabItem"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Header" Then
                            myObj.Header = r("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next

                Case "Label"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Content" Then
                            myObj.Content = r("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next

                ' These custom control types are matched by type name and get only their tooltip
                ' translated, like TextBox.
                Case "PowerTextBox"
                    If myObj.tooltip <> "" Then
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Tooltip" Then
                                myObj.Tooltip = r("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If

                Case "UserControl1"
                    If myObj.tooltip <> "" Then
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Tooltip" Then
                                myObj.Tooltip = r("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If

                Case "MenuItem"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Header" Then
                            myObj.Header = r("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next
                    ' The direct Items are checked explicitly, not just through the visual tree.
                    ' There is no Exit For, so if several rows match an item the last one wins.
                    ' The nome <> "" test stops an unnamed item from taking a row whose nome is
                    ' empty.
                    For j As Integer = 0 To (CType(myObj, MenuItem)).Items.Count - 1
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = ((CType(myObj, MenuItem)).Items(j)).name And r("nome") <> "" And r("proprieta") = "Header" Then
                                CType(myObj, MenuItem).Items(j).Header = r("testo")
                                linguaOk = True
                            End If
                        Next
                    Next

                Case "StatusBarItem"
                    ' Any late-binding failure on a status bar item is swallowed, leaving it
                    ' untranslated.
                    Try
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Content" Then
                                myObj.Content = r("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    Catch ex As Exception

                    End Try

                Case "Slider"
                    If myObj.tooltip <> "" Then
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Tooltip" Then
                                myObj.Tooltip = r("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If

                Case "CheckBox"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Content" Then
                            myObj.Content = r("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next

                Case "RadioButton"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Content" Then
                            myObj.Content = r("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next

                Case "TreeViewItem"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Header" Then
                            myObj.Header = r("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next
                Case "ComboBoxItem"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = myObj.name And r("proprieta") = "Content" Then
                            myObj.Content = r("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next
                Case "DataGrid"
                    ' DataGrid columns are not visuals, so they are looped over here and matched
                    ' on their current header text rather than a name. For example, header "Date"
                    ' with a row nome "Date", testo "Data" becomes "Data", and a later pass then
                    ' matches only a row whose nome is "Data".
                    For Each column As DataGridColumn In (CType(myObj, DataGrid)).Columns
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = column.Header And r("proprieta") = "Header" Then
                                column.Header = r("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    Next

            End Select
            ' Recursion happens for every child, handled or not, so a control's own template parts
            ' are searched as well.
            ImpostaLingua(myObj, frm)
        Next
    End Sub
    'sub da Utility.vb che carica la tabella con tutte le frasi in dizionario

    Sub riempiTabLingua(Optional ByVal path As String = "")
        ' Reloads tabLingua from the language file; an explicit path overrides the one built from
        ' settings.xml.
        Dim str As String = ""

        Dim TableXML As New DataSet
        ' settings.xml is read on every call, and ReadXml throws if the file is absent.
        TableXML.ReadXml(PathSettings & "\settings\settings.xml")

        ' The language folder name comes from the first row of the Settings table.
        str = TableXML.Tables("Settings").Rows(0).Item("Language")


        If Not str Is Nothing Then

            If path = "" Then
                ' For example, PathSettings "C:\App" and Language "EN" give
                ' "C:\App\lang\EN\langDiagnostic.csv".
                path = PathSettings & "\lang\" & str & "\langDiagnostic.csv"

            End If

            ' The schema is created only once, so repeated loads reuse the same columns.
            If tabLingua.Columns.Count = 0 Then
                tabLingua.Columns.Add("form")
                tabLingua.Columns.Add("tipo")
                tabLingua.Columns.Add("nome")
                tabLingua.Columns.Add("proprieta")
                tabLingua.Columns.Add("testo")
            End If

            ' Old rows are dropped so that a reload replaces the dictionary rather than appending
            ' duplicates.
            tabLingua.Rows.Clear()
            If System.IO.File.Exists(path) Then
                Dim fnum1 As Integer
                ' FreeFile returns a file number not currently in use, which FileOpen needs.
                fnum1 = FreeFile()
                FileOpen(fnum1, path, OpenMode.Input)
                Dim lineContent() As String

                Try
                Do Until EOF(fnum1)
                    ' Each line must hold at least five fields, in the order
                    ' testo;form;tipo;nome;proprieta. A shorter line throws
                    ' IndexOutOfRangeException; the Finally still closes the file, the rows read
                    ' so far stay, and the exception reaches the caller. A semicolon inside the
                    ' text would shift the fields.
                    lineContent = Split(LineInput(fnum1), ";")

                    tabLingua.Rows.Add()
                    tabLingua.Rows(tabLingua.Rows.Count - 1).Item("testo") = lineContent(0)
                    tabLingua.Rows(tabLingua.Rows.Count - 1).Item("form") = lineContent(1)
                    tabLingua.Rows(tabLingua.Rows.Count - 1).Item("tipo") = lineContent(2)
                    tabLingua.Rows(tabLingua.Rows.Count - 1).Item("nome") = lineContent(3)
                    tabLingua.Rows(tabLingua.Rows.Count - 1).Item("proprieta") = lineContent(4)


                Loop
                Finally
                ' Closing here runs on both normal end of file and a parse error.
                FileClose(fnum1)
                End Try
            End If


        End If

    End Sub
    'sub da Utility.vb che carica la tabella con tutte le frasi in dizionario

    Sub riempiTabLinguaMessaggi(Optional ByVal path As String = "")
        Dim str As String = ""

        Dim TableXML As New DataSet
        TableXML.ReadXml(PathSettings & "\settings\settings.xml")

        str = TableXML.Tables("Settings").Rows(0).Item("Language")


        If Not str Is Nothing Then
            If path = "" Then
                ' Messages come from langDiagnosticMess.csv in the same language folder.
                path = PathSettings & "\lang\" & str & "\langDiagnosticMess.csv"

            End If

            If tabLinguaMessaggi.Columns.Count = 0 Then
                tabLinguaMessaggi.Columns.Add("Text")
                tabLinguaMessaggi.Columns.Add("ID")
                tabLinguaMessaggi.Columns.Add("Notes")
            End If

            tabLinguaMessaggi.Rows.Clear()
            If System.IO.File.Exists(path) Then
                Dim fnum1 As Integer
                fnum1 = FreeFile()
                FileOpen(fnum1, path, OpenMode.Input)
                Dim lineContent() As String

                Try
                Do Until EOF(fnum1)
                    ' Lines are Text;ID;Notes, and every line needs all three fields.
                    lineContent = Split(LineInput(fnum1), ";")

                    tabLinguaMessaggi.Rows.Add()
                    tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1).Item("Text") = lineContent(0)
                    tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1).Item("ID") = lineContent(1)
                    tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1).Item("Notes") = lineContent(2)


                Loop
                Finally
                FileClose(fnum1)
                End Try
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the translated text for a numeric message code, loading the message table on first
    ''' use.
    ''' </summary>
    Public Function MLingua(ByVal codice As Integer, ByVal originalText As String) As String
        If tabLinguaMessaggi.Rows.Count = 0 Then
            riempiTabLinguaMessaggi()
        End If

        For Each r As DataRow In tabLinguaMessaggi.Rows
            ' ID is stored as text and compared with an Integer through late binding, so "7"
            ' matches 7. A non-numeric ID met before the match throws.
            If r.Item("ID") = codice Then
                Return r.Item("Text")
            End If
        Next

        ' This fixed text is returned when no row has the code, including when the message file
        ' was missing.
        Return "STRING NOT FOUND IN LANGUAGE FILE"

    End Function

    Sub OpenHelp(ByVal id As Long)
        ' settings.xml is read on every call, even when the help table is already loaded, because
        ' the language is also needed for the PDF path.
        Dim str As String = ""

        Dim TableXML As New DataSet
        TableXML.ReadXml(PathSettings & "\settings\settings.xml")

        str = TableXML.Tables("Settings").Rows(0).Item("Language")


        ' The help table is loaded only while it is empty; unlike the other tables, a path cannot
        ' be passed in.
        If tabLinguaHelp.Rows.Count = 0 Then

            If Not str Is Nothing Then
                Dim path As String = PathSettings & "\lang\" & str & "\HelpMatDB.csv"

                If tabLinguaHelp.Columns.Count = 0 Then
                    tabLinguaHelp.Columns.Add("ID")
                    tabLinguaHelp.Columns.Add("Pag")

                End If

                tabLinguaHelp.Rows.Clear()
                If System.IO.File.Exists(path) Then
                    Dim fnum1 As Integer
                    fnum1 = FreeFile()
                    FileOpen(fnum1, path, OpenMode.Input)
                    Dim lineContent() As String

                    Try
                    Do Until EOF(fnum1)
                        lineContent = Split(LineInput(fnum1), ";")

                        tabLinguaHelp.Rows.Add()
                        ' Lines are ID;Pag, mapping a help id to a page of Help.pdf.
                        tabLinguaHelp.Rows(tabLinguaHelp.Rows.Count - 1).Item("ID") = lineContent(0)
                        tabLinguaHelp.Rows(tabLinguaHelp.Rows.Count - 1).Item("Pag") = lineContent(1)


                    Loop
                    Finally
                    FileClose(fnum1)
                    End Try
                End If

            End If

        End If

        ' If no row matches the id, pag stays 0 and the PDF is still opened with page=0.
        Dim pag As Long
        For Each r As DataRow In tabLinguaHelp.Rows
            If r.Item("ID") = id Then
                pag = r.Item("Pag")
                Exit For
            End If
        Next

        Dim Helppath = PathSettings & "\lang\" & str & "\Help.pdf"

        ' Launches acrord32.exe, found by the usual executable search, with an /A open-parameter
        ' string. For example, id 12 with a row "12;45" yields /A "page=45&pagemode=bookmarks"
        ' followed by the quoted Help.pdf path; the Chr(34) quotes keep paths with spaces intact.
        Process.Start("acrord32.exe", "/A " & Chr(34) & "page=" & pag & "&pagemode=bookmarks" & Chr(34) & " " & Chr(34) & Helppath & Chr(34))

    End Sub
End Module
