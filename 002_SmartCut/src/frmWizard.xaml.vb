' Builds a mat (passepartout) layout from a mode, a template and size fields, previews it, and
' hands the result to the frmC form's canvas. Each spinner edit, combo pick or dialog result runs
' update, which recomputes the dependent fields for the chosen mode. Then CalcolaCanvasSize,
' DrawOnCanvas and SetBorder redraw the preview, and the PassElement that was built stays in pel.
' Button1_Click reads pel and the size fields to create left and/or right WPassepartout objects on
' frmC.canvasPP. Sizes live as text in the controls and become numbers through implicit Visual
' Basic conversions wherever they are used.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports VStudioWDLL
Imports VStudioClass
Imports _0_WPFLibrary

Imports System.Xml.Linq


''' <summary>
''' The radio handlers and update keep these mode rules. Free takes mat and opening and derives the
''' borders. AutoSize takes opening and borders and derives the mat. Border takes mat and borders
''' and derives the opening. Ext takes only the mat size and draws no opening.
''' </summary>
Public Class frmWizard
    ''' <summary>
    ''' Button1_Click sets these to True when it builds the left (Lleft) or right (Rright)
    ''' passepartout; nothing in this form sets them back to False.
    ''' </summary>
    Public Lleft As Boolean = False
    Public Rright As Boolean = False
    ''' <summary>
    ''' Holds the PassElement built by the latest DrawOnCanvas or CaricaClipArt. Button1_Click adds
    ''' this same object to each passepartout it creates, and the V000 case of DrawOnCanvas reads
    ''' its template back.
    ''' </summary>
    Private pel As PassElement
    ''' <summary>
    ''' Both lists are filled from XML in the same order as the items of cboDefMatSize and
    ''' cboDefOpenSizes, so a combo index can be used directly as a list index.
    ''' </summary>
    Private DefaultMatSizes As New List(Of DefaultSizes)
    Private DefaultOpeningSizes As New List(Of DefaultSizes)
    ''' <summary>
    ''' Origin offset reported by the last template that update built for S003 to S007 and S011;
    ''' DrawOnCanvas adds it to the left and bottom borders to place those templates.
    ''' </summary>
    Private OffsetOrigine As Size = New Size()
    ''' <summary>
    ''' Internal size of the template from the last Free-mode recentering. It is kept between calls,
    ''' so an edit of the bottom or left border, which skips the recentering, still subtracts it
    ''' when deriving top and right. It starts as an empty Size.
    ''' </summary>
    Private SexSey As Size = New Size()
    ''' <summary>
    ''' Setting a radio here fires its Checked handler if it was not already checked, and that
    ''' handler zeroes every size field. The defaults are filled only after that, so they survive.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The letters F, A, B and E pick Free, AutoSize, Border and Ext; any other value leaves
        ' the radios as they are.
        Select Case VSettings.QuickCutMode.ToUpper
            Case "F"
                Me.rdbFree.IsChecked = True
            Case "A"
                Me.rdbAutoSize.IsChecked = True
            Case "B"
                Me.rdbBorder.IsChecked = True
            Case "E"
                Me.rdbExt.IsChecked = True
        End Select

        Lingua.GeneraFileLingua(Me, Me.Title)
        Lingua.ImpostaLingua(Me, Me.Title)
        ' Only the five listed themes change the preview background; any other value leaves the
        ' canvas background unchanged.
        Select Case VSettings.ColorTheme.ToUpper
            Case "RED"
                canvasPP.Background = New SolidColorBrush(Hex2RGB("#FFFF5E00"))
            Case "GREEN"
                canvasPP.Background = New SolidColorBrush(Hex2RGB("#FFB0C81D"))
            Case "BLUE"
                canvasPP.Background = New SolidColorBrush(Hex2RGB("#FF00ADFF"))
            Case "YELLOW"
                canvasPP.Background = New SolidColorBrush(Hex2RGB("#FFE0B509"))
            Case "WHITE"
                canvasPP.Background = New SolidColorBrush(Colors.White)
        End Select
        ' The tool code is kept in imgTool.ToolTip. DrawOnCanvas, Button1_Click and cmdL2_Click
        ' read it back from there as a tool code, not as display text.
        Dim DefaultToolCode As String
        DefaultToolCode = GetToolDefaultPerTipoTaglio(EnumClass.TypeOfCut.Circular, "CREATE")
        imgTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ToolCodeBase(DefaultToolCode)) & ".ico", UriKind.Relative))
        imgTool.ToolTip = DefaultToolCode
        ' With one station and no virtual second station, the right side is unchecked and neither
        ' side can be toggled.
        If Machine.Stations = 1 And VSettings.Virtual2Stations = False Then
            cboRight.IsChecked = False
            cboRight.IsEnabled = False
            cboLeft.IsEnabled = False
        Else
            ' With two stations, a forced single-station setting locks the toggles: Elite checks
            ' only the left side, and any other value checks only the right.
            If VSettings.UsaSoloStazione <> EnumClass.Stazioni.Entrambe Then
                If VSettings.UsaSoloStazione = EnumClass.Stazioni.Elite Then
                    cboRight.IsChecked = False
                    cboLeft.IsChecked = True
                Else
                    cboRight.IsChecked = True
                    cboLeft.IsChecked = False
                End If
                cboRight.IsEnabled = False
                cboLeft.IsEnabled = False
            End If
        End If

        'Check Default Material Sizes.xml file
        LoadDefOpeningSizes()
        ' The combo is cleared and refilled from DefaultMatSizes in list order, which keeps item
        ' indexes aligned with the list.
        LoadDefMatSizes()
        ' The combo text is only a label; DropDownClosed puts it back after each pick.
        cboDefMatSize.Text = "Standard Sizes"
        cboDefMatSize.Items.Clear()
        For Each DefMatSize In DefaultMatSizes
            cboDefMatSize.Items.Add(DefMatSize.Description)

            ' Each entry marked IsDefault overwrites the fields, so when several are marked, the
            ' last one wins.
            If DefMatSize.IsDefault Then
                updMatW.Text = DefMatSize.SizeX
                updMatH.Text = DefMatSize.SizeY
            End If
        Next
        ' Val gives 0 when no entry was marked default, because the radio handler left 0 there.
        ' The first entry then serves, which needs the list to hold at least one entry.
        If Val(updMatW.Text) = 0 Then
            updMatW.Text = DefaultMatSizes(0).SizeX
            updMatH.Text = DefaultMatSizes(0).SizeY
        End If

        ' Opening sizes follow the same rules as mat sizes: the last entry marked default wins,
        ' and index 0 is the fallback.
        cboDefOpenSizes.Text = "Standard Sizes"
        For Each DefOpenSize In DefaultOpeningSizes
            cboDefOpenSizes.Items.Add(DefOpenSize.Description)

            If DefOpenSize.IsDefault Then
                updOpeningW.Text = DefOpenSize.SizeX
                updOpeningH.Text = DefOpenSize.SizeY
            End If
        Next
        If Val(updOpeningW.Text) = 0 Then
            updOpeningW.Text = DefaultOpeningSizes(0).SizeX
            updOpeningH.Text = DefaultOpeningSizes(0).SizeY
        End If

        ' These settings overwrite the reveal, layer and border values the radio handler just set,
        ' including the borders it zeroed.
        updReveal.Text = VSettings.LayerDistances
        updLayer.Text = VSettings.DefaultLayerNumber
        updTopB.Text = VSettings.TopBorder
        updBottomB.Text = VSettings.BottomBorder
        updLeftB.Text = VSettings.LeftBorder
        updRightB.Text = VSettings.RightBorder

        ' The text box inside each editable combo is found by its standard PART_EditableTextBox
        ' template name and given the combo's IsTabStop, so Tab navigation treats it like the
        ' combo itself. The template parts exist only once the control is loaded, which is why
        ' this runs here.
        Dim mtxtMatW As TextBox = TryCast(cboDefMatSize.Template.FindName("PART_EditableTextBox", cboDefMatSize), TextBox)
        If mtxtMatW IsNot Nothing Then
            mtxtMatW.IsTabStop = cboDefMatSize.IsTabStop
        End If

        mtxtMatW = TryCast(cboDefOpenSizes.Template.FindName("PART_EditableTextBox", cboDefOpenSizes), TextBox)
        If mtxtMatW IsNot Nothing Then
            mtxtMatW.IsTabStop = cboDefOpenSizes.IsTabStop
        End If

        ' Runs the first recompute and preview with the loaded defaults, then moves focus to the
        ' opening width.
        update()
        updOpeningW.Focus()
        updOpeningW.internalFocus()
    End Sub

    ''' <summary>
    ''' Opens the tool picker for circular cuts, seeded with the current code. An empty ChosenCode
    ''' means nothing was chosen, and the current tool stays. update redraws the preview because
    ''' DrawOnCanvas takes the tool from the tooltip.
    ''' </summary>
    Private Sub cmdL2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdL2.Click
        Dim ToolDet As New SceltaToolDet
        ToolDet.SceltaPerTestaEsterna = False
        ToolDet.OldTool = imgTool.ToolTip
        ToolDet.TipoDiTaglio = EnumClass.TypeOfCut.Circular
        ToolDet.ShowDialog()
        If ToolDet.ChosenCode <> "" Then
            imgTool.Source = New BitmapImage(New Uri("/immagini/" & Utility.GetToolIconName(ToolDet.ChosenCode) & ".ico", UriKind.Relative))
            imgTool.ToolTip = ToolDet.ChosenCode
            update()
        End If
    End Sub

    ''' <summary>
    ''' Picking a template re-enables layer and reveal, which loading a clip art locks. An empty
    ''' TemplateScelto leaves the template and fields as they were.
    ''' </summary>
    Private Sub cmdChangeTemplate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdChangeTemplate.Click
        Dim ScT As New SceltaTemplate
        ScT.ShowDialog()
        If ScT.TemplateScelto <> "" Then
            txtTemplate.Text = ScT.TemplateScelto
            update()
            updLayer.IsEnabled = True
            updReveal.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Each mode handler clears the preview and zeroes all mat, opening and border fields, so a
    ''' mode switch starts from empty sizes and nothing is drawn until update gets valid input. In
    ''' Free mode, mat and opening are typed in, and the top and right borders are locked because
    ''' update derives them.
    ''' </summary>
    Private Sub rdbFree_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdbFree.Checked
        canvasPP.Children.Clear()
        grpBorders.IsEnabled = True
        grpOpening.IsEnabled = True
        updOpeningH.IsEnabled = True
        updOpeningW.IsEnabled = True
        cboDefOpenSizes.IsEnabled = True
        grpPassepartout.IsEnabled = True
        updMatW.Text = 0
        updMatH.Text = 0
        updOpeningH.Text = 0
        updOpeningW.Text = 0
        updTopB.Text = 0
        updBottomB.Text = 0
        updLeftB.Text = 0
        updRightB.Text = 0
        updReveal.Text = VSettings.LayerDistances
        updLayer.Text = VSettings.DefaultLayerNumber
        updTopB.IsEnabled = False
        updRightB.IsEnabled = False

        cmdClipArt.IsEnabled = False
        cmdChangeTemplate.IsEnabled = True
        ' An empty template, as Ext mode leaves it, falls back to S001 so DrawOnCanvas has
        ' something to draw.
        If txtTemplate.Text = "" Then
            txtTemplate.Text = "S001"
        End If
    End Sub
    ''' <summary>
    ''' In AutoSize the mat group is locked because update derives the mat from borders and opening.
    ''' This is the only mode that enables the clip-art button.
    ''' </summary>
    Private Sub rdbAutoSize_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdbAutoSize.Checked
        canvasPP.Children.Clear()
        grpBorders.IsEnabled = True
        grpOpening.IsEnabled = True
        updOpeningH.IsEnabled = True
        updOpeningW.IsEnabled = True
        cboDefOpenSizes.IsEnabled = True
        grpPassepartout.IsEnabled = False
        updMatW.Text = 0
        updMatH.Text = 0
        updOpeningH.Text = 0
        updOpeningW.Text = 0
        updTopB.Text = 0
        updBottomB.Text = 0
        updLeftB.Text = 0
        updRightB.Text = 0
        updReveal.Text = VSettings.LayerDistances
        updLayer.Text = VSettings.DefaultLayerNumber

        updTopB.IsEnabled = True
        updRightB.IsEnabled = True

        cmdClipArt.IsEnabled = True
        cmdChangeTemplate.IsEnabled = True
        If txtTemplate.Text = "" Then
            txtTemplate.Text = "S001"
        End If
    End Sub
    ''' <summary>
    ''' In Border mode the opening inputs and their size combo are locked because update derives the
    ''' opening from mat and borders.
    ''' </summary>
    Private Sub rdbBorder_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdbBorder.Checked
        canvasPP.Children.Clear()
        grpBorders.IsEnabled = True
        grpOpening.IsEnabled = True
        updOpeningH.IsEnabled = False
        updOpeningW.IsEnabled = False
        cboDefOpenSizes.IsEnabled = False
        grpPassepartout.IsEnabled = True
        updMatW.Text = 0
        updMatH.Text = 0
        updOpeningH.Text = 0
        updOpeningW.Text = 0
        updTopB.Text = 0
        updBottomB.Text = 0
        updLeftB.Text = 0
        updRightB.Text = 0
        updReveal.Text = VSettings.LayerDistances
        updLayer.Text = VSettings.DefaultLayerNumber

        updTopB.IsEnabled = True
        updRightB.IsEnabled = True
        cmdClipArt.IsEnabled = False
        cmdChangeTemplate.IsEnabled = True
        If txtTemplate.Text = "" Then
            txtTemplate.Text = "S001"
        End If
    End Sub
    ''' <summary>
    ''' In Ext mode only the mat size is entered. Borders, opening, reveal and layer are zeroed and
    ''' locked, and the template is cleared, so DrawOnCanvas matches no case and draws nothing.
    ''' Button1_Click then builds passepartouts without an element.
    ''' </summary>
    Private Sub rdbExt_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdbExt.Checked
        canvasPP.Children.Clear()
        grpBorders.IsEnabled = False
        grpOpening.IsEnabled = False
        updOpeningH.IsEnabled = False
        updOpeningW.IsEnabled = False
        cboDefOpenSizes.IsEnabled = False
        grpPassepartout.IsEnabled = True
        updMatW.Text = 0
        updMatH.Text = 0
        updOpeningH.Text = 0
        updOpeningW.Text = 0
        updTopB.Text = 0
        updBottomB.Text = 0
        updLeftB.Text = 0
        updRightB.Text = 0
        updReveal.Text = 0
        updLayer.Text = 0

        updTopB.IsEnabled = False
        updRightB.IsEnabled = False
        cmdClipArt.IsEnabled = False
        cmdChangeTemplate.IsEnabled = False
        txtTemplate.Text = ""
    End Sub

    ''' <summary>
    ''' Shared by the buttons of all ten spinners. The control's Name goes to update, which uses it
    ''' to tell a bottom or left border edit from any other edit. The late-bound sender.name also
    ''' works when a caller passes the window itself.
    ''' </summary>
    Private Sub updRightB_ButtonClick(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles updOpeningW.ButtonClick, updLayer.ButtonClick, updReveal.ButtonClick, updTopB.ButtonClick, updBottomB.ButtonClick, updLeftB.ButtonClick, updRightB.ButtonClick, updOpeningH.ButtonClick, updMatW.ButtonClick, updMatH.ButtonClick
        update(sender.name)
    End Sub
    Private Sub updRightB_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles updOpeningW.KeyDown, updLayer.KeyDown, updReveal.KeyDown, updTopB.KeyDown, updBottomB.KeyDown, updLeftB.KeyDown, updRightB.KeyDown, updOpeningH.KeyDown, updMatW.KeyDown, updMatH.KeyDown
        ' Only Enter and Tab commit a typed value and recompute; other keys do not.
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            ' Keeps uniform borders uniform. If top is set to a non-zero value while bottom, left
            ' and right are equal, all three take the top value; for example, with 50/50/50/50 and
            ' top typed as 60, all four become 60. The equality tests compare the texts as
            ' strings, so 50 and 50.0 count as different.
            If sender.name.toupper = "UPDTOPB" AndAlso (updTopB.Text <> 0 And updBottomB.Text = updLeftB.Text And updLeftB.Text = updRightB.Text) Then
                updBottomB.Text = updTopB.Text
                updLeftB.Text = updTopB.Text
                updRightB.Text = updTopB.Text
            End If
            update(sender.name)
        End If

        If e.Key = Key.F1 Then
            Lingua.OpenHelp(2)
        End If
    End Sub
    ''' <summary>
    ''' Ext mode needs both mat sizes. The other modes need something in the preview; after a mode
    ''' switch the canvas stays empty until an update succeeds.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
        If rdbExt.IsChecked And (updMatW.Text = 0 Or updMatH.Text = 0) Then Exit Sub
        If Not rdbExt.IsChecked And canvasPP.Children.Count = 0 Then Exit Sub
        frmC.cbxOutsidecut.IsChecked = False
        frmC.cbxOutsideCut1.IsChecked = False

        Try
            ' The wait cursor is set and DoEvents pumps the dispatcher, so the cursor shows before
            ' the work starts.
            Me.Cursor = Input.Cursors.Wait
            DoEvents(Me.Dispatcher)

            ' These are per-layer lists for ReBuildForCut. For 3 layers, TypeList holds levels 1,
            ' 2, 3, TypeListCounter holds three Circular values, and ToolListCounter holds three
            ' copies of the tool code.
            Dim TypeListCounter As New List(Of EnumClass.TypeOfCut)
            ' updLayer.Text − 1 is computed as a number. With 0 layers, as in Ext mode, all three
            ' lists stay empty.
            For I = 0 To updLayer.Text - 1
                TypeListCounter.Add(EnumClass.TypeOfCut.Circular)
            Next
            Dim TypeList As New List(Of Short)
            For I = 1 To CInt(updLayer.Text)
                TypeList.Add(I)
            Next
            Dim ToolListCounter As New List(Of String)
            For I = 0 To updLayer.Text - 1
                ToolListCounter.Add(imgTool.ToolTip)
            Next

            ' The tags L and R mark this run's canvases and outlines on frmC.canvasPP, so a later
            ' run can find and remove them.
            Dim Canvas1 As New Canvas
            Dim Canvas2 As New Canvas
            Canvas1.Tag = "L"
            Canvas2.Tag = "R"

            ' Left side: the new WPassepartout goes into MyPassP and becomes the only entry of
            ' ListaPassLeft. Earlier left elements are removed, then the canvas is sized, anchored
            ' bottom-left and outlined. Info records the template code, such as "S001 from
            ' QuickCut".
            If cboLeft.IsChecked = True Then
                MyPassP = New WPassepartout(updMatW.Text, updMatH.Text)
                MyPassP.Width = updMatW.Text
                MyPassP.Height = updMatH.Text
                MyPassP.Notes = ""
                MyPassP.Path = ""
                MyPassP.UM = VSettings.UM
                MyPassP.Info = txtTemplate.Text & " from QuickCut"
                ' Only the left path deletes DimaPieces.dat in the settings folder and sets
                ' FromDimaPieces to 1.
                IO.File.Delete(PathSettings & "\DimaPieces.dat")
                FromDimaPieces = 1
                Lleft = True
                ListaPassLeft.Clear()
                Dim LstUIELeft As New List(Of Windows.UIElement)
                ' Matching elements are collected first and removed afterwards, because removing
                ' from Children while enumerating it would throw.
                For Each uie As Windows.UIElement In frmC.canvasPP.Children
                    If TypeOf uie Is Canvas Then
                        If CType(uie, Canvas).Tag = "L" Then LstUIELeft.Add(uie)
                    End If
                    If TypeOf uie Is Rectangle Then
                        If CType(uie, Rectangle).Tag = "L" Then LstUIELeft.Add(uie)
                    End If
                Next
                For Each uie As Windows.UIElement In LstUIELeft
                    frmC.canvasPP.Children.Remove(uie)
                Next
                ListaPassLeft.Add(MyPassP)
                Canvas1.Background = New SolidColorBrush(Colors.DarkGray)
                MyPassP.MyCanvas = Canvas1
                ' The mat size in its own unit and the machine size in mm both pass through
                ' ConvertUM before XVideo and YVideoTop scale them against frmC.canvasPP.
                Canvas1.Width = XVideo(ConvertUM(MyPassP.UM, MyPassP.Width), frmC.canvasPP, Utility.ConvertUM("mm", Machine.Dimensione.Width))
                Canvas1.Height = YVideoTop(ConvertUM(MyPassP.UM, MyPassP.Height), frmC.canvasPP, Utility.ConvertUM("mm", Machine.Dimensione.Height))
                frmC.canvasPP.Children.Add(Canvas1)
                Canvas.SetLeft(Canvas1, 0)
                ' The top offset is the canvas height minus the child height, which pins the mat
                ' to the bottom edge. The outline uses the same position and is one unit larger
                ' each way, so its stroke surrounds the mat.
                Canvas.SetTop(Canvas1, frmC.canvasPP.Height - Canvas1.Height)
                Dim RectCanvas1 As New Rectangle
                RectCanvas1.Tag = "L"
                RectCanvas1.Width = Canvas1.Width + 1
                RectCanvas1.Height = Canvas1.Height + 1
                RectCanvas1.Fill = New SolidColorBrush(Colors.Transparent)
                RectCanvas1.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                RectCanvas1.StrokeThickness = PEN_SIZE
                frmC.canvasPP.Children.Add(RectCanvas1)
                Canvas.SetLeft(RectCanvas1, 0)
                Canvas.SetTop(RectCanvas1, frmC.canvasPP.Height - Canvas1.Height)
                ' Outside Ext mode, pel is added, rebuilt for cutting from a clone of its template
                ' with the per-layer lists, and drawn on this side's canvas at the mat size.
                If rdbExt.IsChecked = False Then
                    MyPassP.PassElements.Add(pel)
                    pel.ReBuildForCut(pel.ObjTemplate.clone, TypeList, TypeListCounter, ToolListCounter)
                    pel.Draw(Canvas1, MyPassP.Width, MyPassP.Height)
                End If
            End If

            ' The right side mirrors the left, without the Info text or the DimaPieces reset. When
            ' both sides are checked, MyPassP ends up holding the right passepartout, and the same
            ' pel belongs to both.
            If cboRight.IsChecked = True Then
                MyPassP = New WPassepartout(updMatW.Text, updMatH.Text)
                MyPassP.Width = updMatW.Text
                MyPassP.Height = updMatH.Text
                MyPassP.Notes = ""
                MyPassP.Path = ""
                MyPassP.UM = VSettings.UM
                Rright = True
                ListaPassRight.Clear()
                Dim LstUIERight As New List(Of Windows.UIElement)
                For Each uie As Windows.UIElement In frmC.canvasPP.Children
                    If TypeOf uie Is Canvas Then
                        If CType(uie, Canvas).Tag = "R" Then LstUIERight.Add(uie)
                    End If
                    If TypeOf uie Is Rectangle Then
                        If CType(uie, Rectangle).Tag = "R" Then LstUIERight.Add(uie)
                    End If
                Next
                For Each uie As Windows.UIElement In LstUIERight
                    frmC.canvasPP.Children.Remove(uie)
                Next
                ' The right mat's origin is X_ZeroPezzoDX, converted with ConvertUM, minus the mat
                ' width, which places its right edge at that point. For example, a converted value
                ' of 1000 and a width of 500 give Origin.X 500.
                MyPassP.Origin = New Point(Utility.ConvertUM("mm", Machine.X_ZeroPezzoDX) - MyPassP.Width, 0)
                ListaPassRight.Add(MyPassP)
                Canvas2.Background = New SolidColorBrush(Colors.DarkGray)
                MyPassP.MyCanvas = Canvas2
                Canvas2.Width = XVideo(ConvertUM(MyPassP.UM, MyPassP.Width), frmC.canvasPP, Utility.ConvertUM("mm", Machine.Dimensione.Width))
                Canvas2.Height = YVideoTop(ConvertUM(MyPassP.UM, MyPassP.Height), frmC.canvasPP, Utility.ConvertUM("mm", Machine.Dimensione.Height))
                frmC.canvasPP.Children.Add(Canvas2)
                ' Anchored bottom-right: the left offset is the frmC canvas width minus the child
                ' width.
                Canvas.SetLeft(Canvas2, frmC.canvasPP.Width - Canvas2.Width)
                Canvas.SetTop(Canvas2, frmC.canvasPP.Height - Canvas2.Height)
                Dim RectCanvas2 As New Rectangle
                RectCanvas2.Tag = "R"
                RectCanvas2.Width = Canvas2.Width + 1
                RectCanvas2.Height = Canvas2.Height + 1
                RectCanvas2.Fill = New SolidColorBrush(Colors.Transparent)
                RectCanvas2.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                RectCanvas2.StrokeThickness = PEN_SIZE
                frmC.canvasPP.Children.Add(RectCanvas2)
                Canvas.SetLeft(RectCanvas2, frmC.canvasPP.Width - Canvas2.Width)
                Canvas.SetTop(RectCanvas2, frmC.canvasPP.Height - Canvas2.Height)
                If rdbExt.IsChecked = False Then
                    MyPassP.PassElements.Add(pel)
                    pel.ReBuildForCut(pel.ObjTemplate.clone, TypeList, TypeListCounter, ToolListCounter)
                    pel.Draw(Canvas2, MyPassP.Width, MyPassP.Height)
                End If
            End If
            ' The form closes only when every checked side was built without an exception; on
            ' failure it stays open and shows the message.
            Me.Cursor = Input.Cursors.Arrow
            Close()
        Catch ex As Exception
            ' Shows the message plus the stack trace from one character past its last backslash,
            ' because LastIndexOf is zero-based and Mid is one-based. A trace ending in
            ' ...\dir\file.vb shows file.vb. With no backslash, LastIndexOf gives -1 and the whole
            ' trace is shown.
            MsgBox(ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2))
        End Try
    End Sub

    ''' <summary>
    ''' A clip art is placed inside the borders, so all four must be non-zero. The plot file chosen
    ''' in frmOpenPlt is loaded as template V000; an empty FileToLoad means the dialog was
    ''' cancelled.
    ''' </summary>
    Private Sub cmdClipArt_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdClipArt.Click
        If updBottomB.Text = 0 Or updTopB.Text = 0 Or updLeftB.Text = 0 Or updRightB.Text = 0 Then
            MsgBox(MLingua(13, "Borders can't be 0"), vbExclamation)
            Exit Sub
        End If
        Dim OPl As New frmOpenPlt
        OPl.ShowDialog()
        If OPl.FileToLoad <> "" Then
            Me.Cursor = Input.Cursors.Wait
            DoEvents(Me.Dispatcher)
            txtTemplate.Text = "V000"
            CaricaClipArt(OPl.FileToLoad)
            update()
            ' A clip art is drawn as a single level, so layer and reveal stay locked until a
            ' template is picked again.
            updLayer.IsEnabled = False
            updReveal.IsEnabled = False
            Me.Cursor = Input.Cursors.Arrow
        End If
    End Sub
    ''' <summary>
    ''' A negative index means no item is selected, as after the text is reset to the label.
    ''' Returning early avoids indexing the list with -1, and because the selection drops back,
    ''' picking the same entry again still raises this event.
    ''' </summary>
    Private Sub cboDefOpenSizes_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboDefOpenSizes.SelectionChanged
        If CType(sender, ComboBox).SelectedIndex < 0 Then Exit Sub
        updOpeningW.Text = DefaultOpeningSizes.Item(CType(sender, ComboBox).SelectedIndex).SizeX
        updOpeningH.Text = DefaultOpeningSizes.Item(CType(sender, ComboBox).SelectedIndex).SizeY
        update()
    End Sub
    Private Sub cboDefMatSize_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboDefMatSize.SelectionChanged
        If CType(sender, ComboBox).SelectedIndex < 0 Then Exit Sub
        updMatW.Text = DefaultMatSizes.Item(CType(sender, ComboBox).SelectedIndex).SizeX
        updMatH.Text = DefaultMatSizes.Item(CType(sender, ComboBox).SelectedIndex).SizeY
        update()
    End Sub

    Private Sub ComboBox1_DropDownClosed(sender As System.Object, e As System.EventArgs) Handles cboDefOpenSizes.DropDownClosed, cboDefMatSize.DropDownClosed
        sender.text = "Standard Sizes"
    End Sub
    Private Sub cboDefMatSize_DropDownOpened(sender As System.Object, e As System.EventArgs) Handles cboDefMatSize.DropDownOpened

    End Sub
    ''' <summary>
    ''' Recomputes the derived fields for the current mode and template, then redraws. A failed
    ''' precondition exits before the canvas is cleared, so the last preview stays. Sender is the
    ''' name of the edited control, or empty.
    ''' </summary>
    Private Sub update(Optional Sender As String = "")
        ' These templates use a uniform formula: the layers add 2 × reveal × (layers − 1) to each
        ' opening dimension. The other templates ask their template object for this extra size.
        If txtTemplate.Text = "S001" OrElse txtTemplate.Text = "S002" OrElse txtTemplate.Text = "S008" OrElse txtTemplate.Text = "S009" OrElse txtTemplate.Text = "S010" OrElse txtTemplate.Text = "V000" Then
            If rdbFree.IsChecked = True Then
                ' Free mode needs all four sizes non-zero and a mat at least as large as the
                ' opening plus the layer extra, on both axes.
                If updMatH.Text = 0 Or updMatW.Text = 0 _
                    Or updOpeningH.Text = 0 Or updOpeningW.Text = 0 OrElse (updMatH.Text < updOpeningH.Text + 2 * updReveal.Text * (updLayer.Text - 1) _
                    Or updMatW.Text < updOpeningW.Text + 2 * updReveal.Text * (updLayer.Text - 1)) Then Exit Sub

                ' Unless bottom or left was just edited (names compared case-insensitively), left
                ' and bottom are centred as (mat − (opening + extra)) / 2. For example, a 500×400
                ' mat, a 300×200 opening, reveal 5 and 3 layers give an extra of 20, so left and
                ' bottom are both 90.
                If Sender.ToUpper <> "UPDBOTTOMB" And Sender.ToUpper <> "UPDLEFTB" Then
                    updLeftB.Text = (updMatW.Text - (updOpeningW.Text + 2 * updReveal.Text * (updLayer.Text - 1))) / 2
                    updBottomB.Text = (updMatH.Text - (updOpeningH.Text + 2 * updReveal.Text * (updLayer.Text - 1))) / 2
                End If
                ' Top and right take what is left, so an edited bottom or left is kept and the
                ' opposite side absorbs the change; in the example, a bottom of 70 gives top = 400
                ' − (70 + 200 + 20) = 110. CDbl on the first operand makes + add numbers, since
                ' two Text strings joined by + would concatenate.
                updTopB.Text = updMatH.Text - (CDbl(updBottomB.Text) + updOpeningH.Text + 2 * updReveal.Text * (updLayer.Text - 1))
                updRightB.Text = updMatW.Text - (CDbl(updLeftB.Text) + updOpeningW.Text + 2 * updReveal.Text * (updLayer.Text - 1))
            End If

            ' AutoSize: mat = both borders + opening + extra. For example, borders of 50, a
            ' 300×200 opening, reveal 5 and 2 layers (extra 10) give a 410×310 mat.
            If rdbAutoSize.IsChecked = True Then
                If updOpeningW.Text = 0 Or updOpeningH.Text = 0 Or updTopB.Text = 0 Or updBottomB.Text = 0 _
                    Or updLeftB.Text = 0 Or updRightB.Text = 0 Then Exit Sub

                updMatH.Text = CDbl(updTopB.Text) + updBottomB.Text + updOpeningH.Text + 2 * updReveal.Text * (updLayer.Text - 1)
                updMatW.Text = CDbl(updLeftB.Text) + updRightB.Text + updOpeningW.Text + 2 * updReveal.Text * (updLayer.Text - 1)
            End If

            ' Border mode: opening = mat − both borders − extra. For example, a 500×400 mat,
            ' borders of 50, reveal 5 and 2 layers give a 390×290 opening.
            If rdbBorder.IsChecked = True Then
                If updMatH.Text = 0 Or updMatW.Text = 0 Or updTopB.Text = 0 Or updBottomB.Text = 0 _
                    Or updLeftB.Text = 0 Or updRightB.Text = 0 Then Exit Sub

                updOpeningH.Text = updMatH.Text - updTopB.Text - updBottomB.Text - 2 * updReveal.Text * (updLayer.Text - 1)
                updOpeningW.Text = updMatW.Text - updLeftB.Text - updRightB.Text - 2 * updReveal.Text * (updLayer.Text - 1)
            End If
        Else
            ' For S003 to S007 and S011, a template object is built and its
            ' OffsetGlobalInternalSize takes the place of the uniform extra. txtTemplate must hold
            ' one of these six codes for NewCreated to be set.
            If rdbFree.IsChecked = True Then
                If updMatH.Text = 0 Or updMatW.Text = 0 _
                    Or updOpeningH.Text = 0 Or updOpeningW.Text = 0 OrElse (updMatH.Text < updOpeningH.Text + 2 * updReveal.Text * (updLayer.Text - 1) _
                    Or updMatW.Text < updOpeningW.Text + 2 * updReveal.Text * (updLayer.Text - 1)) Then Exit Sub

                If Sender.ToUpper <> "UPDBOTTOMB" And Sender.ToUpper <> "UPDLEFTB" Then
                    ' RevealList holds layers − 1 copies of the reveal; for example, 3 layers with
                    ' reveal 5 give 5, 5.
                    Dim RevealList As New List(Of Double)
                    For i = 0 To updLayer.Text - 2
                        RevealList.Add(updReveal.Text)
                    Next
                    Dim NewCreated As Object
                    Select Case txtTemplate.Text
                        Case "S003"
                            NewCreated = New S003(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                        Case "S004"
                            NewCreated = New S004(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                        Case "S005"
                            NewCreated = New S005(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                        Case "S006"
                            NewCreated = New S006(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                        Case "S007"
                            NewCreated = New S007(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                        Case "S011"
                            NewCreated = New S011(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    End Select
                    ' Both offsets are stored. SexSey is used for top and right below, and by
                    ' later calls that skip this block.
                    OffsetOrigine = New Size(NewCreated.OffsetOriginPosition.Width, NewCreated.OffsetOriginPosition.height)
                    SexSey = New Size(NewCreated.OffsetGlobalInternalSize.Width, NewCreated.OffsetGlobalInternalSize.height)
                    ' Results are rounded with VSettings.FormatString before they go back into the
                    ' fields.
                    updLeftB.Text = Format((updMatW.Text - (updOpeningW.Text + NewCreated.OffsetGlobalInternalSize.width)) / 2, VSettings.FormatString)
                    updBottomB.Text = Format((updMatH.Text - (updOpeningH.Text + NewCreated.OffsetGlobalInternalSize.height)) / 2, VSettings.FormatString)
                End If
                updTopB.Text = Format(updMatH.Text - (CDbl(updBottomB.Text) + updOpeningH.Text + SexSey.Height), VSettings.FormatString)
                updRightB.Text = Format(updMatW.Text - (CDbl(updLeftB.Text) + updOpeningW.Text + SexSey.Width), VSettings.FormatString)
            End If


            ' AutoSize with these templates: mat = borders + opening + the template's internal
            ' size. Only OffsetOrigine is refreshed; SexSey keeps its earlier value.
            If rdbAutoSize.IsChecked = True Then
                If updOpeningW.Text = 0 Or updOpeningH.Text = 0 Or updTopB.Text = 0 Or updBottomB.Text = 0 _
                    Or updLeftB.Text = 0 Or updRightB.Text = 0 Then Exit Sub
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                Dim NewCreated As Object
                Select Case txtTemplate.Text
                    Case "S003"
                        NewCreated = New S003(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S004"
                        NewCreated = New S004(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S005"
                        NewCreated = New S005(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S006"
                        NewCreated = New S006(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S007"
                        NewCreated = New S007(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S011"
                        NewCreated = New S011(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                End Select
                OffsetOrigine = New Size(NewCreated.OffsetOriginPosition.Width, NewCreated.OffsetOriginPosition.height)
                updMatH.Text = Format(CDbl(updTopB.Text) + updBottomB.Text + updOpeningH.Text + NewCreated.OffsetGlobalInternalSize.height, VSettings.FormatString)
                updMatW.Text = Format(CDbl(updLeftB.Text) + updRightB.Text + updOpeningW.Text + NewCreated.OffsetGlobalInternalSize.width, VSettings.FormatString)

            End If

            ' Border mode with these templates needs two builds. The first uses the space inside
            ' the borders as its opening, giving the internal size and so the opening. The second
            ' is built from that opening, so OffsetOrigine matches the size that is drawn.
            If rdbBorder.IsChecked = True Then
                If updMatH.Text = 0 Or updMatW.Text = 0 Or updTopB.Text = 0 Or updBottomB.Text = 0 _
                    Or updLeftB.Text = 0 Or updRightB.Text = 0 Then Exit Sub
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                Dim NewCreated As Object
                Select Case txtTemplate.Text
                    Case "S003"
                        NewCreated = New S003(updMatW.Text - updLeftB.Text - updRightB.Text, updMatH.Text - updTopB.Text - updBottomB.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S004"
                        NewCreated = New S004(updMatW.Text - updLeftB.Text - updRightB.Text, updMatH.Text - updTopB.Text - updBottomB.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S005"
                        NewCreated = New S005(updMatW.Text - updLeftB.Text - updRightB.Text, updMatH.Text - updTopB.Text - updBottomB.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S006"
                        NewCreated = New S006(updMatW.Text - updLeftB.Text - updRightB.Text, updMatH.Text - updTopB.Text - updBottomB.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S007"
                        NewCreated = New S007(updMatW.Text - updLeftB.Text - updRightB.Text, updMatH.Text - updTopB.Text - updBottomB.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S011"
                        NewCreated = New S011(updMatW.Text - updLeftB.Text - updRightB.Text, updMatH.Text - updTopB.Text - updBottomB.Text, updLayer.Text, RevealList, 0, 0)
                End Select
                updOpeningH.Text = updMatH.Text - updTopB.Text - updBottomB.Text - NewCreated.OffsetGlobalInternalSize.height
                updOpeningW.Text = updMatW.Text - updLeftB.Text - updRightB.Text - NewCreated.OffsetGlobalInternalSize.width
                Select Case txtTemplate.Text
                    Case "S003"
                        NewCreated = New S003(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S004"
                        NewCreated = New S004(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S005"
                        NewCreated = New S005(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S006"
                        NewCreated = New S006(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S007"
                        NewCreated = New S007(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                    Case "S011"
                        NewCreated = New S011(updOpeningW.Text, updOpeningH.Text, updLayer.Text, RevealList, 0, 0)
                End Select
                OffsetOrigine = New Size(NewCreated.OffsetOriginPosition.Width, NewCreated.OffsetOriginPosition.height)
            End If
        End If
        ' Order matters here: the canvas is sized before drawing, and the border guides are added
        ' last so they sit above the drawing.
        canvasPP.Children.Clear()
        CalcolaCanvasSize()
        DrawOnCanvas()
        SetBorder()

    End Sub
    ''' <summary>
    ''' Builds a PassElement for the current template from the opening, reveal and layer fields,
    ''' draws it on the preview at the mat size and keeps it in pel. An unknown or empty template
    ''' draws nothing and leaves pel unchanged.
    ''' </summary>
    Private Sub DrawOnCanvas()
        Dim StartingPoint As Point = New Point()
        ' The default origin is the lower-left corner of the innermost opening: the border plus
        ' one reveal per layer beyond the first. For example, left 90, reveal 5 and 3 layers give
        ' X = 100. S003 to S007 and S011 replace this with border + OffsetOrigine.
        StartingPoint.X = updLeftB.Text + updReveal.Text * (updLayer.Text - 1)
        StartingPoint.Y = updBottomB.Text + updReveal.Text * (updLayer.Text - 1)
        Select Case txtTemplate.Text.ToUpper
            Case "S001"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                ' The layer count passed is RevealList.Count + 1, which equals the layer field.
                Dim NewLayout01 As S001 = New S001(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                ' Each layer's cut type comes from the first character of the tool's TypesOfCut
                ' text, converted implicitly to the enum, so that character has to be numeric.
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout01, LevelList, TypeList, ToolList, False)

                ' The element is drawn on the preview at the mat size, and pel then refers to it
                ' for Button1_Click.
                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            ' S002, S008, S009 and S010 repeat the S001 steps with their own layout class and the
            ' default origin.
            Case "S002"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                Dim NewLayout02 As S002 = New S002(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout02, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            ' S003 to S007 and S011 repeat the same steps, but place the origin with OffsetOrigine
            ' from update.
            Case "S003"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                StartingPoint.X = updLeftB.Text + OffsetOrigine.Width
                StartingPoint.Y = updBottomB.Text + OffsetOrigine.Height
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                Dim NewLayout03 As S003 = New S003(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout03, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            Case "S004"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                StartingPoint.X = updLeftB.Text + OffsetOrigine.Width
                StartingPoint.Y = updBottomB.Text + OffsetOrigine.Height
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                Dim NewLayout04 As S004 = New S004(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout04, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            Case "S005"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                StartingPoint.X = updLeftB.Text + OffsetOrigine.Width
                StartingPoint.Y = updBottomB.Text + OffsetOrigine.Height
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                Dim NewLayout05 As S005 = New S005(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout05, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            Case "S006"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                StartingPoint.X = updLeftB.Text + OffsetOrigine.Width
                StartingPoint.Y = updBottomB.Text + OffsetOrigine.Height
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                Dim NewLayout06 As S006 = New S006(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout06, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            Case "S007"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                StartingPoint.X = updLeftB.Text + OffsetOrigine.Width
                StartingPoint.Y = updBottomB.Text + OffsetOrigine.Height
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                Dim NewLayout07 As S007 = New S007(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout07, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            Case "S008"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                Dim NewLayout08 As S008 = New S008(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout08, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            Case "S009"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                Dim NewLayout09 As S009 = New S009(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout09, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            Case "S010"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                Dim NewLayout10 As S010 = New S010(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout10, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            Case "S011"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To updLayer.Text - 2
                    RevealList.Add(updReveal.Text)
                Next
                StartingPoint.X = updLeftB.Text + OffsetOrigine.Width
                StartingPoint.Y = updBottomB.Text + OffsetOrigine.Height
                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y
                Dim NewLayout11 As S011 = New S011(MainWidth, MainHeight, RevealList.Count + 1, RevealList, XOrigin, YOrigin)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For I = 0 To updLayer.Text - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next
                Dim LevelList As New List(Of Short)
                For I = 1 To CInt(updLayer.Text)
                    LevelList.Add(I)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To updLayer.Text - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewLayout11, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
            ' V000 reuses the clip-art template already in pel. Redraw resizes it to the opening
            ' and moves it to the origin, and each aperture gets level 1 and the current tool, so
            ' the counts come from pel.Apertures rather than the layer field. pel must hold a V000
            ' template, as CaricaClipArt leaves it.
            Case "V000"
                Dim MainWidth As Double = updOpeningW.Text
                Dim MainHeight As Double = updOpeningH.Text
                Dim RevealList As New List(Of Double)
                For i = 0 To pel.Apertures.Count - 2
                    RevealList.Add(0)
                Next

                Dim XOrigin As Double = StartingPoint.X
                Dim YOrigin As Double = StartingPoint.Y

                Dim NewHolder As V000 = pel.ObjTemplate
                NewHolder.Redraw(MainWidth, MainHeight, XOrigin, YOrigin, Nothing)
                Dim TypeList As New List(Of EnumClass.TypeOfCut)
                For i = 0 To pel.Apertures.Count - 1
                    TypeList.Add(GetToolByCode(imgTool.ToolTip).TypesOfCut.Substring(0, 1))
                Next

                Dim LevelList As New List(Of Short)
                For i = 1 To pel.Apertures.Count
                    LevelList.Add(1)
                Next
                Dim ToolList As New List(Of String)
                For I = 0 To pel.Apertures.Count - 1
                    ToolList.Add(imgTool.ToolTip)
                Next
                Dim NewPE As New PassElement(NewHolder, LevelList, TypeList, ToolList, False)

                NewPE.Draw(canvasPP, updMatW.Text, updMatH.Text, True)
                pel = NewPE
        End Select
    End Sub
    ''' <summary>
    ''' Adds four dashed guide lines for the borders to the preview; Ext mode gets none. Any
    ''' exception, such as text that does not convert to a number, is swallowed, and the remaining
    ''' lines are not drawn.
    ''' </summary>
    Private Sub SetBorder()
        If rdbExt.IsChecked = True Then Exit Sub
        Try
            ' Lines without a Tag are removed as earlier guides; tagged lines stay on the canvas.
            Dim LstUIE As New List(Of Windows.UIElement)
            For Each uie As Windows.UIElement In canvasPP.Children
                If TypeOf uie Is Line Then
                    If CType(uie, Line).Tag Is Nothing Then LstUIE.Add(uie)
                End If
            Next
            For Each uie As Windows.UIElement In LstUIE
                canvasPP.Children.Remove(uie)
            Next
            ' Dash pattern of 8 on, 8 off, shared by all four lines.
            Dim myDashArray = New DoubleCollection()
            myDashArray.Add(8)
            myDashArray.Add(8)

            Dim ltop As New Line()
            ' A border of 0 or less keeps its line on the canvas, but hidden.
            If updTopB.Text <= 0 Then ltop.Visibility = Visibility.Hidden
            ltop.X1 = 0
            ' Positions are scaled with the mat size as reference. The top line sits at mat height
            ' minus the top border, and the right line at mat width minus the right border.
            ltop.X2 = XVideo(updMatW.Text, canvasPP, updMatW.Text)
            ltop.Y1 = YVideo(updMatH.Text - updTopB.Text, canvasPP, updMatH.Text)
            ltop.Y2 = YVideo(updMatH.Text - updTopB.Text, canvasPP, updMatH.Text)
            ltop.Opacity = 0.5
            ltop.StrokeThickness = 1
            ltop.Stroke = New SolidColorBrush(Colors.DarkGreen)
            ltop.StrokeDashArray = myDashArray
            ltop.StrokeDashCap = PenLineCap.Square
            canvasPP.Children.Add(ltop)
            Dim lBottom As New Line()
            If updBottomB.Text <= 0 Then lBottom.Visibility = Visibility.Hidden
            lBottom.X1 = 0
            lBottom.X2 = XVideo(updMatW.Text, canvasPP, updMatW.Text)
            lBottom.Y1 = YVideo(updBottomB.Text, canvasPP, updMatH.Text)
            lBottom.Y2 = YVideo(updBottomB.Text, canvasPP, updMatH.Text)
            lBottom.Opacity = 0.5
            lBottom.StrokeThickness = 1
            lBottom.Stroke = New SolidColorBrush(Colors.DarkGreen)
            lBottom.StrokeDashArray = myDashArray
            lBottom.StrokeDashCap = PenLineCap.Square
            canvasPP.Children.Add(lBottom)
            Dim lLeft As New Line()
            If updLeftB.Text <= 0 Then lLeft.Visibility = Visibility.Hidden
            lLeft.Y1 = 0
            lLeft.Y2 = YVideoTop(updMatH.Text, canvasPP, updMatH.Text)
            lLeft.X1 = XVideo(updLeftB.Text, canvasPP, updMatW.Text)
            lLeft.X2 = XVideo(updLeftB.Text, canvasPP, updMatW.Text)
            lLeft.Opacity = 0.5
            lLeft.StrokeThickness = 1
            lLeft.Stroke = New SolidColorBrush(Colors.DarkGreen)
            lLeft.StrokeDashArray = myDashArray
            lLeft.StrokeDashCap = PenLineCap.Square
            canvasPP.Children.Add(lLeft)
            Dim lRight As New Line()
            If updRightB.Text <= 0 Then lRight.Visibility = Visibility.Hidden
            lRight.Y1 = 0
            lRight.Y2 = YVideoTop(updMatH.Text, canvasPP, updMatH.Text)
            lRight.X1 = XVideo(updMatW.Text - updRightB.Text, canvasPP, updMatW.Text)
            lRight.X2 = XVideo(updMatW.Text - updRightB.Text, canvasPP, updMatW.Text)
            lRight.Opacity = 0.5
            lRight.StrokeThickness = 1
            lRight.Stroke = New SolidColorBrush(Colors.DarkGreen)
            lRight.StrokeDashArray = myDashArray
            lRight.StrokeDashCap = PenLineCap.Square
            canvasPP.Children.Add(lRight)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Fits the preview into 460 wide by 633 high, keeping the mat's aspect ratio. A 400×500 mat
    ''' first gets 633 high and 506.4 wide; that exceeds 460, so it becomes 460×575. A 500×400 mat
    ''' gets 460×368, and a square one 460×460. A zero size leaves the canvas unchanged.
    ''' </summary>
    Private Sub CalcolaCanvasSize()
        If updMatH.Text = 0 Or updMatW.Text = 0 Then Exit Sub
        Dim W As Single = updMatW.Text
        Dim h As Single = updMatH.Text
        Dim maxH As Integer = 633
        Dim maxW As Integer = 460
        If W > h Then
            canvasPP.Width = maxW
            canvasPP.Height = maxW * h / W

            If canvasPP.Height >= maxH Then
                canvasPP.Height = maxH
                canvasPP.Width = maxH * W / h
            End If
        End If

        If W < h Then
            canvasPP.Height = maxH
            canvasPP.Width = maxH * W / h
            If canvasPP.Width >= maxW Then
                canvasPP.Width = maxW
                canvasPP.Height = maxW * h / W
            End If
        End If

        If W = h Then
            canvasPP.Height = Math.Min(maxW, maxH)
            canvasPP.Width = canvasPP.Height
        End If
    End Sub

    ''' <summary>
    ''' Reads a plot file line by line. SP sets the id stored with the following figures, PU starts
    ''' a new open figure at its point, and PD adds a line segment to the current figure. The
    ''' figures are combined, centred on the mat and wrapped in a V000 holder stored in pel, and the
    ''' opening and mat fields are set to fit.
    ''' </summary>
    Private Sub CaricaClipArt(Path As String)
        ' The file is read through the Visual Basic file-number API; the Finally below closes it
        ' even when a line fails to parse.
        Dim NFile As Integer = FreeFile()
        Dim RigaLetta As String
        Dim IsAperto As Boolean
        Dim X, Y As Single
        Dim XX, YY As Single
        Dim XD, YD As Single
        Dim PathCollection As New PathSegmentCollection
        Dim PathFigure1 As New PathFigure
        Dim LstPath As New PathFigureCollection
        Dim counter As Integer
        Dim Xmin, Ymin As Single
        Dim tmpPathGeo As PathGeometry
        Dim LineID As Integer
        Dim LstIDAperture As New List(Of Integer)
        FileOpen(NFile, Path, OpenMode.Input)
        Dim FineFile As Boolean = False
        Try
        While Not FineFile
            ' After the last line, one more pass with an empty line commits the open figure.
            If EOF(NFile) Then
                RigaLetta = ""
                FineFile = True
            Else
                RigaLetta = LineInput(NFile).Trim
            End If
            If RigaLetta.StartsWith("SP") Then
                ' The id is the number after SP with semicolons removed; Val gives 0 when there is
                ' no number.
                LineID = CInt(Val(Mid(RigaLetta, 3).Replace(";", "")))
            End If
            ' A figure is committed only when a line other than PD follows it.
            If Not RigaLetta.StartsWith("PD") And IsAperto = True Then
                PathFigure1.Segments = PathCollection
                ' Segments are attached before EliminaPuntiIntermediLineeOrtogonali processes the
                ' figure.
                PathFigure1 = EliminaPuntiIntermediLineeOrtogonali(PathFigure1)
                ' A figure with one segment that ends at its start point, compared at three
                ' decimals, is dropped. Other figures are kept along with the current SP id.
                If PathFigure1.Segments.Count = 1 Then
                    If Format(PathFigure1.StartPoint.X, "0.000") = Format(CType(PathFigure1.Segments(0), LineSegment).Point.X, "0.000") AndAlso Format(PathFigure1.StartPoint.Y, "0.000") = Format(CType(PathFigure1.Segments(0), LineSegment).Point.Y, "0.000") Then

                    Else
                        LstPath.Add(PathFigure1)
                        LstIDAperture.Add(LineID)
                    End If
                Else
                    LstPath.Add(PathFigure1)
                    LstIDAperture.Add(LineID)
                End If

                IsAperto = False
            End If
            If RigaLetta.StartsWith("PU") Then
                ' Example: for "PU100 200;" the space is at position 6. X reads "100 ", and Y
                ' reads "200", with the trailing semicolon left off by the length. A bare PU with
                ' no space keeps the last coordinates.
                counter = InStr(RigaLetta, " ")

                If counter > 0 Then
                    X = Val(Mid(RigaLetta, 3, counter - 2))
                    Y = Val(Mid(RigaLetta, counter + 1, RigaLetta.Length - counter - 1))
                End If
                ' Plot units are scaled before ConvertUM; with RatioPLTUI at 0, 1000 units give
                ' 25.4.
                XX = Utility.ConvertUM("mm", X * 25.4 / (1000 + VSettings.RatioPLTUI))
                YY = Utility.ConvertUM("mm", Y * 25.4 / (1000 + VSettings.RatioPLTUI))


                XD = XX
                YD = YY
                ' Each PU gets a new figure and segment collection, so segments are never shared
                ' with the previous figure.
                PathFigure1 = New PathFigure
                PathFigure1.IsClosed = False
                PathCollection = New PathSegmentCollection
                PathCollection.Clear()

                PathFigure1.StartPoint = New Point(XD, YD)

                Xmin = XX
                Ymin = YY
            End If

            If RigaLetta.StartsWith("PD") Then
                counter = InStr(RigaLetta, " ")
                ' PD lines need a space between X and Y, and are parsed the same way as PU.
                X = Val(Mid(RigaLetta, 3, counter - 2))
                Y = Val(Mid(RigaLetta, counter + 1, RigaLetta.Length - counter - 1))
                XX = Utility.ConvertUM("mm", X * 25.4 / (1000 + VSettings.RatioPLTUI))
                YY = Utility.ConvertUM("mm", Y * 25.4 / (1000 + VSettings.RatioPLTUI))
                ' A PD to the same point as the last one adds nothing and does not mark the figure
                ' open, so a figure of only repeated points is never committed.
                If XX <> XD Or YY <> YD Then
                    IsAperto = True
                    Dim LineSeg As LineSegment = New LineSegment()
                    LineSeg.Point = New Point(XX, YY)
                    Xmin = Math.Min(Xmin, XX)
                    Ymin = Math.Min(Ymin, YY)
                    PathCollection.Add(LineSeg)
                    XD = XX
                    YD = YY
                End If
            End If
        End While
        Finally
            FileClose(NFile)
        End Try
        tmpPathGeo = New PathGeometry
        tmpPathGeo.Figures = LstPath
        ' Centres the combined drawing on the current mat: with a 500 mat and a 300-wide drawing,
        ' newX = 100.
        Dim newX As Double = (updMatW.Text - tmpPathGeo.Bounds.Width) / 2
        Dim newY As Double = (updMatH.Text - tmpPathGeo.Bounds.Height) / 2
        tmpPathGeo = TrasformGeo.MoveToXY(tmpPathGeo, newX, newY)
        Dim LstPathGeoT As New List(Of PathGeometry)
        LstPathGeoT.Add(tmpPathGeo)
        Dim ClipArtHolder As New V000(LstPathGeoT)
        ClipArtHolder.Position = New Point(newX, newY)
        Dim Livello As Integer = 1
        Dim LevelList As New List(Of Short)
        LevelList.Add(Livello)
        Dim TypeList As New List(Of EnumClass.TypeOfCut)
        TypeList.Add(EnumClass.TypeOfCut.normalCut)
        Dim ToolList As New List(Of String)
        ToolList.Add(imgTool.ToolTip)
        ' The opening becomes the holder's size, rounded to three decimals. The mat is rebuilt
        ' from the borders around it as in AutoSize, and the caller's update then redraws.
        updOpeningW.Text = Format(ClipArtHolder.Width, "0.000")
        updOpeningH.Text = Format(ClipArtHolder.Height, "0.000")
        updMatH.Text = CDbl(updTopB.Text) + updBottomB.Text + updOpeningH.Text + 2 * updReveal.Text * (updLayer.Text - 1)
        updMatW.Text = CDbl(updLeftB.Text) + updRightB.Text + updOpeningW.Text + 2 * updReveal.Text * (updLayer.Text - 1)
        Dim CurrentPassElement = New PassElement(ClipArtHolder, LevelList, TypeList, ToolList, False)

        pel = CurrentPassElement
    End Sub

    ''' <summary>
    ''' Reads each MatSizes element of DefaultMats.xml in the settings folder into a DefaultSizes,
    ''' then converts both sizes from the entry's unit with ConvertUM. Val turns unreadable sizes
    ''' into 0, and IsDefault is converted from text to Boolean. Any failure, such as a missing
    ''' element, shows its message; a failure before the assignment leaves the list empty.
    ''' </summary>
    Private Sub LoadDefMatSizes()
        Try
            DefaultMatSizes.Clear()
            Dim WDoc As XDocument = XDocument.Load(PathSettings & "\DefaultMats.xml")
            DefaultMatSizes = WDoc.Descendants("MatSizes").Select(Function(mats) New DefaultSizes() With {.Description = mats.Element("Description").Value, .SizeX = Val(mats.Element("SizeX").Value), .SizeY = Val(mats.Element("SizeY").Value), .Um = mats.Element("Um").Value, .IsDefault = mats.Element("IsDefault").Value}).ToList
            For Each MatSize In DefaultMatSizes
                MatSize.SizeX = ConvertUM(MatSize.Um, MatSize.SizeX)
                MatSize.SizeY = ConvertUM(MatSize.Um, MatSize.SizeY)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Works like LoadDefMatSizes, but reads DefaultOpenings.xml, whose entries also use the
    ''' MatSizes element name.
    ''' </summary>
    Private Sub LoadDefOpeningSizes()
        Try
            DefaultOpeningSizes.Clear()
            Dim WDoc As XDocument = XDocument.Load(PathSettings & "\DefaultOpenings.xml")
            DefaultOpeningSizes = WDoc.Descendants("MatSizes").Select(Function(mats) New DefaultSizes() With {.Description = mats.Element("Description").Value, .SizeX = Val(mats.Element("SizeX").Value), .SizeY = Val(mats.Element("SizeY").Value), .Um = mats.Element("Um").Value, .IsDefault = mats.Element("IsDefault").Value}).ToList
            For Each MatSize In DefaultOpeningSizes
                MatSize.SizeX = ConvertUM(MatSize.Um, MatSize.SizeX)
                MatSize.SizeY = ConvertUM(MatSize.Um, MatSize.SizeY)
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Swaps opening width and height and recomputes. Passing the window as sender hands update the
    ''' window's name, which is neither the bottom nor the left border, so Free mode recentres left
    ''' and bottom.
    ''' </summary>
    Private Sub cmdSwapOpening_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdSwapOpening.Click
        Dim tmp As Double = updOpeningW.Text
        updOpeningW.Text = updOpeningH.Text
        updOpeningH.Text = tmp
        updRightB_ButtonClick(Me, Nothing)

    End Sub

    ''' <summary>
    ''' Swaps mat width and height and recomputes the same way, so Free mode recentres left and
    ''' bottom as well.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button2.Click
        Dim tmp As Double = updMatW.Text
        updMatW.Text = updMatH.Text
        updMatH.Text = tmp
        updRightB_ButtonClick(Me, Nothing)
    End Sub
End Class
