' A WPF template picker: clicking a template preview stores its code in TemplateScelto and closes
' the window, and the cancel buttons store an empty string instead. The window also closes
' whenever it is deactivated, unless the Exporting flag is raised. A file-based corner tab pages
' through the files of the default corner folder 34 at a time, drawing each one into canvases F001
' to F034 and keeping the file's full path in the canvas Tag. The shared wizard click handler
' returns that path as "F000&&" plus the path. The lazily filled lstFileCornerFMD list is the
' state shared by that tab's paging methods. Two export commands walk the tabs in a fixed order,
' switching tab and pausing before each group so its canvases are laid out, and then either encode
' them as base64 PNGs written to XML or pass them to an export window.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class SceltaTemplate
    Inherits System.Windows.Window

    ''' <summary>
    ''' Every cancel button on every tab shares this handler, and the empty string marks "no
    ''' template chosen" to whoever reads TemplateScelto.
    ''' </summary>
    Private Sub Cancel4_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles _
        Cancel1.Click,
        Cancel2.Click,
        Cancel3.Click,
        Cancel4.Click,
        Cancel5.Click,
        CancelF000.Click
        ' The value is set before Close so the result is already in place when the window's
        ' closing events run.
        TemplateScelto = ""
        Close()
    End Sub

    ''' <summary>
    ''' A tab's content enters the visual tree only when that tab is shown, so each grid's Loaded
    ''' event reapplies the language to the whole window to cover controls that were not there
    ''' before.
    ''' </summary>
    Private Sub TabItemSimple_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdSimple.Loaded
        Lingua.ImpostaLingua(CType(Me, Visual), Me.Title)
    End Sub

    Private Sub TabItemCorner_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdCorner.Loaded
        Lingua.ImpostaLingua(CType(Me, Visual), Me.Title)
    End Sub

    Private Sub TabItemComposite_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdComposite.Loaded
        Lingua.ImpostaLingua(CType(Me, Visual), Me.Title)
    End Sub

    Private Sub TabItemSpecial_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdSPecial.Loaded
        Lingua.ImpostaLingua(CType(Me, Visual), Me.Title)
    End Sub

    Private Sub TabItemWizard_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdWizard.Loaded
        Lingua.ImpostaLingua(CType(Me, Visual), Me.Title)
    End Sub

    ''' <summary>
    ''' Closing on deactivation makes the picker behave like a popup that disappears when the user
    ''' clicks elsewhere.
    ''' </summary>
    Private Sub frmSceltaTemplate_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivated
        Try
            ' cmdPng_Click raises Exporting before opening its modal window; that window
            ' deactivates this one, and without the flag this handler would close the picker
            ' during the export. Any exception from Close here is swallowed.
            If Exporting = False Then Close()
        Catch ex As Exception
        End Try
    End Sub

#Region "SIMPLE"
    ''' <summary>
    ''' Each preview canvas in this region maps to one fixed code equal to its own name, so adding a
    ''' template means adding a canvas and a matching handler.
    ''' </summary>
    Private Sub X012_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X012.MouseLeftButtonDown
        TemplateScelto = "X012"
        ' Marking the event handled stops the mouse-down from bubbling on to parent elements after
        ' the window has already started closing.
        e.Handled = True
        Close()
    End Sub
    Private Sub X013_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X013.MouseLeftButtonDown
        TemplateScelto = "X013"
        e.Handled = True
        Close()
    End Sub
    Private Sub X014_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X014.MouseLeftButtonDown
        TemplateScelto = "X014"
        e.Handled = True
        Close()
    End Sub
    Private Sub X015_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X015.MouseLeftButtonDown
        TemplateScelto = "X015"
        e.Handled = True
        Close()
    End Sub
    Private Sub X016_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X016.MouseLeftButtonDown
        TemplateScelto = "X016"
        e.Handled = True
        Close()
    End Sub
    Private Sub X017_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X017.MouseLeftButtonDown
        TemplateScelto = "X017"
        e.Handled = True
        Close()
    End Sub
    Private Sub X018_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X018.MouseLeftButtonDown
        TemplateScelto = "X018"
        e.Handled = True
        Close()
    End Sub
    Private Sub X019_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X019.MouseLeftButtonDown
        TemplateScelto = "X019"
        e.Handled = True
        Close()
    End Sub
    Private Sub X020_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X020.MouseLeftButtonDown
        TemplateScelto = "X020"
        e.Handled = True
        Close()
    End Sub
    Private Sub X021_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X021.MouseLeftButtonDown
        TemplateScelto = "X021"
        e.Handled = True
        Close()
    End Sub
    Private Sub X022_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X022.MouseLeftButtonDown
        TemplateScelto = "X022"
        e.Handled = True
        Close()
    End Sub
    Private Sub X023_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X023.MouseLeftButtonDown
        TemplateScelto = "X023"
        e.Handled = True
        Close()
    End Sub
    Private Sub X024_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X024.MouseLeftButtonDown
        TemplateScelto = "X024"
        e.Handled = True
        Close()
    End Sub
    Private Sub X025_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X025.MouseLeftButtonDown
        TemplateScelto = "X025"
        e.Handled = True
        Close()
    End Sub
    Private Sub X026_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X026.MouseLeftButtonDown
        TemplateScelto = "X026"
        e.Handled = True
        Close()
    End Sub
    Private Sub X027_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles X027.MouseLeftButtonDown
        TemplateScelto = "X027"
        e.Handled = True
        Close()
    End Sub
#End Region

#Region "CORNER"
    ''' <summary>
    ''' The corner tab has a single clickable preview, using the same set-code, mark-handled, close
    ''' pattern as the other regions.
    ''' </summary>
    Private Sub S010_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles S010.MouseLeftButtonDown
        TemplateScelto = "S010"
        e.Handled = True
        Close()
    End Sub
#End Region

#Region "COMPOSITE"
    ''' <summary>
    ''' Composite previews M014 to M021 follow the same pattern, and each stores its own name as the
    ''' code.
    ''' </summary>
    Private Sub M014_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M014.MouseLeftButtonDown
        TemplateScelto = "M014"
        e.Handled = True
        Close()
    End Sub
    Private Sub M015_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M015.MouseLeftButtonDown
        TemplateScelto = "M015"
        e.Handled = True
        Close()
    End Sub
    Private Sub M016_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M016.MouseLeftButtonDown
        TemplateScelto = "M016"
        e.Handled = True
        Close()
    End Sub
    Private Sub M017_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M017.MouseLeftButtonDown
        TemplateScelto = "M017"
        e.Handled = True
        Close()
    End Sub
    Private Sub M018_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M018.MouseLeftButtonDown
        TemplateScelto = "M018"
        e.Handled = True
        Close()
    End Sub
    Private Sub M019_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M019.MouseLeftButtonDown
        TemplateScelto = "M019"
        e.Handled = True
        Close()
    End Sub
    Private Sub M020_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M020.MouseLeftButtonDown
        TemplateScelto = "M020"
        e.Handled = True
        Close()
    End Sub
    Private Sub M021_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles M021.MouseLeftButtonDown
        TemplateScelto = "M021"
        e.Handled = True
        Close()
    End Sub
#End Region

#Region "SPECIAL"
    ''' <summary>
    ''' Special previews P001 to P015 follow the same pattern, and each stores its own name as the
    ''' code.
    ''' </summary>
    Private Sub P001_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P001.MouseLeftButtonDown
        TemplateScelto = "P001"
        e.Handled = True
        Close()
    End Sub
    Private Sub P002_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P002.MouseLeftButtonDown
        TemplateScelto = "P002"
        e.Handled = True
        Close()
    End Sub
    Private Sub P003_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P003.MouseLeftButtonDown
        TemplateScelto = "P003"
        e.Handled = True
        Close()
    End Sub
    Private Sub P004_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P004.MouseLeftButtonDown
        TemplateScelto = "P004"
        e.Handled = True
        Close()
    End Sub
    Private Sub P005_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P005.MouseLeftButtonDown
        TemplateScelto = "P005"
        e.Handled = True
        Close()
    End Sub
    Private Sub P006_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P006.MouseLeftButtonDown
        TemplateScelto = "P006"
        e.Handled = True
        Close()
    End Sub
    Private Sub P007_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P007.MouseLeftButtonDown
        TemplateScelto = "P007"
        e.Handled = True
        Close()
    End Sub
    Private Sub P008_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P008.MouseLeftButtonDown
        TemplateScelto = "P008"
        e.Handled = True
        Close()
    End Sub
    Private Sub P009_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P009.MouseLeftButtonDown
        TemplateScelto = "P009"
        e.Handled = True
        Close()
    End Sub
    Private Sub P010_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P010.MouseLeftButtonDown
        TemplateScelto = "P010"
        e.Handled = True
        Close()
    End Sub
    Private Sub P011_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P011.MouseLeftButtonDown
        TemplateScelto = "P011"
        e.Handled = True
        Close()
    End Sub
    Private Sub P012_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P012.MouseLeftButtonDown
        TemplateScelto = "P012"
        e.Handled = True
        Close()
    End Sub
    Private Sub P013_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P013.MouseLeftButtonDown
        TemplateScelto = "P013"
        e.Handled = True
        Close()
    End Sub
    Private Sub P014_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P014.MouseLeftButtonDown
        TemplateScelto = "P014"
        e.Handled = True
        Close()
    End Sub
    Private Sub P015_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles P015.MouseLeftButtonDown
        TemplateScelto = "P015"
        e.Handled = True
        Close()
    End Sub
#End Region

#Region "WIZARD"
    ''' <summary>
    ''' A single handler serves all 34 paging slots, because the slot's Tag, not its name,
    ''' identifies which file was clicked.
    ''' </summary>
    Private Sub F000_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles _
        F001.MouseLeftButtonDown,
        F002.MouseLeftButtonDown,
        F003.MouseLeftButtonDown,
        F004.MouseLeftButtonDown,
        F005.MouseLeftButtonDown,
        F006.MouseLeftButtonDown,
        F007.MouseLeftButtonDown,
        F008.MouseLeftButtonDown,
        F009.MouseLeftButtonDown,
        F010.MouseLeftButtonDown,
        F011.MouseLeftButtonDown,
        F012.MouseLeftButtonDown,
        F013.MouseLeftButtonDown,
        F014.MouseLeftButtonDown,
        F015.MouseLeftButtonDown,
        F016.MouseLeftButtonDown,
        F017.MouseLeftButtonDown,
        F018.MouseLeftButtonDown,
        F019.MouseLeftButtonDown,
        F020.MouseLeftButtonDown,
        F021.MouseLeftButtonDown,
        F022.MouseLeftButtonDown,
        F023.MouseLeftButtonDown,
        F024.MouseLeftButtonDown,
        F025.MouseLeftButtonDown,
        F026.MouseLeftButtonDown,
        F027.MouseLeftButtonDown,
        F028.MouseLeftButtonDown,
        F029.MouseLeftButtonDown,
        F030.MouseLeftButtonDown,
        F031.MouseLeftButtonDown,
        F032.MouseLeftButtonDown,
        F033.MouseLeftButtonDown,
        F034.MouseLeftButtonDown
        ' DisegnaCornerFmd clears the Tag of every slot it resets and fills it only for slots
        ' holding a file, so an empty Tag marks an empty slot and the click is ignored without
        ' closing.
        If CType(sender, Canvas).Tag <> "" Then
            ' The result joins the fixed prefix and the file's full path with "&&", for example
            ' "F000&&" followed by the path stored by DisegnaCornerFmd.
            TemplateScelto = "F000&&" & CType(sender, Canvas).Tag
            e.Handled = True
            Close()
        End If
    End Sub

#End Region

#Region "CORNERFMD"
    ''' <summary>
    ''' The file list is built and the first page drawn only the first time the file-based corner
    ''' tab is selected. Later selections reuse the list and keep the current page.
    ''' </summary>
    Private Sub TabControl1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabControl1.SelectionChanged
        ' If the folder is missing or empty the count stays 0, so the fill and first draw are
        ' retried on each later selection of the tab.
        If TabControl1.SelectedItem Is TabItemCornerFMD AndAlso lstFileCornerFMD.Count = 0 Then
            RiempiListaCornerFMD()
            DisegnaCornerFmd(0)
        End If
    End Sub
    ''' <summary>
    ''' This leaves lstFileCornerFMD unchanged when the configured corner folder does not exist.
    ''' </summary>
    Private Sub RiempiListaCornerFMD()
        If IO.Directory.Exists(VariabiliGlobali.VSettings.DefaultCornerPath) Then
            Dim DirCorner As New IO.DirectoryInfo(VariabiliGlobali.VSettings.DefaultCornerPath)
            ' Every file in the folder is taken, whatever its extension, because the pattern is
            ' "*".
            lstFileCornerFMD = DirCorner.GetFiles("*").ToList
            ' The list is sorted by file name with String.CompareTo, so page order follows
            ' culture-sensitive name order, not the order the file system returns.
            lstFileCornerFMD.Sort(Function(UI1 As IO.FileInfo, UI2 As IO.FileInfo) UI1.Name.CompareTo(UI2.Name))
        End If
    End Sub
    ''' <summary>
    ''' Mode 0 shows the first page. Mode 1 moves forward one page from the file in slot F034, and
    ''' mode 2 moves back one page from the file in slot F001. A page is 34 consecutive files placed
    ''' into slots F001 to F034.
    ''' </summary>
    Private Sub DisegnaCornerFmd(ByVal Mode As Integer)
        ' Both paging buttons stay disabled while slots are redrawn, and DoEvents runs once per
        ' slot. This keeps a click from starting a second redraw partway through.
        cmdPgDown.IsEnabled = False
        cmdPgUp.IsEnabled = False
        Dim StartReplay As Integer
        ' A Mode value other than 0, 1 or 2 leaves StartReplay at 0 and shows the first page.
        Select Case Mode
            Case 0
                StartReplay = 0
            Case 1
                ' The file shown last on the page is found by matching its full path against
                ' F034's Tag. Example: if F034 holds the file at index 33, StartReplay becomes 34
                ' and the next page shows indices 34 to 67.
                Dim FCorner = From c In lstFileCornerFMD Where c.FullName = F034.Tag Select c
                If FCorner.Count > 0 Then
                    StartReplay = lstFileCornerFMD.IndexOf(FCorner.First) + 1
                Else
                    ' When F034 is empty, as on a partly filled last page, -34 makes both loops
                    ' below do nothing, so the current page stays on screen.
                    StartReplay = -34
                End If
            Case 2
                Dim FCorner = From c In lstFileCornerFMD Where c.FullName = F001.Tag Select c
                If FCorner.Count > 0 Then
                    ' Going back subtracts one page from the index of the file in F001. Example:
                    ' F001 at index 34 gives 0. On the first page, F001 at index 0 gives -34,
                    ' which fails the range check below, so nothing changes.
                    StartReplay = lstFileCornerFMD.IndexOf(FCorner.First) - 34
                Else
                    StartReplay = -34
                End If
        End Select
        ' Slots are reset only when the new start index points at a real file, so an out-of-range
        ' page request leaves the current slots intact.
        If StartReplay < lstFileCornerFMD.Count And StartReplay >= 0 Then
            For i As Integer = 0 To 33
                ' Every slot is reset to an empty header, an empty Tag, no children and a dark
                ' gray background. On a last page with fewer than 34 files, the unused slots
                ' therefore stay gray and do not respond to clicks.
                GetGroupBox(i Mod 34).Header = ""
                GetGroupBox(i Mod 34).Foreground = New SolidColorBrush(Hex2RGB(colore))
                ' The slot name is "F" plus the slot number padded to three digits: i 0 gives
                ' "00"+"1" → "001", i 33 gives "0034" → "034", and Right keeps the last three
                ' characters.
                Me.FindName("F" & Microsoft.VisualBasic.Right("00" & CStr(i Mod 34 + 1), 3)).tag = ""
                Me.FindName("F" & Microsoft.VisualBasic.Right("00" & CStr(i Mod 34 + 1), 3)).children.clear
                CType(Me.FindName("F" & Microsoft.VisualBasic.Right("00" & CStr(i Mod 34 + 1), 3)), Canvas).Background = New SolidColorBrush(Colors.DarkGray)
            Next
        End If
        ' File index i goes into slot i Mod 34. Example: a page starting at 34 puts file 40 into
        ' slot 40 Mod 34 = 6, which is canvas "F007".
        For i As Integer = StartReplay To StartReplay + 33
            If i < lstFileCornerFMD.Count And i >= 0 Then
                ' The header shows the file name in upper case with its extension text removed, so
                ' "abc.fmd" becomes "ABC". A file with no extension shows its full name in upper
                ' case.
                GetGroupBox(i Mod 34).Header = If(lstFileCornerFMD(i).Extension = "", lstFileCornerFMD(i).Name.ToUpper, lstFileCornerFMD(i).Name.ToUpper.Replace(lstFileCornerFMD(i).Extension.ToUpper, ""))
                ' This Tag is what F000_MouseLeftButtonDown returns and what paging modes 1 and 2
                ' search for, so it must be the exact FullName.
                Me.FindName("F" & Microsoft.VisualBasic.Right("00" & CStr(i Mod 34 + 1), 3)).tag = lstFileCornerFMD(i).FullName
                CType(Me.FindName("F" & Microsoft.VisualBasic.Right("00" & CStr(i Mod 34 + 1), 3)), Canvas).Background = New SolidColorBrush(Hex2RGB(colore))
                Dim _member As Canvas = CType(Me.FindName("F" & Microsoft.VisualBasic.Right("00" & CStr(i Mod 34 + 1), 3)), Canvas)
                ' The corner shape is loaded from the file through the library type, and its
                ' ActualCornerPath is the geometry drawn in the preview.
                Dim rTc As New _0_WPFLibrary.F000(100, 100, 60, 60, 1, lstFileCornerFMD(i).FullName, Nothing)
                Dim TextDrawing As New GeometryDrawing
                ' A clone is shifted so the original stays untouched. The offsets are 15 minus the
                ' bounds' left edge and 24 minus the top edge; for example, a left of 40 and a top
                ' of 10 give offsets of -25 and 14.
                Dim FullCornerPath As PathGeometry = _0_WPFLibrary.TrasformGeo.AddValToPoint(rTc.ActualCornerPath.Clone, 15 - rTc.ActualCornerPath.Bounds.Left, 24 - rTc.ActualCornerPath.Bounds.Top)
                ' The geometry is mapped onto the slot canvas using the same 90 by 108 reference
                ' size later passed to XVideo and YVideoTop.
                TextDrawing.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(FullCornerPath, _member, 90, 108)
                TextDrawing.Pen = New Pen(New SolidColorBrush(Colors.Gainsboro), 3)
                Dim TextImageSource As New DrawingImage
                TextImageSource.Drawing = TextDrawing
                Dim Imag As New Image
                Imag.Source = TextImageSource
                _member.Children.Add(Imag)
                ' A Z-index of 100 keeps the corner outline above the guide lines added next,
                ' which use the default Z-index.
                Panel.SetZIndex(Imag, 100)
                Canvas.SetLeft(Imag, XVideo(15, _member, 90))
                Canvas.SetTop(Imag, YVideoTop(24, _member, 108))
                ' Two guide lines are built: one runs from the path's start point straight up to y
                ' = 1, and one runs from the path's end point across to x = 89.
                Dim PGInd As New PathGeometry
                Dim PFInd As New PathFigure
                PFInd.StartPoint = FullCornerPath.Figures(0).StartPoint
                PFInd.Segments.Add(New LineSegment(New Point(FullCornerPath.Figures(0).StartPoint.X, 1), True))
                PGInd.Figures.Add(PFInd)
                PFInd = New PathFigure
                ' The end point is read from the first figure's last segment, which must be a
                ' LineSegment, otherwise the cast throws InvalidCastException.
                PFInd.StartPoint = CType(FullCornerPath.Figures(0).Segments(FullCornerPath.Figures(0).Segments.Count - 1), LineSegment).Point
                PFInd.Segments.Add(New LineSegment(New Point(89, CType(FullCornerPath.Figures(0).Segments(FullCornerPath.Figures(0).Segments.Count - 1), LineSegment).Point.Y), True))
                PGInd.Figures.Add(PFInd)
                TextDrawing = New GeometryDrawing
                TextDrawing.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(PGInd, _member, 90, 108)
                TextDrawing.Pen = New Pen(New SolidColorBrush(Colors.DarkGray), 3)
                TextImageSource = New DrawingImage
                TextImageSource.Drawing = TextDrawing
                Imag = New Image
                Imag.Source = TextImageSource
                _member.Children.Add(Imag)
                ' The guide image is placed at the path's start X and its end Y, the two points
                ' the guide lines leave from.
                Canvas.SetLeft(Imag, XVideo(FullCornerPath.Figures(0).StartPoint.X, _member, 90))
                Canvas.SetTop(Imag, YVideo(CType(FullCornerPath.Figures(0).Segments(FullCornerPath.Figures(0).Segments.Count - 1), LineSegment).Point.Y, _member, 108))
                ' The dispatcher is pumped once per slot, so each preview shows up as soon as it
                ' is drawn instead of all at once at the end.
                DoEvents(Me.Dispatcher)
            End If
        Next
        cmdPgDown.IsEnabled = True
        cmdPgUp.IsEnabled = True
    End Sub

    ''' <summary>
    ''' The PgUp button calls mode 1, which moves forward from the last slot.
    ''' </summary>
    Private Sub cmdPgUp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPgUp.Click
        DisegnaCornerFmd(1)
    End Sub
    ''' <summary>
    ''' Returns the first GroupBox in grdCorneFMD whose name ends with id + 1 written as text, for
    ''' example id 0 → "1". The integer becomes a string through implicit conversion. Returns
    ''' Nothing when no GroupBox matches.
    ''' </summary>
    Private Function GetGroupBox(ByVal id As Integer) As GroupBox
        For Each el As UIElement In grdCorneFMD.Children
            If el.GetType.Name = "GroupBox" Then
                If CType(el, GroupBox).Name.EndsWith(id + 1) Then
                    Return el
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' The PgDown button calls mode 2, which moves back from the first slot.
    ''' </summary>
    Private Sub cmdPgDown_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPgDown.Click
        DisegnaCornerFmd(2)
    End Sub

#End Region

#Region "ExportTemplates"

    ''' <summary>
    ''' Each group of previews is rendered to a PNG, encoded as base64 and stored with a category
    ''' and a code. The whole list is then written by ExportTemplates.WriteXML. The Simple group is
    ''' rendered from the tab that is current when the button is pressed.
    ''' </summary>
    Private Sub cmdExport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdExport.Click
        Dim PathImage As New Uri(My.Application.Info.DirectoryPath & "\tmptemplate.png", UriKind.Relative)
        Dim alistTemplate As New ExportTemplates
        lblExport.Visibility = Windows.Visibility.Hidden
        imgExport.Visibility = Windows.Visibility.Hidden
        Dim ms As IO.MemoryStream
        ' The loop bounds 11, 25, 21 and 27 fix how many canvases of each prefix are exported.
        ' Each name from "S001" onward must exist as a Canvas, or the cast or the render fails.
        For i As Integer = 1 To 11
            ms = New IO.MemoryStream
            Dim pngEncoder As New PngBitmapEncoder
            Dim _member As FrameworkElement = CType(Me.FindName("S" & Format(i, "000")), Canvas)
            ' ActualWidth and ActualHeight are converted to whole pixels. They are 0 for a canvas
            ' that has not been laid out, and RenderTargetBitmap rejects a zero size, which is why
            ' each group's tab is shown first.
            Dim bmp As New RenderTargetBitmap(_member.ActualWidth,
                                              _member.ActualHeight,
                                              96D, 96D,
                                              PixelFormats.Pbgra32)
            bmp.Render(_member)
            Dim frame As BitmapFrame = BitmapFrame.Create(bmp)
            pngEncoder.Frames.Add(frame)
            pngEncoder.Save(ms)
            Dim tmp As Byte() = ms.ToArray()
            ' A new MemoryStream and encoder are created per canvas, so each entry holds exactly
            ' one single-frame PNG.
            alistTemplate.ListaTemplate.Add(New Template("SIMPLE", "S" & Format(i, "000"), Convert.ToBase64String(tmp)))
        Next
        ' Pumping, sleeping three seconds on the UI thread and pumping again gives the newly
        ' selected tab time to load and lay out before its canvases are rendered. The same
        ' sequence precedes the next two groups.
        TabControl1.SelectedItem = TabItemCorne
        DoEvents(Me.Dispatcher)
        System.Threading.Thread.Sleep(3000)
        DoEvents(Me.Dispatcher)
        For i As Integer = 1 To 25
            ms = New IO.MemoryStream
            Dim pngEncoder As New PngBitmapEncoder
            Dim _member As FrameworkElement = CType(Me.FindName("C" & Format(i, "000")), Canvas)
            Dim bmp As New RenderTargetBitmap(_member.ActualWidth,
                                              _member.ActualHeight,
                                              96D, 96D,
                                              PixelFormats.Pbgra32)
            bmp.Render(_member)
            Dim frame As BitmapFrame = BitmapFrame.Create(bmp)
            pngEncoder.Frames.Add(frame)
            pngEncoder.Save(ms)
            Dim tmp As Byte() = ms.ToArray()
            alistTemplate.ListaTemplate.Add(New Template("CORNERS", "C" & Format(i, "000"), Convert.ToBase64String(tmp)))
        Next
        TabControl1.SelectedItem = TabItemComposite
        DoEvents(Me.Dispatcher)
        System.Threading.Thread.Sleep(3000)
        DoEvents(Me.Dispatcher)
        For i As Integer = 1 To 21
            ms = New IO.MemoryStream
            Dim pngEncoder As New PngBitmapEncoder
            Dim _member As FrameworkElement = CType(Me.FindName("M" & Format(i, "000")), Canvas)
            Dim bmp As New RenderTargetBitmap(_member.ActualWidth,
                                              _member.ActualHeight,
                                              96D, 96D,
                                              PixelFormats.Pbgra32)
            bmp.Render(_member)
            Dim frame As BitmapFrame = BitmapFrame.Create(bmp)
            pngEncoder.Frames.Add(frame)
            pngEncoder.Save(ms)
            Dim tmp As Byte() = ms.ToArray()
            alistTemplate.ListaTemplate.Add(New Template("COMPOSITE", "M" & Format(i, "000"), Convert.ToBase64String(tmp)))
        Next
        TabControl1.SelectedItem = TabItemSpecial
        DoEvents(Me.Dispatcher)
        System.Threading.Thread.Sleep(3000)
        DoEvents(Me.Dispatcher)
        For i As Integer = 1 To 27
            ms = New IO.MemoryStream
            Dim pngEncoder As New PngBitmapEncoder
            Dim _member As FrameworkElement = CType(Me.FindName("X" & Format(i, "000")), Canvas)
            Dim bmp As New RenderTargetBitmap(_member.ActualWidth,
                                              _member.ActualHeight,
                                              96D, 96D,
                                              PixelFormats.Pbgra32)
            bmp.Render(_member)
            Dim frame As BitmapFrame = BitmapFrame.Create(bmp)
            pngEncoder.Frames.Add(frame)
            pngEncoder.Save(ms)
            Dim tmp As Byte() = ms.ToArray()
            alistTemplate.ListaTemplate.Add(New Template("SPECIALS", "X" & Format(i, "000"), Convert.ToBase64String(tmp)))
        Next
        ' The XML is written only after all four groups are collected. Returning to the Simple tab
        ' and showing lblExport and imgExport again signals that the export is complete.
        alistTemplate.WriteXML()
        TabControl1.SelectedItem = TabItemSimple
        DoEvents(Me.Dispatcher)
        System.Threading.Thread.Sleep(500)
        DoEvents(Me.Dispatcher)
        lblExport.Visibility = Windows.Visibility.Visible
        imgExport.Visibility = Windows.Visibility.Visible
    End Sub
    ''' <summary>
    ''' Instead of rendering images here, the canvases of each group are gathered into the export
    ''' window's four lists. Each group's tab is shown with a one-second pause before its canvases
    ''' are collected.
    ''' </summary>
    Private Sub cmdPng_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPng.Click
        Me.Cursor = Input.Cursors.Wait
        ' The flag must be raised before ShowDialog, because the modal window deactivates this one
        ' and frmSceltaTemplate_Deactivated would otherwise close the picker.
        Exporting = True
        Dim frm As New frmExportTemplate
        lblExport.Visibility = Windows.Visibility.Hidden
        imgExport.Visibility = Windows.Visibility.Hidden
        For i As Integer = 1 To 11
            Dim _member As FrameworkElement = CType(Me.FindName("S" & Format(i, "000")), Canvas)
            frm.STemplate.Add(_member)
        Next
        TabControl1.SelectedItem = TabItemCorne
        DoEvents(Me.Dispatcher)
        System.Threading.Thread.Sleep(1000)
        DoEvents(Me.Dispatcher)
        For i As Integer = 1 To 25
            Dim _member As FrameworkElement = CType(Me.FindName("C" & Format(i, "000")), Canvas)
            frm.CTemplate.Add(_member)
        Next
        TabControl1.SelectedItem = TabItemComposite
        DoEvents(Me.Dispatcher)
        System.Threading.Thread.Sleep(1000)
        DoEvents(Me.Dispatcher)
        For i As Integer = 1 To 21
            Dim _member As FrameworkElement = CType(Me.FindName("M" & Format(i, "000")), Canvas)
            frm.MTemplate.Add(_member)
        Next
        TabControl1.SelectedItem = TabItemSpecial
        DoEvents(Me.Dispatcher)
        System.Threading.Thread.Sleep(1000)
        DoEvents(Me.Dispatcher)
        For i As Integer = 1 To 27
            Dim _member As FrameworkElement = CType(Me.FindName("X" & Format(i, "000")), Canvas)
            frm.XTemplate.Add(_member)
        Next
        TabControl1.SelectedItem = TabItemSimple
        DoEvents(Me.Dispatcher)
        System.Threading.Thread.Sleep(500)
        DoEvents(Me.Dispatcher)
        Me.Cursor = Input.Cursors.Arrow
        ' ShowDialog blocks until the export window closes, so the flag stays raised for the whole
        ' time that window is open.
        frm.ShowDialog()
        ' Lowering the flag restores close-on-deactivate behavior for the picker.
        Exporting = False
        ' Process.Start with a folder path passes it to the shell, which opens the TemplateExport
        ' folder under the settings path.
        System.Diagnostics.Process.Start(VariabiliGlobali.PathSettings & "\TemplateExport")
    End Sub
#End Region

End Class
