Imports System.Data
Imports System.IO
Imports VStudioClass
Imports VStudioWDLL
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Input


Public Class OpenPlt
    ''' <summary>
    ''' Set from updMatW and updMatH only when a file is confirmed with Open or with a double-click
    ''' on a list item; Enter and a double-click on the preview close without setting them.
    ''' </summary>
    Public matWi As Double
    Public matHe As Double
    ''' <summary>
    ''' Placeholder child put under each folder node that has not been read yet, so that the node
    ''' shows an expand arrow; folder_Expanded recognises it by reference.
    ''' </summary>
    Dim dummynode As Object = New Object

#Region "Private Variable"
    Private ActualPath As String
#End Region

#Region "Public Variable"
    Private _FileToLoad As String
    Private _SelectedPath As String
#End Region


    Public Property FileToLoad() As Object
        Get
            Return _FileToLoad
        End Get
        Set(ByVal value As Object)
            _FileToLoad = value
        End Set
    End Property

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try

            Lingua.GeneraFileLingua(Me, Me.Title)
            ImpostaLingua(Me, Me.Title)

            txtFilesPath.Text = LavorazioneShared.VSettings.BoxPath

            ' Each drive node keeps the drive root, such as "C:\", as both Header and Tag;
            ' folder_Expanded reads Tag as the path to list.
            Dim arrDrives As String() = Directory.GetLogicalDrives()
            For Each strDrive As String In arrDrives
                Dim tviDrive As New TreeViewItem()
                tviDrive.Header = strDrive
                tviDrive.Tag = strDrive
                tviDrive.FontWeight = FontWeights.Normal
                tviDrive.Items.Add(dummynode)
                AddHandler tviDrive.Expanded, AddressOf folder_Expanded
                TreeView1.Items.Add(tviDrive)
            Next

            ' A failure while expanding towards the start folder is ignored, so the window still
            ' opens with the drives collapsed.
            Try
                ExpandTree()
            Catch ex As Exception

            End Try

            ' A missing folder throws here. The message is shown, and the favourites below are
            ' still loaded.
            Try
            Dim dir As New DirectoryInfo(txtFilesPath.Text)
            Dim fils As FileInfo() = dir.GetFiles()
            lbxFiles.Items.Clear()
            For Each fil As FileInfo In fils
                If fil.Extension.ToUpper = ".PLT" Then
                    lbxFiles.Items.Add(fil.Name)
                End If
            Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            ' Under the debugger, settings are read from a VirtualApplicationPath folder three
            ' levels above the executable's folder; otherwise from the executable's folder.
            ' Window_Closing repeats this so the favourites are written back to the same file.
            If System.Diagnostics.Debugger.IsAttached Then
                PathSettings = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                PathSettings += "\VirtualApplicationPath"
            Else
                PathSettings = My.Application.Info.DirectoryPath
            End If

            ' A missing or unreadable favourites file is ignored, which leaves the favourites list
            ' empty.
            Try
                Dim db As New DataSet
                db.ReadXmlSchema(PathSettings & "\preferitesPlt.xml")
                db.ReadXml(PathSettings & "\preferitesPlt.xml")

                For Each riga As DataRow In db.Tables(0).Rows
                    lbxPreferites.Items.Add(riga("path"))
                Next


            Catch ex As Exception

            End Try

            ' Changing the width raises SizeChanged, whose handler scrolls the node selected by
            ' ExpandTree into view.
            Me.Width += 1

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the full folder path by walking from the selected node up to the root, then lists
    ''' that folder's .PLT files.
    ''' </summary>
    Private Sub TreeView1_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles TreeView1.SelectedItemChanged

        Dim tv As TreeViewItem = CType(CType(sender, TreeView).SelectedItem, TreeViewItem)
        If tv Is Nothing Then
            Exit Sub
        End If

        SelectedPath = ""
        Dim token As String = ""
        Dim separator As String = ""
        ' Trace for C:\ > Windows > System32: "System32" is taken with no separator, then
        ' "Windows\System32". The drive header "C:\" already contains a backslash, so the
        ' separator is cleared, giving "C:\Windows\System32".
        While True
            token = tv.Header.ToString
            If token.Contains("\") Then
                separator = ""
            End If
            SelectedPath = token + separator + SelectedPath

            ' A drive node's parent is the TreeView itself, which ends the walk.
            If tv.Parent.GetType.Equals(GetType(TreeView)) Then
                Exit While
            Else
                tv = CType(tv.Parent, TreeViewItem)
                separator = "\"
            End If

        End While

        ActualPath = SelectedPath

        Try
            txtFilesPath.Text = SelectedPath
            Dim dir As New DirectoryInfo(SelectedPath)
            Dim fils As FileInfo() = dir.GetFiles()

            lbxFiles.Items.Clear()
            For Each fil As FileInfo In fils
                If fil.Extension.ToUpper = ".PLT" Then
                    lbxFiles.Items.Add(fil.Name)
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

        ' Selecting the first file fires lbxFiles_SelectionChanged, so the preview of that file is
        ' drawn at once.
        Try
            lbxFiles.SelectedIndex = 0
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads a folder's subfolders only on its first expansion. A node whose only child is the
    ''' placeholder has not been read yet; any other node is left as it is.
    ''' </summary>
    Private Sub folder_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim item As TreeViewItem = CType(sender, TreeViewItem)

        If item.Items.Count <> 1 OrElse item.Items(0) IsNot dummynode Then
            Return
        End If

        item.Items.Clear()

        Try

            For Each subDir As String In Directory.GetDirectories(item.Tag.ToString)
                Dim tviSubDir As New TreeViewItem()
                ' The header shows only the last path segment, while Tag keeps the full path for
                ' the next level down.
                tviSubDir.Header = subDir.Substring(subDir.LastIndexOf("\") + 1)
                tviSubDir.Tag = subDir
                tviSubDir.FontWeight = FontWeights.Normal
                tviSubDir.Items.Add(dummynode)
                AddHandler tviSubDir.Expanded, AddressOf folder_Expanded
                item.Items.Add(tviSubDir)
            Next

        Catch ex As Exception

        End Try

    End Sub

    Public Property SelectedPath() As String
        Get
            Return _SelectedPath
        End Get
        Set(ByVal value As String)
            _SelectedPath = value
        End Set
    End Property

    ''' <summary>
    ''' When the list is cleared, SelectedItem is Nothing, so the path ends in a backslash,
    ''' File.Exists is false and Carica draws nothing.
    ''' </summary>
    Private Sub lbxFiles_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxFiles.SelectionChanged

        canvasPrev.Children.Clear()
        Carica(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)

    End Sub

    Private Sub lbxFiles_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick


        If Not IsNumeric(updMatH.Text) Or Not IsNumeric(updMatW.Text) Then
            Exit Sub
        End If

        ' Format rounds the typed value to the settings' number format, and the resulting string
        ' is converted back to Double on assignment.
        matWi = Format(CDbl(updMatW.Text), LavorazioneShared.VSettings.FormatString)
        matHe = Format(CDbl(updMatH.Text), LavorazioneShared.VSettings.FormatString)

        ' Walks up the visual tree from the element under the mouse. Only a double-click that
        ' lands inside a ListBoxItem confirms the file; a double-click on blank space or on the
        ' scrollbar does not.
        Dim container As UIElement = lbxFiles.InputHitTest(e.GetPosition(lbxFiles))

        While container IsNot lbxFiles
            If TypeOf container Is ListBoxItem Then

                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                Me.Close()
                Exit Sub

            End If
            container = VisualTreeHelper.GetParent(container)
        End While


    End Sub

    Private Sub lbxPreferites_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxPreferites.SelectionChanged

        canvasPrev.Children.Clear()
        Carica(lbxPreferites.SelectedItem)

    End Sub

    Private Sub lbxPreferites_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lbxPreferites.MouseDoubleClick

        If Not IsNumeric(updMatH.Text) Or Not IsNumeric(updMatW.Text) Then
            Exit Sub
        End If

        matWi = Format(CDbl(updMatW.Text), LavorazioneShared.VSettings.FormatString)
        matHe = Format(CDbl(updMatH.Text), LavorazioneShared.VSettings.FormatString)

        Dim container As UIElement = lbxPreferites.InputHitTest(e.GetPosition(lbxPreferites))

        While container IsNot lbxPreferites
            If TypeOf container Is ListBoxItem Then

                FileToLoad = lbxPreferites.SelectedItem
                Me.Close()

            End If
            container = VisualTreeHelper.GetParent(container)
        End While


    End Sub

    ''' <summary>
    ''' Reads a PLT file line by line into path figures, one per pen-down run, and draws each figure
    ''' on canvasPrev centred in a square. Parsing errors are shown in a message box and leave the
    ''' preview unchanged.
    ''' </summary>
    Private Sub Carica(ByVal Path As String)

        If File.Exists(Path) Then

            Dim Riga As String
            Dim X As Single, Y As Single, Fin As Integer
            Dim X1 As Single, X2 As Single, Y1 As Single, Y2 As Single
            Dim PrimoX, PrimoY, UltimoX, UltimoY As Single
            Dim handle As Integer
            Dim peg As PathSegmentCollection
            Dim pf As PathFigure
            Dim pfg As PathFigureCollection
            Dim bOpen As Boolean = False

            handle = FreeFile()
            peg = New PathSegmentCollection
            pf = New PathFigure
            pfg = New PathFigureCollection


            ' Parallel to pfg: entry n holds the SP code in effect for figure n, and the drawing
            ' loop reads it by the same index.
            Dim aryTools As New List(Of Integer)
            Dim CodeSP As Integer

            FileOpen(handle, Path, OpenMode.Input, OpenAccess.Default, OpenShare.Default)

            Try
            Do While Not EOF(handle)

                Riga = LineInput(handle).Trim

                ' Any line other than PD ends an open figure. This check runs before SP is parsed,
                ' so an SP line closes the current figure with the previous pen code.
                If Not Riga.StartsWith("PD") And bOpen Then
                    'creo il percorso
                    pf.Segments = peg
                    pfg.Add(pf)
                    aryTools.Add(CodeSP)
                    bOpen = False
                End If

                If Riga.StartsWith("SP") Then
                    ' "SP2;" gives 2, and "SP;" gives 0.
                    CodeSP = CInt(Val(Mid(Riga, 3).Replace(";", "")))
                End If

                If Riga.StartsWith("PU") Then

                    ' For "PU100 200;" the space is at position 6, so X is read from "100 " giving
                    ' 100, and Y from "200", leaving out the final semicolon. Without a space, the
                    ' previous X and Y are reused.
                    Fin = InStr(Riga, " ")
                    If Fin > 0 Then
                        X = Val(Mid(Riga, 3, Fin - 2))
                        Y = Val(Mid(Riga, Fin + 1, Riga.Length - Fin - 1))
                    End If

                    ' 25.4 turns inches into millimetres, with 1000 + RatioPLTUI file units to the
                    ' inch; with RatioPLTUI at 16, 2032 units give 50.8 mm before ConvertUM is
                    ' applied.
                    X1 = CSng(ConvertUM("mm", X * 25.4 / (1000 + LavorazioneShared.VSettings.RatioPLTUI)))
                    Y1 = CSng(ConvertUM("mm", Y * 25.4 / (1000 + LavorazioneShared.VSettings.RatioPLTUI)))

                    PrimoX = X1
                    PrimoY = Y1

                    ' A pen-up starts a new figure at the new point, and the segments collected so
                    ' far have already been stored by the check above.
                    pf = New PathFigure
                    pf.IsClosed = False

                    peg = New PathSegmentCollection

                    peg.Clear()

                    pf.StartPoint = New System.Windows.Point(PrimoX, PrimoY)
                    UltimoX = X1
                    UltimoY = Y1
                End If

                ' PD lines are parsed like PU lines, but a missing space makes Mid throw, so the
                ' Catch below shows the message and abandons the preview.
                If Riga.StartsWith("PD") Then

                    Fin = InStr(Riga, " ")
                    X = Val(Mid(Riga, 3, Fin - 2))
                    Y = Val(Mid(Riga, Fin + 1, Riga.Length - Fin - 1))

                    X2 = CSng(ConvertUM("mm", X * 25.4 / (1000 + LavorazioneShared.VSettings.RatioPLTUI)))
                    Y2 = CSng(ConvertUM("mm", Y * 25.4 / (1000 + LavorazioneShared.VSettings.RatioPLTUI)))

                    ' A pen-down to the current point adds no segment and does not open a figure.
                    If X2 <> X1 Or Y2 <> Y1 Then

                        bOpen = True

                        Dim llg As LineSegment
                        llg = New LineSegment
                        llg.Point = New Point(X2, Y2)

                        UltimoX = Math.Min(UltimoX, X2)
                        UltimoY = Math.Min(UltimoY, Y2)

                        peg.Add(llg)
                        X1 = X2
                        Y1 = Y2
                    End If

                End If

            Loop

            ' Stores the last figure when the file ends while the pen is still down.
            If bOpen Then
                pf.Segments = peg
                pfg.Add(pf)
                aryTools.Add(CodeSP)
                bOpen = False
            End If

            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Sub
            Finally
                FileClose(handle)
            End Try

            ' The combined geometry serves only to measure the bounds of the whole drawing.
            Dim pg As PathGeometry = New PathGeometry
            For intGeo = 0 To pfg.Count - 1
                pg.Figures.Add(pfg(intGeo))
            Next

            ' The preview square is the larger side of the bounds plus 30 percent: bounds of 200
            ' by 100 give 260.
            Dim ImgHtBmp As Double
            If pg.Bounds.Width >= pg.Bounds.Height Then
                ImgHtBmp = pg.Bounds.Width + pg.Bounds.Width * 30 / 100
            Else
                ImgHtBmp = pg.Bounds.Height + pg.Bounds.Height * 30 / 100
            End If

            Dim boxel As System.Windows.Rect = pg.Bounds
            Dim XToMove As Double = FunzioniGrafiche.XVideo((ImgHtBmp - boxel.Width) / 2, canvasPrev, ImgHtBmp)
            Dim YToMove As Double = FunzioniGrafiche.YVideoTop((ImgHtBmp - boxel.Height) / 2, canvasPrev, ImgHtBmp)

            For intGeo = 0 To pfg.Count - 1
                Dim gm As PathGeometry = New PathGeometry()
                gm.Figures.Add(pfg(intGeo))

                ' This reduces to ImgHtBmp / 2 minus the centre of the whole drawing, so every
                ' figure moves by the same amount. With bounds from 10 to 210 and a 260 square,
                ' the shift is 130 - 110 = 20.
                XToMove = ImgHtBmp / 2 - ((boxel.Right + boxel.Left) / 2 - gm.Bounds.Left) - gm.Bounds.Left
                YToMove = ImgHtBmp / 2 - ((boxel.Top + boxel.Bottom) / 2 - gm.Bounds.Bottom) - gm.Bounds.Bottom

                TrasformGeo.AddValToPoint(gm, XToMove, YToMove)

                Dim g As List(Of PathGeometry) = New List(Of PathGeometry)
                g.Add(gm)

                Dim v As New _0_WpfLibrary.V000(g)

                Dim MaxLayer As Integer = GetMaxLayer()

                Dim ary As List(Of Short) = New List(Of Short)
                ary.Add(MaxLayer)
                Dim aryToolPos As List(Of EnumClass.TypeOfCut) = New List(Of EnumClass.TypeOfCut)
                Dim Tool As List(Of String) = New List(Of String)

                ' An SP code of 0, which also covers files with no SP line, gets the default tool
                ' and a normal cut; other codes are mapped to a cut type and that type's default
                ' tool.
                CodeSP = aryTools(intGeo)
                If CodeSP <> 0 Then
                    aryToolPos.Add(ConvertSPCodeInTypeOfCut(CodeSP))
                    Tool.Add(GetToolDefaultPerTipoTaglio(aryToolPos(aryToolPos.Count - 1)))
                Else
                    Tool.Add(GetDefautlToolCode)
                    aryToolPos.Add(TypeOfCut.normalCut)
                End If


                Dim p As New PassElement(v, _
                ary, aryToolPos, Tool, True, Nothing)

                p.Draw(canvasPrev, ImgHtBmp, ImgHtBmp, True)


            Next

        End If

    End Sub

    ''' <summary>
    ''' Needs numeric values in both size boxes. A selection in the file list takes precedence over
    ''' one in the favourites.
    ''' </summary>
    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click

        If Not IsNumeric(updMatH.Text) Or Not IsNumeric(updMatW.Text) Then
            Exit Sub
        End If

        matWi = Format(CDbl(updMatW.Text), LavorazioneShared.VSettings.FormatString)
        matHe = Format(CDbl(updMatH.Text), LavorazioneShared.VSettings.FormatString)

        If Not lbxFiles.SelectedItem Is Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem

        ElseIf Not lbxPreferites.SelectedItem Is Nothing Then
            FileToLoad = lbxPreferites.SelectedItem

        Else
            MsgBox(MLingua(10, "No Selected Item"))
            Exit Sub

        End If

        Me.Close()

    End Sub

    ''' <summary>
    ''' Clears FileToLoad, so the window closes with no path set.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click

        FileToLoad = ""
        Me.Close()

    End Sub

    ''' <summary>
    ''' Adds the selected file's full path to the favourites, with no check for paths already
    ''' listed.
    ''' </summary>
    Private Sub mnuContextMenu1item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuContextMenu1item1.Click

        lbxPreferites.Items.Add(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)

    End Sub

    Private Sub mnuContextMenu1item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuContextMenu1item2.Click

        lbxPreferites.Items.Remove(lbxPreferites.SelectedItem)

    End Sub

    ''' <summary>
    ''' Saves the favourites as a table named preferitesPlt with one path column, the same file and
    ''' column that Window_Loaded reads back.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If System.Diagnostics.Debugger.IsAttached Then
            PathSettings = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            PathSettings += "\VirtualApplicationPath"
        Else
            PathSettings = My.Application.Info.DirectoryPath
        End If

        Dim tmpTable As New DataTable
        tmpTable.TableName = "preferitesPlt"
        tmpTable.Columns.Add("path")

        Dim i As Integer = 0
        For Each str As String In lbxPreferites.Items
            tmpTable.Rows.Add()
            tmpTable.Rows(i)("path") = str
            i += 1
        Next

        Try
            tmpTable.WriteXml(PathSettings & "\preferitesPlt.xml")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Enter confirms the selected file directly, without reading the size boxes.
    ''' </summary>
    Private Sub lbxFiles_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lbxFiles.KeyDown

        If e.Key = Windows.Input.Key.Return AndAlso lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            Me.Close()
        End If

    End Sub

    Private Sub lbxPreferites_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles lbxPreferites.KeyDown

        If e.Key = Windows.Input.Key.Return Then
            FileToLoad = lbxPreferites.SelectedItem
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' ParsePath holds the segments of the start folder, and i counts how many of them the tree has
    ''' matched so far; ExpandTree and Ricorsiva share both fields.
    ''' </summary>
    Dim ParsePath() As String
    Dim i As Integer = 0

    Private Sub ExpandTree()

        ' "C:\Data\Plt" splits into "C:", "Data" and "Plt"; a backslash is appended to the first
        ' segment to match the drive header "C:\".
        ParsePath = txtFilesPath.Text.Split("\")

        For Each nodo As TreeViewItem In TreeView1.Items
            If nodo.Header.ToString.ToUpper = ParsePath(0).ToUpper + "\" Then
                i += 1
                nodo.IsExpanded = True
                Ricorsiva(nodo)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Setting IsExpanded raises Expanded, so folder_Expanded fills the node's children before the
    ''' loop below looks at them. Selecting the node that matches the last segment fires
    ''' TreeView1_SelectedItemChanged, which lists that folder's files.
    ''' </summary>
    Private Sub Ricorsiva(ByVal nodo As TreeViewItem)

        For Each item As TreeViewItem In nodo.Items
            If i < ParsePath.Count Then
                If item.Header.ToString.ToUpper = ParsePath(i).ToUpper Then
                    i += 1
                    item.IsExpanded = True
                    ' A path ending in a backslash has an empty last segment that no header
                    ' matches, so no node is selected.
                    If i = ParsePath.Count Then
                        item.IsSelected = True
                    End If
                    Ricorsiva(item)
                End If

            End If
        Next
  
    End Sub

    ''' <summary>
    ''' Scrolls the selected tree node into view and then shifts the view, so that the node does not
    ''' sit at the edge; errors such as having no selection are ignored.
    ''' </summary>
    Private Sub Window_SizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged

        Try
            TreeView1.SelectedItem.bringintoview()   'let the selected item drop into view
            Dim sv As ScrollViewer = GetScrollViewer(TreeView1)
            sv.PageDown()  'page down
            sv.LineUp()  'if what you want to see is more like half and half

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree that returns the first ScrollViewer found, o itself
    ''' included, or Nothing when there is none.
    ''' </summary>
    Public Shared Function GetScrollViewer(ByVal o As DependencyObject) As DependencyObject

        ' Return the DependencyObject if it is a ScrollViewer
        If TypeOf o Is ScrollViewer Then
            Return o
        End If

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(o) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(o, i)

            Dim result As DependencyObject = GetScrollViewer(child)
            If result Is Nothing Then
                Continue For
            Else
                Return result
            End If
        Next

        Return Nothing

    End Function


    ''' <summary>
    ''' A double-click on the preview confirms the selection in the same order as the Open button,
    ''' but does not check or read the size boxes.
    ''' </summary>
    Private Sub canvasPrev_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canvasPrev.MouseLeftButtonDown


        If e.ClickCount >= 2 AndAlso e.LeftButton = MouseButtonState.Pressed Then
            If Not lbxFiles.SelectedItem Is Nothing Then
                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem

            ElseIf Not lbxPreferites.SelectedItem Is Nothing Then
                FileToLoad = lbxPreferites.SelectedItem

            Else
                MsgBox(MLingua(10, "No Selected Item"))
                Exit Sub

            End If

            Me.Close()

        End If


    End Sub

End Class
