' Localizes a WPF window at runtime. riempiTabLingua reads a semicolon-separated translation file
' into the shared tabLingua table. ImpostaLingua then walks the visual tree recursively and
' overwrites the Content, Header, Text or ToolTip of each control whose form key, name and
' property kind match a row. OpenHelp works the same way on a second table that maps numeric help
' ids to page numbers, then opens the localized Help.pdf at that page in Acrobat Reader. Both
' tables are loaded lazily on first use while they are empty.
Imports VStudioWDLL.LavorazioneShared
Imports System.Windows.Media
Imports System.IO
Imports System.Data
Imports System.Windows
Imports System.Windows.Forms

Module Lingua
    ''' <summary>
    ''' Set to True each time any translation is applied, and never set back to False in this
    ''' module.
    ''' </summary>
    Public linguaOk As Boolean
    ''' <summary>
    ''' Columns form, tipo, nome, proprieta and testo, filled by riempiTabLingua. Every lookup scans
    ''' all rows in order, and the first matching row wins except in the MenuItem item loop.
    ''' </summary>
    Public tabLingua As New DataTable

    ''' <summary>
    ''' Rows of ID and Pag read from HelpCut.csv, loaded by OpenHelp the first time it finds this
    ''' table empty.
    ''' </summary>
    Public tabLinguaHelp As New DataTable

    Public Sub GeneraFileLingua(ByVal myVisual As Visual, ByVal frm As String)

    End Sub

    ''' <summary>
    ''' Handles each child and then recurses into it, so the whole subtree below myVisual is
    ''' visited, controls that were already translated included. A row matches only when form equals
    ''' frm, nome equals the control's Name, and proprieta equals the literal key used in that case
    ''' ("Content", "Header", "Text" or "Tooltip"). The tipo column is never consulted.
    ''' </summary>
    Public Sub ImpostaLingua(ByRef myVisual As Visual, ByVal frm As String)  'metodo ricorsivo
        ' DoEvents runs here and once more for every child, so its cost grows with the size of the
        ' tree.
        DoEvents(frmC.Dispatcher)

        ' If the file is missing, the table stays empty, so every recursive call tries to load it
        ' again.
        If tabLingua.Rows.Count = 0 Then riempiTabLingua()
        ' A leaf has zero children, which ends the recursion.
        For i = 0 To VisualTreeHelper.GetChildrenCount(myVisual) - 1
            DoEvents(frmC.Dispatcher)

            ' ---- PRENDE IL i-° CONTROLLO DEL PADRE 
            Dim myChild As Object = CType(VisualTreeHelper.GetChild(myVisual, i), Visual)

            ' Matches the exact runtime class name only, so a subclass with another name falls
            ' through to no case but is still recursed into.
            Select Case myChild.GetType.Name
                Case "Button"
                    Try
                        ' Buttons whose content is one of the two arrow glyphs are left unchanged.
                        ' Any exception in this block is swallowed, so the tooltip step below
                        ' still runs.
                        If CType(myChild, System.Windows.Controls.Button).Content <> "˄" And CType(myChild, System.Windows.Controls.Button).Content <> "˅" Then
                            For Each rigaLingua As DataRow In tabLingua.Rows
                                If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Content" Then
                                    myChild.content = rigaLingua("testo")
                                    linguaOk = True
                                    Exit For
                                End If
                            Next
                        End If
                    Catch ex As Exception
                    End Try

                    ' A tooltip is translated only if the button already has a non-empty one. This
                    ' step sits outside the Try, so its exceptions propagate.
                    If myChild.tooltip <> "" AndAlso (CType(myChild, System.Windows.Controls.Button).ToolTip <> "˄" And CType(myChild, System.Windows.Controls.Button).ToolTip <> "˅") Then
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Tooltip" Then
                                myChild.tooltip = rigaLingua("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If

                Case "TextBox"
                    ' As with buttons, only a tooltip that is already set gets replaced.
                    If myChild.tooltip <> "" Then
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Tooltip" Then
                                myChild.tooltip = rigaLingua("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If
                ' No tooltip check applies here. An unnamed TextBlock has an empty Name, so it
                ' matches any row for this form whose nome field is empty.
                Case "TextBlock"
                    For Each rigaLingua As DataRow In tabLingua.Rows
                        If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Text" Then
                            myChild.Text = rigaLingua("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next

                ' GroupBox, TabItem, MenuItem and TreeViewItem all translate their Header
                ' property.
                Case "GroupBox"
                    For Each rigaLingua As DataRow In tabLingua.Rows
                        If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Header" Then
                            myChild.Header = rigaLingua("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next
                Case "TabItem"
                    For Each rigaLingua As DataRow In tabLingua.Rows
                        If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Header" Then
                            myChild.Header = rigaLingua("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next
                Case "Label"
                    For Each rigaLingua As DataRow In tabLingua.Rows
                        If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Content" Then
                            myChild.Content = rigaLingua("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next

                ' PowerTextBox and UserControl1 are matched by class name and treated only for an
                ' existing tooltip. Their members are reached through late binding.
                Case "PowerTextBox"
                    If myChild.tooltip <> "" Then
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Tooltip" Then
                                myChild.Tooltip = rigaLingua("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If

                Case "UserControl1"
                    If myChild.tooltip <> "" Then
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Tooltip" Then
                                myChild.Tooltip = rigaLingua("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If

                Case "MenuItem"
                    For Each rigaLingua As DataRow In tabLingua.Rows
                        If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Header" Then
                            myChild.Header = rigaLingua("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next
                    ' Walks the direct Items collection one level deep, reading each item's name
                    ' late-bound. There is no Exit For, so when several rows match, the last one
                    ' applied wins. The nome <> "" guard keeps unnamed items from taking a row
                    ' whose nome field is empty.
                    For ii As Integer = 0 To CType(myChild, System.Windows.Controls.MenuItem).Items.Count - 1
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = CType(myChild, System.Windows.Controls.MenuItem).Items(ii).name And rigaLingua("nome") <> "" And rigaLingua("proprieta") = "Header" Then
                                CType(myChild, System.Windows.Controls.MenuItem).Items(ii).Header = rigaLingua("testo")
                                linguaOk = True
                            End If
                        Next
                    Next


                Case "StatusBarItem"
                    ' Any exception while setting the status item's content is swallowed.
                    Try
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Content" Then
                                myChild.Content = rigaLingua("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                    End Try

                Case "Slider"
                    If myChild.tooltip <> "" Then
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Tooltip" Then
                                myChild.Tooltip = rigaLingua("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If

                ' Content is always looked up. The tooltip lookup has no non-empty check, so a
                ' CheckBox can gain a tooltip it did not have, and any failure there is swallowed.
                Case "CheckBox"
                    For Each rigaLingua As DataRow In tabLingua.Rows
                        If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Content" Then
                            myChild.Content = rigaLingua("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next
                    Try
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Tooltip" Then
                                myChild.ToolTip = rigaLingua("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                    End Try

                ' Content is translated unconditionally, but the tooltip only when one is already
                ' present.
                Case "RadioButton"
                    For Each rigaLingua As DataRow In tabLingua.Rows
                        If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Content" Then
                            myChild.Content = rigaLingua("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next
                    If myChild.tooltip <> "" Then
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Tooltip" Then
                                myChild.tooltip = rigaLingua("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If

                Case "TreeViewItem"
                    For Each rigaLingua As DataRow In tabLingua.Rows
                        If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Header" Then
                            myChild.Header = rigaLingua("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next
                Case "ComboBoxItem"
                    ' con checkboxItem che ha image di bevelled o raised , devo andare a prenderlo nella tabella lingua con col  "Content"
                    Dim ps As Boolean = myChild.name.ToString.Contains("bevelled")

                    For Each rigaLingua As DataRow In tabLingua.Rows
                        If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Content" Then
                            myChild.Content = rigaLingua("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next

                ' Items are cast to ComboBoxItem as they are enumerated, so this case expects the
                ' list to hold ComboBoxItem elements. Translating through Items does not depend on
                ' the drop-down having been opened.
                Case "ComboBox"
                    For Each itn As System.Windows.Controls.ComboBoxItem In CType(myChild, System.Windows.Controls.ComboBox).Items
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = itn.Name And rigaLingua("proprieta") = "Content" Then
                                itn.Content = rigaLingua("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    Next

                Case "Image"
                    If myChild.tooltip <> "" Then
                        For Each rigaLingua As DataRow In tabLingua.Rows
                            If rigaLingua("form") = frm And rigaLingua("nome") = myChild.name And rigaLingua("proprieta") = "Tooltip" Then
                                myChild.tooltip = rigaLingua("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    End If
            End Select

            ' Runs for every child, whether or not it matched, so nested content such as a
            ' templated TextBlock inside a Button is also visited.
            ImpostaLingua(myChild, frm)

        Next
    End Sub

    ''' <summary>
    ''' The default path is PathSettings\lang\&lt;Language&gt;\langCut.csv. Without settings or a
    ''' language, the call returns and leaves the table untouched.
    ''' </summary>
    Public Sub riempiTabLingua(Optional ByVal path As String = "")
        If VSettings Is Nothing OrElse VSettings.Language Is Nothing Then Exit Sub
        If path = "" Then
            path = PathSettings & "\lang\" & VSettings.Language & "\langCut.csv"
        End If

        '-----------------
        If tabLingua.Columns.Count = 0 Then
            tabLingua.Columns.Add("form")
            tabLingua.Columns.Add("tipo")
            tabLingua.Columns.Add("nome")
            tabLingua.Columns.Add("proprieta")
            tabLingua.Columns.Add("testo")
        End If
        tabLingua.Rows.Clear()

        ' A missing file leaves the table with its columns but no rows.
        If IO.File.Exists(path) Then
            Dim ff = FreeFile()
            FileOpen(ff, path, OpenMode.Input)
            Do While Not EOF(ff)
                ' Lines with fewer than five fields, blank ones included, are skipped. Fields
                ' after the fifth are ignored, and a translated text cannot contain a semicolon.
                Dim app = Split(LineInput(ff), ";")
                If app.Length >= 5 Then
                    tabLingua.Rows.Add()
                    ' The text is the first field of each line. For example,
                    ' "Apri;frmMain;Button;btnOpen;Content" gives testo Apri, form frmMain, tipo
                    ' Button, nome btnOpen and proprieta Content.
                    tabLingua.Rows(tabLingua.Rows.Count - 1).Item("testo") = app(0)
                    tabLingua.Rows(tabLingua.Rows.Count - 1).Item("form") = app(1)
                    tabLingua.Rows(tabLingua.Rows.Count - 1).Item("tipo") = app(2)
                    tabLingua.Rows(tabLingua.Rows.Count - 1).Item("nome") = app(3)
                    tabLingua.Rows(tabLingua.Rows.Count - 1).Item("proprieta") = app(4)
                End If
            Loop
            FileClose(ff)
        End If
        '-----------------
    End Sub

    Public Sub OpenHelp(ByVal id As Long)
        ' Loads the help table only while it is empty and settings and a language exist. If
        ' HelpCut.csv is missing, the load is tried again on each call.
        If tabLinguaHelp.Rows.Count = 0 AndAlso VSettings IsNot Nothing AndAlso VSettings.Language IsNot Nothing Then
            Dim path As String = PathSettings & "\lang\" & VSettings.Language & "\HelpCut.csv"

            '-----------------
            If tabLinguaHelp.Columns.Count = 0 Then
                tabLinguaHelp.Columns.Add("ID")
                tabLinguaHelp.Columns.Add("Pag")
            End If
            tabLinguaHelp.Rows.Clear()

            If IO.File.Exists(path) Then
                Dim ff = FreeFile()
                FileOpen(ff, path, OpenMode.Input)
                Do While Not EOF(ff)
                    ' Lines are ID;Pag; a line with fewer fields is skipped.
                    Dim app = Split(LineInput(ff), ";")
                    If app.Length > 1 Then
                        tabLinguaHelp.Rows.Add()
                        tabLinguaHelp.Rows(tabLinguaHelp.Rows.Count - 1).Item("ID") = app(0)
                        tabLinguaHelp.Rows(tabLinguaHelp.Rows.Count - 1).Item("Pag") = app(1)
                    End If
                Loop
                FileClose(ff)
            End If
            '-----------------
        End If

        ' Stays 0 when no row has the requested id, so the viewer is then asked for page 0.
        Dim pag As Long
        For Each rw As DataRow In tabLinguaHelp.Rows
            ' The ID column holds text and is compared with the Long id through implicit
            ' conversion. The first match wins. For example, id 12 with the line "12;34" gives pag
            ' 34.
            If rw("ID") = id Then
                pag = rw("Pag")
                Exit For
            End If
        Next

        ' Without settings, no viewer is started, even if a page was found.
        If VSettings Is Nothing Then Exit Sub
        Dim myhelp As String = PathSettings & "\lang\" & VSettings.Language & "\Help.pdf"
        ' Launches acrord32.exe, which must be resolvable by Process.Start. The /A argument is
        ' wrapped in quotes, for example "page=34&pagemode=bookmarks", followed by the quoted path
        ' of the PDF.
        Process.Start("acrord32.exe", "/A " & Chr(34) & "page=" & pag & "&pagemode=bookmarks" & Chr(34) & " " & Chr(34) & myhelp & Chr(34))
    End Sub
End Module
