' Draws the border guides on the passepartout canvas and handles the File and Edit menu commands
' of the main window. Every change to the four border boxes calls SetBorder, which replaces the
' untagged guide lines on CanvasPP, and then calls AutoSize(False). New, Open recent and Import
' clear the canvas and MyPassP's elements before they load a file or the default mat size from
' DefaultMats.xml. New, Save and Save As check the dongle before any save reaches Salva. New and
' Open recent reset ListForUndoRedo and ActualUndoStep together, and addTo10Recent and dopNamePass
' record the file that was opened or saved.
Imports System.Collections.Generic
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports Microsoft.Win32
Imports System.Windows.Documents
Imports System.Xml
Imports System.Xml.Linq
Imports System.Linq
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports vb = Microsoft.VisualBasic
Imports WPFLibrary

Partial Public Class MainWindow
    Inherits Global.System.Windows.Window

#Region "MenuStrip"

    ''' <summary>
    ''' Rebuilds the six guide lines from the four border boxes and the mat size labels. Lines are
    ''' converted to canvas coordinates by XVideo, YVideo or YVideoTop. The result depends on
    ''' lblMatWValue and lblMatHValue already holding the current mat size, so callers that change
    ''' the mat run this afterwards.
    ''' </summary>
    Private Sub SetBorder()
        Try

            ' Removal happens in two passes because removing from CanvasPP.Children while a For
            ' Each walks that collection would throw.
            Dim LinesToRemove As New List(Of UIElement)
            For Each element As UIElement In CanvasPP.Children
                If TypeOf element Is Line Then
                    ' Only lines with no Tag are treated as guides. The new guides are also added
                    ' without a Tag, so each call replaces the previous set instead of stacking a
                    ' new one on top, and lines that carry a Tag survive.
                    If CType(element, Line).Tag Is Nothing Then
                        LinesToRemove.Add(element)
                    End If
                End If
            Next

            For Each element As UIElement In LinesToRemove
                CanvasPP.Children.Remove(element)
            Next

            ' One dash pattern is shared by the four border guides. With a stroke thickness of 1
            ' it gives 8 pixels of dash followed by 8 pixels of gap.
            Dim LinePointsTop As New DoubleCollection
            LinePointsTop.Add(8)
            LinePointsTop.Add(8)
            'top
            Dim vline4 As New Line
            ' The box text is compared to a number through late-bound conversion. A zero or
            ' negative border hides the guide but still adds it, so the next call can still remove
            ' it. Text that cannot convert throws, and the empty Catch then leaves only the guides
            ' added so far.
            If updTopB.Text <= 0 Then
                vline4.Visibility = Windows.Visibility.Hidden
            End If
            vline4.X1 = 0
            ' The top guide spans the full mat width. Its height is the mat height minus the top
            ' border, passed through YVideo, while the bottom guide below passes the bottom border
            ' directly.
            vline4.X2 = XVideo(lblMatWValue.Content, CanvasPP, lblMatWValue.Content)
            vline4.Y1 = YVideo(lblMatHValue.Content - updTopB.Text, CanvasPP, lblMatHValue.Content)
            vline4.Y2 = YVideo(lblMatHValue.Content - updTopB.Text, CanvasPP, lblMatHValue.Content)
            vline4.Opacity = 0.4
            vline4.StrokeThickness = 1
            vline4.Stroke = New SolidColorBrush(Colors.DimGray)
            vline4.StrokeDashArray = LinePointsTop
            vline4.StrokeDashCap = PenLineCap.Square
            CanvasPP.Children.Add(vline4)

            Dim vline5 As New Line
            If updBottomB.Text <= 0 Then
                vline5.Visibility = Windows.Visibility.Hidden
            End If
            vline5.X1 = 0
            vline5.X2 = XVideo(lblMatWValue.Content, CanvasPP, lblMatWValue.Content)
            vline5.Y1 = YVideo(updBottomB.Text, CanvasPP, lblMatHValue.Content)
            vline5.Y2 = YVideo(updBottomB.Text, CanvasPP, lblMatHValue.Content)
            vline5.Opacity = 0.5
            vline5.StrokeThickness = 1
            vline5.Stroke = New SolidColorBrush(Colors.DimGray)
            vline5.StrokeDashArray = LinePointsTop
            vline5.StrokeDashCap = PenLineCap.Square
            CanvasPP.Children.Add(vline5)

            Dim vline2 As New Line
            If updLeftB.Text <= 0 Then
                vline2.Visibility = Windows.Visibility.Hidden
            End If
            vline2.Y1 = 0
            vline2.Y2 = YVideoTop(lblMatHValue.Content, CanvasPP, lblMatHValue.Content)
            ' The left guide runs from 0 to the full mat height at the left border distance.
            vline2.X1 = XVideo(updLeftB.Text, CanvasPP, lblMatWValue.Content)
            vline2.X2 = XVideo(updLeftB.Text, CanvasPP, lblMatWValue.Content)
            vline2.Opacity = 0.5
            vline2.StrokeThickness = 1
            vline2.Stroke = New SolidColorBrush(Colors.DimGray)
            vline2.StrokeDashArray = LinePointsTop
            vline2.StrokeDashCap = PenLineCap.Square
            CanvasPP.Children.Add(vline2)

            Dim vline3 As New Line
            If updRightB.Text <= 0 Then
                vline3.Visibility = Windows.Visibility.Hidden
            End If
            vline3.Y1 = 0
            vline3.Y2 = YVideoTop(lblMatHValue.Content, CanvasPP, lblMatHValue.Content)
            ' The right guide sits at the mat width minus the right border. For example, a 500
            ' wide mat with a 30 right border gives an x of 470.
            vline3.X1 = XVideo(lblMatWValue.Content - updRightB.Text, CanvasPP, lblMatWValue.Content)
            vline3.X2 = XVideo(lblMatWValue.Content - updRightB.Text, CanvasPP, lblMatWValue.Content)
            vline3.Opacity = 0.5
            vline3.StrokeThickness = 1
            vline3.Stroke = New SolidColorBrush(Colors.DimGray)
            vline3.StrokeDashArray = LinePointsTop
            vline3.StrokeDashCap = PenLineCap.Square
            CanvasPP.Children.Add(vline3)

            Dim vline6 As New Line
            vline6.Y1 = YVideoTop(updTopB.Text, CanvasPP, lblMatHValue.Content)
            vline6.Y2 = YVideoTop(lblMatHValue.Content - updBottomB.Text, CanvasPP, lblMatHValue.Content)
            ' The vertical centre line is midway between the left and right guides. For example, a
            ' 500 wide mat with a 20 left border and a 30 right border gives (20 + 470) / 2 = 245.
            vline6.X1 = XVideo((updLeftB.Text + (lblMatWValue.Content - updRightB.Text)) / 2, CanvasPP, lblMatWValue.Content)
            vline6.X2 = XVideo((updLeftB.Text + (lblMatWValue.Content - updRightB.Text)) / 2, CanvasPP, lblMatWValue.Content)
            vline6.Opacity = 0.2
            vline6.StrokeThickness = 1
            vline6.Stroke = New SolidColorBrush(Colors.DimGray)
            CanvasPP.Children.Add(vline6)
            ' A ZIndex of -10 draws the centre lines behind children left at the default ZIndex of
            ' 0.
            Canvas.SetZIndex(vline6, -10)

            Dim vline7 As New Line
            ' The horizontal centre line sits midway between the top border and the mat height
            ' minus the bottom border. It stretches across to the right guide.
            vline7.Y1 = YVideoTop((updTopB.Text + (lblMatHValue.Content - updBottomB.Text)) / 2, CanvasPP, lblMatHValue.Content)
            vline7.Y2 = YVideoTop((updTopB.Text + (lblMatHValue.Content - updBottomB.Text)) / 2, CanvasPP, lblMatHValue.Content)
            vline7.X1 = YVideoTop(updLeftB.Text, CanvasPP, lblMatHValue.Content)
            vline7.X2 = XVideo((lblMatWValue.Content - updRightB.Text), CanvasPP, lblMatWValue.Content)
            vline7.Opacity = 0.2
            vline7.StrokeThickness = 1
            vline7.Stroke = New SolidColorBrush(Colors.DimGray)
            CanvasPP.Children.Add(vline7)
            Canvas.SetZIndex(vline7, -10)

        Catch ex As Exception

        End Try

    End Sub
#End Region

#Region "UserControlEvents"
    ''' <summary>
    ''' A value confirmed in the top box with Enter or Tab is copied into the other three boxes
    ''' before the guides are redrawn, so the top box acts as a setter for all four borders.
    ''' </summary>
    Private Sub updTopB_KeyDown(sender As Object, e As KeyEventArgs) Handles updTopB.KeyDown
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            updBottomB.Text = updTopB.Text
            updLeftB.Text = updTopB.Text
            updRightB.Text = updTopB.Text
            SetBorder()
            AutoSize(False)
        End If
        If e.Key = Key.F1 Then
            OpenHelp(3)
        End If
    End Sub
    Private Sub updTopB_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updTopB.ButtonClick
        updBottomB.Text = updTopB.Text
        updLeftB.Text = updTopB.Text
        updRightB.Text = updTopB.Text
        SetBorder()
        AutoSize(False)
    End Sub
    ''' <summary>
    ''' One handler serves the bottom, left and right boxes. These boxes change only their own
    ''' border and do not copy their value into the others.
    ''' </summary>
    Private Sub updBottomB_KeyDown(sender As Object, e As KeyEventArgs) Handles updBottomB.KeyDown, updLeftB.KeyDown, updRightB.KeyDown
        If e.Key = Key.Enter Or e.Key = Key.Tab Then
            SetBorder()
            AutoSize(False)
        End If
        If e.Key = Key.F1 Then
            OpenHelp(3)
        End If
    End Sub
    Private Sub updBottomB_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updBottomB.ButtonClick, updLeftB.ButtonClick, updRightB.ButtonClick
        SetBorder()
        AutoSize(False)
    End Sub
    ''' <summary>
    ''' Leaving the top box copies its value to all sides again. Tab therefore copies twice, once in
    ''' KeyDown and once here, with the same result.
    ''' </summary>
    Private Sub updTopB_LostFocus(sender As Object, e As RoutedEventArgs) Handles updTopB.LostFocus
        updBottomB.Text = updTopB.Text
        updLeftB.Text = updTopB.Text
        updRightB.Text = updTopB.Text
        SetBorder()
        AutoSize(False)
    End Sub
    Private Sub updBottomB_LostFocus(sender As Object, e As RoutedEventArgs) Handles updBottomB.LostFocus, updLeftB.LostFocus, updRightB.LostFocus
        SetBorder()
        AutoSize(False)
    End Sub

#End Region

    Private Sub mnuItemNew_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemNew.Click
        ' The answer decides the path. Cancel changes nothing. No discards the design without
        ' saving. Yes tries to save first and then resets to the defaults.
        Dim returnValue As Integer = MsgBox(Lingua.MLingua(5, "Save the current passepartout?"), MsgBoxStyle.YesNoCancel)
        If returnValue = vbCancel Then
            Exit Sub
        ElseIf returnValue = vbNo Then
            CanvasPP.Children.Clear()

            MyPassP.PassElements.Clear()
            MyPassP.Path = ""

            Try
                Dim ActualMats As New List(Of DefaultSizes)

                ' The default mat comes from DefaultMats.xml in the settings folder. A missing
                ' file or bad XML is caught, and the previous mat size labels are kept.
                Dim xDoc As XDocument = xDoc.Load(PathSettings & "\DefaultMats.xml")


                ' Only MatSizes entries whose IsDefault element converts to True are kept, and
                ' their sizes are parsed with Val.
                Dim items = From mats In xDoc.Descendants("MatSizes") _
                            Where mats.Element("IsDefault") _
                            Select New DefaultSizes With {
                                .Description = mats.Element("Description").Value,
                                .SizeX = Val(mats.Element("SizeX").Value),
                                .SizeY = Val(mats.Element("SizeY").Value),
                                .UnitOfMeasure = mats.Element("Um").Value,
                                .IsDefault = mats.Element("IsDefault").Value}
                ActualMats = items.ToList
                ' The first default entry wins. If none is marked as default, ActualMats(0) throws
                ' and the labels keep their old values. ConvertUM turns the entry's size and unit
                ' into the value shown in the labels.
                lblMatWValue.Content = FunzioniGeneriche.ConvertUM(ActualMats(0).UnitOfMeasure, ActualMats(0).SizeX)
                lblMatHValue.Content = FunzioniGeneriche.ConvertUM(ActualMats(0).UnitOfMeasure, ActualMats(0).SizeY)
            Catch ex As Exception

            End Try

            ' The canvas size is recalculated from the labels just set, so this must come after
            ' them.
            CalcolaCanvasSize()

            dopNamePass.Content = "NewProject"
        ElseIf returnValue = vbYes Then
            '''''''''''''''''verifica licenza
            Dongle = New Vkey
            If Dongle.NoKeyFound Then
                MsgBox(Lingua.MLingua(6, "Dongle not found. DEMO LICENSE CAN'T SAVE"), 48)
            Else
                ' Saving needs the third entry of the dongle's Moduli to be something other than
                ' "0".
                If Dongle.Moduli.ElementAt(2) = "0" Then
                    MsgBox(Lingua.MLingua(13, "Licenza non valida per easy box"), 48)
                Else
                    '''''' fine verifica licenza

                    Dim saveFileD1 As New Microsoft.Win32.SaveFileDialog()
                    ' A design that has never been saved gets a save dialog. One with a stored
                    ' path is overwritten after confirmation.
                    If MyPassP.Path = "" Then
                        saveFileD1.InitialDirectory = VSettings.DefaultPasspartoutPath
                        saveFileD1.Filter = "Passepartout files (.vds)|*.vds"
                        If saveFileD1.ShowDialog().Value = True Then
                            ' The extension check is case-insensitive. For example, "frame"
                            ' becomes "frame.VDS", while "frame.vds" is left as it is.
                            If Not saveFileD1.FileName.ToUpper.EndsWith(".VDS") Then
                                saveFileD1.FileName = saveFileD1.FileName & ".VDS"
                            End If
                            Salva(saveFileD1.FileName)
                        Else
                            Exit Sub
                        End If
                    Else
                        If MsgBox(Lingua.MLingua(7, "Sure to save and overwrite the file?"), vbYesNo + vbQuestion) = vbYes Then
                            Salva(MyPassP.Path)
                        Else
                            Exit Sub
                        End If
                    End If
                End If
            End If
            ' This reset runs after the save above, or without one when the dongle or licence
            ' message was shown; a cancelled save dialog or overwrite prompt exits before it.
            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            MyPassP.Path = ""
            Try
                Dim ActualMats As New List(Of DefaultSizes)

                Dim xDoc As XDocument = xDoc.Load(PathSettings & "\DefaultMats.xml")


                Dim items = From mats In xDoc.Descendants("MatSizes") _
                            Where mats.Element("IsDefault") _
                            Select New DefaultSizes With {
                                .Description = mats.Element("Description").Value,
                                .SizeX = Val(mats.Element("SizeX").Value),
                                .SizeY = Val(mats.Element("SizeY").Value),
                                .UnitOfMeasure = mats.Element("Um").Value,
                                .IsDefault = mats.Element("IsDefault").Value}
                ActualMats = items.ToList
                lblMatWValue.Content = FunzioniGeneriche.ConvertUM(ActualMats(0).UnitOfMeasure, ActualMats(0).SizeX)
                lblMatHValue.Content = FunzioniGeneriche.ConvertUM(ActualMats(0).UnitOfMeasure, ActualMats(0).SizeY)
            Catch ex As Exception

            End Try

            CalcolaCanvasSize()

            ' Only the Yes path resets the four border boxes from EBSetting, formatted with
            ' VSettings.FormatString. The No path keeps the current borders.
            updBottomB.Text = Format(EBSetting.BottomBorder, VSettings.FormatString)
            updTopB.Text = Format(EBSetting.TopBorder, VSettings.FormatString)
            updLeftB.Text = Format(EBSetting.LeftBorder, VSettings.FormatString)
            updRightB.Text = Format(EBSetting.RightBorder, VSettings.FormatString)


        End If
        ' Reached only when the design was cleared, so every cancel keeps the undo history.
        ListForUndoRedo.Clear()
        ActualUndoStep = -1000
    End Sub
    ''' <summary>
    ''' Opens the file picked in RecentFilesWindow. Nothing happens if the window returns Nothing or
    ''' an empty name.
    ''' </summary>
    Private Sub mnuItemRecent_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemRecent.Click
        Dim rec As New RecentFilesWindow()
        rec.ShowDialog()

        If rec.chosenFile IsNot Nothing Then
            If rec.chosenFile <> "" Then

                ' Undo history, canvas and elements are cleared before the loader is chosen, so a
                ' file that fails to load still leaves an empty design.
                ListForUndoRedo.Clear()
                ActualUndoStep = -1000
                CanvasPP.Children.Clear()
                MyPassP.PassElements.Clear()
                If rec.chosenFile.ToUpper.EndsWith("VXML") Then
                    If MyPassP.PassElements.Count > 0 Then mnuItemNew_Click(Me, Nothing)
                    XMLImport(rec.chosenFile)
                End If

                ' The loader is chosen by extension. Because EndsWith compares the end of the
                ' upper-cased name, a ".PLTS" file does not match the "PLT" test and goes only to
                ' OpenSVG.
                If rec.chosenFile.ToUpper.EndsWith("VDS") Then
                    carica(rec.chosenFile)
                End If
                If rec.chosenFile.ToUpper.EndsWith("PLT") Then
                    CaricaClipArt(rec.chosenFile)
                End If
                If rec.chosenFile.ToUpper.EndsWith("SVG") Or rec.chosenFile.ToUpper.EndsWith("CF2") Or rec.chosenFile.ToUpper.EndsWith("DXF") Or rec.chosenFile.ToUpper.EndsWith("PDF") Then
                    OpenSVG(False, rec.chosenFile)
                End If
                If rec.chosenFile.ToUpper.EndsWith("PLTS") Then
                    ' The whole path is upper-cased before ".PLTS" is replaced with ".PLT".
                    OpenSVG(False, rec.chosenFile.ToUpper.Replace(".PLTS", ".PLT"))
                End If
                addTo10Recent(rec.chosenFile)
                ' InStrRev gives the 1-based position of the last backslash, which is the 0-based
                ' start of the name after it. For example, "C:\a\b.vds" gives 5, and Substring(5)
                ' gives "b.vds". A path with no backslash gives 0 and keeps the whole string.
                dopNamePass.Content = rec.chosenFile.Substring(InStrRev(rec.chosenFile, "\"))
                SetZindex()
                AggiornaInterfaccia()
            End If
        End If


    End Sub
    Private Sub MenuItem1_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemImport.Click

        ' Imports an HPGL file. The dialog starts in the folder of the first ".PLT" entry in
        ' RecentsEb.dat, or in VSettings.BoxPath when there is none.
        Dim saveFileD1 As New Forms.OpenFileDialog()
        saveFileD1.Filter = "HPGL files|*.PLT"
        saveFileD1.InitialDirectory = ""
        Dim FilePath As String = PathSettings & "\RecentsEb.dat"
        If File.Exists(FilePath) Then
            Try


                Dim lines As String()
                lines = File.ReadAllLines(FilePath)
                Dim ct = lines.Count - 1
                For i = 0 To ct
                    If lines(i).ToUpper.EndsWith(".PLT") Then
                        ' The folder is the text before the last backslash. An entry with no
                        ' backslash makes LastIndexOf return -1, and the Substring throws into the
                        ' Catch.
                        saveFileD1.InitialDirectory = lines(i).Substring(0, lines(i).LastIndexOf("\"))
                        Exit For
                    End If
                Next
                If saveFileD1.InitialDirectory = "" Then saveFileD1.InitialDirectory = VSettings.BoxPath
            Catch ex As Exception
                ' If reading or parsing the recent list fails, the dialog falls back to BoxPath
                ' and RecentsEb.dat is deleted.
                saveFileD1.InitialDirectory = VSettings.BoxPath
                File.Delete(FilePath)

            End Try

        Else
            saveFileD1.InitialDirectory = VSettings.BoxPath
        End If

        ' The dialog's result is not checked. A cancel is detected by the FileName staying empty.
        saveFileD1.ShowDialog()

        If saveFileD1.FileName <> "" Then

            ' The canvas is cleared and resized from the current mat labels before the clip art is
            ' loaded onto it.
            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            CalcolaCanvasSize()
            CaricaClipArt(saveFileD1.FileName)
            SetZindex()
            AggiornaInterfaccia()
            addTo10Recent(saveFileD1.FileName)
            dopNamePass.Content = saveFileD1.FileName.ToString.Substring(InStrRev(saveFileD1.FileName.ToString, "\"))
        End If
    End Sub
#Region "Salvataggio"
    ''' <summary>
    ''' Save As always shows the dialog, after the same dongle check used by Save.
    ''' </summary>
    Private Sub MenuItem2_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSaveAs.Click

        '''''''''''''''''verifica licenza
        Dongle = New Vkey
        If Dongle.NoKeyFound Then
            MsgBox(Lingua.MLingua(6, "Dongle not found. DEMO LICENSE CAN'T SAVE"), 48)
            Exit Sub
        Else
            If Dongle.Moduli.ElementAt(2) = "0" Then
                MsgBox(Lingua.MLingua(13, "Licenza non valida per easy box"), 48)
                Exit Sub
            End If
        End If
        '''''' fine verifica licenza

        Dim saveFileD1 As New Microsoft.Win32.SaveFileDialog()
        If MyPassP.Path <> "" Then
            ' Doubled backslashes in the stored path, except a leading network prefix, are
            ' collapsed before the path is offered as the default name.
            saveFileD1.FileName = If(MyPassP.Path.StartsWith("\\"), "\", "") & MyPassP.Path.Replace("\\", "\")
        Else
            saveFileD1.InitialDirectory = VSettings.DefaultPasspartoutPath & "\"
        End If

        saveFileD1.Filter = "Passepartout files (.vds)|*.vds"
        If saveFileD1.ShowDialog().Value = True Then
            If Not saveFileD1.FileName.ToUpper.EndsWith(".VDS") Then
                saveFileD1.FileName = saveFileD1.FileName & ".VDS"
            End If
            ' MyPassP.Path is updated before Salva, so a later plain Save overwrites this file
            ' after confirmation.
            MyPassP.Path = saveFileD1.FileName
            Salva(saveFileD1.FileName)
            addTo10Recent(saveFileD1.FileName)
            dopNamePass.Content = saveFileD1.SafeFileName
        End If
    End Sub
    Private Sub MenuItem3_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSave.Click

        '''''''''''''''''verifica licenza
        Dongle = New Vkey
        If Dongle.NoKeyFound Then
            MsgBox(Lingua.MLingua(6, "Dongle not found. DEMO LICENSE CAN'T SAVE"), 48)
            Exit Sub
        Else
            If Dongle.Moduli.ElementAt(2) = "0" Then
                MsgBox(Lingua.MLingua(13, "Licenza non valida per easy box"), 48)
                Exit Sub
            End If
        End If

        ''''''''fine verifica licenza
        If MyPassP.Path = "" Then
            ' A first save goes through the dialog. A design with a stored path is overwritten
            ' only after the Yes/No confirmation.
            Dim saveFileD1 As New Microsoft.Win32.SaveFileDialog()
            saveFileD1.InitialDirectory = VSettings.DefaultPasspartoutPath

            saveFileD1.Filter = "Passepartout files (.vds)|*.vds"
            If saveFileD1.ShowDialog().Value = True Then
                If Not saveFileD1.FileName.ToUpper.EndsWith(".VDS") Then
                    saveFileD1.FileName = saveFileD1.FileName & ".VDS"
                End If
                Salva(saveFileD1.FileName)
                addTo10Recent(saveFileD1.FileName)
                dopNamePass.Content = saveFileD1.SafeFileName
            End If
        Else
            If MsgBox(Lingua.MLingua(7, "Sure to save and overwrite the file?"), vbYesNo + vbQuestion) = vbYes Then
                Salva(MyPassP.Path)
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' The menu items reuse the toolbar handlers, so undo, redo and select all behave the same from
    ''' the menu and the toolbar.
    ''' </summary>
    Private Sub MenuItem8_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemUndo.Click
        cmdUndo_Click(Me, Nothing)
    End Sub
    Private Sub MenuItem9_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemRedo.Click
        cmdRedo_Click(Me, Nothing)
    End Sub
    Private Sub MenuItem10_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSelAll.Click
        selectAll()
    End Sub
End Class
