#Region "Imports"

Imports System.IO
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VStudioWDLL
Imports VStudioClass

#End Region
''' <summary>
''' Interactive nesting editor: passepartout files in the Nesting folder are listed and previewed,
''' dragged onto a scaled sheet of material, and placed either freely, packed against pieces already
''' placed, or inside the opening of an S001 piece. The layout can be saved, reloaded, edited, or
''' handed back through toCut, FullBounds and listaPasNesting. Placed pieces are tracked twice, as
''' WPassepartout objects in listaPasNesting and as rows in TabSelectadPass. Every add, delete and
''' load keeps those two collections in the same order and content.
''' </summary>
Public Class NestingWindow
    Inherits Window

    ''' <summary>
    ''' Working folder for the nesting session. The list box shows its *.vds files, loaded layouts
    ''' are copied into it, and ClearTempFile and cmdClear delete files from it.
    ''' </summary>
    Private PathNesting As String = LavorazioneShared.PathSettings & "\Nesting"
    ''' <summary>
    ''' One row per list box item (Name = full path, W, H in file units). It is rebuilt in list
    ''' order by RiempiListBoxPas, so TabAllPass.Rows(lstPass.SelectedIndex) always describes the
    ''' selected file; the drag code depends on that alignment.
    ''' </summary>
    Private TabAllPass As DataTable = New DataTable
    ''' <summary>
    ''' Rotation chosen for the next drop. cmdRotate cycles it through 0, 90, 180 and -90, and
    ''' selecting another file, deleting, or starting a new or loaded nesting resets it to 0. Only
    ''' ±90 swaps width and height in the footprint.
    ''' </summary>
    Private rotatioAngle As Double = 0
    ''' <summary>
    ''' Nesting level for the next drop, written by GetPointOrigin (selected.CodNesting + 1 when
    ''' dropping into a piece in mode "N", otherwise 0). It is then copied into the new row and
    ''' WPassepartout by the mouse-up handler.
    ''' </summary>
    Private codNesting As Integer = 0
    ''' <summary>
    ''' Placed pieces in placement order, with columns FullPath, FileName, offsetX, offsetY,
    ''' Rotation and CodNesting. cmdSave writes this table to Index.xml, and Loaded or cmdLoad
    ''' replace it with the table read back from such a file.
    ''' </summary>
    Public TabSelectadPass As DataTable = New DataTable
    ''' <summary>
    ''' Placed pieces with origins in real material units, parallel to TabSelectadPass. All hit
    ''' tests, packing, drawing and GetBounds read from this list.
    ''' </summary>
    Public listaPasNesting As New List(Of WPassepartout)
    ''' <summary>
    ''' Set only by cmdCut just before closing. The Closing handler reads it to decide whether the
    ''' per-station FaceDown files are kept.
    ''' </summary>
    Public toCut As Boolean = False
    ''' <summary>
    ''' Smallest rectangle enclosing every placed piece, computed by GetBounds when the user chooses
    ''' to cut.
    ''' </summary>
    Public FullBounds As Rect
    ''' <summary>
    ''' Compared with "L" and "R" in Loaded to pick which DimNesting files supply the initial sheet
    ''' size and face-down state. It must be set before the window loads.
    ''' </summary>
    Public Station As String
    ''' <summary>
    ''' Outline of the piece being dragged. It is re-added to CanvasPP at z-index 10000 on each drag
    ''' start and removed on release or when the mouse leaves.
    ''' </summary>
    Dim MovingElement As New Rectangle
    Dim isDragging As Boolean
    Dim currentPoint As New Point
    ''' <summary>
    ''' Reused container in which DrawOnMovingCanvas draws the dragged piece's elements. It moves
    ''' together with MovingElement.
    ''' </summary>
    Dim movingCanvas As New Canvas
    ''' <summary>
    ''' Right-click position in CanvasPP pixels, stored by the right-button handler so the later
    ''' Delete menu click can find the same piece again.
    ''' </summary>
    Dim PuntoEliminazione As Point


#Region "Methods and function"

    ''' <summary>
    ''' Enter or Tab in either material size box re-fits the sheet canvas and rulers to the new
    ''' aspect ratio.
    ''' </summary>
    Private Sub updMatSizeY_KeyDown(sender As Object, e As KeyEventArgs) Handles updMatSizeX.KeyDown, updMatSizeY.KeyDown
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            CalcolaCanvasSize()
        End If
    End Sub

    ''' <summary>
    ''' Each later source overrides the earlier one when choosing the sheet size: settings, then
    ''' machine size if the settings give zero, then the pool size if set, then the station's saved
    ''' LNest/RNest file in "W-H" form. The method then either restores an unfinished layout from
    ''' tempNesting or asks whether pieces face up.
    ''' </summary>
    Private Sub frmNesting_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        ' Settings are read from the settings XML only when no shared Setting instance exists yet.
        If VSettings Is Nothing Then VSettings = New Setting(LavorazioneShared.PathSettings & "\settings\settings.xml")

        ' The theme name, compared case-insensitively, selects the preview background. An unknown
        ' name leaves the background as defined in XAML.
        Select Case VSettings.ColorTheme.ToUpper
            Case "RED"
                CanvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
            Case "GREEN"
                CanvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
            Case "BLUE"
                CanvasPrev.Background = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
            Case "YELLOW"
                CanvasPrev.Background = New SolidColorBrush(Hex2RGB("#FFE0B509"))
            Case "WHITE"
                CanvasPrev.Background = New SolidColorBrush(Colors.White)
        End Select

        ' These column names are used by RiempiTabellaAllPass and every drag and drop handler.
        TabAllPass.Columns.Add("Name")
        TabAllPass.Columns.Add("W")
        TabAllPass.Columns.Add("H")

        ' The column set matches the Index table written by cmdSave, so rows from either source
        ' are read the same way.
        TabSelectadPass.Columns.Add("FullPath")
        TabSelectadPass.Columns.Add("FileName")
        TabSelectadPass.Columns.Add("offsetX")
        TabSelectadPass.Columns.Add("offsetY")
        TabSelectadPass.Columns.Add("Rotation")
        TabSelectadPass.Columns.Add("CodNesting")

        updMatSizeX.Text = VSettings.MultipleW
        updMatSizeY.Text = VSettings.MultipleH
        updSpacingX.Text = VSettings.MultipleSpace
        updSpacingY.Text = VSettings.MultipleSpace

        ' A zero in either saved dimension is treated as unset, and the whole machine size is used
        ' instead. CInt throws if the settings text is not numeric.
        If CInt(updMatSizeX.Text) = 0 Or CInt(updMatSizeY.Text) = 0 Then
            updMatSizeX.Text = ConvertUM("mm", Machine.Dimensione.Width)
            updMatSizeY.Text = ConvertUM("mm", Machine.Dimensione.Height)
        End If

        ' A pool with non-zero height takes precedence over both the settings and the machine
        ' size.
        If Not WPool Is Nothing AndAlso WPool.Height <> 0 Then
            updMatSizeX.Text = ConvertUM("mm", WPool.Widht)
            updMatSizeY.Text = ConvertUM("mm", WPool.Height)
        End If

        ' The station file holds "width-height", e.g. "3000-2000", split on the dash. A negative
        ' or dash-containing number would split wrongly.
        If IO.File.Exists(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt") And Station = "L" Then
            Dim Dims() As String = Split(IO.File.ReadAllText(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt"), "-")
            updMatSizeX.Text = CDbl(Dims(0))
            updMatSizeY.Text = CDbl(Dims(1))
        End If
        If IO.File.Exists(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt") And Station = "R" Then
            Dim Dims() As String = Split(IO.File.ReadAllText(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt"), "-")
            updMatSizeX.Text = CDbl(Dims(0))
            updMatSizeY.Text = CDbl(Dims(1))
        End If

        ' The station's saved face-down flag is parsed with CBool from the whole file text, such
        ' as "True".
        If IO.File.Exists(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt") And Station = "L" Then
            chkFaceDown.IsChecked = CBool(IO.File.ReadAllText(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt"))
        End If
        If IO.File.Exists(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt") And Station = "R" Then
            chkFaceDown.IsChecked = CBool(IO.File.ReadAllText(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt"))
        End If

        ' The order matters. The canvas is sized first so drawing can scale against it, stale
        ' "-@temp" copies are purged before the list is built, and the list is built before index
        ' 0 is selected, which triggers the preview through SelectionChanged.
        CalcolaCanvasSize()
        ClearTempFile()
        RiempiListBoxPas()
        lstPass.SelectedIndex = 0
        Me.Cursor = Cursors.Wait
        DoEvents(Me.Dispatcher)
        ' An index.xml in tempNesting means a layout is being resumed. Its pieces are copied into
        ' the Nesting folder, their paths rewritten, and the layout drawn and locked just as after
        ' cmdLoad.
        If IO.File.Exists(LavorazioneShared.PathSettings & "\tempNesting\index.xml") Then
            Dim PathIndex As String = LavorazioneShared.PathSettings & "\tempNesting"
            Dim ds As DataSet = New DataSet
            ds.ReadXmlSchema(PathIndex & "\Index.xml")
            ds.ReadXml(PathIndex & "\Index.xml")
            TabSelectadPass = ds.Tables(0)
            For Each Rig As DataRow In TabSelectadPass.Rows
                ' The copy overwrites any same-named file in Nesting, and FullPath is repointed so
                ' later saves copy from the working folder.
                File.Copy(Rig("FullPath"), PathNesting & "\" & Rig("FileName"), True)
                Rig("FullPath") = PathNesting & "\" & Rig("FileName")
                listaPasNesting.Add(New WPassepartout(Rig("FullPath")))
                DoEvents(Me.Dispatcher)
                ' Rotation is stored as text in the row. Zero leaves the piece unrotated, and any
                ' other value sets Rotate and the angle.
                If Rig("Rotation") <> 0 Then
                    listaPasNesting(listaPasNesting.Count - 1).Rotate = True
                    listaPasNesting(listaPasNesting.Count - 1).RotationAngle = CDbl(Rig("Rotation"))
                End If
                listaPasNesting(listaPasNesting.Count - 1).CodNesting = Rig("CodNesting")
                listaPasNesting(listaPasNesting.Count - 1).ID = CStr(Rig("FileName"))
                listaPasNesting(listaPasNesting.Count - 1).Origin = New Point(Rig("offsetX"), Rig("offsetY"))
            Next

            ' The box/passepartout mode follows the first restored piece, so the list shows
            ' matching files. The index is assumed to hold at least one row.
            If listaPasNesting(0).isBox Then
                chkBox.IsChecked = True
            Else
                chkBox.IsChecked = False
            End If

            RiempiListBoxPas()
            DrawOnCanvas(False, False)
            DoEvents(Me.Dispatcher)
            lstPass.SelectedIndex = 0
            ' A layout with pieces locks the sheet size, the box mode, face-down and the file
            ' deletion buttons so placed pieces stay consistent with them. Only DeletePass
            ' emptying the list or cmdNew unlocks them.
            updMatSizeX.IsEnabled = False
            updMatSizeY.IsEnabled = False
            cmdClear.IsEnabled = False
            chkBox.IsEnabled = False
            cmdDelSel.IsEnabled = False
            chkFaceDown.IsEnabled = False

        Else
            ' For a fresh nesting the face orientation is asked once in a modal popup, and face up
            ' maps to unchecked.
            Dim F As New frmFUFDpopup()
            F.ShowDialog()
            If F.FaceUP Then
                chkFaceDown.IsChecked = False
            Else
                chkFaceDown.IsChecked = True
            End If
        End If
        Me.Cursor = Cursors.Arrow
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Fits the material's aspect ratio into a 700 x 550 pixel area, then sizes and places the four
    ''' rulers around the sheet canvas. For example, 3000 x 2000 gives 700 x 466.7. For 3000 x 2800
    ''' the height 653.3 exceeds 550, so it becomes 550 x 589.3, and 1000 x 2000 gives 275 x 550.
    ''' Any exception, such as non-numeric text, is swallowed and leaves the previous size.
    ''' </summary>
    Private Sub CalcolaCanvasSize()
        Try
            Dim mW As Single = CSng(updMatSizeX.Text)
            Dim mH As Single = CSng(updMatSizeY.Text)
            Dim Hp As Integer = 550
            Dim WP As Integer = 700

            ' Landscape starts from full width, and if the resulting height would reach 550 it
            ' switches to full height instead.
            If mW > mH Then
                CanvasPP.Width = WP
                CanvasPP.Height = WP * mH / mW
                If CanvasPP.Height >= Hp Then
                    CanvasPP.Height = Hp
                    CanvasPP.Width = Hp * mW / mH
                End If
            End If
            ' Portrait starts from full height, and falls back to full width if the width would
            ' reach 700.
            If mW < mH Then
                CanvasPP.Height = Hp
                CanvasPP.Width = Hp * mW / mH
                If CanvasPP.Width >= WP Then
                    CanvasPP.Width = WP
                    CanvasPP.Height = WP * mH / mW
                End If
            End If
            ' A square sheet uses the smaller limit on both sides, giving 550 x 550.
            If mW = mH Then
                CanvasPP.Height = Math.Min(WP, Hp)
                CanvasPP.Width = CanvasPP.Height
            End If
            CanvasPP.InvalidateMeasure()
            CanvasPP.InvalidateArrange()
            CanvasPP.InvalidateVisual()

            CanvasPP.InvalidateArrange()
            CanvasPP.InvalidateMeasure()
            CanvasPP.InvalidateVisual()

            'Calcolo margine Ruler Sinistro
            Dim leftMargin As Double = (grdRighelli.ActualWidth - CanvasPP.Width) / 2 - 30
            ' Margins centre each ruler on the canvas inside grdRighelli. The left ruler sits 30
            ' pixels left of the canvas edge, and the top ruler is raised by its own height.
            Dim YTopMargin As Double = (grdRighelli.ActualHeight - CanvasPP.Height) / 2

            leftRuler.Height = CanvasPP.Height
            leftRuler.RealHeight = updMatSizeY.Text
            leftRuler.Position = "L"
            leftRuler.UM = VSettings.UM
            leftRuler.Margin = New Thickness(leftMargin, YTopMargin, 0, 0)
            leftRuler.UpdateVisual()

            'Calcolo margine Ruler Basso
            Dim leftMarginBottom As Double = (grdRighelli.ActualWidth - CanvasPP.Width) / 2
            ' The bottom ruler starts at the canvas's bottom edge: the grid height minus the
            ' bottom gap.
            Dim YTopMarginBottom As Double = grdRighelli.ActualHeight - ((grdRighelli.ActualHeight - CanvasPP.Height) / 2)
            BottomRuler.Width = CanvasPP.Width
            BottomRuler.RealWidth = updMatSizeX.Text
            BottomRuler.Position = "B"
            BottomRuler.UM = VSettings.UM
            BottomRuler.Margin = New Thickness(leftMarginBottom, YTopMarginBottom, 0, 0)
            BottomRuler.UpdateVisual()

            'Calcolo margine Ruler Top
            Dim leftMarginTop As Double = (grdRighelli.ActualWidth - CanvasPP.Width) / 2
            Dim YTopMarginTop As Double = (grdRighelli.ActualHeight - CanvasPP.Height) / 2 - TopRuler.Height
            TopRuler.Width = CanvasPP.Width
            TopRuler.RealWidth = updMatSizeX.Text
            TopRuler.Position = "T"
            TopRuler.UM = VSettings.UM
            TopRuler.Margin = New Thickness(leftMarginTop, YTopMarginTop, 0, 0)
            TopRuler.UpdateVisual()

            'Calcolo margine Ruler Destro
            Dim leftMarginright As Double = (grdRighelli.ActualWidth - ((grdRighelli.ActualWidth - CanvasPP.Width) / 2))
            ' The right ruler starts at the canvas's right edge and shares the left ruler's top
            ' offset.
            Dim YTopMarginRight As Double = YTopMargin
            rightRuler.Height = CanvasPP.Height
            rightRuler.RealHeight = updMatSizeY.Text
            rightRuler.Position = "R"
            rightRuler.UM = VSettings.UM
            rightRuler.Margin = New Thickness(leftMarginright, YTopMarginRight, 0, 0)
            rightRuler.UpdateVisual()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Lists the .vds files of the Nesting folder by file name only. With chkBox checked only names
    ''' starting with "BOX_" (any case) are shown, otherwise only the others. TabAllPass is then
    ''' rebuilt so its rows follow the new list order.
    ''' </summary>
    Private Sub RiempiListBoxPas()
        lstPass.Items.Clear()
        Dim files() As String
        files = (System.IO.Directory.GetFiles(PathNesting, "*.vds"))
        If files.Length > 0 Then
            For Each filePath As String In files
                ' IsChecked is a nullable Boolean, so an indeterminate state falls to the non-box
                ' branch.
                If chkBox.IsChecked Then
                    Dim FI As New IO.FileInfo(filePath)
                    If FI.Name.ToUpper.StartsWith("BOX_") Then
                        lstPass.Items.Add(FI.Name)
                    End If
                Else
                    Dim FI As New IO.FileInfo(filePath)
                    If Not FI.Name.ToUpper.StartsWith("BOX_") Then
                        lstPass.Items.Add(FI.Name)
                    End If
                End If
            Next
        End If
        ' Clear drops the rows but keeps the columns added in Loaded.
        TabAllPass.Clear()
        RiempiTabellaAllPass()
    End Sub

    ''' <summary>
    ''' The preview restarts unrotated for every newly selected file. With no selection the built
    ''' path is the folder itself, which File.Exists rejects in carica.
    ''' </summary>
    Private Sub lstPass_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstPass.SelectionChanged
        CanvasPrev.Children.Clear()
        rotatioAngle = 0
        CanvasPrev.LayoutTransform = Transform.Identity
        ' This load reads only the selected file into the preview canvas; it does not touch the
        ' sheet or the placed pieces.
        carica(PathNesting & "\" & lstPass.SelectedItem)
    End Sub

    ''' <summary>
    ''' Reads each listed file's Passepartout table for its width and height. A comma decimal
    ''' separator is turned into a dot because Val only accepts a dot, e.g. "12,5" becomes 12.5.
    ''' </summary>
    Private Sub RiempiTabellaAllPass()
        For Each Nome As String In lstPass.Items
            Dim ds As DataSet = New DataSet
            ds.ReadXmlSchema(PathNesting & "\" & Nome)
            ds.ReadXml(PathNesting & "\" & Nome)
            TabAllPass.Rows.Add()
            TabAllPass.Rows(TabAllPass.Rows.Count - 1)("Name") = PathNesting & "\" & Nome
            ' Only the first Passepartout row is read, and a missing table or row throws out of
            ' the refresh.
            TabAllPass.Rows(TabAllPass.Rows.Count - 1)("W") = Val(ds.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", "."))
            TabAllPass.Rows(TabAllPass.Rows.Count - 1)("H") = Val(ds.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", "."))
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds every PassElement of a passepartout file from its DataSet tables and draws them
    ''' into the small preview canvas. The caption shows width x height plus the notes field when
    ''' present.
    ''' </summary>
    Private Sub carica(path As String)
        If File.Exists(path) Then
            Dim myDs As DataSet = New DataSet
            myDs.ReadXmlSchema(path)
            myDs.ReadXml(path)
            ' The notes column may be absent, in which case the caption is written again without
            ' it.
            Try
                'NOTES
                lblPassDimensio.Content = Val(myDs.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", ".")) & " X " & Val(myDs.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", ".")) & " " & myDs.Tables("Passepartout").Rows(0)("notes")
            Catch ex As Exception
                lblPassDimensio.Content = Val(myDs.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", ".")) & " X " & Val(myDs.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", "."))
            End Try
            ' Height and width are pinned to the current actual size before CalcolaCanvasSizePrev
            ' replaces them with the fitted size.
            CanvasPrev.InvalidateArrange()
            CanvasPrev.InvalidateMeasure()
            CanvasPrev.InvalidateVisual()
            CanvasPrev.Height = CanvasPrev.ActualHeight
            CanvasPrev.Width = CanvasPrev.ActualWidth

            ' The preview is fitted into a 150 x 150 box using the file's own width and height.
            CalcolaCanvasSizePrev(Val(myDs.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", ".")), Val(myDs.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", ".")))

            ' i tracks the position of the current table in myDs.Tables, so the aperture tables
            ' can be addressed by index relative to their PassElement table.
            Dim i As Integer = 0
            For Each Tab As DataTable In myDs.Tables
                ' Only tables whose names contain "PassElement" start a piece, and each reads its
                ' fields from row 0.
                If Tab.TableName.Contains("PassElement") Then
                    Dim PP As New PassElement
                    PP.OriginalTopSize = CaricaESalva.ParseXaml(Tab.Rows(0)("OriginalTopSize"))
                    PP.OriginalBottomSize = CaricaESalva.ParseXaml(Tab.Rows(0)("OriginalBottomSize"))
                    PP.OriginalPosition = CaricaESalva.ParseXaml(Tab.Rows(0)("OriginalPosition"))
                    PP.TemplateCode = Tab.Rows(0)("TemplateCode")
                    PP.Position = CaricaESalva.ParseXaml(Tab.Rows(0)("Position"))
                    PP.Acceleration = Tab.Rows(0)("Acceleration")
                    PP.Speed = Tab.Rows(0)("Speed")
                    PP.LiftBlade = Tab.Rows(0)("LiftBlade")
                    PP.MyType = Tab.Rows(0)("MyType")
                    PP.TopBoundsreal = CaricaESalva.ParseXaml(Tab.Rows(0)("TopBoundsReal"))
                    PP.bottomBoundsreal = CaricaESalva.ParseXaml(Tab.Rows(0)("BottomBoundsReal"))
                    ' Groups is a ";"-separated list of integers. An empty or non-numeric value
                    ' fails CInt and leaves an empty list.
                    Try
                        PP.Groups = Split(Tab.Rows(0)("Groups"), ";").ToList.ConvertAll(Function(ByVal value As String) CInt(value))
                    Catch ex As Exception
                        PP.Groups = New List(Of Integer)
                    End Try
                    PP.VMirrored = Tab.Rows(0)("VMirrored")
                    PP.OMirrored = Tab.Rows(0)("OMirrored")
                    ' The element's apertures are the nAp tables starting two places after its
                    ' PassElement table. For example, a PassElement at index 3 with nAp = 2 reads
                    ' tables 5 and 6.
                    Dim nAp As Integer = Tab.Rows(0)("NumeroAperture")
                    Dim LPath As New List(Of PathGeometry)
                    For index = i + 2 To (i + 2) + nAp - 1
                        Dim ap As New Apertura
                        Dim tabAp As DataTable = myDs.Tables(index)
                        ap.GeoDraw = CaricaESalva.ParseXaml(tabAp.Rows(0)("GeoDraw"))
                        ap.GeoDrawVideo = CaricaESalva.ParseXaml(tabAp.Rows(0)("GeoDrawVideo"))
                        ' Both geometries are converted to line segments before use, and the
                        ' drawing geometry is also collected into LPath for CaricaCase.
                        ap.GeoDraw.Geometry = TrasformGeo.ToLineSegment(ap.GeoDraw.Geometry)
                        ap.GeoDrawVideo.Geometry = TrasformGeo.ToLineSegment(ap.GeoDrawVideo.Geometry)
                        ap.Layer = tabAp.Rows(0)("Layer")
                        ap.CutType = tabAp.Rows(0)("CutType")
                        ap.UtensileCode = VStudioClass.Utility.ConvertiToolCode(tabAp.Rows(0)("UtensileCode"))
                        ap.Number = tabAp.Rows(0)("Number")
                        PP.Apertures.Add(ap)

                        LPath.Add(ap.GeoDraw.Geometry)
                    Next
                    ' CaricaCase receives the element, the whole DataSet, the aperture paths and
                    ' the element table, and fills the template object whose distances are checked
                    ' next.
                    _0_WPFLibrary.CaricaESalva.CaricaCase(PP, myDs, LPath, Tab)
                    ' A distances list holding only a single 0 is emptied.
                    If PP.ObjTemplate.distances.count = 1 AndAlso PP.ObjTemplate.distances(0) = 0 Then PP.ObjTemplate.distances.clear()

                    Dim ll As New List(Of Short)
                    Dim lcOT As New List(Of EnumClass.TypeOfCut)
                    Dim lx3code As New List(Of String)
                    ll.Clear()
                    lcOT.Clear()
                    lx3code.Clear()
                    For cnt = 0 To PP.ObjTemplate.pathgeo.count - 1
                        ll.Add(PP.Apertures(cnt).Layer)
                        lcOT.Add(PP.Apertures(cnt).CutType)
                        lx3code.Add("")
                    Next
                    ' The element is drawn into the preview at the passepartout's full width and
                    ' height, without the face-down flag.
                    PP.Draw(CanvasPrev, Val(myDs.Tables("Passepartout").Rows(0)("width").ToString.Replace(",", ".")), Val(myDs.Tables("Passepartout").Rows(0)("Height").ToString.Replace(",", ".")), False)
                End If
                i += 1
                ' The z-order is recomputed after every table and once more at the end, so images
                ' added by Draw are always ordered.
                SetZindex()
            Next
            SetZindex()
        End If
    End Sub

    ''' <summary>
    ''' Same fitting as CalcolaCanvasSize but into a 150 x 150 box, e.g. 400 x 300 gives 150 x
    ''' 112.5, and exceptions are swallowed.
    ''' </summary>
    Private Sub CalcolaCanvasSizePrev(w As Double, h As Double)
        Try
            Dim mW As Single = CSng(w)
            Dim mH As Single = CSng(h)
            Dim Hp As Integer = 150
            Dim WP As Integer = 150

            If mW > mH Then
                CanvasPrev.Width = WP
                CanvasPrev.Height = WP * mH / mW
                If CanvasPrev.Height >= Hp Then
                    CanvasPrev.Height = Hp
                    CanvasPrev.Width = (Hp * WP) / Hp
                End If
            End If
            If mW < mH Then
                CanvasPrev.Height = Hp
                CanvasPrev.Width = Hp * mW / mH
                If CanvasPrev.Width >= WP Then
                    CanvasPrev.Width = WP
                    CanvasPrev.Height = (WP * Hp) / WP
                End If
            End If
            If mW = mH Then
                CanvasPrev.Height = Math.Min(WP, Hp)
                CanvasPrev.Width = CanvasPrev.Height
            End If
            CanvasPrev.InvalidateMeasure()
            CanvasPrev.InvalidateArrange()
            CanvasPrev.InvalidateVisual()

            CanvasPrev.InvalidateArrange()
            CanvasPrev.InvalidateMeasure()
            CanvasPrev.InvalidateVisual()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Orders the Image children of the preview by the area of their DrGr bounds. The largest gets
    ''' z-index 0 and each smaller one a higher index, so smaller images stay on top of larger ones.
    ''' </summary>
    Private Sub SetZindex()
        Dim List As List(Of Image) = New List(Of Image)()
        List.Clear()
        For Each ch In CanvasPrev.Children
            If TypeOf ch Is Image Then
                List.Add(ch)
            End If
        Next
        ' The sort is ascending by width x height, and Reverse makes it descending before indices
        ' are assigned.
        List.Sort(Function(ui1 As UIElement, ui2 As UIElement) (DrGr(ui1).Bounds.Width * DrGr(ui1).Bounds.Height).CompareTo(DrGr(ui2).Bounds.Width * DrGr(ui2).Bounds.Height))
        List.Reverse()
        Dim index As Integer = 0
        For Each el In List
            Panel.SetZIndex(el, index)
            index += 1
        Next
    End Sub

    ''' <summary>
    ''' Dragging starts only when the list has files, since the drag reads the selected TabAllPass
    ''' row. The coordinate label updates on every move, in material units.
    ''' </summary>
    Private Sub CanvasPP_MouseMove(sender As Object, e As MouseEventArgs) Handles CanvasPP.MouseMove
        If lstPass.Items.Count > 0 Then
            If e.LeftButton = Input.MouseButtonState.Pressed Then
                currentPoint = e.GetPosition(CanvasPP)
                ' The first move with the button held starts the drag, and the same call then
                ' moves the ghost right away.
                If Not isDragging Then
                    DragStarting()
                End If
                If isDragging Then
                    DragMoving()
                End If
            End If
        End If
        ' XReal and YReal convert canvas pixels into material units using the sheet size text, and
        ' one decimal is shown.
        lblPos.Content = "X: " & Format(XReal(Mouse.GetPosition(CanvasPP).X, CanvasPP, updMatSizeX.Text), "0.0") & " - Y: " & Format(YReal(Mouse.GetPosition(CanvasPP).Y, CanvasPP, updMatSizeY.Text), "0.0")
    End Sub

    ''' <summary>
    ''' Builds the drag ghost for the selected file: an outline and a canvas with the piece drawn in
    ''' it. Both are sized from W and H (swapped at ±90) and placed so the mouse sits at their
    ''' bottom-left corner, matching how DrawOnCanvas places a piece's origin.
    ''' </summary>
    Private Sub DragStarting()
        isDragging = True
        MovingElement.Stroke = New SolidColorBrush(Colors.DimGray)
        MovingElement.Fill = New SolidColorBrush(Colors.Transparent)
        MovingElement.Width = XVideo(TabAllPass.Rows(lstPass.SelectedIndex)("W"), CanvasPP, updMatSizeX.Text)
        MovingElement.Height = YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("H"), CanvasPP, updMatSizeY.Text)
        movingCanvas.Width = XVideo(TabAllPass.Rows(lstPass.SelectedIndex)("W"), CanvasPP, updMatSizeX.Text)
        movingCanvas.Height = YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("H"), CanvasPP, updMatSizeY.Text)
        movingCanvas.Background = New SolidColorBrush(Colors.Transparent)
        ' Only quarter turns swap width and height, because at 180 the footprint is unchanged.
        If rotatioAngle = 90 Or rotatioAngle = -90 Then
            MovingElement.Width = XVideo(TabAllPass.Rows(lstPass.SelectedIndex)("H"), CanvasPP, updMatSizeX.Text)
            MovingElement.Height = YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("W"), CanvasPP, updMatSizeY.Text)
        End If
        If rotatioAngle = 90 Or rotatioAngle = -90 Then
            movingCanvas.Width = XVideo(TabAllPass.Rows(lstPass.SelectedIndex)("H"), CanvasPP, updMatSizeX.Text)
            movingCanvas.Height = YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("W"), CanvasPP, updMatSizeY.Text)
        End If
        DrawOnMovingCanvas()
        Panel.SetZIndex(MovingElement, 10000)
        CanvasPP.Children.Remove(MovingElement)
        CanvasPP.Children.Add(MovingElement)
        ' Top is the mouse Y minus the ghost's pixel height, which puts the mouse at the
        ' lower-left corner.
        Canvas.SetLeft(MovingElement, Mouse.GetPosition(CanvasPP).X)
        Canvas.SetTop(MovingElement, Mouse.GetPosition(CanvasPP).Y - YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("H"), CanvasPP, updMatSizeY.Text))
        If rotatioAngle = 90 Or rotatioAngle = -90 Then
            Canvas.SetTop(MovingElement, Mouse.GetPosition(CanvasPP).Y - YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("W"), CanvasPP, updMatSizeY.Text))
        End If

        CanvasPP.Children.Remove(movingCanvas)
        CanvasPP.Children.Add(movingCanvas)
        Canvas.SetLeft(movingCanvas, Mouse.GetPosition(CanvasPP).X)
        Canvas.SetTop(movingCanvas, Mouse.GetPosition(CanvasPP).Y - YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("H"), CanvasPP, updMatSizeY.Text))
        If rotatioAngle = 90 Or rotatioAngle = -90 Then
            Canvas.SetTop(movingCanvas, Mouse.GetPosition(CanvasPP).Y - YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("W"), CanvasPP, updMatSizeY.Text))
        End If
    End Sub

    Private Sub DragMoving()
        Canvas.SetLeft(MovingElement, Mouse.GetPosition(CanvasPP).X)
        Canvas.SetTop(MovingElement, Mouse.GetPosition(CanvasPP).Y - YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("H"), CanvasPP, updMatSizeY.Text))
        If rotatioAngle = 90 Or rotatioAngle = -90 Then
            Canvas.SetTop(MovingElement, Mouse.GetPosition(CanvasPP).Y - YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("W"), CanvasPP, updMatSizeY.Text))
        End If
        Canvas.SetLeft(movingCanvas, Mouse.GetPosition(CanvasPP).X)
        Canvas.SetTop(movingCanvas, Mouse.GetPosition(CanvasPP).Y - YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("H"), CanvasPP, updMatSizeY.Text))
        If rotatioAngle = 90 Or rotatioAngle = -90 Then
            Canvas.SetTop(movingCanvas, Mouse.GetPosition(CanvasPP).Y - YVideoTop(TabAllPass.Rows(lstPass.SelectedIndex)("W"), CanvasPP, updMatSizeY.Text))
        End If
    End Sub

    ''' <summary>
    ''' On release the footprint is resolved by GetPointOrigin. A result with X below zero means the
    ''' drop was rejected and nothing is added. Otherwise a row, a WPassepartout and its drawing are
    ''' added, in the same order in both collections.
    ''' </summary>
    Private Sub CanvasPP_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles CanvasPP.MouseLeftButtonUp
        If isDragging Then
            isDragging = False
            CanvasPP.Children.Remove(MovingElement)
            CanvasPP.Children.Remove(movingCanvas)
            Dim MovingPoint As Point = New Point
            MovingPoint = Mouse.GetPosition(CanvasPP)
            ' The footprint is in file units from TabAllPass, swapped for quarter turns, e.g. a
            ' 300 x 200 piece at 90 occupies 200 x 300.
            Dim PostDim As Size = New Size
            PostDim.Width = TabAllPass.Rows(lstPass.SelectedIndex)("W")
            PostDim.Height = TabAllPass.Rows(lstPass.SelectedIndex)("H")
            If rotatioAngle = 90 Or rotatioAngle = -90 Then
                PostDim.Width = TabAllPass.Rows(lstPass.SelectedIndex)("H")
                PostDim.Height = TabAllPass.Rows(lstPass.SelectedIndex)("W")
            End If
            ' GetPointOrigin also sets codNesting, which is read a few lines below.
            Dim Origin As Point = GetPointOrigin(MovingPoint, PostDim)
            ' The first accepted piece locks the sheet size, the box mode, face-down and the file
            ' deletion buttons.
            If Origin.X >= 0 Then
                updMatSizeX.IsEnabled = False
                updMatSizeY.IsEnabled = False
                cmdClear.IsEnabled = False
                chkBox.IsEnabled = False
                cmdDelSel.IsEnabled = False
                chkFaceDown.IsEnabled = False
                TabSelectadPass.Rows.Add()
                TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("FullPath") = TabAllPass.Rows(lstPass.SelectedIndex)("name")
                ' InStrRev returns the 1-based position of the last backslash, which is the
                ' 0-based index just after it. For example, "C:\a\b.vds" gives 5 and Substring(5)
                ' gives "b.vds".
                TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("FileName") = TabAllPass.Rows(lstPass.SelectedIndex)("name").ToString.Substring(InStrRev(TabAllPass.Rows(lstPass.SelectedIndex)("name").ToString, "\"))
                TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("offsetX") = Origin.X
                TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("offsetY") = Origin.Y
                TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("Rotation") = rotatioAngle
                TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("CodNesting") = codNesting
                Dim P As WPassepartout = New WPassepartout(TabAllPass.Rows(lstPass.SelectedIndex)("name"))
                P.Origin = New Point(Origin.X, Origin.Y)
                If rotatioAngle <> 0 Then
                    P.Rotate = True
                    P.RotationAngle = rotatioAngle
                End If
                P.CodNesting = codNesting
                P.ID = TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("FileName").ToString
                listaPasNesting.Add(P)
                ' Only the newly appended piece is drawn, and the pieces already on the sheet are
                ' left as they are.
                DrawOnCanvas(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Leaving the sheet cancels a drag without placing anything, and the position label is
    ''' blanked.
    ''' </summary>
    Private Sub CanvasPP_MouseLeave(sender As Object, e As MouseEventArgs) Handles CanvasPP.MouseLeave
        If isDragging Then
            isDragging = False
            CanvasPP.Children.Remove(MovingElement)
            CanvasPP.Children.Remove(movingCanvas)
        End If
        lblPos.Content = "X: -  Y: -"
    End Sub

    ''' <summary>
    ''' A right-click offers Delete only when it lands inside a placed piece. When pieces overlap,
    ''' the smallest containing one is chosen, as in DeletePass. The menu is cleared first so an
    ''' empty spot shows none.
    ''' </summary>
    Private Sub CanvasPP_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles CanvasPP.MouseRightButtonDown
        CanvasPP.ContextMenu = Nothing
        PuntoEliminazione = Mouse.GetPosition(CanvasPP)
        Dim PuntoReale As Point = New Point(XReal(PuntoEliminazione.X, CanvasPP, updMatSizeX.Text), YReal(PuntoEliminazione.Y, CanvasPP, updMatSizeY.Text))
        Dim selected As WPassepartout = Nothing
        ' Origins and sizes are in material units, so the click is converted with XReal and YReal
        ' before the hit test.
        For Each pass As WPassepartout In listaPasNesting
            Dim pr As Rect = New Rect(pass.Origin.X, pass.Origin.Y, pass.Width, pass.Height)
            If pr.Contains(PuntoReale) Then
                If selected Is Nothing Then
                    selected = pass
                Else
                    If pass.Width * pass.Height < selected.Width * selected.Height Then
                        selected = pass
                    End If
                End If
            End If
        Next
        If Not selected Is Nothing Then
            Dim cM As ContextMenu = New ContextMenu
            Dim mI As MenuItem = New MenuItem
            mI.Header = "Delete"
            cM.Items.Add(mI)
            AddHandler mI.Click, AddressOf DeletePass
            CanvasPP.ContextMenu = cM
        End If
    End Sub

    ''' <summary>
    ''' Deletes the smallest piece under the stored right-click point together with every piece
    ''' whose origin lies inside it, i.e. pieces nested in its opening. It then rebuilds
    ''' TabSelectadPass from the remaining pieces and redraws the whole sheet.
    ''' </summary>
    Private Sub DeletePass()
        Dim PuntoReale As Point = New Point(XReal(PuntoEliminazione.X, CanvasPP, updMatSizeX.Text), YReal(PuntoEliminazione.Y, CanvasPP, updMatSizeY.Text))
        rotatioAngle = 0
        CanvasPrev.LayoutTransform = Transform.Identity
        CanvasPP.Children.Clear()
        TabSelectadPass.Rows.Clear()
        ' The table is emptied first and refilled from listaPasNesting afterwards, which keeps
        ' both in the same order.
        Dim selected As WPassepartout = Nothing, RectPassSelected As Rect
        For Each pass As WPassepartout In listaPasNesting
            Dim pr As Rect = New Rect(pass.Origin.X, pass.Origin.Y, pass.Width, pass.Height)
            If pr.Contains(PuntoReale) Then
                If selected Is Nothing Then
                    selected = pass
                Else
                    If pass.Width * pass.Height < selected.Width * selected.Height Then
                        selected = pass
                    End If
                End If
            End If
        Next
        ' The point is found again from the saved PuntoEliminazione, so it matches the piece
        ' chosen when the menu was built.
        RectPassSelected = New Rect(selected.Origin.X, selected.Origin.Y, selected.Width, selected.Height)
        Dim DaCanc As List(Of WPassepartout) = New List(Of WPassepartout)()
        For Each p As WPassepartout In listaPasNesting
            ' The 0.001 nudge moves each origin just inside, so the selected piece itself is
            ' caught while pieces merely touching its edge are not.
            If RectPassSelected.Contains(New Point(p.Origin.X + 0.001, p.Origin.Y + 0.001)) Then
                DaCanc.Add(p)
            End If
        Next
        For Each Ing As WPassepartout In DaCanc
            listaPasNesting.Remove(Ing)
        Next
        ' FullPath is rebuilt as the Nesting folder plus the ID, because the ID holds the file
        ' name inside that folder.
        For Each pass As WPassepartout In listaPasNesting
            TabSelectadPass.Rows.Add()
            TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("FullPath") = PathNesting & "\" & pass.ID
            TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("FileName") = pass.ID
            TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("offsetX") = pass.Origin.X
            TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("offsetY") = pass.Origin.Y
            If pass.Rotate = False Then
                TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("Rotation") = 0
            Else
                TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("Rotation") = pass.RotationAngle
            End If
            TabSelectadPass.Rows(TabSelectadPass.Rows.Count - 1)("CodNesting") = pass.CodNesting
        Next
        ' Redrawing passes daRuotare False, so Ruota is not called again on pieces that went
        ' through it when first drawn.
        DrawOnCanvas(False, False)
        ' Only an empty sheet unlocks the controls that the first placement disabled.
        If listaPasNesting.Count = 0 Then
            updMatSizeX.IsEnabled = True
            updMatSizeY.IsEnabled = True
            cmdClear.IsEnabled = True
            chkBox.IsEnabled = True
            cmdDelSel.IsEnabled = True
            chkFaceDown.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Turns a drop point in canvas pixels into a piece origin in material units, or (-1, -1) when
    ''' the piece cannot go there. Dock mode either packs the piece inside the opening of an S001
    ''' piece under the cursor, or packs it against placed pieces on the open sheet. Free mode
    ''' returns the drop point unchanged. codNesting is set as a side effect.
    ''' </summary>
    Private Function GetPointOrigin(PointRelease As Point, dimension As Size) As Point
        codNesting = 0
        ' From here on all comparisons use material units.
        PointRelease = New Point(XReal(PointRelease.X, CanvasPP, updMatSizeX.Text), YReal(PointRelease.Y, CanvasPP, updMatSizeY.Text))
        ' Dock mode first looks for the smallest placed piece under the drop point, the same rule
        ' as the right-click menu.
        If rdbDock.IsChecked Then
            Dim selected As WPassepartout = Nothing
            For Each pass As WPassepartout In listaPasNesting
                Dim pr As Rect = New Rect(pass.Origin.X, pass.Origin.Y, pass.Width, pass.Height)
                If pr.Contains(PointRelease) Then
                    If selected Is Nothing Then
                        selected = pass
                    Else
                        If pass.Width * pass.Height < selected.Width * selected.Height Then
                            selected = pass
                        End If
                    End If
                End If
            Next
            ' Dropping inside a piece only succeeds when that piece has exactly one element with
            ' template S001. Any other piece rejects the drop.
            If Not selected Is Nothing Then
                If LavorazioneShared.VSettings.NestingMode = "N" Then codNesting = selected.CodNesting + 1
                If selected.PassElements.Count <> 1 Then
                    Return New Point(-1, -1)
                Else
                    If selected.PassElements(0).TemplateCode <> "S001" Then
                        Return New Point(-1, -1)
                    Else
                        Dim rectPrincipale As Rect
                        ' The target area is the element's bottom bounds shifted by the host's
                        ' origin. Face down mirrors it horizontally: for host width 500 and bounds
                        ' 100 to 300 the area starts at 500 - 300 = 200 instead of 100.
                        If chkFaceDown.IsChecked Then
                            rectPrincipale = New Rect(selected.Width - selected.PassElements(0).bottomBoundsreal.Right + selected.Origin.X, selected.PassElements(0).bottomBoundsreal.Top + selected.Origin.Y, selected.PassElements(0).bottomBoundsreal.Width, selected.PassElements(0).bottomBoundsreal.Height)
                        Else
                            rectPrincipale = New Rect(selected.PassElements(0).bottomBoundsreal.Left + selected.Origin.X, selected.PassElements(0).bottomBoundsreal.Top + selected.Origin.Y, selected.PassElements(0).bottomBoundsreal.Width, selected.PassElements(0).bottomBoundsreal.Height)
                        End If
                        ' By default the piece is kept 4 mm from the area's left and bottom edges,
                        ' using ConvertUM with "mm" and 4.
                        Dim LateralDistanceX As Double = ConvertUM("mm", 4)
                        Dim LateralDistanceY As Double = ConvertUM("mm", 4)
                        ' Centre mode, via the checkbox or holding Shift, uses half the spare room
                        ' less 0.1 mm. For an opening 300 wide and a piece 200 wide that gives
                        ' 49.9 on each side.
                        If chkCenter.IsChecked Or Keyboard.Modifiers = ModifierKeys.Shift Then
                            LateralDistanceX = (selected.PassElements(0).bottomBoundsreal.Width - dimension.Width) / 2 - ConvertUM("mm", 0.1)
                            LateralDistanceY = (selected.PassElements(0).bottomBoundsreal.Height - dimension.Height) / 2 - ConvertUM("mm", 0.1)
                        End If
                        ' Packing starts at the inset corner of the area and can only move further
                        ' right or up.
                        Dim orX As Double = LateralDistanceX + rectPrincipale.Left
                        Dim orY As Double = LateralDistanceY + rectPrincipale.Top
                        Dim ifAddX As Double = 0, ifAddY As Double = 0
                        ' Only pieces whose origin lies inside the area count. A piece spanning
                        ' the drop point's Y and lying left of it pushes X past its right edge,
                        ' and one spanning the drop point's X and lying below it pushes Y past its
                        ' top.
                        For Each p As WPassepartout In listaPasNesting
                            If rectPrincipale.Contains(p.Origin) Then
                                If (p.Origin.Y <= PointRelease.Y AndAlso p.Origin.Y + p.Height >= PointRelease.Y) And p.Origin.X < PointRelease.X Then
                                    If p.Origin.X + p.Width > orX Then
                                        orX = p.Origin.X + p.Width
                                        ifAddX = -1
                                    End If
                                End If
                                If (p.Origin.X <= PointRelease.X AndAlso p.Origin.X + p.Width >= PointRelease.X) And p.Origin.Y < PointRelease.Y Then
                                    If p.Origin.Y + p.Height > orY Then
                                        orY = p.Origin.Y + p.Height
                                        ifAddY = -1
                                    End If
                                End If
                            End If
                        Next
                        ' The spacing is added only in a direction where a neighbour pushed the
                        ' start.
                        If Not ifAddX = 0 Then orX += CDbl(updSpacingX.Text)
                        If Not ifAddY = 0 Then orY += CDbl(updSpacingY.Text)
                        ' The candidate is nudged 0.001 so it does not count as intersecting the
                        ' neighbour it was pushed against. IntersectsWith treats touching edges as
                        ' intersecting.
                        Dim rectProvv As Rect = New Rect(orX + 0.001, orY + 0.001, dimension.Width, dimension.Height)
                        For Each p As WPassepartout In listaPasNesting
                            If rectPrincipale.Contains(p.Origin) Then
                                Dim Rect As Rect = New Rect(p.Origin.X, p.Origin.Y, p.Width, p.Height)
                                If rectProvv.IntersectsWith(Rect) Then
                                    orX = -1
                                    orY = -1
                                    Exit For
                                End If
                            End If
                        Next
                        ' The piece must also keep the same inset from the right and top edges of
                        ' the area.
                        If rectProvv.Right > rectPrincipale.Right - LateralDistanceX Then
                            orX = -1
                            orY = -1
                        End If
                        If rectProvv.Bottom > rectPrincipale.Bottom - LateralDistanceY Then
                            orX = -1
                            orY = -1
                        End If
                        Return New Point(orX, orY)
                    End If
                End If
            Else
                ' Open sheet: packing starts at the position boxes updPosX and updPosY, then moves
                ' right past pieces level with the drop point and on its left, and up past pieces
                ' in line with it and below it.
                Dim posXInit As Double = updPosX.Text
                Dim posYInit As Double = updPosY.Text
                For Each p As WPassepartout In listaPasNesting
                    If (p.Origin.Y <= PointRelease.Y AndAlso p.Origin.Y + p.Height >= PointRelease.Y) And p.Origin.X < PointRelease.X Then
                        If p.Origin.X + p.Width > posXInit Then
                            posXInit = p.Origin.X + p.Width
                        End If
                    End If
                    If (p.Origin.X <= PointRelease.X AndAlso p.Origin.X + p.Width >= PointRelease.X) And p.Origin.Y < PointRelease.Y Then
                        If p.Origin.Y + p.Height > posYInit Then
                            posYInit = p.Origin.Y + p.Height
                        End If
                    End If
                Next
                ' If nothing pushed the start, the piece goes above the highest placed piece, i.e.
                ' it starts a new row.
                If posXInit = CDbl(updPosX.Text) And posYInit = CDbl(updPosY.Text) Then
                    For Each p As WPassepartout In listaPasNesting
                        If p.Origin.Y + p.Height > posYInit Then posYInit = p.Origin.Y + p.Height
                    Next
                End If
                ' Spacing is only added when there are pieces and the start actually moved past
                ' the position boxes.
                If listaPasNesting.Count <> 0 Then
                    If posXInit > CDbl(updPosX.Text) Then posXInit += CDbl(updSpacingX.Text)
                    If posYInit > CDbl(updPosY.Text) Then posYInit += CDbl(updSpacingY.Text)
                End If
                ' The candidate is shrunk by 0.001 on every side, so it may touch neighbours
                ' exactly without counting as an overlap.
                Dim rectProvv As Rect = New Rect(posXInit + 0.001, posYInit + 0.001, dimension.Width - 0.002, dimension.Height - 0.002)
                For Each p As WPassepartout In listaPasNesting
                    Dim Rect As Rect = New Rect(p.Origin.X, p.Origin.Y, p.Width, p.Height)
                    If rectProvv.IntersectsWith(Rect) Then
                        posXInit = -1
                        posYInit = -1
                        Exit For
                    End If
                Next
                ' The candidate must fit within the sheet size given in the size boxes, otherwise
                ' it is rejected.
                If rectProvv.Right > CDbl(updMatSizeX.Text) Then
                    posXInit = -1
                    posYInit = -1
                End If
                If rectProvv.Bottom > CDbl(updMatSizeY.Text) Then
                    posXInit = -1
                    posYInit = -1
                End If
                codNesting = 0
                Return New Point(posXInit, posYInit)
            End If
        Else
            ' Free mode: the piece goes exactly where dropped. Dropping onto a piece only raises
            ' the nesting level in mode "N" when not placing boxes.
            Dim selected As WPassepartout = Nothing
            For Each pass As WPassepartout In listaPasNesting
                Dim pr As Rect = New Rect(pass.Origin.X, pass.Origin.Y, pass.Width, pass.Height)
                If pr.Contains(PointRelease) Then
                    If selected Is Nothing Then
                        selected = pass
                    Else
                        If pass.Width * pass.Height < selected.Width * selected.Height Then
                            selected = pass
                        End If
                    End If
                End If
            Next
            If Not selected Is Nothing AndAlso Not chkBox.IsChecked AndAlso LavorazioneShared.VSettings.NestingMode = "N" Then codNesting = selected.CodNesting + 1
            Return PointRelease
        End If
    End Function

#End Region

#Region "Events Form"
    ''' <summary>
    ''' After confirmation, removes every placed piece, the temp copies and the table rows, refills
    ''' the list and unlocks the controls. The files in the Nesting folder stay.
    ''' </summary>
    Private Sub cmdNew_Click(sender As Object, e As RoutedEventArgs) Handles cmdNew.Click
        If MsgBox(SharedLingua.MLingua(41, "Want to make a new nesting?"), vbQuestion + vbYesNo) = vbYes Then
            rotatioAngle = 0
            CanvasPrev.LayoutTransform = Transform.Identity
            CanvasPP.Children.Clear()
            listaPasNesting.Clear()
            ClearTempFile()
            TabSelectadPass.Rows.Clear()
            RiempiListBoxPas()
            DoEvents(Me.Dispatcher)
            lstPass.SelectedIndex = 0
            DoEvents(Me.Dispatcher)
            updMatSizeX.IsEnabled = True
            updMatSizeY.IsEnabled = True
            cmdClear.IsEnabled = True
            chkBox.IsEnabled = True
            cmdDelSel.IsEnabled = True
            chkFaceDown.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Saves the layout into a folder under mop named in the dialog. The folder gets a copy of each
    ''' placed file with underscores removed from its name, an Index.xml pointing at those copies,
    ''' the sheet size as "W-H" and the face-down flag. An empty name cancels.
    ''' </summary>
    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        Dim F As New SaveNestingDialog()
        F.ShowDialog()
        If Not F.dirName = "" Then
            Dim TabIdx As DataTable = New DataTable
            ' The table name is needed for DataTable.WriteXml and becomes the element name that
            ' Loaded and cmdLoad read back as Tables(0).
            TabIdx.TableName = "Index"
            TabIdx.Columns.Add("FullPath")
            TabIdx.Columns.Add("FileName")
            TabIdx.Columns.Add("offsetX")
            TabIdx.Columns.Add("offsetY")
            TabIdx.Columns.Add("Rotation")
            TabIdx.Columns.Add("CodNesting")
            IO.Directory.CreateDirectory(LavorazioneShared.PathSettings & "\mop\" & F.dirName)
            For Each Rig As DataRow In TabSelectadPass.Rows
                ' Copies overwrite existing files of the same name in the target folder.
                File.Copy(Rig("FullPath"), LavorazioneShared.PathSettings & "\mop\" & F.dirName & "\" & Rig("FileName").ToString.Replace("_", ""), True)
                TabIdx.Rows.Add()
                TabIdx.Rows(TabIdx.Rows.Count - 1)("FullPath") = LavorazioneShared.PathSettings & "\mop\" & F.dirName & "\" & Rig("FileName").ToString.Replace("_", "")
                TabIdx.Rows(TabIdx.Rows.Count - 1)("FileName") = Rig("FileName").ToString.Replace("_", "")
                TabIdx.Rows(TabIdx.Rows.Count - 1)("offsetX") = Rig("offsetX")
                TabIdx.Rows(TabIdx.Rows.Count - 1)("offsetY") = Rig("offsetY")
                TabIdx.Rows(TabIdx.Rows.Count - 1)("Rotation") = Rig("Rotation")
                TabIdx.Rows(TabIdx.Rows.Count - 1)("CodNesting") = Rig("CodNesting")
            Next
            TabIdx.WriteXml(LavorazioneShared.PathSettings & "\mop\" & F.dirName & "\Index.xml")
            ' These two files use the same formats that cmdLoad and Loaded parse: "W-H" split on
            ' the dash, and a CBool-readable flag.
            File.WriteAllText(LavorazioneShared.PathSettings & "\mop\" & F.dirName & "\DimNesting.txt", updMatSizeX.Text & "-" & updMatSizeY.Text)
            File.WriteAllText(LavorazioneShared.PathSettings & "\mop\" & F.dirName & "\FaceDown.txt", chkFaceDown.IsChecked)
        End If
    End Sub

    ''' <summary>
    ''' Replaces the current layout with a saved one. The session is cleared, face-down and sheet
    ''' size are restored, and each piece file is copied into Nesting under a name tagged with the
    ''' folder. The pieces are rebuilt from Index.xml, drawn with rotation applied, and the
    ''' sheet-dependent controls locked.
    ''' </summary>
    Private Sub cmdLoad_Click(sender As Object, e As RoutedEventArgs) Handles cmdLoad.Click
        Dim F As New OpenNestingWindow()
        F.ShowDialog()
        If F.OK Then
            Me.Cursor = Cursors.Wait
            rotatioAngle = 0
            CanvasPrev.LayoutTransform = Transform.Identity
            CanvasPP.Children.Clear()
            listaPasNesting.Clear()
            ClearTempFile()
            TabSelectadPass.Rows.Clear()
            ' A missing index aborts after the sheet has already been cleared.
            If Not IO.File.Exists(F.SelectedPath & "\Index.xml") Then
                MsgBox(F.SelectedPath & "\Index.xml NOT FOUND!", vbExclamation)
                Me.Cursor = Cursors.Arrow
                Exit Sub
            End If
            If Not F.selectedFolder = "" Then
                ' Face-down defaults to unchecked when the saved folder has no FaceDown file.
                chkFaceDown.IsChecked = False
                If IO.File.Exists(F.SelectedPath & "\FaceDown.txt") Then
                    chkFaceDown.IsChecked = CBool(File.ReadAllText(F.SelectedPath & "\FaceDown.txt"))
                End If
                If IO.File.Exists(F.SelectedPath & "\DimNesting.txt") Then
                    Dim Dims() As String = Split(IO.File.ReadAllText(F.SelectedPath & "\DimNesting.txt"), "-")
                    updMatSizeX.Text = CDbl(Dims(0))
                    updMatSizeY.Text = CDbl(Dims(1))
                    CalcolaCanvasSize()
                End If
                Dim ds As DataSet = New DataSet
                ds.ReadXmlSchema(F.SelectedPath & "\Index.xml")
                ds.ReadXml(F.SelectedPath & "\Index.xml")
                If ds.Tables.Count > 0 Then
                    TabSelectadPass = ds.Tables(0)
                    For Each Rig As DataRow In TabSelectadPass.Rows
                        ' Each copy is named upper-cased without extension plus "-" and the folder
                        ' name, e.g. "abc.vds" from folder "Job1" becomes "ABC-Job1.VDS". Pieces
                        ' from different layouts then do not overwrite each other in Nesting.
                        File.Copy(Rig("FullPath"), PathNesting & "\" & Rig("FileName").ToString.ToUpper.Replace(".VDS", "") & "-" & F.selectedFolder & ".VDS", True)
                        Rig("FullPath") = PathNesting & "\" & Rig("FileName").ToString.ToUpper.Replace(".VDS", "") & "-" & F.selectedFolder & ".VDS"
                        listaPasNesting.Add(New WPassepartout(Rig("FullPath")))
                        DoEvents(Me.Dispatcher)
                        If Rig("Rotation") <> 0 Then
                            listaPasNesting(listaPasNesting.Count - 1).Rotate = True
                            listaPasNesting(listaPasNesting.Count - 1).RotationAngle = CDbl(Rig("Rotation"))
                        End If
                        listaPasNesting(listaPasNesting.Count - 1).ID = IO.Path.GetFileName(CStr(Rig("FullPath")))
                        listaPasNesting(listaPasNesting.Count - 1).CodNesting = CInt(Rig("CodNesting"))
                        listaPasNesting(listaPasNesting.Count - 1).Origin = New Point(CDbl(Rig("offsetX")), CDbl(Rig("offsetY")))
                    Next
                End If
                RiempiListBoxPas()
                ' Unlike DeletePass, this redraw applies each piece's stored rotation through
                ' Ruota.
                DrawOnCanvas(False, True)
                DoEvents(Me.Dispatcher)
                lstPass.SelectedIndex = 0
                updMatSizeX.IsEnabled = False
                updMatSizeY.IsEnabled = False
                cmdClear.IsEnabled = False
                chkBox.IsEnabled = False
                cmdDelSel.IsEnabled = False
                chkFaceDown.IsEnabled = False
            End If
            Me.Cursor = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Draws placed pieces onto the sheet, either all of them or only the last added. Each piece
    ''' gets a canvas for its elements and a bordered rectangle one pixel larger drawn over it. Y is
    ''' placed at YVideo of the origin minus the pixel height, so the origin is the piece's
    ''' lower-left corner on screen.
    ''' </summary>
    Private Sub DrawOnCanvas(Optional onlyLast As Boolean = False, Optional daRuotare As Boolean = True)
        If Not onlyLast Then
            For Each Pass In listaPasNesting
                Dim cnv As Canvas = New Canvas
                Pass.MyCanvas = cnv
                ' Ruota is applied only when daRuotare allows it. DeletePass and the temp restore
                ' pass False.
                If Pass.Rotate And daRuotare = True Then Pass.Ruota(Pass.RotationAngle)
                cnv.Tag = Pass.ID
                cnv.Background = New SolidColorBrush(Colors.DarkGray)
                If Pass.isBox Then
                    cnv.Background = New SolidColorBrush(Colors.Transparent)
                End If
                ' Sizes and the origin are first converted from the piece's own unit with
                ' ConvertUM, then scaled to pixels against the sheet size boxes.
                cnv.Width = XVideo(Utility.ConvertUM(Pass.UM, Pass.Width), Me.CanvasPP, CDbl(updMatSizeX.Text))
                cnv.Height = YVideoTop(Utility.ConvertUM(Pass.UM, Pass.Height), Me.CanvasPP, CDbl(updMatSizeY.Text))
                System.Windows.Controls.Panel.SetZIndex(cnv, 1)
                DoEvents(Me.Dispatcher)
                CanvasPP.Children.Add(cnv)
                Canvas.SetLeft(cnv, XVideo(Utility.ConvertUM(Pass.UM, Pass.Origin.X), Me.CanvasPP, CDbl(updMatSizeX.Text)))
                ' Z-index 1 for the content canvas and 2 for the border keeps outlines visible
                ' above the fills.
                Canvas.SetTop(cnv, YVideo(Utility.ConvertUM(Pass.UM, Pass.Origin.Y), Me.CanvasPP, CDbl(updMatSizeY.Text)) - YVideoTop(Utility.ConvertUM(Pass.UM, Pass.Height), Me.CanvasPP, CDbl(updMatSizeY.Text)))
                DoEvents(Me.Dispatcher)
                Dim r1 As Rectangle = New Rectangle
                r1.Tag = Pass.ID
                ' The extra pixel makes the outline enclose the content canvas entirely.
                r1.Width = cnv.Width + 1
                r1.Height = cnv.Height + 1
                r1.Fill = New SolidColorBrush(Colors.Transparent)
                r1.Stroke = New SolidColorBrush(Utility.Hex2RGB("#89000000"))
                r1.StrokeThickness = PEN_SIZE
                ' Boxes are drawn with a transparent background and a dashed gray border, so they
                ' read as frames.
                If Pass.isBox Then
                    r1.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim doublec As DoubleCollection = New DoubleCollection
                    doublec.Add(4)
                    doublec.Add(4)
                    r1.StrokeDashArray = doublec
                End If
                CanvasPP.Children.Add(r1)
                Canvas.SetLeft(r1, XVideo(Utility.ConvertUM(Pass.UM, Pass.Origin.X), Me.CanvasPP, CDbl(updMatSizeX.Text)))
                Canvas.SetTop(r1, YVideo(Utility.ConvertUM(Pass.UM, Pass.Origin.Y), Me.CanvasPP, CDbl(updMatSizeY.Text)) - YVideoTop(Utility.ConvertUM(Pass.UM, Pass.Height), Me.CanvasPP, CDbl(updMatSizeY.Text)))
                Panel.SetZIndex(r1, 2)
                For Each pe As PassElement In Pass.PassElements
                    ' Face-down only applies to non-box pieces, and boxes are always drawn face
                    ' up.
                    pe.DrawForNesting(cnv, Pass.Width, Pass.Height, If(Not Pass.isBox, chkFaceDown.IsChecked, False))
                    DoEvents(Me.Dispatcher)
                Next
                DoEvents(Me.Dispatcher)
            Next
        Else
            ' Appending path: the piece just added by the mouse-up handler is the last in the
            ' list, and Ruota is applied whenever it is rotated.
            Dim Pass As WPassepartout = listaPasNesting(listaPasNesting.Count - 1)
            Dim cnv As Canvas = New Canvas
            Pass.MyCanvas = cnv
            If Pass.Rotate Then Pass.Ruota(Pass.RotationAngle)
            cnv.Tag = Pass.ID
            cnv.Background = New SolidColorBrush(Colors.DarkGray)
            If Pass.isBox Then
                cnv.Background = New SolidColorBrush(Colors.Transparent)
            End If
            cnv.Width = XVideo(Utility.ConvertUM(Pass.UM, Pass.Width), Me.CanvasPP, CDbl(updMatSizeX.Text))
            cnv.Height = YVideoTop(Utility.ConvertUM(Pass.UM, Pass.Height), Me.CanvasPP, CDbl(updMatSizeY.Text))
            System.Windows.Controls.Panel.SetZIndex(cnv, 1)
            DoEvents(Me.Dispatcher)
            CanvasPP.Children.Add(cnv)
            ' Here the origin is scaled without a ConvertUM step, while the height still goes
            ' through ConvertUM.
            Canvas.SetLeft(cnv, XVideo(Pass.Origin.X, Me.CanvasPP, CDbl(updMatSizeX.Text)))
            Canvas.SetTop(cnv, YVideo(Pass.Origin.Y, Me.CanvasPP, CDbl(updMatSizeY.Text)) - YVideoTop(Utility.ConvertUM(Pass.UM, Pass.Height), Me.CanvasPP, CDbl(updMatSizeY.Text)))
            DoEvents(Me.Dispatcher)
            Dim r1 As Rectangle = New Rectangle
            r1.Tag = Pass.ID
            r1.Width = cnv.Width + 1
            r1.Height = cnv.Height + 1
            r1.Fill = New SolidColorBrush(Colors.Transparent)
            r1.Stroke = New SolidColorBrush(Utility.Hex2RGB("#89000000"))
            r1.StrokeThickness = PEN_SIZE
            If Pass.isBox Then
                r1.Stroke = New SolidColorBrush(Colors.Gray)
                Dim doublec As DoubleCollection = New DoubleCollection
                doublec.Add(4)
                doublec.Add(4)
                r1.StrokeDashArray = doublec
            End If
            CanvasPP.Children.Add(r1)
            Canvas.SetLeft(r1, XVideo(Pass.Origin.X, Me.CanvasPP, CDbl(updMatSizeX.Text)))
            Canvas.SetTop(r1, YVideo(Pass.Origin.Y, Me.CanvasPP, CDbl(updMatSizeY.Text)) - YVideoTop(Utility.ConvertUM(Pass.UM, Pass.Height), Me.CanvasPP, CDbl(updMatSizeY.Text)))
            Panel.SetZIndex(r1, 2)
            For Each pe As PassElement In Pass.PassElements
                pe.DrawForNesting(cnv, Pass.Width, Pass.Height, If(Not Pass.isBox, chkFaceDown.IsChecked, False))
            Next
            DoEvents(Me.Dispatcher)
        End If
    End Sub

    ''' <summary>
    ''' Fills the drag ghost canvas with a freshly loaded copy of the selected file, rotated by the
    ''' current rotatioAngle. The canvas is cleared first because it is reused for every drag.
    ''' </summary>
    Private Sub DrawOnMovingCanvas()
        Dim Pass As New WPassepartout(TabAllPass.Rows(lstPass.SelectedIndex)("name"))
        If rotatioAngle <> 0 Then Pass.Rotate = True
        Pass.RotationAngle = rotatioAngle
        Dim cnv As Canvas = movingCanvas
        Pass.MyCanvas = cnv
        ' Old content from a previous drag is removed before drawing.
        cnv.Children.Clear()
        If Pass.Rotate Then Pass.Ruota(Pass.RotationAngle)
        cnv.Tag = Pass.ID
        System.Windows.Controls.Panel.SetZIndex(cnv, 1)
        DoEvents(Me.Dispatcher)
        For Each pe As PassElement In Pass.PassElements
            pe.DrawForNesting(cnv, Pass.Width, Pass.Height, If(Not Pass.isBox, chkFaceDown.IsChecked, False))
        Next
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub ClearTempFile()
        Dim listaFile As List(Of String) = New List(Of String)
        Dim files() As String
        files = (System.IO.Directory.GetFiles(PathNesting))
        If files.Length > 0 Then
            For Each filePath As String In files
                Dim FI As New IO.FileInfo(filePath)
                If FI.Name.Contains("-@temp") Then
                    listaFile.Add(FI.FullName)
                End If
            Next
            For Each f In listaFile
                File.Delete(f)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Cycles the drop rotation 0 → 90 → 180 → -90 → 0, rotating the preview through
    ''' LayoutTransform so the layout around it reflows. The preview turns by the opposite sign of
    ''' the stored angle.
    ''' </summary>
    Private Sub cmdRotate_Click(sender As Object, e As RoutedEventArgs) Handles cmdRotate.Click
        Select Case rotatioAngle
            Case 0
                rotatioAngle = 90
                Dim r As RotateTransform = New RotateTransform(-90)
                CanvasPrev.LayoutTransform = r
            Case 90
                rotatioAngle = 180
                Dim r As RotateTransform = New RotateTransform(180)
                CanvasPrev.LayoutTransform = r
            Case 180
                rotatioAngle = -90
                Dim r As RotateTransform = New RotateTransform(90)
                CanvasPrev.LayoutTransform = r
            Case -90
                rotatioAngle = 0
                Dim r As RotateTransform = New RotateTransform(0)
                CanvasPrev.LayoutTransform = r
        End Select
    End Sub

    ''' <summary>
    ''' Synchronously invokes an empty handler at Background priority. The call returns only after
    ''' the dispatcher has run the queued higher-priority work such as layout, rendering and input,
    ''' which lets the window repaint between long drawing steps.
    ''' </summary>
    Private Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    Private Sub DoEventsHandler()

    End Sub

    ''' <summary>
    ''' Deletes the selected file from the Nesting folder after confirmation and refreshes the list.
    ''' Placed pieces that refer to it are left as they are.
    ''' </summary>
    Private Sub cmdDelSel_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelSel.Click
        If MsgBox(SharedLingua.MLingua(42, "Sure to delete ") & lstPass.SelectedItem & " ?", vbQuestion + vbYesNo) = vbYes Then
            File.Delete(PathNesting & "\" & lstPass.SelectedItem)
            RiempiListBoxPas()
            If lstPass.Items.Count > 0 Then lstPass.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, deletes every file in the Nesting folder, whatever its extension, and
    ''' refreshes the list.
    ''' </summary>
    Private Sub cmdClear_Click(sender As Object, e As RoutedEventArgs) Handles cmdClear.Click
        If MsgBox(SharedLingua.MLingua(43, "Sure to delete all file?"), vbQuestion + vbYesNo) = vbYes Then
            Dim files() As String
            files = (System.IO.Directory.GetFiles(PathNesting))
            If files.Length > 0 Then
                For Each filePath As String In files
                    Dim FI As New IO.FileInfo(filePath)
                    File.Delete(FI.FullName)
                Next
            End If
            RiempiListBoxPas()
        End If
    End Sub

    ''' <summary>
    ''' Marks the session for cutting, stores the bounds of all placed pieces and closes the window.
    ''' The result is read from the public fields toCut, FullBounds and listaPasNesting.
    ''' </summary>
    Private Sub cmdCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdCut.Click
        toCut = True
        FullBounds = GetBounds()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Computes the min/max of every placed piece's origin and far corner in material units.
    ''' </summary>
    Private Function GetBounds() As Rect
        ' The ±100000000 start values are replaced by the first piece.
        Dim xStart As Double = 100000000
        Dim yStart As Double = 100000000
        Dim xEnd As Double = -100000000
        Dim yEnd As Double = -100000000
        For Each Pass As WPassepartout In listaPasNesting
            If Pass.Origin.X < xStart Then xStart = Pass.Origin.X
            If Pass.Origin.X + Pass.Width > xEnd Then xEnd = Pass.Origin.X + Pass.Width
            If Pass.Origin.Y < yStart Then yStart = Pass.Origin.Y
            If Pass.Origin.Y + Pass.Height > yEnd Then yEnd = Pass.Origin.Y + Pass.Height
        Next
        Dim pStart As Point = New Point(xStart, yStart)
        Dim pEnd As Point = New Point(xEnd, yEnd)
        ' With no pieces the start values are never replaced. Because Rect(Point, Point) spans
        ' both points in any order, the result is the square from -100000000 to 100000000.
        Return New Rect(pStart, pEnd)
    End Function

    ''' <summary>
    ''' On close, deletes the temp restore folder so the next open starts a fresh nesting, and
    ''' records the sheet size and face-down flag in XNest.txt and XFaceDown.txt. Unless cutting,
    ''' the per-station FaceDown files are dropped when that side's shared list holds fewer than two
    ''' entries.
    ''' </summary>
    Private Sub frmNesting_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        If IO.Directory.Exists(LavorazioneShared.PathSettings & "\tempNesting") Then
            ' The folder is deleted recursively with all its contents.
            IO.Directory.Delete(LavorazioneShared.PathSettings & "\tempNesting", True)
        End If
        If Not IO.Directory.Exists(LavorazioneShared.PathSettings & "\DimNesting") Then
            IO.Directory.CreateDirectory(LavorazioneShared.PathSettings & "\DimNesting")
        End If
        IO.File.WriteAllText(LavorazioneShared.PathSettings & "\DimNesting\XNest.txt", updMatSizeX.Text & "-" & updMatSizeY.Text)
        IO.File.WriteAllText(LavorazioneShared.PathSettings & "\DimNesting\XFaceDown.txt", chkFaceDown.IsChecked)
        ' File.Delete does not fail when the file is already missing.
        If Not toCut And LavorazioneShared.ListaPassLeft.Count < 2 Then
            IO.File.Delete(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt")
        End If
        If Not toCut And LavorazioneShared.ListaPassRight.Count < 2 Then
            IO.File.Delete(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt")
        End If
    End Sub

    ''' <summary>
    ''' Switching box mode refills the list with the matching files and selects the first. Boxes
    ''' switch to free placement and passepartouts to dock mode.
    ''' </summary>
    Private Sub chkBox_Click(sender As Object, e As RoutedEventArgs) Handles chkBox.Click
        RiempiListBoxPas()
        If lstPass.Items.Count > 0 Then lstPass.SelectedIndex = 0
        If chkBox.IsChecked Then
            rdbFree.IsChecked = True
        Else
            rdbDock.IsChecked = True
        End If
    End Sub

    Private Sub frmNesting_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(10)
        End If
    End Sub

    ''' <summary>
    ''' Vertical spacing follows the horizontal value, so a single spacing applies in both
    ''' directions.
    ''' </summary>
    Private Sub updSpacingX_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updSpacingX.ButtonClick
        updSpacingY.Text = updSpacingX.Text
    End Sub

    Private Sub updSpacingx_KeyDown(sender As Object, e As KeyEventArgs) Handles updSpacingX.KeyDown
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            updSpacingY.Text = updSpacingX.Text
        End If
    End Sub

    ''' <summary>
    ''' Copies one chosen .vds file into the Nesting folder under a unique name, switches to
    ''' passepartout mode and selects the new file in the list.
    ''' </summary>
    Private Sub cmdAddFromFile_Click(sender As Object, e As RoutedEventArgs) Handles cmdAddFromFile.Click
        Dim O As OpenSave = New OpenSave()
        O.ShowDialog()
        If O.FileToLoad <> "" Then
            Dim O1 As Integer = InStrRev(O.FileToLoad, "\")
            ' The name is upper-cased without its extension, e.g. "Frame_2.vds" becomes "FRAME_2".
            Dim name As String = O.FileToLoad.ToString.Substring(O1).ToUpper.Replace(".VDS", "")
            Dim pathLocal As String = PathNesting & "\" & name
            ' If that exact name is free, underscores become dashes ("FRAME-2"). If it is taken,
            ' the underscore form goes into the loop below.
            If Not File.Exists(pathLocal & ".VDS") Then pathLocal = PathNesting & "\" & name.Replace("_", "-")
            ' Loops until the name is free. A numeric suffix after the last underscore in the file
            ' name is incremented ("FRAME_2" → "FRAME_3"), otherwise "_1" is appended ("FRAME-2" →
            ' "FRAME-2_1").
            Do While File.Exists(pathLocal & ".VDS")
                Dim iu As Integer = InStrRev(pathLocal, "_")
                Dim n As Integer
                ' The underscore must lie after the last backslash, so underscores in folder names
                ' are never treated as a suffix.
                If iu > InStrRev(pathLocal, "\") AndAlso Integer.TryParse(pathLocal.Substring(iu), n) Then
                    pathLocal = pathLocal.Substring(0, iu) & (n + 1)
                Else
                    pathLocal &= "_1"
                End If
            Loop
            pathLocal &= ".VDS"
            ' No overwrite is needed because the loop has guaranteed the name is unused.
            File.Copy(O.FileToLoad, pathLocal)
            RiempiListBoxPas()
            O1 = InStrRev(pathLocal, "\")
            name = pathLocal.ToString.Substring(O1)
            ' The handler is called directly to refresh the list in non-box mode before searching
            ' it for the new name.
            chkBox.IsChecked = False
            chkBox_Click(Me, Nothing)
            For rep = 0 To lstPass.Items.Count - 1
                If lstPass.Items(rep) = name Then
                    lstPass.SelectedIndex = rep
                    Exit Sub
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Multi-select version of cmdAddFromFile. It uses the same unique-name rule and refresh for
    ''' each file, so the last file copied ends up selected. A cancelled dialog yields no file names
    ''' and nothing happens.
    ''' </summary>
    Private Sub cmdAddMultiFile_Click(sender As Object, e As RoutedEventArgs) Handles cmdAddMultiFile.Click
        Dim O As System.Windows.Forms.OpenFileDialog = New Forms.OpenFileDialog With {.Filter = "VDS files|*.VDS", .InitialDirectory = LavorazioneShared.VSettings.DefaultPasspartoutPath, .Multiselect = True}
        O.ShowDialog()
        ' The loop variable File shadows System.IO.File, which is why the body calls IO.File
        ' explicitly.
        For Each File In O.FileNames
            Dim O1 As Integer = InStrRev(File, "\")
            Dim name As String = File.ToString.Substring(O1).ToUpper.Replace(".VDS", "")
            Dim pathLocal As String = PathNesting & "\" & name
            If Not IO.File.Exists(pathLocal & ".VDS") Then pathLocal = PathNesting & "\" & name.Replace("_", "-")
            Do While IO.File.Exists(pathLocal & ".VDS")
                Dim iu As Integer = InStrRev(pathLocal, "_")
                Dim n As Integer
                If iu > InStrRev(pathLocal, "\") AndAlso Integer.TryParse(pathLocal.Substring(iu), n) Then
                    pathLocal = pathLocal.Substring(0, iu) & (n + 1)
                Else
                    pathLocal &= "_1"
                End If
            Loop
            pathLocal &= ".VDS"
            IO.File.Copy(File, pathLocal)
            RiempiListBoxPas()
            O1 = InStrRev(pathLocal, "\")
            name = pathLocal.ToString.Substring(O1)
            chkBox.IsChecked = False
            ' Refreshing after every file means each later name search sees all copies made so
            ' far.
            chkBox_Click(Me, Nothing)
            For rep = 0 To lstPass.Items.Count - 1
                If lstPass.Items(rep) = name Then
                    lstPass.SelectedIndex = rep
                    Exit For
                End If
            Next
        Next
    End Sub

#End Region

End Class
