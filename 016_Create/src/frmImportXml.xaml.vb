' Lets the user browse folders, pick a .vxml file and preview it before opening it. A folder tree
' that fills in as nodes expand, together with a path box, drives the file list. Selecting a list
' entry starts a loader thread that hands carica to the dispatcher. carica checks every element
' table, rescales sizes to the configured unit, rebuilds appPass and draws each element on
' canvasPrev. Open, Enter, or a double-click on an item or on the preview stores the path in
' FileToLoad and closes the window. Window_Closing keeps the window open while the previewed file
' is marked invalid.
Imports System.Data
Imports System.IO
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports System.Windows.Markup
Imports _0_WPFLibrary


Partial Public Class frmImportXml

    ''' <summary>
    ''' Placeholder child given to every unopened folder node so the tree shows an expander.
    ''' folder_Expanded recognises it by reference and replaces it with the real subfolders.
    ''' </summary>
    Private dummynode As Object = New Object()
    Private ActualPath As String
    ''' <summary>
    ''' Path chosen by the user, set just before the window closes. cmdCancel clears it, and
    ''' Window_Closing treats an empty value as a plain cancel.
    ''' </summary>
    Private _FileToLoad As String
    Private _SelectedPath As String
    ''' <summary>
    ''' Full path of the file being previewed. carica keeps a copy at its start and stops drawing
    ''' once this no longer matches, because a newer selection was made while the dispatcher was
    ''' pumped.
    ''' </summary>
    Private _SelectedFile As String
    ''' <summary>
    ''' Set by carica when a file fails validation or cannot be read. Window_Closing and cmdPrint
    ''' check it.
    ''' </summary>
    Dim Errore As Boolean = False
    Dim appPass As Passepartout
    ''' <summary>
    ''' Count of path segments matched so far, shared by ExpandTree and Ricorsiva across the
    ''' recursion.
    ''' </summary>
    Dim i As Integer = 0
    Dim ParsePath As String()
    ''' <summary>
    ''' Loader threads started by lbxFiles_SelectionChanged. They are aborted on every new selection
    ''' and when the window closes.
    ''' </summary>
    Dim threadList As New List(Of Thread)

    Public Property FileToLoad()
        Get
            Return _FileToLoad
        End Get
        Set(ByVal value)
            _FileToLoad = value
        End Set

    End Property
    Public Property SelectedPath() As String
        Get
            Return _SelectedPath
        End Get
        Set(value As String)
            _SelectedPath = value
        End Set
    End Property
    ' Utilizzo bottoni
    ' 
    ' cmdCancel ESCI DAL BROWSER
    ' cmdOpen CARICA IL FILE SELEZIONATO
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        ' A non-empty FileToLoad whose preview failed validation cancels the close, so an invalid
        ' file cannot be handed back. cmdCancel clears FileToLoad first, so cancelling always
        ' closes.
        If Errore = True And FileToLoad <> "" Then
                e.Cancel = True
            Else
                _SelectedFile = ""
                For Each t As Thread In threadList
                    Try
                        t.Abort()
                    Catch ex As Exception

                    End Try
                Next
                threadList.Clear()
            End If

    End Sub


    ''' <summary>
    ''' Any exception here ends setup silently. A missing default folder just leaves the list empty.
    ''' </summary>
    Private Sub frmImportXml_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            GeneraFileLingua(Me, Me.Title)
            ImpostaLingua(Me, Me.Title)

            ' A theme not listed here leaves the preview background as it is.
            Select Case VSettings.ColorTheme.ToUpper
                Case "RED"
                    canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
                Case "GREEN"
                    canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
                Case "BLUE"
                    canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
                Case "YELLOW"
                    canvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFE0B509"))
                Case "WHITE"
                    canvasPrev.Background = New SolidColorBrush(Colors.White)
            End Select
            ' Each logical drive becomes a root node whose header and tag are the drive root, such
            ' as "C:\". ExpandTree relies on that form when it matches the first path segment.
            Dim drives As String() = Directory.GetLogicalDrives()
            For Each s_drive As String In drives
                ' Create a new item for it.
                Dim item As New TreeViewItem()
                ' Set the header, tag and font.
                item.Header = s_drive
                item.Tag = s_drive
                item.FontWeight = FontWeights.Normal
                ' Add a dummy item.
                item.Items.Add(dummynode)
                ' Handle expansion.
                AddHandler item.Expanded, AddressOf folder_Expanded
                ' Add it to the main tree-view.
                TreeView1.Items.Add(item)
            Next s_drive

            ' The default .vxml folder is preferred, with the general default path as the
            ' fallback.
            If VSettings.VXMLDefaultPAth <> "" Then
                txtFilesPath.Text = VSettings.VXMLDefaultPAth
            Else
                txtFilesPath.Text = VSettings.DefaultPasspartoutPath
            End If


            ' Failures while expanding toward the path are ignored, so the file list below still
            ' loads.
            Try
                ExpandTree()
            Catch ex As Exception

            End Try

            Dim d As New DirectoryInfo(txtFilesPath.Text)
            Dim Files As FileInfo() = d.GetFiles()
            Dim file As FileInfo
            lbxFiles.Items.Clear()
            For Each file In Files
                If file.Extension.ToUpper = ".VXML" Then
                    lbxFiles.Items.Add(file.Name)
                End If
            Next
            ' Changing the width by one raises SizeChanged, which scrolls the tree so the node
            ' selected by ExpandTree is in view.
            Width += 1
            DisegnaCornice()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the full folder path by walking from the selected node up to the tree root,
    ''' prefixing each header.
    ''' </summary>
    Private Sub TreeView1_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object)) Handles TreeView1.SelectedItemChanged
        Dim tvi As TreeViewItem = DirectCast(DirectCast(sender, TreeView).SelectedItem, TreeViewItem)
        If tvi Is Nothing Then Exit Sub

         _SelectedPath = ""
        Dim tempHeader As String = ""
        Dim temp As String = ""
        ' Example: a node "Jobs" under "Data" under "C:\" gives "Jobs\", then "Data\\Jobs\", then
        ' "C:\Data\\Jobs\". A header that already holds "\" (a drive or a path root) resets temp,
        ' so no extra separator goes after it.
        Do
            tempHeader = tvi.Header.ToString
            If tempHeader.Contains("\") Then
                temp = ""
            End If
            If Not tempHeader.EndsWith("\") Then
                tempHeader = tempHeader & "\"
            End If

            _SelectedPath = tempHeader & temp & _SelectedPath
            ' The loop stops at a root node, whose Parent is the TreeView itself.
            If tvi.Parent.GetType.Equals(GetType(TreeView)) Then Exit Do
            tvi = DirectCast(tvi.Parent, TreeViewItem)
            temp = "\"

        Loop
        ActualPath = _SelectedPath
        ' Doubled separators are collapsed for display. A leading "\\" of a network path collapses
        ' too, so one "\" is put back in front.
        txtFilesPath.Text = If(_SelectedPath.StartsWith("\\"), "\", "") & _SelectedPath.Replace("\\", "\")
        Dim d As New DirectoryInfo(_SelectedPath)
        Dim Files As FileInfo()
        Try
            Files = d.GetFiles()
            Dim file As FileInfo
            lbxFiles.Items.Clear()
            For Each file In Files
                If file.Extension.ToUpper = ".VXML" Then
                    lbxFiles.Items.Add(file.Name)
                End If

            Next
        Catch ex As Exception
            ' An unreadable folder shows its error and leaves the previous list in place.
            MsgBox(ex.Message)
            Exit Sub
        End Try
    End Sub
    Private Sub folder_Expanded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim item As TreeViewItem = DirectCast(sender, TreeViewItem)

        ' Only a node still holding just the placeholder is filled. Later expansions reuse the
        ' children already loaded.
        If ((item.Items.Count = 1) AndAlso (item.Items(0) Is dummynode)) Then
            ' The placeholder is removed before listing. If the listing fails, for example because
            ' access is denied, the node stays empty.
            item.Items.Clear()

            Try
                ' Get all subdirectories.
                Dim subdirs As String() = Directory.GetDirectories(item.Tag.ToString)


                ' Now loop through them.
                For Each subdir As String In subdirs
                    ' Create a new item.
                    Dim subitem As New TreeViewItem()
                    ' Set header, tag and font.
                    subitem.Header = subdir.Substring(subdir.LastIndexOf("\") + 1)
                    subitem.Tag = subdir
                    subitem.FontWeight = FontWeights.Normal
                    ' Add a dummy item (allowing this one to be expanded).
                    subitem.Items.Add(dummynode)
                    ' Handle expansion.
                    AddHandler subitem.Expanded, AddressOf folder_Expanded

                    ' Add it.
                    item.Items.Add(subitem)
                Next
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Expands and selects the tree nodes along txtFilesPath. Example: "C:\Data\Jobs" splits into
    ''' "C:", "Data" and "Jobs". The drive whose header equals "C:\" is expanded, and Ricorsiva
    ''' matches the rest.
    ''' </summary>
    Private Sub ExpandTree()
        i = 0
        ParsePath = txtFilesPath.Text.Split("\")
        For Each item As TreeViewItem In TreeView1.Items
            If item.Header.ToString.ToUpper = ParsePath(0).ToUpper + "\" Then
                i += 1
                ' Setting IsExpanded raises Expanded, so folder_Expanded fills the children before
                ' Ricorsiva walks them.
                item.IsExpanded = True
                Ricorsiva(item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scans the children of a node for the next unmatched segment, comparing without regard to
    ''' case. It descends into each match.
    ''' </summary>
    Private Sub Ricorsiva(nodo As TreeViewItem)

        For Each item As TreeViewItem In nodo.Items

            If i < ParsePath.Count - 0 Then
                If item.Header.ToString.ToUpper = ParsePath(i).ToUpper Then

                    i += 1
                    item.IsExpanded = True
                    ' The node matching the last segment is selected. That runs
                    ' TreeView1_SelectedItemChanged, which rewrites txtFilesPath and reloads the
                    ' file list. A path ending in "\" leaves an empty last segment, so nothing
                    ' gets selected.
                    If i = ParsePath.Count Then
                        item.IsSelected = True
                    End If
                    Ricorsiva(item)
                Else

                End If
            End If

        Next

    End Sub
    ''' <summary>
    ''' Any preview still in progress is discarded: the canvas is cleared and earlier loader threads
    ''' are aborted before a new one starts.
    ''' </summary>
    Private Sub lbxFiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lbxFiles.SelectionChanged
        canvasPrev.Children.Clear()
        For Each t As Thread In threadList
            Try
                t.Abort()
            Catch ex As Exception

            End Try
        Next
        threadList.Clear()

        ' With no selected item the path names only the folder, so carica finds no file and leaves
        ' the preview blank.
        _SelectedFile = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        Dim myTh As Thread = New Thread(AddressOf DoCarica)
        threadList.Add(myTh)
        myTh.Start()
        ' Pumps the dispatcher so the queued carica call can run and the UI refreshes.
        DoEvents(Me.Dispatcher)
    End Sub
    Private Sub DoCarica()

        Try
            ' Invoke blocks this thread until carica has run on the UI thread at Background
            ' priority. The thread only waits, and an abort during the wait ends it quietly.
            Me.Dispatcher.Invoke(New Action(AddressOf carica), System.Windows.Threading.DispatcherPriority.Background)
        Catch ex As ThreadAbortException
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Expects table 0 to hold the header data (UM, Width, Height, customer and order fields). Each
    ''' later table holds one element in row 0, with Layer, TypeOfCut, ToolCode, Geometry and
    ''' optionally Text.
    ''' </summary>
    Private Sub carica()

        Try


            Errore = False
            Dim pathGO As String = _SelectedFile
            If Not File.Exists(pathGO) Then
                Exit Sub
            End If

            If pathGO <> _SelectedFile Then
                lbxFiles.InvalidateArrange()
                Exit Sub
            End If


            Dim loadDS As New DataSet
            loadDS.ReadXmlSchema(pathGO)
            loadDS.ReadXml(pathGO)


            ' Header fields are reset to "-" first, so a file rejected below does not show data
            ' from the previous preview.
            txtW.Text = "-"
            txtH.Text = "-"
            txtUM.Text = "-"
            txtCustomerID.Text = "-"
            txtCustomerName.Text = "-"
            txtCustomerAddress.Text = "-"
            txtNorder.Text = "-"
            txtDate.Text = "-"
            txtDueDate.Text = "-"
            txtNote.Text = "-"


            ' Every element is validated before anything is drawn. The first failing check shows
            ' its message, sets Errore and stops.
            For i As Integer = 1 To loadDS.Tables.Count - 1
                If VStudioClass.Utility.LayerValido(loadDS.Tables(i).Rows(0).Item("Layer")) = False Then
                    lblAlert.Content = MLingua(136, "Layer non valido")
                    lblAlert.Visibility = Windows.Visibility.Visible
                    imgDanger1.Visibility = Windows.Visibility.Visible
                    imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    Exit Sub

                End If
                If VStudioClass.Utility.LavorazioneValida(loadDS.Tables(i).Rows(0).Item("TypeOfCut")) = False Then
                    lblAlert.Content = MLingua(137, "Tipo lavorazione non valido")
                    lblAlert.Visibility = Windows.Visibility.Visible
                    imgDanger1.Visibility = Windows.Visibility.Visible
                    imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    DisegnaCornice()
                    Exit Sub
                End If
                If VStudioClass.Utility.ToolValido(loadDS.Tables(i).Rows(0).Item("ToolCode"), ListaTool) = False Then
                    lblAlert.Content = MLingua(138, "Untesile non valido")
                    lblAlert.Visibility = Windows.Visibility.Visible
                    imgDanger1.Visibility = Windows.Visibility.Visible
                    imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    DisegnaCornice()
                    Exit Sub
                End If
                If VStudioClass.Utility.ToolELavCongrui(loadDS.Tables(i).Rows(0).Item("ToolCode"), loadDS.Tables(i).Rows(0).Item("TypeOfCut"), ListaTool) = False Then
                    lblAlert.Content = MLingua(139, "Tool e lavorazione non congrui")
                    lblAlert.Visibility = Windows.Visibility.Visible
                    imgDanger1.Visibility = Windows.Visibility.Visible
                    imgDanger2.Visibility = Windows.Visibility.Visible
                    Errore = True
                    DisegnaCornice()
                    Exit Sub
                End If
            Next

            lblAlert.Visibility = Windows.Visibility.Collapsed
            imgDanger1.Visibility = Windows.Visibility.Collapsed
            imgDanger2.Visibility = Windows.Visibility.Collapsed
            ' Factor from the file's unit to the configured unit. Example: a file in INCH shown in
            ' MM gives 25.4, so a width of 20 becomes 508. An unrecognised unit on either side
            ' leaves the factor at 1.
            Dim mult As Double = 1
            If loadDS.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("MM") Then

                If VSettings.UM.ToUpper = "MM" Then mult = 1
                If VSettings.UM.ToUpper = "INCH" Then mult = 1 / 25.4
                If VSettings.UM.ToUpper = "CM" Then mult = 1 / 10

            End If
            If loadDS.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("INCH") Then
                If VSettings.UM.ToUpper = "MM" Then mult = 25.4
                If VSettings.UM.ToUpper = "INCH" Then mult = 1
                If VSettings.UM.ToUpper = "CM" Then mult = 2.54
            End If

            If loadDS.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("CM") Then
                If VSettings.UM.ToUpper = "MM" Then mult = 10
                If VSettings.UM.ToUpper = "INCH" Then mult = 1 / 2.54
                If VSettings.UM.ToUpper = "CM" Then mult = 1
            End If

            ' Val reads the leading number of the stored value. The same factor is passed to
            ' FromStringToGeo below, so the geometry matches these sizes.
            Dim w As Double = Val(loadDS.Tables(0).Rows(0).Item("Width")) * mult
            Dim h As Double = Val(loadDS.Tables(0).Rows(0).Item("Height")) * mult
            'Azzero Appass
            appPass = New Passepartout(w, h)
            'elimino
            appPass.PassElements.Clear()
            txtW.Text = w
            txtH.Text = h
            txtNote.Text = loadDS.Tables(0).Rows(0).Item("Notes")
            txtUM.Text = loadDS.Tables(0).Rows(0).Item("UM")
            txtCustomerID.Text = loadDS.Tables(0).Rows(0).Item("CustomerID")
            txtCustomerName.Text = loadDS.Tables(0).Rows(0).Item("CustomerName")
            txtCustomerAddress.Text = loadDS.Tables(0).Rows(0).Item("Address")
            txtNorder.Text = loadDS.Tables(0).Rows(0).Item("OrderID")
            txtDate.Text = loadDS.Tables(0).Rows(0).Item("OrderDate")
            txtDueDate.Text = loadDS.Tables(0).Rows(0).Item("DueDate")
            txtNote.Text = loadDS.Tables(0).Rows(0).Item("Notes")
            ' The canvas is sized and framed before drawing, and the dispatcher is pumped so the
            ' frame appears while the elements load.
            CalcolaCanvasSize(w, h)
            DisegnaCornice()
            DoEvents(Me.Dispatcher)
            For i As Integer = 1 To loadDS.Tables.Count - 1

                'Disegna con nuova classe
                UNDO = False

                '_______________________________________________________________
                ' DEVO RICOSTRUIRE appPass.PassElements DALLE TABELLE IN loadDS
                '   solo da 1 in poi :: 0 è informazioni aggiuntive
                '_______________________________________________________________


                '___________________________________________________________________________________
                ' Converto la geometria che ho salvato disegnandola, partendo dalla stringa 
                '               default punto=1Mm;
                '___________________________________________________________________________________
                ' Aggiungo l'elemento all'appPass.PassElements
                '___________________________________________________________________________________

                ' "Layer";"TypeOfCut";"ToolCode";"InfoLabel";"Geometry";"OrderID";"Repeat";"P1";"P2";"Width";"Height"
                '  1      0           101          "34a"      geo          1             1        x    y     2000    2000


                '------------------------------------------------------------
                Dim ApertureGeometry As New List(Of PathGeometry)
                ' Each element table is turned into one PassElement holding one aperture path, one
                ' layer, one cut type and one converted tool code.
                ApertureGeometry.Add(TrasformGeo.FromStringToGeo(loadDS.Tables(i).Rows(0).Item("Geometry"), mult))
                Dim V1 As New V000(ApertureGeometry)
                '------------------------------------------------------------


                Dim lay As Integer = loadDS.Tables(i).Rows(0).Item("Layer")

                Dim lay1 As New List(Of Short)
                lay1.Add(lay)
                Dim TypeOfCut As New List(Of VStudioClass.EnumClass.TypeOfCut)
                TypeOfCut.Add(loadDS.Tables(i).Rows(0).Item("TypeOfCut"))

                Dim ToolCode As New List(Of String)
                ToolCode.Add(VStudioClass.Utility.ConvertiToolCode(loadDS.Tables(i).Rows(0).Item("ToolCode")))

                Dim mPassElements As New PassElement(V1, lay1, TypeOfCut, ToolCode)
                Try
                    ' A file without a Text column throws here, and the label is left empty.
                    mPassElements.InfoLabel = loadDS.Tables(i).Rows(0).Item("Text")
                Catch ex As Exception
                    mPassElements.InfoLabel = ""
                End Try

                ' Richiamo il passe' con la chiamata della classe
                canvasPrev.InvalidateArrange()
                canvasPrev.InvalidateMeasure()
                canvasPrev.InvalidateVisual()
                canvasPrev.Height = canvasPrev.ActualHeight
                canvasPrev.Width = canvasPrev.ActualWidth
                ' These repeated checks stop drawing once _SelectedFile has changed. Each DoEvents
                ' lets a new selection arrive in the middle of this loop.
                If pathGO <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Exit Sub
                End If
                CalcolaCanvasSize(w, h)
                If pathGO <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Exit Sub
                End If
                mPassElements.Draw(canvasPrev, w, h, False, True)
                If pathGO <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Exit Sub
                End If
                appPass.PassElements.Add(mPassElements)
                DoEvents(Me.Dispatcher)
                If pathGO <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Exit Sub
                End If
            Next
            ' Stacking is reordered only after every element has been drawn.
            SetZindex()
        Catch ex As Exception
            ' Any read or conversion error marks the file invalid, and the canvas keeps the frame
            ' with the alert shown.
            Errore = True
            lblAlert.Content = MLingua(142, "File non valido")
            lblAlert.Visibility = Windows.Visibility.Visible
            imgDanger1.Visibility = Windows.Visibility.Visible
            imgDanger2.Visibility = Windows.Visibility.Visible
            DisegnaCornice()
            DoEvents(Me.Dispatcher)

        End Try
    End Sub
    ''' <summary>
    ''' Draws a 4-pixel light grey frame from the canvas origin at the current canvas size. Call it
    ''' after CalcolaCanvasSize.
    ''' </summary>
    Private Sub DisegnaCornice()
        Dim myR As New System.Windows.Shapes.Rectangle
        With myR
            .Width = canvasPrev.Width
            .Height = canvasPrev.Height
            .Stroke = New SolidColorBrush(Colors.Gainsboro)
            .StrokeThickness = 4

            canvasPrev.Children.Add(myR)
            Canvas.SetLeft(myR, 0)
            Canvas.SetTop(myR, 0)

        End With

    End Sub
    Private Sub lbxFiles_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick
        ' Walks up the visual tree from the clicked element to the list. Only a click that passes
        ' through a ListBoxItem picks the file, so double-clicks on empty space or the scrollbar
        ' do nothing.
        Dim clickedItem As UIElement = TryCast(lbxFiles.InputHitTest(e.GetPosition(lbxFiles)), UIElement)

        While (clickedItem IsNot lbxFiles)
            If TypeOf clickedItem Is ListBoxItem Then
                _FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                Me.Close()
            End If
            clickedItem = TryCast(VisualTreeHelper.GetParent(clickedItem), UIElement)
        End While

    End Sub

    ''' <summary>
    ''' Queues an empty handler at Background priority and waits for it. Work of higher priority
    ''' (layout, rendering, input) is processed first, so the UI updates in the middle of a method.
    ''' </summary>
    Public Shared Sub DoEvents(dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    Private Shared Sub DoEventsHandler()
    End Sub

    ''' <summary>
    ''' Fits the preview into a 440 by 440 box while keeping the width-to-height ratio. Example: 800
    ''' by 400 gives 440 by 220, 500 by 1000 gives 220 by 440, and equal sides give 440 by 440.
    ''' </summary>
    Private Sub CalcolaCanvasSize(w As Double, h As Double)
        Try
            Dim canvasWidth As Integer
            Dim canvasHeight As Integer

            Dim altezzaPasp As Single = h
            Dim larghezzaPasp As Single = w

            canvasWidth = 440
            canvasHeight = 440

            If larghezzaPasp > altezzaPasp Then
                canvasPrev.Width = (canvasWidth)
                canvasPrev.Height = canvasWidth * altezzaPasp / larghezzaPasp
                If canvasPrev.Height >= canvasHeight Then
                    canvasPrev.Height = canvasHeight
                    canvasPrev.Width = (canvasHeight * canvasWidth) / canvasHeight
                End If
            End If
            If larghezzaPasp < altezzaPasp Then
                canvasPrev.Height = canvasHeight
                canvasPrev.Width = (canvasHeight * larghezzaPasp / altezzaPasp)
                If canvasPrev.Width >= canvasWidth Then
                    canvasPrev.Width = canvasWidth
                    canvasPrev.Height = (canvasWidth * canvasHeight) / canvasWidth
                End If
            End If
            If larghezzaPasp = altezzaPasp Then
                canvasPrev.Height = Math.Min(canvasWidth, canvasHeight)
                canvasPrev.Width = canvasPrev.Height
            End If

            canvasPrev.InvalidateMeasure()
            canvasPrev.InvalidateArrange()
            canvasPrev.InvalidateVisual()
            canvasPrev.InvalidateArrange()
            canvasPrev.InvalidateMeasure()
            canvasPrev.InvalidateVisual()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Without a selection a message is shown and the window stays open. Otherwise Window_Closing
    ''' may still cancel the close if the preview was marked invalid.
    ''' </summary>
    Private Sub cmdOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpen.Click
        If lbxFiles.SelectedItem IsNot Nothing Then
            _FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        Else
            MsgBox(MLingua(81, "No Selected Item"))
            Exit Sub
        End If

        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        _FileToLoad = ""
        Me.Close()
    End Sub

    Private Sub lbxFiles_KeyDown(sender As Object, e As KeyEventArgs) Handles lbxFiles.KeyDown
        If e.Key = Key.Enter AndAlso lbxFiles.SelectedItem IsNot Nothing Then

            _FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' A double-click on the preview opens the selected file, just as cmdOpen does.
    ''' </summary>
    Private Sub canvasPrev_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles canvasPrev.MouseLeftButtonDown
        If e.ClickCount >= 2 AndAlso e.LeftButton = Input.MouseButtonState.Pressed Then
            If lbxFiles.SelectedItem IsNot Nothing Then
                _FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            ElseIf lbxFiles.SelectedItem Is Nothing Then
                MsgBox(MLingua(81, "No Selected Item"))
                Exit Sub
            End If

            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Keeps the selected folder visible after resizing: it is brought into view and the tree's
    ''' scroll viewer is paged down and then stepped up one line. If nothing is selected the error
    ''' is swallowed.
    ''' </summary>
    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            TreeView1.SelectedItem.bringintoview()

            Dim sv As ScrollViewer = GetScrollViewer(TreeView1)
            sv.PageDown()
            sv.LineUp()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree that returns the first ScrollViewer, or Nothing if
    ''' there is none.
    ''' </summary>
    Public Shared Function GetScrollViewer(ByVal o As DependencyObject) As DependencyObject
        If TypeOf o Is ScrollViewer Then
            Return o
        End If

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(o) - 1
            Dim child As DependencyObject = GetScrollViewer(VisualTreeHelper.GetChild(o, i))
            If child IsNot Nothing Then
                Return child
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Orders the drawn images by area, largest first, so larger shapes get lower z-indexes and
    ''' smaller ones stay visible above them. The area comes from the bounds DrGr returns for each
    ''' image.
    ''' </summary>
    Private Sub SetZindex()

        Dim list As New List(Of Image)
        list.Clear()
        For Each ui As Object In canvasPrev.Children
            If TypeOf (ui) Is Image Then
                list.Add(ui)
            End If
        Next

        list.Sort(Function(ui1 As UIElement, ui2 As UIElement) (DrGr(ui1).Bounds.Width * DrGr(ui1).Bounds.Height).CompareTo(DrGr(ui2).Bounds.Width * DrGr(ui2).Bounds.Height))
        list.Reverse()
        Dim i As Integer = 0
        For Each ui As Image In list
            Panel.SetZIndex(ui, i)
            i += 1
        Next

    End Sub
    ''' <summary>
    ''' Replaces the drive roots with a single root for the folder the user picks, such as a network
    ''' share. Cancelling the dialog leaves SelectedPath empty, and the tree is not changed.
    ''' </summary>
    Private Sub cmdLan_Click(sender As Object, e As RoutedEventArgs) Handles cmdLan.Click
        Dim parallPath As New List(Of String)
        Dim fup As New Windows.Forms.FolderBrowserDialog
        fup.ShowDialog()

        parallPath.Add(fup.SelectedPath)
        If parallPath.Item(0) <> "" Then
            TreeView1.Items.Clear()

            For Each s_drive As String In parallPath
                ' Create a new item for it.
                Dim item As New TreeViewItem()
                ' Set the header, tag and font.
                item.Header = s_drive
                item.Tag = s_drive
                item.FontWeight = FontWeights.Normal
                ' Add a dummy item.
                item.Items.Add(dummynode)
                ' Handle expansion.
                AddHandler item.Expanded, AddressOf folder_Expanded
                ' Add it to the main tree-view.
                TreeView1.Items.Add(item)
            Next s_drive

            txtFilesPath.Text = parallPath.Item(0)
            Try
                ExpandTree()
            Catch ex As Exception

            End Try

            Try
                Dim d As New DirectoryInfo(txtFilesPath.Text)
                Dim Files As FileInfo() = d.GetFiles()
                Dim file As FileInfo
                lbxFiles.Items.Clear()
                ' Only files whose extension is .vxml, in any letter case, are listed. A folder
                ' that cannot be read leaves the list empty.
                For Each file In Files
                    If file.Extension.ToUpper = ".VXML" Then
                        lbxFiles.Items.Add(file.Name)
                    End If
                Next
            Catch ex As Exception
                lbxFiles.Items.Clear()
            End Try
        End If

    End Sub

    Private Sub txtFind_KeyDown(sender As Object, e As KeyEventArgs) Handles txtFind.KeyDown
        If e.Key = Key.Enter Then
            cmdOpen_Click(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Up and Down in the search box move focus to the list and re-raise the key there, so arrow
    ''' navigation works directly from the search box.
    ''' </summary>
    Private Sub txtFind_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles txtFind.PreviewKeyDown
        If e.Key = Key.Down Or e.Key = Key.Up Then
            lbxFiles.Focus()
            Dim args = e.Key
            lbxFiles.RaiseEvent(New KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(lbxFiles), 0, args) With {.RoutedEvent = Keyboard.KeyDownEvent})

        End If

    End Sub


    Private Sub txtFind_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFind.TextChanged

        ' Shows only names that contain the search text, ignoring case. An empty search text
        ' matches every name.
        lbxFiles.Items.Filter = Function(obj)
                                    If CStr(obj).ToUpper.Contains(txtFind.Text.ToUpper) Then
                                        Return True
                                    Else
                                        Return False

                                    End If

                                End Function
        Try
            ' Selects the first visible entry, which starts its preview.
            lbxFiles.SelectedIndex = 0
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' The file is moved into the deleted folder of the settings (the one cmdDeleted lists), not
    ''' deleted; with none set, or when that folder is the one shown, into a fixed folder. The list
    ''' entry is removed only after File.Move returns.
    ''' </summary>
    Private Sub mnuDelete_Click(sender As Object, e As RoutedEventArgs) Handles mnuDelete.Click
        If lbxFiles.SelectedItem Is Nothing Then Return

        If MsgBox(MLingua(124, "Sicuri di voleri eliminare il file selezioanto dal PC?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Dim removedPath As String = VSettings.VXMLDeletedDefaultPath
            If removedPath = "" OrElse String.Equals(removedPath.TrimEnd("\"c), txtFilesPath.Text.TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then removedPath = "C:\Temp\aa\removed"
            If Directory.Exists(removedPath) = False Then
                Directory.CreateDirectory(removedPath)
            End If
            ' Any file of the same name already in the target folder is deleted first, since
            ' File.Move fails when the destination exists.
            File.Delete(removedPath & "\" & lbxFiles.SelectedItem)
            File.Move(txtFilesPath.Text & "\" & lbxFiles.SelectedItem, removedPath & "\" & lbxFiles.SelectedItem)

            lbxFiles.Items.RemoveAt(lbxFiles.SelectedIndex)
            ' Clearing the selection runs lbxFiles_SelectionChanged, which clears the preview.
            lbxFiles.SelectedIndex = -1

        End If
    End Sub

    ''' <summary>
    ''' Lists the folder that mnuDelete moves files into. If that setting is empty or unreadable,
    ''' the list ends up empty.
    ''' </summary>
    Private Sub cmdDeleted_Click(sender As Object, e As RoutedEventArgs) Handles cmdDeleted.Click

        txtFilesPath.Text = VSettings.VXMLDeletedDefaultPath
        Try
            ExpandTree()
        Catch ex As Exception

        End Try

        Try
            Dim d As New DirectoryInfo(txtFilesPath.Text)
            Dim Files As FileInfo() = d.GetFiles()
            Dim file As FileInfo
            lbxFiles.Items.Clear()
            For Each file In Files
                If file.Extension.ToUpper = ".VXML" Then
                    lbxFiles.Items.Add(file.Name)
                End If
            Next
        Catch ex As Exception
            lbxFiles.Items.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the union of the bounds of every aperture in appPass. The ±100000000 start values
    ''' are replaced by the first aperture's bounds. With no apertures the rectangle is built from
    ''' those start values.
    ''' </summary>
    Private Function MultiSelectBoundReal() As Rect
        Dim l As Double = 100000000
        Dim r As Double = -100000000
        Dim t As Double = 100000000
        Dim b As Double = -100000000

        For Each pe As PassElement In appPass.PassElements
            For Each a As Apertura In pe.Apertures
                If a.GeoDraw.Geometry.Bounds.Left < l Then
                    l = a.GeoDraw.Geometry.Bounds.Left
                End If
                If a.GeoDraw.Geometry.Bounds.Right > r Then
                    r = a.GeoDraw.Geometry.Bounds.Right
                End If
                If a.GeoDraw.Geometry.Bounds.Top < t Then
                    t = a.GeoDraw.Geometry.Bounds.Top
                End If
                If a.GeoDraw.Geometry.Bounds.Bottom > b Then
                    b = a.GeoDraw.Geometry.Bounds.Bottom
                End If
            Next
        Next

        Dim pt1 As New Point(l, t)
        Dim pt2 As New Point(r, b)

        Return New Rect(pt1, pt2)

    End Function

    Private Sub cmdPrint_Click(sender As Object, e As RoutedEventArgs) Handles cmdPrint.Click
        ' Printing needs a selected file whose preview passed validation.
        If Errore = True OrElse lbxFiles.SelectedIndex = -1 Then Exit Sub
        Dim myPrint As New frmPrintXml

        Dim myRect As Rect = MultiSelectBoundReal()
        ' The margins are distances from the shape bounds to the sheet. Example: a width of 500
        ' and a right bound of 450 give r = 50. b receives the top bound, and t the gap between
        ' the bottom bound and the height.
        myPrint.l = myRect.Left
        myPrint.b = myRect.Top
        myPrint.r = appPass.Width - myRect.Right
        myPrint.t = appPass.Height - myRect.Bottom
        myPrint.title = lbxFiles.SelectedItem

        ' The selected file is copied under a fixed name into the settings folder before the print
        ' form is shown.
        File.Copy(txtFilesPath.Text & "\" & lbxFiles.SelectedItem, PathSettings & "\PrintPass.vxml")
        myPrint.ShowDialog()

    End Sub

End Class
