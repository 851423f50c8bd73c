' Translates the visible text of WPF controls and looks up translated messages and help pages, all
' from semicolon-separated files under PathSettings\lang\<Language>. ImpostaLingua walks a
' window's visual tree recursively. For each recognised control type, it copies the "testo" of a
' tabLingua row that matches the form name, the control name and the property name. The three
' DataTables are module-level caches filled lazily: riempiTabLingua on the first ImpostaLingua
' call, riempiTabLinguaMessaggi on the first MLingua call, and the help table inside OpenHelp,
' each retried whenever it is still empty.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Linq
Imports System.Data
Imports System.IO
Imports System.IO.File
Imports VStudioClass
Module Lingua
    ''' <summary>
    ''' Set to True whenever ImpostaLingua replaces at least one property; nothing in this module
    ''' sets it back to False.
    ''' </summary>
    Public linguaOk As Boolean
    ''' <summary>
    ''' One row per translatable property, with columns form, tipo, nome, proprieta and testo; tipo
    ''' is stored but ImpostaLingua never uses it when matching.
    ''' </summary>
    Public tabLingua As New DataTable
    ''' <summary>
    ''' Rows of Text, ID and Notes from the messages file, searched by MLingua on ID.
    ''' </summary>
    Public tabLinguaMessaggi As New DataTable
    ''' <summary>
    ''' ID-to-page rows from HelpCreate.csv, filled by OpenHelp the first time it runs with a
    ''' readable file.
    ''' </summary>
    Public tabLinguaHelp As New DataTable

    Sub GeneraFileLingua(ByVal myVisual As Visual, ByVal frm As String)
    End Sub

    ''' <summary>
    ''' Pass the root visual and the form name used in the file's form column; the same frm is
    ''' handed down the recursion, so every control in the subtree is matched only against that
    ''' form's rows.
    ''' </summary>
    Sub ImpostaLingua(ByRef myVisual As Visual, ByVal frm As String)
        Try
            ' If the language is unset or the file is missing, the table stays empty and the load
            ' is attempted again on every call, including each recursive one.
            If tabLingua.Rows.Count = 0 Then riempiTabLingua()
            ' A leaf returns a child count of 0, so the loop body never runs and the recursion
            ' stops there.
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(myVisual) - 1

                ' Declared As Object so that members such as name, Header, Content and Tooltip can
                ' be reached by late binding across unrelated control types.
                Dim child As Object
                child = CType(VisualTreeHelper.GetChild(myVisual, i), Visual)
                ' Matching is on the exact runtime class name, so a control whose class has any
                ' other name gets no translation and is only recursed into.
                Select Case (child.GetType().Name)
                    Case "Button"
                        ' Any exception from the Content comparison or assignment is swallowed
                        ' here, so the tooltip step below still runs for this button.
                        Try
                            ' Buttons showing one of the two arrow glyphs keep their content; the
                            ' same glyph check guards their tooltip.
                            If CType(child, Button).Content <> "˄" _
                                    And CType(child, Button).Content <> "˅" Then

                                For Each TabRow As DataRow In tabLingua.Rows
                                    If TabRow("form") = frm And TabRow("nome") = child.name _
                                    And TabRow("proprieta") = "Content" Then
                                        child.content = TabRow("testo")
                                        linguaOk = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Catch ex As Exception
                        End Try

                        ' A Nothing tooltip compares equal to "" in VB string comparison, so only
                        ' controls that already have a tooltip get a translated one.
                        If child.tooltip <> "" Then
                            If CType(child, Button).ToolTip <> "˄" _
                            And CType(child, Button).ToolTip <> "˅" Then

                                For Each TabRow As DataRow In tabLingua.Rows
                                    If TabRow("form") = frm And TabRow("nome") = child.name _
                                    And TabRow("proprieta") = "Tooltip" Then
                                        child.tooltip = TabRow("testo")
                                        linguaOk = True
                                        ' Exit Select skips the rest of this case but still
                                        ' reaches the recursive call after End Select, so the
                                        ' button's children are still visited.
                                        Exit Select
                                    End If
                                Next
                            End If
                        End If

                    ' Follows the same rules as Button: Content first inside its own Try, then a
                    ' non-empty tooltip, both skipped for the arrow glyphs.
                    Case "ToggleButton"
                        Try

                            If CType(child, Primitives.ToggleButton).Content <> "˄" _
                                    And CType(child, Primitives.ToggleButton).Content <> "˅" Then

                                For Each TabRow As DataRow In tabLingua.Rows
                                    If TabRow("form") = frm And TabRow("nome") = child.name _
                                    And TabRow("proprieta") = "Content" Then
                                        child.content = TabRow("testo")
                                        linguaOk = True
                                        Exit For
                                    End If
                                Next
                            End If

                        Catch ex As Exception
                        End Try

                        If child.tooltip <> "" Then
                            If CType(child, Primitives.ToggleButton).ToolTip <> "˄" _
                            And CType(child, Primitives.ToggleButton).ToolTip <> "˅" Then

                                For Each TabRow As DataRow In tabLingua.Rows
                                    If TabRow("form") = frm And TabRow("nome") = child.name _
                                    And TabRow("proprieta") = "Tooltip" Then
                                        child.tooltip = TabRow("testo")
                                        linguaOk = True
                                        Exit Select
                                    End If
                                Next
                            End If
                        End If

                    ' For text boxes only the tooltip is translated; the text the user typed is
                    ' left untouched.
                    Case "TextBox", "PowerTextBox"
                        If child.tooltip <> "" Then
                            For Each TabRow As DataRow In tabLingua.Rows
                                If TabRow("form") = frm And TabRow("nome") = child.name _
                                And TabRow("proprieta") = "Tooltip" Then
                                    child.tooltip = TabRow("testo")
                                    linguaOk = True
                                    Exit Select
                                End If
                            Next
                        End If
                    Case "UserControl1"
                        If child.tooltip <> "" Then
                            For Each TabRow As DataRow In tabLingua.Rows
                                If TabRow("form") = frm And TabRow("nome") = child.name _
                                And TabRow("proprieta") = "Tooltip" Then
                                    child.Tooltip = TabRow("testo")
                                    linguaOk = True
                                    Exit Select
                                End If
                            Next
                        End If

                    ' For GroupBox, TabItem and MenuItem the translated property is Header, and
                    ' the first matching row wins.
                    Case "GroupBox"
                        For Each TabRow As DataRow In tabLingua.Rows
                            If TabRow("form") = frm And TabRow("nome") = child.name _
                            And TabRow("proprieta") = "Header" Then
                                child.Header = TabRow("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next

                    Case "TabItem"
                        For Each TabRow As DataRow In tabLingua.Rows
                            If TabRow("form") = frm And TabRow("nome") = child.name _
                            And TabRow("proprieta") = "Header" Then
                                child.Header = TabRow("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next

                    Case "Label"
                        For Each TabRow As DataRow In tabLingua.Rows
                            If TabRow("form") = frm And TabRow("nome") = child.name _
                            And TabRow("proprieta") = "Content" Then
                                child.Content = TabRow("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next

                    ' The menu's own Header is set first, then its items, because items held in a
                    ' closed submenu are reached through Items rather than through the visual-tree
                    ' walk.
                    Case "MenuItem"
                        For Each TabRow As DataRow In tabLingua.Rows
                            If TabRow("form") = frm And TabRow("nome") = child.name _
                            And TabRow("proprieta") = "Header" Then
                                child.Header = TabRow("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next

                        ' There is no Exit For here, so every matching row is applied and the last
                        ' match in the file wins. The nome <> "" test stops unnamed items from
                        ' matching rows whose name is empty.
                        For k As Integer = 0 To CType(child, MenuItem).Items.Count - 1
                            For Each TabRow As DataRow In tabLingua.Rows
                                If TabRow("form") = frm And TabRow("nome") = CType(child, MenuItem).Items(k).name _
                                   And TabRow("nome") <> "" _
                                   And TabRow("proprieta") = "Header" Then
                                    CType(child, MenuItem).Items(k).Header = TabRow("testo")
                                    linguaOk = True
                                End If
                            Next
                        Next

                        ' Only the menu named mnuObject also gets the items of its submenus
                        ' translated, one level deeper than the loop above.
                        If CType(child, MenuItem).Name = "mnuObject" Then

                            For k As Integer = 0 To CType(child, MenuItem).Items.Count - 1
                                If TypeOf CType(child, MenuItem).Items(k) Is MenuItem Then
                                    '********** Per ora metto due livelli
                                    For j As Integer = 0 To CType(CType(child, MenuItem).Items(k), MenuItem).Items.Count - 1
                                        For Each TabRow As DataRow In tabLingua.Rows
                                            If TabRow("form") = frm And TabRow("nome") = CType(CType(child, MenuItem).Items(k), MenuItem).Items(j).name _
                                               And TabRow("nome") <> "" _
                                               And TabRow("proprieta") = "Header" Then
                                                CType(CType(child, MenuItem).Items(k), MenuItem).Items(j).header = TabRow("testo")
                                                linguaOk = True
                                            End If
                                        Next
                                    Next
                                End If
                            Next
                        End If

                    ' Any exception while matching or assigning Content is swallowed, and the walk
                    ' continues with this item's children.
                    Case "StatusBarItem"
                        Try
                            For Each TabRow As DataRow In tabLingua.Rows
                                If TabRow("form") = frm And TabRow("nome") = child.name _
                                And TabRow("proprieta") = "Content" Then
                                    child.Content = TabRow("testo")
                                    linguaOk = True
                                    Exit For
                                End If
                            Next
                        Catch ex As Exception

                        End Try


                    Case "Slider"
                        If child.tooltip <> "" Then
                            For Each TabRow As DataRow In tabLingua.Rows
                                If TabRow("form") = frm And TabRow("nome") = child.name _
                                And TabRow("proprieta") = "Tooltip" Then
                                    child.Tooltip = TabRow("testo")
                                    linguaOk = True
                                    Exit Select
                                End If
                            Next
                        End If

                    ' Both form names are trimmed before comparing, so a form field with trailing
                    ' spaces in the file still matches; most other cases need the form text to
                    ' match exactly.
                    Case "CheckBox"
                        For Each TabRow As DataRow In tabLingua.Rows
                            If TabRow("form").ToString.Trim = frm.ToString.Trim And TabRow("nome") = child.name _
                            And TabRow("proprieta") = "Content" Then
                                child.Content = TabRow("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next

                    Case "RadioButton"
                        For Each TabRow As DataRow In tabLingua.Rows
                            If TabRow("form") = frm And TabRow("nome") = child.name _
                            And TabRow("proprieta") = "Content" Then
                                child.Content = TabRow("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    Case "TreeViewItem"
                        For Each TabRow As DataRow In tabLingua.Rows
                            If TabRow("form") = frm And TabRow("nome") = child.name _
                            And TabRow("proprieta") = "Header" Then
                                child.Header = TabRow("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    Case "ComboBoxItem"
                        For Each TabRow As DataRow In tabLingua.Rows
                            If TabRow("form") = frm And TabRow("nome") = child.name _
                            And TabRow("proprieta") = "Content" Then
                                child.Content = TabRow("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next

                    ' A context menu is not a child of the Canvas in the visual tree, so its items
                    ' are translated here. OfType skips separators and other non-MenuItem entries,
                    ' and only the top level of the menu is handled.
                    Case "Canvas"
                        If CType(child, Canvas).ContextMenu IsNot Nothing Then
                            For Each ci As MenuItem In CType(child, Canvas).ContextMenu.Items.OfType(Of MenuItem)()
                                For Each TabRow As DataRow In tabLingua.Rows
                                    If TabRow("form") = frm And TabRow("nome") = ci.Name _
                                    And TabRow("proprieta") = "Header" Then
                                        ci.Header = TabRow("testo")
                                        linguaOk = True
                                        Exit For
                                    End If
                                Next
                            Next
                        End If

                    ' TextBlock translates the Text property and, like CheckBox, trims the form
                    ' names before comparing.
                    Case "TextBlock"
                        For Each TabRow As DataRow In tabLingua.Rows
                            If TabRow("form").ToString.Trim = frm.ToString.Trim And TabRow("nome") = child.name _
                            And TabRow("proprieta") = "Text" Then
                                child.Text = TabRow("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                End Select

                ' Every child is recursed into whatever its type, including controls just
                ' translated, so nested content such as buttons inside a GroupBox is reached.
                ImpostaLingua(child, frm)
            Next
        Catch ex As Exception
            ' Each recursion level has its own Try, so an error shows its message and stops only
            ' the remaining siblings at this level; the caller's loop carries on.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' With no path, the file is chosen from the current settings. If VSettings or its Language is
    ''' Nothing, the method returns without touching the table, so any earlier rows stay loaded.
    ''' </summary>
    Sub riempiTabLingua(Optional ByVal path As String = "")
        If VariabiliGlobali.VSettings IsNot Nothing Then

            If VariabiliGlobali.VSettings.Language IsNot Nothing Then
                If path = "" Then

                    ' For example, Language "it" gives PathSettings\lang\it\langPathTrace.csv.
                    path = VariabiliGlobali.PathSettings & "\lang\" & VariabiliGlobali.VSettings.Language & "\langPathTrace.csv"
                End If
                ' The columns are created only on the first load, so later reloads reuse the same
                ' schema.
                If tabLingua.Columns.Count = 0 Then
                    tabLingua.Columns.Add("form")
                    tabLingua.Columns.Add("tipo")
                    tabLingua.Columns.Add("nome")
                    tabLingua.Columns.Add("proprieta")
                    tabLingua.Columns.Add("testo")
                End If

                ' Clearing before reading makes a reload replace the rows rather than append to
                ' them; if the file is missing, the table is left empty.
                tabLingua.Rows.Clear()

                If (System.IO.File.Exists(path)) = True Then
                    Dim temp As String()

                    Dim fnum As Integer
                    ' FreeFile returns an unused file number for the legacy VB file functions, and
                    ' the file is closed once the loop reaches end of file.
                    fnum = FreeFile()

                    FileOpen(fnum, path, OpenMode.Input)

                    ' Each line is testo;form;tipo;nome;proprieta, in that order. For example
                    ' "Apri;frmMain;Button;btnOpen;Content" sets btnOpen's Content on frmMain to
                    ' "Apri". Text cannot contain ';' because it would shift the fields. A line
                    ' with fewer than five fields is skipped.
                    Do While Not EOF(fnum)
                        temp = Split(LineInput(fnum), ";")
                        If temp.Length > 4 Then
                            tabLingua.Rows.Add()
                            ' Any fields after the fifth are ignored.
                            tabLingua.Rows(tabLingua.Rows.Count - 1).Item("testo") = temp(0)
                            tabLingua.Rows(tabLingua.Rows.Count - 1).Item("form") = temp(1)
                            tabLingua.Rows(tabLingua.Rows.Count - 1).Item("tipo") = temp(2)
                            tabLingua.Rows(tabLingua.Rows.Count - 1).Item("nome") = temp(3)
                            tabLingua.Rows(tabLingua.Rows.Count - 1).Item("proprieta") = temp(4)
                        End If

                    Loop
                    FileClose(fnum)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the message file in the same way as riempiTabLingua: the path is derived from the
    ''' settings unless one is given, the columns are created once, and old rows are cleared first.
    ''' </summary>
    Sub riempiTabLinguaMessaggi(Optional ByVal path As String = "")
        If VariabiliGlobali.VSettings IsNot Nothing Then
            If VariabiliGlobali.VSettings.Language IsNot Nothing Then

                If path = "" Then

                    ' For example, Language "it" gives PathSettings\lang\it\langPathTraceMess.csv.
                    path = VariabiliGlobali.PathSettings & "\lang\" & VariabiliGlobali.VSettings.Language & "\langPathTraceMess.csv"
                End If
                If tabLinguaMessaggi.Columns.Count = 0 Then
                    tabLinguaMessaggi.Columns.Add("Text")
                    tabLinguaMessaggi.Columns.Add("ID")
                    tabLinguaMessaggi.Columns.Add("Notes")
                End If

                tabLinguaMessaggi.Rows.Clear()

                If (System.IO.File.Exists(path)) = True Then
                    Dim temp As String()

                    Dim fnum As Integer
                    fnum = FreeFile()

                    FileOpen(fnum, path, OpenMode.Input)

                    ' Each line is Text;ID;Notes. A line with only two fields is skipped.
                    Do While Not EOF(fnum)
                        temp = Split(LineInput(fnum), ";")
                        If temp.Length > 2 Then
                            tabLinguaMessaggi.Rows.Add()
                            tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1).Item("Text") = temp(0)
                            tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1).Item("ID") = temp(1)
                            tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1).Item("Notes") = temp(2)
                        End If

                    Loop
                    ' Fields beyond the third are ignored, and the file number is released here.
                    FileClose(fnum)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the translated text for message codice, or originalText with a marker prefix when no
    ''' row has that ID.
    ''' </summary>
    Function MLingua(ByVal codice As Integer, ByVal originalText As String) As String

        ' If the file cannot be read the table stays empty, so every call tries to load it again.
        If tabLinguaMessaggi.Rows.Count = 0 Then
            riempiTabLinguaMessaggi()
        End If
        For Each TabRow As DataRow In tabLinguaMessaggi.Rows
            ' The ID text is compared numerically with the Integer codice, so an ID written as
            ' "007" matches codice 7; the first matching row wins.
            If TabRow("ID") = codice Then
                Return CStr(TabRow("Text"))
            End If
        Next
        ' For example, MLingua(12, "Saved") with no row for 12 returns "language
        ' missing-----Saved", which keeps the untranslated text visible.
        Return "language missing-----" & originalText
    End Function
    ''' <summary>
    ''' Opens Help.pdf for the current language at the page that HelpCreate.csv maps to id. The help
    ''' table is loaded only while it is empty, and its path cannot be overridden.
    ''' </summary>
    Sub OpenHelp(ByVal id As Long)
        Dim pagHelp As Long
        Dim pathHelp As String
        If tabLinguaHelp.Rows.Count = 0 Then
            If VariabiliGlobali.VSettings IsNot Nothing Then

                If VariabiliGlobali.VSettings.Language IsNot Nothing Then

                    ' Each line is ID;Pag; a line needs at least two fields, and any further
                    ' fields are ignored.
                    Dim path As String = VariabiliGlobali.PathSettings & "\lang\" & VariabiliGlobali.VSettings.Language & "\HelpCreate.csv"

                    If tabLinguaHelp.Columns.Count = 0 Then
                        tabLinguaHelp.Columns.Add("ID")
                        tabLinguaHelp.Columns.Add("Pag")
                    End If

                    tabLinguaHelp.Rows.Clear()

                    If (System.IO.File.Exists(path)) = True Then
                        Dim temp As String()

                        Dim fnum As Integer
                        fnum = FreeFile()

                        FileOpen(fnum, path, OpenMode.Input)

                        Do While Not EOF(fnum)
                            temp = Split(LineInput(fnum), ";")
                            If temp.Length > 1 Then
                                tabLinguaHelp.Rows.Add()
                                tabLinguaHelp.Rows(tabLinguaHelp.Rows.Count - 1).Item("ID") = temp(0)
                                tabLinguaHelp.Rows(tabLinguaHelp.Rows.Count - 1).Item("Pag") = temp(1)
                            End If

                        Loop
                        FileClose(fnum)
                    End If
                End If
            End If
        End If

        ' The first row whose ID equals id numerically sets the page; if no row matches, pagHelp
        ' stays 0.
        For Each TabRow As DataRow In tabLinguaHelp.Rows
            If TabRow("ID") = id Then
                pagHelp = CLng(TabRow("Pag"))
                Exit For
            End If
        Next

        ' Without settings the help file path cannot be built, so nothing is launched.
        If VariabiliGlobali.VSettings Is Nothing Then Exit Sub
        pathHelp = VariabiliGlobali.PathSettings & "\lang\" & VariabiliGlobali.VSettings.Language & "\Help.pdf"

        ' For example, id 5 with the row "5;12" passes /A "page=12&pagemode=bookmarks" followed by
        ' the quoted Help.pdf path to the reader executable, which opens at page 12 with the
        ' bookmarks pane shown. The process is started without waiting for it.
        Call Process.Start("acrord32.exe", "/A ""page=" & pagHelp & "&pagemode=bookmarks"" """ & pathHelp & """")
    End Sub

End Module
