Imports System
Imports System.IO
Imports System.Data
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Input
Imports _0_WPFLibrary.CaricaESalva
Imports _0_WPFLibrary.TrasformGeo
Imports VStudioClass.EnumClass
Imports System.Threading
Imports System.Windows.Threading
Imports System.Windows.Controls


''' <summary>
''' A WPF dialog for picking a .VDS file, either from a folder tree with a file list or from a
''' persisted favourites list, that previews the highlighted file on a canvas and hands the chosen
''' path back through FileToLoad. Folders load lazily under drive roots, or under a folder picked
''' with cmdLan, and the tree opens on the default path at startup. Each selection clears the canvas
''' and queues carica on the dispatcher. carica parses the file as a DataSet, rebuilds PassElement
''' objects with their apertures, sizes the canvas and draws them, and abandons the work if
''' _SelectedFile changes while it pumps messages. Favourites are read from preferites.xml on load
''' and written back on closing. Closing also stops outstanding preview threads.
''' </summary>
Public Class OpenSave
    ''' <summary>
    ''' Placeholder child put under every unexpanded folder node so the expander arrow shows;
    ''' folder_Expanded recognises it by reference and swaps it for the real subfolders.
    ''' </summary>
    Dim dummynode As Object = New Object()
    Dim ActualPath As String
    Private _FileToLoad As String
    Private _SelectedPath As String
    Private _SelectedFile As String
    ''' <summary>
    ''' Preview threads started by the selection handlers; each new selection aborts and forgets the
    ''' previous ones, and so does closing.
    ''' </summary>
    Dim threadList As New List(Of Thread)


    ''' <summary>
    ''' Result read by the caller after the window closes: a full file path on open, an empty string
    ''' on cancel, and whatever it held before if the window is closed another way.
    ''' </summary>
    Public Property FileToLoad
        Get
            Return _FileToLoad
        End Get

        Set(ByVal value)
            _FileToLoad = value
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Try
            ' Set here and reset to False in Window_Closing, so it stays True only while this
            ' dialog is open.
            IgnoraTrasparenza = True

            GeneraFileLingua(Me, Me.Title)
            ImpostaLingua(Me, Me.Title)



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



            ' One root node per logical drive; Header and Tag both hold the drive string, and the
            ' dummy child defers reading its folders until first expansion.
            For Each s As String In Directory.GetLogicalDrives()

                Dim item As TreeViewItem = New TreeViewItem()
                item.Header = s
                item.Tag = s
                item.FontWeight = FontWeights.Normal
                item.Items.Add(dummynode)
                AddHandler item.Expanded, AddressOf folder_Expanded
                TreeView1.Items.Add(item)
            Next

            txtFilesPath.Text = VSettings.DefaultPasspartoutPath


            'espando l'albero sui path impostati
            Try
                ' Opening the tree on the default path can fail on a missing drive or folder; that
                ' is ignored and the tree just stays collapsed.
                ExpandTree()
            Catch ex As Exception
            End Try


            Try
                Dim df As New DirectoryInfo(txtFilesPath.Text)

                Dim fls() As FileInfo = df.GetFiles()
                Dim fl As FileInfo
                lbxFiles.Items.Clear()
                For Each fl In fls
                    ' Only .VDS files are listed; the comparison upper-cases the extension, so
                    ' ".vds" matches too.
                    If fl.Extension.ToUpper = ".VDS" Then
                        lbxFiles.Items.Add(fl.Name)
                    End If
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try


            ' Under a debugger, settings live three folders above the executable's folder, in
            ' VirtualApplicationPath; otherwise they sit beside the executable. Window_Closing
            ' repeats the same rule so favourites are written where they were read.
            If System.Diagnostics.Debugger.IsAttached = True Then
                PathSettings = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                PathSettings += "\VirtualApplicationPath"
            Else
                PathSettings = My.Application.Info.DirectoryPath

            End If

            'leggo il file dei preferiti

            Try
                ' Each row of the first table contributes its "path" value as one favourite; a
                ' missing or unreadable file just leaves the list empty.
                Dim DS As New DataSet
                DS.ReadXmlSchema(PathSettings + "\preferites.xml")
                DS.ReadXml(PathSettings + "\preferites.xml")


                For Each row As DataRow In DS.Tables(0).Rows
                    lbxPreferites.Items.Add(row("path"))
                Next row


            Catch ex As Exception

            End Try

            ' Changing the width after the tree has been expanded raises SizeChanged, so
            ' Window_SizeChanged scrolls the selected node into view.
            Me.Width += 1
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Builds the full path of the selected node by walking up to the root and prepending each
    ''' header, then lists that folder's .VDS files.
    ''' </summary>
    Private Sub TreeView1_SelectedItemChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles TreeView1.SelectedItemChanged

        Dim item As TreeViewItem = CType(CType(sender, TreeView).SelectedItem, TreeViewItem)

        If Not (item Is Nothing) Then
            SelectedPath = ""

            Dim tmp As String = ""
            Dim s As String = ""

            ' Trace for C:\ > Users > Docs: "Docs\", then "Users\" & "\" & "Docs\", then the root
            ' header contains "\" so s resets and the result is "C:\Users\\Docs\"; the text box
            ' gets the doubled backslash collapsed to "C:\Users\Docs\".
            Do
                tmp = item.Header.ToString

                If tmp.Contains("\") Then
                    s = ""
                End If

                If Not tmp.EndsWith("\") Then
                    tmp = tmp & "\"
                End If

                SelectedPath = tmp & s & SelectedPath

                'Controllo se sono arrivato al ROOT
                If item.Parent.GetType.Equals(GetType(TreeView)) Then Exit Do

                ' Root nodes have the TreeView itself as Parent, which ends the loop above before
                ' this cast is reached.
                item = item.Parent
                s = "\"
            Loop

            ActualPath = SelectedPath

            txtFilesPath.Text = SelectedPath.Replace("\\", "\")


            Dim dr As New DirectoryInfo(SelectedPath)

            Try
                Dim fls() As FileInfo = dr.GetFiles()
                Dim fl As FileInfo
                lbxFiles.Items.Clear()
                For Each fl In fls
                    If fl.Extension.ToUpper = ".VDS" Then
                        lbxFiles.Items.Add(fl.Name)
                    End If
                Next

            Catch ex As Exception
                MsgBox(ex.Message)

            End Try

        End If


    End Sub

    ''' <summary>
    ''' Fills a node on first expansion only: the single dummy child shows it has not been read yet.
    ''' Tag holds the full folder path and Header only its last segment.
    ''' </summary>
    Private Sub folder_Expanded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim item As TreeViewItem = CType(sender, TreeViewItem)
        If (item.Items.Count = 1) AndAlso (item.Items(0) Is dummynode) Then
            item.Items.Clear()

            Try
                Dim s As String
                ' A folder that cannot be read, for example because access is denied, ends up with
                ' no children, and the exception is swallowed.
                For Each s In Directory.GetDirectories(item.Tag.ToString)
                    Dim subitem As TreeViewItem = New TreeViewItem()
                    subitem.Header = s.Substring(s.LastIndexOf("\") + 1)
                    subitem.Tag = s
                    subitem.FontWeight = FontWeights.Normal
                    subitem.Items.Add(dummynode)
                    AddHandler subitem.Expanded, AddressOf folder_Expanded
                    item.Items.Add(subitem)
                Next
            Catch ex As Exception
            End Try

        End If
    End Sub

    Public Property SelectedPath As String

        Get
            Return _SelectedPath
        End Get

        Set(ByVal value As String)
            _SelectedPath = value
        End Set


    End Property

    ''' <summary>
    ''' Clears the preview, aborts the previous preview threads, records the newly selected file and
    ''' starts a new thread whose only job is to marshal carica back onto the UI dispatcher.
    ''' </summary>
    Private Sub lbxFiles_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxFiles.SelectionChanged

        canvasPrev.Children.Clear()

        For Each thread In threadList
            Try
                thread.Abort()
            Catch ex As Exception

            End Try

        Next
        threadList.Clear()

        ' When the selection becomes empty (filtering or deletion), the path ends in a backslash,
        ' File.Exists fails in carica and the canvas simply stays cleared.
        _SelectedFile = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        Dim oThread = New Thread(AddressOf DoCarica) 'Creo un delegate ad un metodo
        threadList.Add(oThread)
        oThread.Start() 'Avvio il thread

        ' Pumps pending higher-priority dispatcher work so the cleared canvas is rendered before
        ' the background-priority load runs.
        DoEvents(Me.Dispatcher)

    End Sub

    ''' <summary>
    ''' Blocks this worker thread until carica has run on the UI thread; an abort from a later
    ''' selection arrives here as ThreadAbortException and is swallowed.
    ''' </summary>
    Private Sub DoCarica()
        Try
            Me.Dispatcher.Invoke(New Action(AddressOf carica), DispatcherPriority.Background)
        Catch ex As System.Threading.ThreadAbortException

        End Try

    End Sub

    ''' <summary>
    ''' Only a double-click that lands on a ListBoxItem opens the file, so double-clicking empty
    ''' space or the scrollbar does nothing.
    ''' </summary>
    Private Sub lbxFiles_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lbxFiles.MouseDoubleClick

        'Prendo la posizione del puntatore del mouse.
        Dim pt As Point = e.GetPosition(lbxFiles)

        'Con Inputhittest riprendo l'elemento che e' stato premuto.
        Dim hitResult As UIElement = lbxFiles.InputHitTest(pt)

        'Risalgo la gerarchia dell'elemento fino al control: se trovo un elemento di tipo ListBoxItem apro il file selezionato.
        While hitResult IsNot lbxFiles
            If TypeOf hitResult Is ListBoxItem Then
                FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                Me.Close()
            End If
            'GetParent mi restituisce l'elemento di un livello superiore di gerarchia rispetto al DependencyObject passato tra parentesi.
            hitResult = VisualTreeHelper.GetParent(hitResult)
        End While

    End Sub

    ''' <summary>
    ''' Same flow as lbxFiles_SelectionChanged, except favourites already store full paths, so the
    ''' item is used as the file path directly.
    ''' </summary>
    Private Sub lbxPreferites_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lbxPreferites.SelectionChanged

        canvasPrev.Children.Clear()

        For Each thread In threadList
            Try
                thread.Abort()
            Catch ex As Exception

            End Try

        Next
        threadList.Clear()

        ' A selection change that leaves nothing selected gives _SelectedFile the value Nothing,
        ' and File.Exists is then False, so nothing is drawn.
        _SelectedFile = lbxPreferites.SelectedItem
        Dim oThread = New Thread(AddressOf DoCarica) 'Creo un delegate ad un metodo
        threadList.Add(oThread)
        oThread.Start() 'Avvio il thread

        DoEvents(Me.Dispatcher)

    End Sub

    Private Sub lbxPreferites_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lbxPreferites.MouseDoubleClick

        'Prendo la posizione del puntatore del mouse.
        Dim pt As Point = e.GetPosition(lbxPreferites)

        'Con Inputhittest riprendo l'elemento che e' stato premuto.
        Dim hitResult As UIElement = lbxPreferites.InputHitTest(pt)

        'Risalgo la gerarchia dell'elemento fino al control: se trovo un elemento di tipo ListBoxItem apro il file selezionato.
        While hitResult IsNot lbxPreferites
            If TypeOf hitResult Is ListBoxItem Then
                FileToLoad = lbxPreferites.SelectedItem
                Me.Close()
            End If
            'GetParent mi restituisce l'elemento di un livello superiore di gerarchia rispetto al DependencyObject passato tra parentesi.
            hitResult = VisualTreeHelper.GetParent(hitResult)
        End While

    End Sub


    ''' <summary>
    ''' Runs on the UI thread and rebuilds the preview from a .VDS file. The "Passepartout" table
    ''' holds the notes, overall width, height and IsBox flag. Every table whose name contains
    ''' "PassElement" becomes a PassElement, with its apertures read from the tables that follow it.
    ''' </summary>
    Private Sub carica()

        ' Snapshot of the file being loaded; later comparisons with _SelectedFile tell whether a
        ' newer selection or closing has replaced it.
        Dim s As String = _SelectedFile

        If File.Exists(s) Then
          Try
            If s <> _SelectedFile Then
                lbxFiles.InvalidateArrange()
                Exit Sub

            End If
            Dim DS As New DataSet
            DS.ReadXmlSchema(s)
            DS.ReadXml(s)

            Try
                ' Files without a notes value, or without the table, show empty notes instead of
                ' failing the load.
                txtNotes.Text = CType(DS.Tables("Passepartout").Rows(0).Item("notes"), String)
            Catch ex As Exception
                txtNotes.Text = ""
            End Try

            ' DoEvents below lets input run during the load, so another selection can overwrite
            ' _SelectedFile; these checks stop drawing the stale file onto the freshly cleared
            ' canvas.
            If s <> _SelectedFile Then
                lbxFiles.InvalidateArrange()
                Exit Sub

            End If

            ' Index of dt within DS.Tables; it is incremented for every table, not only
            ' PassElement ones, so aperture tables can be addressed by position.
            Dim nTab As Integer = 0


            For Each dt As DataTable In DS.Tables
                If s <> _SelectedFile Then
                    lbxFiles.InvalidateArrange()
                    Exit Sub

                End If
                If dt.TableName.Contains("PassElement") Then


                    Dim objPass As New PassElement()


                    objPass.OriginalTopSize = CaricaESalva.ParseXaml(dt.Rows(0).Item("OriginalTopSize"))
                    objPass.OriginalBottomSize = CaricaESalva.ParseXaml(dt.Rows(0).Item("OriginalBottomSize"))
                    objPass.OriginalPosition = CaricaESalva.ParseXaml(dt.Rows(0).Item("OriginalPosition"))
                    objPass.TemplateCode = dt.Rows(0).Item("TemplateCode")
                    objPass.Position = CaricaESalva.ParseXaml(dt.Rows(0).Item("Position"))
                    objPass.Acceleration = dt.Rows(0).Item("Acceleration")
                    objPass.Speed = dt.Rows(0).Item("Speed")
                    objPass.LiftBlade = dt.Rows(0).Item("LiftBlade")
                    objPass.MyType = dt.Rows(0).Item("MyType")
                    objPass.TopBoundsreal = CaricaESalva.ParseXaml(dt.Rows(0).Item("TopBoundsReal"))
                    objPass.bottomBoundsreal = CaricaESalva.ParseXaml(dt.Rows(0).Item("BottomBoundsReal"))

                    Try
                        ' "1;4;7" gives [1, 4, 7]; an empty or non-numeric entry makes CInt throw
                        ' and leaves the groups empty.
                        objPass.Groups = Split(dt.Rows(0).Item("Groups"), ";").ToList.ConvertAll(Function(i) CInt(i))
                    Catch ex As Exception
                        objPass.Groups = New List(Of Integer)
                    End Try


                    If s <> _SelectedFile Then
                        lbxFiles.InvalidateArrange()
                        Exit Sub

                    End If


                    objPass.VMirrored = dt.Rows(0).Item("VMirrored")
                    objPass.OMirrored = dt.Rows(0).Item("OMirrored")


                    Dim nApertures As Integer = dt.Rows(0).Item("NumeroAperture")
                    Dim lstGeo As New List(Of PathGeometry)

                    ' Aperture tables start two positions after the PassElement table: with the
                    ' PassElement at index 1 and NumeroAperture = 3, tables 3, 4 and 5 are read.
                    ' With zero apertures the loop runs no times.
                    For N As Integer = nTab + 2 To nTab + 2 + nApertures - 1
                        Dim objAp As New Apertura
                        Dim dtTemp As DataTable

                        dtTemp = DS.Tables.Item(N)
                        objAp.GeoDraw = CaricaESalva.ParseXaml(dtTemp.Rows(0).Item("GeoDraw"))
                        objAp.GeoDrawVideo = CaricaESalva.ParseXaml(dtTemp.Rows(0).Item("GeoDrawVideo"))

                        With objAp
                            ' Both the working and the on-screen geometries go through
                            ' ToLineSegment before being stored.
                            .GeoDraw.Geometry = ToLineSegment(CType(.GeoDraw.Geometry, PathGeometry))
                            .GeoDrawVideo.Geometry = ToLineSegment(CType(.GeoDrawVideo.Geometry, PathGeometry))
                        End With

                        objAp.Layer = dtTemp.Rows(0).Item("Layer")
                        objAp.CutType = dtTemp.Rows(0).Item("CutType")
                        objAp.UtensileCode = ConvertiToolCode(dtTemp.Rows(0).Item("UtensileCode"))
                        objAp.Number = dtTemp.Rows(0).Item("Number")

                        objPass.Apertures.Add(objAp)
                        ' Only the working geometry (GeoDraw) is passed to CaricaCase.
                        lstGeo.Add(objAp.GeoDraw.Geometry)
                    Next

                    CaricaCase(objPass, DS, lstGeo, dt)

                    ' A single distance of 0 is treated as having no distances at all.
                    If objPass.ObjTemplate.distances.count = 1 AndAlso objPass.ObjTemplate.distances(0) = 0 Then
                        objPass.ObjTemplate.distances.clear
                    End If

                    Dim mTypeOfCuts As New List(Of Short)
                    Dim mTypeOfCutsString As New List(Of String)
                    Dim MTypeOfCutsK As New List(Of TypeOfCut)

                    mTypeOfCuts.Clear()
                    MTypeOfCutsK.Clear()
                    mTypeOfCutsString.Clear()

                    For i As Integer = 0 To objPass.ObjTemplate.pathgeo.count - 1
                        mTypeOfCuts.Add(objPass.Apertures(i).Layer)
                        MTypeOfCutsK.Add(objPass.Apertures(i).CutType)
                        mTypeOfCutsString.Add("")
                    Next

                    canvasPrev.InvalidateArrange()
                    canvasPrev.InvalidateMeasure()
                    canvasPrev.InvalidateVisual()

                    canvasPrev.Height = canvasPrev.ActualHeight
                    canvasPrev.Width = canvasPrev.ActualWidth

                    If s <> _SelectedFile Then
                        lbxFiles.InvalidateArrange()
                        Exit Sub

                    End If

                    ' Commas are turned into periods because Val only reads a period as the
                    ' decimal separator: "1200,5" becomes 1200.5.
                    CalcolaCanvasSize(Val(DS.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", ".")), Val(DS.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", ".")))

                    objPass.Redraw(canvasPrev, Val(DS.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", ".")), Val(DS.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", ".")))

                    Try
                        ' Files without an IsBox value throw here and are drawn without the
                        ' per-aperture colours.
                        If DS.Tables("Passepartout").Rows(0).Item("IsBox") = True Then
                            For Each objAp In objPass.Apertures
                                objAp.RedrawWithColors()
                            Next
                        End If
                    Catch ex As Exception

                    End Try


                    If s <> _SelectedFile Then
                        lbxFiles.InvalidateArrange()
                        Exit Sub

                    End If

                    objPass.Draw(canvasPrev, Val(DS.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", ".")), Val(DS.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", ".")), VSettings.ShowPelLabel)


                    ' Yields so the drawn element is rendered and pending input is handled before
                    ' the next table; this is also where a newer selection can replace
                    ' _SelectedFile.
                    DoEvents(Me.Dispatcher)

                    If s <> _SelectedFile Then
                        lbxFiles.InvalidateArrange()
                        Exit Sub

                    End If

                End If
                nTab += 1
            Next

            ' Runs once all tables have been drawn, so every image on the canvas gets ordered.
            SetZindex()

          Catch ex As Exception
            MsgBox(ex.Message)
          End Try

        End If

    End Sub
    ''' <summary>
    ''' Blocks until the dispatcher reaches Background priority, which means all queued
    ''' higher-priority work such as rendering and input has been handled; the empty handler exists
    ''' only to be queued.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As Dispatcher)
        Try
            dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
        Catch ex As Exception

        End Try

    End Sub

    Private Shared Sub DoEventsHandler()
        ' do nothing
    End Sub

    ''' <summary>
    ''' Scales the preview to fit a 440 by 440 area while keeping the file's aspect ratio: 800 x 600
    ''' gives 440 x 330, 300 x 600 gives 220 x 440, and a square gives 440 x 440.
    ''' </summary>
    Private Sub CalcolaCanvasSize(ByVal w As Double, ByVal h As Double)
        Try
            Dim nW As Single = w
            Dim nH As Single = h
            Dim cH As Integer = 440
            Dim cW As Integer = 440

            If nW > nH Then
                canvasPrev.Width = cW
                canvasPrev.Height = cW * nH / nW
                If canvasPrev.Height >= cH Then
                    canvasPrev.Height = cH
                    canvasPrev.Width = cH * cW / cH
                End If

            End If


            If nW < nH Then
                canvasPrev.Height = cH
                canvasPrev.Width = cH * nW / nH
                If canvasPrev.Width >= cW Then
                    canvasPrev.Width = cW
                    canvasPrev.Height = cW * cH / cW
                End If

            End If


            If nW = nH Then
                canvasPrev.Height = Math.Min(cW, cH)
                canvasPrev.Width = canvasPrev.Height

            End If

            canvasPrev.InvalidateMeasure()
            canvasPrev.InvalidateArrange()
            canvasPrev.InvalidateVisual()

            canvasPrev.InvalidateArrange()
            canvasPrev.InvalidateMeasure()
            canvasPrev.InvalidateVisual()

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' A file list selection wins over a favourites selection; with neither, a localized message is
    ''' shown and the window stays open.
    ''' </summary>
    Private Sub cmdOpen_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click


        If Not lbxFiles.SelectedItem Is Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
        ElseIf Not lbxPreferites.SelectedItem Is Nothing Then
            FileToLoad = lbxPreferites.SelectedItem
        Else
            MsgBox(MLingua(81, "No Selected Item"))
            Exit Sub

        End If

        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' The empty string tells the caller that the dialog was cancelled.
        FileToLoad = ""

        Me.Close()
    End Sub


    Private Sub mnuContextMenu1item1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuContextMenu1item1.Click
        ' Stores the full path with doubled backslashes collapsed; the list does not check for
        ' duplicates.
        lbxPreferites.Items.Add((txtFilesPath.Text & "\" & lbxFiles.SelectedItem).ToString.Replace("\\", "\"))
    End Sub

    Private Sub mnuContextMenu1item2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuContextMenu1item2.Click
        lbxPreferites.Items.Remove(lbxPreferites.SelectedItem)

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If System.Diagnostics.Debugger.IsAttached = True Then
            PathSettings = System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            PathSettings += "\VirtualApplicationPath"
        Else
            PathSettings = My.Application.Info.DirectoryPath

        End If

        'salvo i preferiti
        Dim dtToPref As DataTable = New DataTable()
        dtToPref.TableName = "preferites"
        dtToPref.Columns.Add("path")

        Dim n As Integer = 0


        For Each s As String In lbxPreferites.Items
            ' Rows.Add() appends an empty row and n is its index, so each favourite fills the row
            ' just added.
            dtToPref.Rows.Add()
            dtToPref.Rows(n).Item("path") = s
            n += 1
        Next


        Try
            dtToPref.WriteXml(PathSettings + "\preferites.xml")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' Emptying the field makes any carica still in progress see a mismatch at its next check
        ' and stop.
        _SelectedFile = ""
        For Each thread In threadList
            Try
                thread.Abort()
            Catch ex As Exception

            End Try

        Next
        threadList.Clear()

        IgnoraTrasparenza = False

    End Sub

    Private Sub lbxFiles_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lbxFiles.KeyDown
        If e.Key = Key.Enter AndAlso lbxFiles.SelectedItem IsNot Nothing Then
            FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
            Me.Close()
        End If
    End Sub

    Private Sub lbxPreferites_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles lbxPreferites.KeyDown

        ' Unlike the file list, no selection check is made, so Enter with nothing selected closes
        ' with FileToLoad set to Nothing.
        If e.Key = Key.Enter Then
            FileToLoad = lbxPreferites.SelectedItem
            Me.Close()
        End If
    End Sub

    Private Sub canvasPrev_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles canvasPrev.MouseLeftButtonDown
        ' A double-click on the preview opens the file that is being previewed, using the same
        ' precedence as cmdOpen_Click.
        If (e.ClickCount >= 2) Then
            If e.LeftButton = MouseButtonState.Pressed Then

                If Not lbxFiles.SelectedItem Is Nothing Then
                    FileToLoad = txtFilesPath.Text & "\" & lbxFiles.SelectedItem
                ElseIf Not lbxPreferites.SelectedItem Is Nothing Then
                    FileToLoad = lbxPreferites.SelectedItem
                Else
                    MsgBox(MLingua(81, "No Selected Item"))
                    Exit Sub

                End If

                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scrolls the tree so the selected folder is visible: BringIntoView, then one page down and
    ''' one line up on the tree's inner ScrollViewer. With no selected node, the call throws and the
    ''' handler does nothing.
    ''' </summary>
    Private Sub Window_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Try
            TreeView1.SelectedItem.bringintoview()
            Dim myView As ScrollViewer
            myView = GetScrollViewer(TreeView1)
            myView.PageDown()
            myView.LineUp()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree that returns the first ScrollViewer found, or Nothing
    ''' if there is none.
    ''' </summary>
    Public Shared Function GetScrollViewer(o As DependencyObject) As DependencyObject
        If TypeOf o Is ScrollViewer Then Return o
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(o) - 1
            Dim child As DependencyObject = GetScrollViewer(VisualTreeHelper.GetChild(o, i))
            If child IsNot Nothing Then Return child
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Shared between ExpandTree and Ricorsiva: the split target path, and the index of the next
    ''' segment to match.
    ''' </summary>
    Dim ParsePath As String()
    Dim i As Integer = 0
    ''' <summary>
    ''' Opens the tree along txtFilesPath: "D:\Work\Frames" splits into "D:", "Work" and "Frames",
    ''' and the root whose header equals "D:\" is expanded first.
    ''' </summary>
    Private Sub ExpandTree()
        i = 0
        ParsePath = txtFilesPath.Text.Split("\")

        For Each tvi As TreeViewItem In TreeView1.Items
            If tvi.Header.ToString.ToUpper = ParsePath(0).ToUpper & "\" Then
                i += 1
                ' Setting IsExpanded raises Expanded, so folder_Expanded replaces the dummy with
                ' real subfolders before Ricorsiva walks them.
                tvi.IsExpanded = True
                Ricorsiva(tvi)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Expands the child whose header matches the next path segment, ignoring case, and selects it
    ''' when it is the last segment. Selecting raises SelectedItemChanged, which refreshes the file
    ''' list. A trailing backslash leaves an empty last segment, so nothing is selected.
    ''' </summary>
    Private Sub Ricorsiva(nodo As TreeViewItem)
        For Each tvi As TreeViewItem In nodo.Items
            If i < ParsePath.Count AndAlso tvi.Header.ToString.ToUpper = ParsePath(i).ToUpper Then
                i += 1
                tvi.IsExpanded = True
                If i = ParsePath.Count Then
                    tvi.IsSelected = True
                End If
                Ricorsiva(tvi)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Orders the preview images by the area of their drawing bounds, largest first, and gives the
    ''' largest ZIndex 0, so smaller shapes stay drawn above larger ones.
    ''' </summary>
    Private Sub SetZindex()
        Dim listapathsort As New List(Of Image)
        Dim co As Integer

        listapathsort.Clear()

        'carico la lista con gli elementi image presenti in canvasPrev
        For Each Item As Object In canvasPrev.Children
            If TypeOf (Item) Is System.Windows.Controls.Image Then
                listapathsort.Add(Item)
            End If
        Next

        listapathsort.Sort(Function(ui1 As UIElement, ui2 As UIElement) (FunzioniGrafiche.DrGr(ui1).Bounds.Width * FunzioniGrafiche.DrGr(ui1).Bounds.Height).CompareTo(FunzioniGrafiche.DrGr(ui2).Bounds.Width * FunzioniGrafiche.DrGr(ui2).Bounds.Height))
        listapathsort.Reverse()

        co = 0
        For Each Item As UIElement In listapathsort
            Panel.SetZIndex(Item, co)
            co += 1
        Next

    End Sub

    ''' <summary>
    ''' Replaces the whole tree with a single root for a folder chosen in a dialog, such as a
    ''' network location, and lists its .VDS files.
    ''' </summary>
    Private Sub cmdLan_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdLan.Click
        Dim ChsDrv As New List(Of String)

        Dim fd As New System.Windows.Forms.FolderBrowserDialog
        fd.ShowDialog()

        ChsDrv.Add(fd.SelectedPath)

        ' Cancelling the dialog leaves SelectedPath empty, so the tree and the file list are left
        ' as they were.
        If ChsDrv(0) <> "" Then
            TreeView1.Items.Clear()
            For Each s As String In ChsDrv
                Dim item As TreeViewItem = New TreeViewItem()
                item.Header = s
                item.Tag = s
                item.FontWeight = FontWeights.Normal
                item.Items.Add(dummynode)
                AddHandler item.Expanded, AddressOf folder_Expanded
                TreeView1.Items.Add(item)
            Next

            txtFilesPath.Text = ChsDrv(0)


            'espando l'albero sui path impostati
            Try
                ExpandTree()
            Catch ex As Exception
            End Try


            Dim df As New DirectoryInfo(txtFilesPath.Text)

            Dim fls() As FileInfo = df.GetFiles()
            Dim fl As FileInfo
            lbxFiles.Items.Clear()
            For Each fl In fls
                If fl.Extension.ToUpper = ".VDS" Then
                    lbxFiles.Items.Add(fl.Name)
                End If
            Next


        End If

    End Sub

    Private Sub mnuDelete_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuDelete.Click
        If lbxFiles.SelectedItem Is Nothing Then Exit Sub
        ' Asks for confirmation with a localized Yes/No prompt; the list entry is removed only if
        ' File.Delete succeeded.
        If MsgBox(MLingua(124, "Sicuri di voleri eliminare il file selezioanto dal PC?"), vbQuestion + vbYesNo) = MsgBoxResult.Yes Then
            Try
                File.Delete(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)
                lbxFiles.Items.RemoveAt(lbxFiles.SelectedIndex)
                lbxFiles.SelectedIndex = -1
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Renames by copying to the new name and then deleting the original.
    ''' </summary>
    Private Sub mnuEdit_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles mnuEdit.Click
        If lbxFiles.SelectedItem Is Nothing Then Exit Sub
        Dim f As New frmRenameFile
        ' Drops the last four characters, the ".VDS" extension, so only the base name is offered
        ' for editing.
        f.FileName = lbxFiles.SelectedItem.ToString.Substring(0, lbxFiles.SelectedItem.ToString.Length - 4)
        f.ShowDialog()
        Dim fl As String

        If f.FileName <> "" Then
            fl = f.FileName

            If fl.ToUpper.EndsWith(".VDS") = False Then
                fl += ".VDS"
            End If

            Try
                ' File.Copy without overwrite throws if the target name already exists, so the
                ' original is never deleted in that case.
                File.Copy(txtFilesPath.Text & "\" & lbxFiles.SelectedItem, txtFilesPath.Text & "\" & fl)
                File.Delete(txtFilesPath.Text & "\" & lbxFiles.SelectedItem)
                ' Reuses the tree handler to reload the folder of the selected tree node; the
                ' event arguments are unused there, so Nothing is passed.
                TreeView1_SelectedItemChanged(TreeView1, Nothing)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If

    End Sub

    Private Sub txtFind_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtFind.KeyDown
        If e.Key = Key.Enter Then
            cmdOpen_Click(Me, Nothing)
        End If

    End Sub

    Private Sub txtFind_PreviewKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtFind.PreviewKeyDown
        ' Forwards Up and Down as a synthesized KeyDown on the file list, so arrow keys move
        ' through the filtered files while typing in the search box.
        If e.Key = Key.Down Or e.Key = Key.Up Then
            lbxFiles.Focus()
            lbxFiles.RaiseEvent(New KeyEventArgs(Keyboard.PrimaryDevice, PresentationSource.FromVisual(lbxFiles), 0, e.Key) With {.RoutedEvent = Keyboard.KeyDownEvent})
        End If

    End Sub

    Private Sub txtFind_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtFind.TextChanged
        ' Deferred so the filter uses the text box's settled text; the filter is a
        ' case-insensitive substring match on file names. Selecting index 0 then previews the
        ' first match, and a failure with no matches is ignored.
        Me.Dispatcher.BeginInvoke(New Action(Sub()
                                            lbxFiles.Items.Filter = Function(obj) DirectCast(obj, String).ToUpper.Contains(txtFind.Text.ToUpper)
                                            Try
                                                lbxFiles.SelectedIndex = 0
                                            Catch ex As Exception
                                            End Try

                                        End Sub))

    End Sub
End Class
