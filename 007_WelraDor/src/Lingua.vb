' Loads per-language translation tables from semicolon-separated files in lang\<language>, where
' the language comes from settings\settings.xml under PathSettings, and applies them to WPF
' windows and message boxes. ImpostaLingua walks a window's visual tree and replaces control texts
' by matching form name, control name and property against tabLingua. MLingua looks up a message
' text by numeric ID in tabLinguaMessaggi. OpenHelp maps a help ID to a page number and opens the
' language's Help.pdf at that page. Each table is filled on first use, when it has no rows, so a
' missing file leaves it empty and the load is retried on the next call.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data
Namespace Global.VStudioClass

''' <summary>
''' The language module of the settings program (copy of 015_MatDB lingua.vb, reading the
''' settings program's own langSettings.csv, langSettingsMess.csv and HelpSettings.csv). It sits in
''' namespace VStudioClass because the program calls it both as Lingua.* and VStudioClass.Lingua.*.
''' </summary>
Public Module Lingua
    ''' <summary>
    ''' One row per translated property, with the columns form, tipo, nome, proprieta and testo;
    ''' filled by riempiTabLingua.
    ''' </summary>
    Public tabLingua As New DataTable
    ''' <summary>
    ''' Message texts keyed by the ID column; filled by riempiTabLinguaMessaggi and read by MLingua.
    ''' </summary>
    Public tabLinguaMessaggi As New DataTable
    ''' <summary>
    ''' Help page numbers keyed by ID; filled and read only inside OpenHelp.
    ''' </summary>
    Public tabLinguaHelp As New DataTable
    ''' <summary>
    ''' Set to True whenever any translation is applied. Nothing in this module clears it again.
    ''' </summary>
    Public linguaOk As Boolean
    ''' <summary>
    ''' Root folder that must contain settings\settings.xml and lang\&lt;language&gt;\: the program's own PathSettings.
    ''' </summary>
    Private ReadOnly Property pathSettings As String
        Get
            Return WelraDor.PathSettings
        End Get
    End Property
    Public Sub GeneraFileLingua(ByVal myVisual As System.Windows.Media.Visual, ByVal frm As String)
    End Sub
    ''' <summary>
    ''' Recursive: every visual child is translated and then descended into, whichever branch
    ''' matched. Controls are late-bound through Object, so properties such as name, tooltip and
    ''' Header are resolved at run time. The match is on the exact runtime type name, so a derived
    ''' control such as a ToggleButton falls through untouched.
    ''' </summary>
    Public Sub ImpostaLingua(ByRef myVisual As System.Windows.Media.Visual, ByVal frm As String)

        ' The empty-table check also means that, while the language file is missing, each call
        ' re-reads settings.xml and retries the load.
        If tabLingua.Rows.Count = 0 Then riempiTabLingua()

        For i As Integer = 0 To Media.VisualTreeHelper.GetChildrenCount(myVisual) - 1

            Dim ctrl As Object = CType(Media.VisualTreeHelper.GetChild(myVisual, i), Media.Visual)
            Select Case ctrl.GetType.Name
                Case "Button"
                    Try
                        ' Buttons whose content is one of the two arrow characters are left alone.
                        ' The Try swallows the late-bound comparison errors raised for non-text
                        ' content.
                        If CType(ctrl, Button).Content <> "˄" And CType(ctrl, Button).Content <> "˅" Then
                            For Each r As DataRow In tabLingua.Rows
                                If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Content" Then
                                    ctrl.content = r("testo")
                                    linguaOk = True
                                    Exit For
                                End If
                            Next
                        End If
                    Catch ex As Exception

                    End Try

                    ' A tooltip that is Nothing compares equal to "" in VB, so buttons without a
                    ' tooltip are skipped. Exit Select only ends the search; the recursion below
                    ' still runs.
                    If ctrl.tooltip <> "" AndAlso (CType(ctrl, Button).ToolTip <> "˄" And CType(ctrl, Button).ToolTip <> "˅") Then
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Tooltip" Then
                                ctrl.tooltip = r("testo")
                                linguaOk = True
                                Exit Select
                            End If
                        Next
                    End If
                Case "Image"
                    If ctrl.tooltip <> "" Then
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Tooltip" Then
                                ctrl.tooltip = r("testo")
                                linguaOk = True
                                Exit Select
                            End If
                        Next
                    End If
                Case "TextBox"
                    If ctrl.tooltip <> "" Then
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Tooltip" Then
                                ctrl.tooltip = r("testo")
                                linguaOk = True
                                Exit Select
                            End If
                        Next
                    End If
                Case "GroupBox"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Header" Then
                            ctrl.Header = r("testo")
                            linguaOk = True
                            Exit Select
                        End If
                    Next
                Case "TabItem"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Header" Then
                            ctrl.Header = r("testo")
                            linguaOk = True
                            Exit Select
                        End If
                    Next
                Case "Label"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Content" Then
                            ctrl.Content = r("testo")
                            linguaOk = True
                            Exit Select
                        End If
                    Next
                Case "PowerTextBox"
                    If ctrl.tooltip <> "" Then
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Tooltip" Then
                                ctrl.Tooltip = r("testo")
                                linguaOk = True
                                Exit Select
                            End If
                        Next
                    End If
                Case "UserControl1"
                    If ctrl.tooltip <> "" Then
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Tooltip" Then
                                ctrl.Tooltip = r("testo")
                                linguaOk = True
                                Exit Select
                            End If
                        Next
                    End If
                Case "MenuItem"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Header" Then
                            ctrl.Header = r("testo")
                            linguaOk = True
                            Exit For
                        End If
                    Next
                    ' Submenu items are not children of the window's visual tree until their menu
                    ' opens, so the direct items are translated here by their own names. Every
                    ' matching row is applied, with no early exit, so the last match wins.
                    For z As Integer = 0 To CType(ctrl, MenuItem).Items.Count - 1
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = CType(ctrl, MenuItem).Items(z).name And r("nome") <> "" And r("proprieta") = "Header" Then
                                CType(ctrl, MenuItem).Items(z).Header = r("testo")
                                linguaOk = True
                            End If
                        Next
                    Next
                Case "StatusBarItem"
                    Try
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Content" Then
                                ctrl.Content = r("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                Case "Slider"
                    If ctrl.tooltip <> "" Then
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Tooltip" Then
                                ctrl.Tooltip = r("testo")
                                linguaOk = True
                                Exit Select
                            End If
                        Next
                    End If
                Case "CheckBox"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Content" Then
                            ctrl.Content = r("testo")
                            linguaOk = True
                            Exit Select
                        End If
                    Next
                Case "RadioButton"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Content" Then
                            ctrl.Content = r("testo")
                            linguaOk = True
                            Exit Select
                        End If
                    Next
                Case "TreeViewItem"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Header" Then
                            ctrl.Header = r("testo")
                            linguaOk = True
                            Exit Select
                        End If
                    Next
                Case "ComboBoxItem"
                    For Each r As DataRow In tabLingua.Rows
                        If r("form") = frm And r("nome") = ctrl.name And r("proprieta") = "Content" Then
                            ctrl.Content = r("testo")
                            linguaOk = True
                            Exit Select
                        End If
                    Next
                ' DataGrid columns are not visual children. They are matched with the current
                ' header text used as the nome key. Once a header is translated, it no longer
                ' matches that key on a later call.
                Case "DataGrid"
                    Dim d1 As DataGrid = ctrl
                    For Each A As DataGridColumn In d1.Columns
                        For Each r As DataRow In tabLingua.Rows
                            If r("form") = frm And r("nome") = A.Header And r("proprieta") = "Header" Then
                                A.Header = r("testo")
                                linguaOk = True
                                Exit For
                            End If
                        Next
                    Next
            End Select
            ' Runs after End Select for every child, so content inside matched controls such as
            ' GroupBox or TabItem is reached too.
            ImpostaLingua(ctrl, frm)
        Next

    End Sub
    ''' <summary>
    ''' An explicit path overrides the per-language file. The language itself is always read from
    ''' the first row of the Settings table in settings.xml.
    ''' </summary>
    Public Sub riempiTabLingua(Optional path As String = "")
        Dim lang As String = ""
        Dim xmlSet As New DataSet
        xmlSet.ReadXml(pathSettings & "\settings\settings.xml")
        lang = xmlSet.Tables("Settings").Rows(0)("Language")
        If lang IsNot Nothing Then
            If path = "" Then
                path = pathSettings & "\lang\" & lang & "\langSettings.csv"
            End If

            ' Columns are created only once. Rows are cleared on each call, so a reload replaces
            ' the old texts rather than adding to them.
            If tabLingua.Columns.Count = 0 Then
                tabLingua.Columns.Add("form")
                tabLingua.Columns.Add("tipo")
                tabLingua.Columns.Add("nome")
                tabLingua.Columns.Add("proprieta")
                tabLingua.Columns.Add("testo")
            End If
            tabLingua.Rows.Clear()
            Dim a As Integer

            ' If the file is absent, the table is left empty and no error is raised.
            If IO.File.Exists(path) Then
                a = FreeFile()
                FileOpen(a, path, OpenMode.Input)
                While Not EOF(a)
                    ' A line with fewer than five fields is skipped. The fields are, in the order
                    ' testo;form;tipo;nome;proprieta, for example
                    ' "Save;Main;Button;btnSave;Content". The text comes first and cannot itself
                    ' contain a semicolon.
                    Dim R() As String = Split(LineInput(a), ";")
                    If R.Length > 4 Then
                        tabLingua.Rows.Add()
                        tabLingua.Rows(tabLingua.Rows.Count - 1)("testo") = R(0)
                        tabLingua.Rows(tabLingua.Rows.Count - 1)("form") = R(1)
                        tabLingua.Rows(tabLingua.Rows.Count - 1)("tipo") = R(2)
                        tabLingua.Rows(tabLingua.Rows.Count - 1)("nome") = R(3)
                        tabLingua.Rows(tabLingua.Rows.Count - 1)("proprieta") = R(4)
                    End If
                End While
                FileClose(a)
            End If
        End If 'test language
    End Sub
    ''' <summary>
    ''' Same loading pattern as riempiTabLingua, with three columns: Text, ID and Notes.
    ''' </summary>
    Public Sub riempiTabLinguaMessaggi(Optional path As String = "")
        Dim lang As String = ""
        Dim xmlSet As New DataSet
        xmlSet.ReadXml(pathSettings & "\settings\settings.xml")
        lang = xmlSet.Tables("Settings").Rows(0)("Language")
        If lang IsNot Nothing Then
            If path = "" Then
                path = pathSettings & "\lang\" & lang & "\langSettingsMess.csv"
            End If
            If tabLinguaMessaggi.Columns.Count = 0 Then
                tabLinguaMessaggi.Columns.Add("Text")
                tabLinguaMessaggi.Columns.Add("ID")
                tabLinguaMessaggi.Columns.Add("Notes")
            End If

            tabLinguaMessaggi.Rows.Clear()
            Dim a As Integer
            If IO.File.Exists(path) Then
                a = FreeFile()
                FileOpen(a, path, OpenMode.Input)
                While Not EOF(a)
                    ' Message lines are Text;ID;Notes; a line with fewer fields is skipped.
                    Dim R() As String = Split(LineInput(a), ";")
                    If R.Length > 2 Then
                        tabLinguaMessaggi.Rows.Add()
                        tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1)("Text") = R(0)
                        tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1)("ID") = R(1)
                        tabLinguaMessaggi.Rows(tabLinguaMessaggi.Rows.Count - 1)("Notes") = R(2)
                    End If
                End While
                FileClose(a)
            End If
        End If 'test language
    End Sub

    ''' <summary>
    ''' The ID column holds strings, so r("ID") = codice is a late-bound comparison against the
    ''' integer. The first matching row wins. An unknown ID, or a missing file, gives the fixed text
    ''' "language missing".
    ''' </summary>
    Public Function MLingua(ByVal codice As Integer, Optional originalText As String = "") As String
        If tabLinguaMessaggi.Rows.Count = 0 Then riempiTabLinguaMessaggi()
        For Each r As DataRow In tabLinguaMessaggi.Rows
            If r("ID") = codice Then
                Return r("Text")
            End If
        Next
        Return "language missing"
    End Function
    ''' <summary>
    ''' settings.xml is read on every call, even once the help table is loaded, because the language
    ''' is also needed to build the PDF path.
    ''' </summary>
    Public Sub OpenHelp(id As Long)


        Dim lang As String = ""
        Dim xmlSet As New DataSet
        xmlSet.ReadXml(pathSettings & "\settings\settings.xml")
        lang = xmlSet.Tables("Settings").Rows(0)("Language")
        ' The help table is loaded only once, from lines of the form ID;Pag that have at least two
        ' fields.
        If tabLinguaHelp.Rows.Count = 0 Then
            If lang IsNot Nothing Then
                Dim path As String = pathSettings & "\lang\" & lang & "\HelpSettings.csv"
                If tabLinguaHelp.Columns.Count = 0 Then
                    tabLinguaHelp.Columns.Add("ID")
                    tabLinguaHelp.Columns.Add("Pag")
                End If

                tabLinguaHelp.Rows.Clear()
                Dim a As Integer
                If IO.File.Exists(path) Then
                    a = FreeFile()
                    FileOpen(a, path, OpenMode.Input)
                    While Not EOF(a)
                        Dim R() As String = Split(LineInput(a), ";")
                        If R.Length > 1 Then
                            tabLinguaHelp.Rows.Add()
                            tabLinguaHelp.Rows(tabLinguaHelp.Rows.Count - 1)("ID") = R(0)
                            tabLinguaHelp.Rows(tabLinguaHelp.Rows.Count - 1)("Pag") = R(1)
                        End If
                    End While
                    FileClose(a)
                End If
            End If
        End If 'test language

        ' If no row matches the ID, pag stays 0 and that value is passed as the page.
        Dim pag As Long


        For Each r As DataRow In tabLinguaHelp.Rows
            If r("ID") = id Then
                pag = r("Pag")
                Exit For
            End If
        Next


        Dim pathHelp As String = pathSettings & "\lang\" & lang & "\Help.pdf"


        ' Starts the PDF viewer with an open-parameters string asking for the page and the
        ' bookmarks pane, for example page=12&pagemode=bookmarks.
        System.Diagnostics.Process.Start("acrord32.exe", "/A ""page=" & pag & "&pagemode=bookmarks"" """ & pathHelp & """")

    End Sub
End Module

End Namespace
