' Reloads the cutting window's state each time it is activated, unless a cut is running or the
' window is still initializing. It sets helper-button visibility from running processes, reloads
' settings and the layer panel, and, when Activ is set, consumes work handed over through files. A
' hand-off file can place a pass as AppPass.vds; that file, or else an m3box.plt plot, is loaded
' onto the left, right or both stations of canvasPP. Offsets or multiple layouts are then
' reapplied, outside-tool icons and material data refreshed, and the feeder controls set. Each
' hand-off file is deleted as it is read, so a later activation does not load it twice.
Imports System.IO
Imports VStudioClass
Imports VStudioWDLL
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports VStudioWDLL.Plt
Imports System.Windows.Media.Imaging
Imports System.Windows.Markup
Imports VStudioWDLL.Vds
Imports VStudioClass.EnumClass

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs on every activation, including a return from a dialog this handler opens itself; the
    ''' early exits and file deletions below keep such repeats from reloading the same work.
    ''' </summary>
    Private Sub frmCutting_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        ' During a cut or initialization nothing is reloaded. A pass file dropped in while cutting
        ' is discarded with a warning so it cannot replace the pass being cut.
        If LavorazioneON Or Initializing Then

            ' The file is removed only when cutting; while Initializing is set, a pending
            ' AppPass.vds stays on disk and is picked up by a later activation.
            If File.Exists(PathSettings & "\AppPass.vds") And LavorazioneON Then
                MsgBox(MLingua(108, "SmartCut is cutting"), MsgBoxStyle.Exclamation)
                File.Delete(PathSettings & "\AppPass.vds")
                ' The short pause after the message box, followed by restoring state, activating
                ' and focusing, brings the window back to the front.
                Delay(0.4)
                Me.WindowState = Windows.WindowState.Normal
                Me.Activate()
                Me.Focus()
            End If
            ' DoEvents pumps the dispatcher so pending UI work is rendered between the slower
            ' steps; the same call recurs throughout the method.
            DoEvents(Dispatcher)

            Exit Sub

        End If
        DoEvents(Dispatcher)
        Try
            ' Each helper button is shown only while a process of the matching name runs; if the
            ' lookup throws, the exception is swallowed and the button keeps its previous
            ' visibility.
            If Process.GetProcessesByName("Create").Length > 0 Then
                cmdCreate.Visibility = Windows.Visibility.Visible
            Else
                cmdCreate.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try
        Try
            If Process.GetProcessesByName("EasyBox").Length > 0 Then
                cmdEasyBox.Visibility = Windows.Visibility.Visible
            Else
                cmdEasyBox.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try
        Try
            If Process.GetProcessesByName("ImageCut").Length > 0 Then
                cmdImageCut.Visibility = Windows.Visibility.Visible
            Else
                cmdImageCut.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try
        Try
            ' The settings button follows a process with an unrelated name, by the same
            ' show-or-hide rule.
            If Process.GetProcessesByName("WelraDor").Length > 0 Then
                cmdSettings.Visibility = Windows.Visibility.Visible
            Else
                cmdSettings.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try

        DoEvents(Dispatcher)
        ' Under the debugger, settings come from a VirtualApplicationPath folder three levels
        ' above the executable folder: for C:\proj\app\bin\Debug the parents are bin, app and
        ' proj, giving C:\proj\VirtualApplicationPath.
        If Debugger.IsAttached Then
            PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
            PathSettings &= "\VirtualApplicationPath"
        Else
            PathSettings = My.Application.Info.DirectoryPath
        End If
        ' Settings are re-read on every activation; PrimaProfiloLMode is then overwritten with the
        ' session value, so the value stored in the file does not replace the one chosen in this
        ' session.
        VSettings = New Setting(PathSettings & "\settings\settings.xml")

        VSettings.PrimaProfiloLMode = PrimaProfiloLModeSessione 'ripristino la logica originale
        DoEvents(Dispatcher)

        LayerSettingsToList() 'Carico il pannello dei layer

        DoEvents(Dispatcher)
        Me.WindowState = Windows.WindowState.Normal
        Me.Activate()
        Me.Focus()

        ' In QR-reader mode the reader controls are shown and keyboard focus goes to the QR box;
        ' otherwise the QR box is hidden and focus goes to the start button.
        If VSettings.ImportDaBarQRCodeParlante Then
            cmdReader.Visibility = Windows.Visibility.Visible
            txtQR.Visibility = Windows.Visibility.Visible

            txtQR.Focus()
            Keyboard.Focus(txtQR)
            DoEvents(Dispatcher)
        Else
            cmdStartCut.Focus()
            Keyboard.Focus(cmdStartCut)
            txtQR.Visibility = Windows.Visibility.Hidden
            DoEvents(Dispatcher)
        End If
        ' Every hand-off, loading and auto-start step below runs only while Activ is true.
        If Activ Then
            ' EBSetting is reloaded here because its four borders are used later to size a pass
            ' built from a plot.
            EBSetting = New EBSettings(PathSettings & "\settings\EBsettings.xml")
            ' The argument file is deleted right after it is read, so it is acted on once. Only
            ' its second line (index 1) is examined, so the file must have at least two lines.
            If File.Exists(My.Application.Info.DirectoryPath & "\commandlineargsCUT.dat") Then
                Dim mystr() As String

                mystr = File.ReadAllLines(My.Application.Info.DirectoryPath & "\commandlineargsCUT.dat")
                File.Delete(My.Application.Info.DirectoryPath & "\commandlineargsCUT.dat")
                ' Extensions are compared after ToUpper, so the check ignores case. The SVG and
                ' VDS branches both end with the pass in AppPass.vds, which the block below then
                ' loads.
                If mystr(1).ToUpper.EndsWith(".VXML") And File.Exists(mystr(1)) Then
                    XMLImport(mystr(1), "")
                End If

                If mystr(1).ToUpper.EndsWith(".SVG") And File.Exists(mystr(1)) Then
                    convertiSVG(mystr(1))
                    ' The old AppPass.vds is deleted first because File.Move fails when the
                    ' destination exists; File.Delete does not fail when the file is missing.
                    File.Delete(PathSettings & "\AppPass.vds")
                    File.Move(PathSettings & "\AppPassSVG.vds", PathSettings & "\AppPass.vds")
                End If
                If mystr(1).ToUpper.EndsWith(".VDS") And File.Exists(mystr(1)) Then
                    File.Delete(PathSettings & "\AppPass.vds")
                    File.Copy(mystr(1), PathSettings & "\AppPass.vds")
                End If
                ' "/FR:" requests are split on "|". For "/FR:ABC|VDS", ABC.VDS is copied from
                ' PosCommonPath over AppPass.vds. Any other second field calls GeneraPass, so
                ' "/FR:X|T|10|20|1|2" gives GeneraPass(10, 20, "T", 1, 2); Val turns non-numeric
                ' fields into 0.
                If mystr(1).StartsWith("/FR:") Then
                    Dim pulse() As String
                    pulse = mystr(1).Replace("/FR:", "").Split("|")
                    Select Case pulse(1)
                        Case "VDS"

                            If File.Exists(VSettings.PosCommonPath & "\" & pulse(0) & ".VDS") Then
                                File.Copy(VSettings.PosCommonPath & "\" & pulse(0) & ".VDS", PathSettings & "\AppPass.vds", True)
                            End If
                        Case Else
                            GeneraPass(Val(pulse(2)), Val(pulse(3)), pulse(1), Val(pulse(4)), Val(pulse(5)))
                    End Select
                End If
            End If
            DoEvents(Dispatcher)
            ' When IsActiveMessageGrid reports true for TabItemMessLav, both pass files are
            ' dropped and the method returns, so no pass is loaded in that state.
            If File.Exists(PathSettings & "\AppPass.vds") Then
                If IsActiveMessageGrid(TabItemMessLav) Then
                    File.Delete(PathSettings & "\AppPass.vds")
                    File.Delete(PathSettings & "\AppPass1.vds")
                    Exit Sub
                End If
                DoEvents(Dispatcher)

                ' The pass is moved to the working copy AppPass1.vds before loading, so an
                ' activation during the load finds no AppPass.vds. The working copy is deleted
                ' once loading ends.
                File.Delete(PathSettings & "\AppPass1.vds")
                File.Copy(PathSettings & "\AppPass.vds", PathSettings & "\AppPass1.vds")
                File.Delete(PathSettings & "\AppPass.vds")
                ' The station string defaults to "L". On a real or virtual two-station machine it
                ' comes from deststation.dat, which is consumed; failing that, from the
                ' fixed-station setting; failing that, from the station dialog, with "L" when the
                ' dialog returns nothing. All later checks use Contains, so "LR" and "RL" act the
                ' same.
                Dim st As String = "L"
                If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
                    If File.Exists(PathSettings & "\deststation.dat") Then
                        st = File.ReadAllText(PathSettings & "\deststation.dat")
                        File.Delete(PathSettings & "\deststation.dat")
                    ElseIf VSettings.UsaSoloStazione = EnumClass.Stazioni.Stazione1 Then
                        st = "L"
                    ElseIf VSettings.UsaSoloStazione = EnumClass.Stazioni.Stazione2 Then
                        st = "R"
                    Else
                        Dim pulse As New frmStations
                        pulse.ShowDialog()
                        If pulse.stations IsNot Nothing Then
                            st = pulse.stations
                        Else
                            st = "L"
                        End If

                    End If

                End If

                ' When both stations are loaded, the nesting files of both sides are removed. Each
                ' delete has its own Try, so a failure on one file, such as a missing DimNesting
                ' folder, does not stop the others.
                If st.Contains("R") And st.Contains("L") Then
                    Try
                        File.Delete(PathSettings & "\DimNesting\LFaceDown.txt")
                    Catch ex As Exception

                    End Try
                    Try
                        File.Delete(PathSettings & "\DimNesting\LNest.txt")
                    Catch ex As Exception

                    End Try
                    Try
                        File.Delete(PathSettings & "\DimNesting\RFaceDown.txt")
                    Catch ex As Exception

                    End Try
                    Try
                        File.Delete(PathSettings & "\DimNesting\RNest.txt")
                    Catch ex As Exception

                    End Try

                    ' The trim checkboxes are hidden for the stations being reloaded, and Carica
                    ' loads the same working file into both stations before each one is redrawn.
                    cbxRifiloL.Visibility = Windows.Visibility.Hidden
                    cbxRifiloR.Visibility = Windows.Visibility.Hidden
                    Carica(PathSettings & "\AppPass1.vds", "LR")

                    RedrawAllPass(EnumClass.Stazioni.Stazione1)
                    RedrawAllPass(EnumClass.Stazioni.Stazione2)

                Else
                    ' The single-station branches clear only that side's nesting files and trim
                    ' checkbox, then load and redraw just that station.
                    If st.Contains("L") And Not st.Contains("R") Then
                        Try
                            File.Delete(PathSettings & "\DimNesting\LFaceDown.txt")
                        Catch ex As Exception

                        End Try
                        Try
                            File.Delete(PathSettings & "\DimNesting\LNest.txt")
                        Catch ex As Exception

                        End Try
                        cbxRifiloL.Visibility = Windows.Visibility.Hidden
                        Carica(PathSettings & "\AppPass1.vds", "L")
                        RedrawAllPass(EnumClass.Stazioni.Stazione1)
                    End If
                    If st.Contains("R") And Not st.Contains("L") Then
                        Try
                            File.Delete(PathSettings & "\DimNesting\RFaceDown.txt")
                        Catch ex As Exception

                        End Try
                        Try
                            File.Delete(PathSettings & "\DimNesting\RNest.txt")
                        Catch ex As Exception

                        End Try
                        cbxRifiloR.Visibility = Windows.Visibility.Hidden
                        Carica(PathSettings & "\AppPass1.vds", "R")
                        RedrawAllPass(EnumClass.Stazioni.Stazione2)
                    End If
                End If
                File.Delete(PathSettings & "\AppPass1.vds")
                ' After a left load, a multiple layout set by the user is rebuilt with
                ' MultipleCut. Otherwise a non-zero X or Y offset is applied again to the fresh
                ' pass: the text boxes are compared to 0 through implicit conversion, so "0"
                ' counts as zero.
                If st.Contains("L") Then
                    If UtenteHaFattoMultiplaL Then
                        MultipleCut(EnumClass.Stazioni.Stazione1)
                    ElseIf updDistX.Text <> 0 Or updDistY.Text <> 0 Then

                        ' Each pass origin moves by the offsets in model units. Then every canvas
                        ' or rectangle tagged "L" moves on screen by the same amounts scaled with
                        ' XVideo and YVideoTop; the screen Y shift is subtracted while the model Y
                        ' is added.
                        For Each p In ListaPassLeft
                            p.Origin = New Point(p.Origin.X + updDistX.Text, p.Origin.Y + updDistY.Text)
                        Next
                        For Each ele In canvasPP.Children
                            If TypeOf (ele) Is Canvas Or TypeOf (ele) Is System.Windows.Shapes.Rectangle Then
                                If ele.tag = "L" Then
                                    Canvas.SetLeft(ele, Canvas.GetLeft(ele) + XVideo(ConvertUM(VSettings.UM, updDistX.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Width)))
                                    Canvas.SetTop(ele, Canvas.GetTop(ele) - YVideoTop(ConvertUM(VSettings.UM, updDistY.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Height)))
                                End If
                            End If
                        Next
                        RedrawAllPass(EnumClass.Stazioni.Stazione1)
                    End If
                End If
                DoEvents(Dispatcher)
                ' The right station uses its own offset boxes and subtracts the X offset in both
                ' the model and on screen, matching its canvases being anchored to the right edge
                ' of canvasPP.
                If st.Contains("R") Then
                    If UtenteHaFattoMultiplaR Then
                        MultipleCut(EnumClass.Stazioni.Stazione2)
                    ElseIf updDistX1.Text <> 0 Or updDistY1.Text <> 0 Then
                        For Each p In ListaPassRight
                            p.Origin = New Point(p.Origin.X - updDistX1.Text, p.Origin.Y + updDistY1.Text)
                        Next
                        For Each ele In canvasPP.Children
                            If TypeOf (ele) Is Canvas Or TypeOf (ele) Is System.Windows.Shapes.Rectangle Then
                                If ele.tag = "R" Then

                                    Canvas.SetLeft(ele, Canvas.GetLeft(ele) - XVideo(ConvertUM(VSettings.UM, updDistX1.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Width)))
                                    Canvas.SetTop(ele, Canvas.GetTop(ele) - YVideoTop(ConvertUM(VSettings.UM, updDistY1.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Height)))

                                End If
                            End If
                        Next
                        RedrawAllPass(EnumClass.Stazioni.Stazione2)
                    End If

                End If

                ' An enabled tool marked DefaultOutside takes priority. Only when none exists are
                ' the left passes scanned for tools that can cut externally.
                Dim myoutsideTool = ""
                For Each pxx In ListaTools
                    If pxx.DefaultOutside And pxx.Enabled Then
                        myoutsideTool = pxx.ToolCode
                        Exit For
                    End If
                Next
                Dim myoutsidetoolpresent As String = ""
                If myoutsideTool = "" Then
                    ' The scan yields "" when no such tool is found, one code when all match, or
                    ' "TesteDiverse" when two differ. For A, A the icon shows A; for A, B it shows
                    ' nothing. Exit For leaves only the aperture loop, but later apertures keep
                    ' the marker because their codes never equal it.
                    For Each pa As Passepartout In ListaPassLeft
                        For Each elem As PassElement In (pa.PassElements)
                            For Each ap As Apertura In elem.Apertures
                                If GetToolByCode(ap.UtensileCode).CanCutExternal Then
                                    If myoutsidetoolpresent = "" Then
                                        myoutsidetoolpresent = ap.UtensileCode
                                    ElseIf ap.UtensileCode <> myoutsidetoolpresent Then
                                        myoutsidetoolpresent = "TesteDiverse"
                                        Exit For
                                    End If

                                End If
                            Next
                        Next
                    Next
                End If
                If myoutsidetoolpresent <> "" And myoutsidetoolpresent <> "TesteDiverse" Then
                    ' The icon is loaded from a relative /immagini/ URI named by GetToolIconName,
                    ' and the tool code becomes the tooltip. With no single code, the image is
                    ' left as it was.
                    imgOutsideTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(myoutsidetoolpresent) & ".ico", UriKind.Relative))
                    imgOutsideTool.ToolTip = myoutsidetoolpresent
                End If

                DoEvents(Dispatcher)

                ' The marker is cleared and the same scan runs for the right station's passes and
                ' icon.
                myoutsidetoolpresent = ""
                If myoutsideTool = "" Then
                    For Each pa As Passepartout In ListaPassRight
                        For Each elem As PassElement In (pa.PassElements)
                            For Each ap As Apertura In elem.Apertures
                                If GetToolByCode(ap.UtensileCode).CanCutExternal Then
                                    If myoutsidetoolpresent = "" Then
                                        myoutsidetoolpresent = ap.UtensileCode
                                    ElseIf ap.UtensileCode <> myoutsidetoolpresent Then
                                        myoutsidetoolpresent = "TesteDiverse"
                                        Exit For
                                    End If

                                End If
                            Next
                        Next
                    Next
                End If
                If myoutsidetoolpresent <> "" And myoutsidetoolpresent <> "TesteDiverse" Then
                    imgOutsideTool1.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(myoutsidetoolpresent) & ".ico", UriKind.Relative))
                    imgOutsideTool1.ToolTip = myoutsidetoolpresent
                End If
                ' Unchecking and then rechecking a checked outside-cut box, with a dispatcher pump
                ' between, raises its Unchecked and Checked events again so the option is applied
                ' to the new pass.
                If cbxOutsidecut.IsChecked Then
                    cbxOutsidecut.IsChecked = False
                    DoEvents(Dispatcher)
                    cbxOutsidecut.IsChecked = True
                End If
                If cbxOutsideCut1.IsChecked Then
                    cbxOutsideCut1.IsChecked = False
                    DoEvents(Dispatcher)
                    cbxOutsideCut1.IsChecked = True
                End If
            ElseIf File.Exists(My.Application.Info.DirectoryPath & "\m3box.plt") Then
                If IsActiveMessageGrid(TabItemMessLav) Then
                    File.Delete(My.Application.Info.DirectoryPath & "\m3box.plt")
                    File.Delete(My.Application.Info.DirectoryPath & "\m3boxapp.plt")
                    Exit Sub
                End If
                File.Copy(My.Application.Info.DirectoryPath & "\m3box.plt", My.Application.Info.DirectoryPath & "\m3boxapp.plt", True)
                File.Delete(My.Application.Info.DirectoryPath & "\m3box.plt")
                ' Stations are chosen as in the pass branch but without deststation.dat. The
                ' dialog is created even when the fixed-station setting means it is never shown.
                Dim st As String = "L"
                Dim pulse As New frmStations
                If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
                    If VSettings.UsaSoloStazione = EnumClass.Stazioni.Stazione1 Then
                        st = "L"
                    ElseIf VSettings.UsaSoloStazione = EnumClass.Stazioni.Stazione2 Then
                        st = "R"
                    Else
                        pulse.ShowDialog()
                        If pulse.stations IsNot Nothing Then
                            st = pulse.stations
                        Else
                            st = "L"
                        End If
                    End If

                End If

                ' The saved working pass of each station being replaced is deleted.
                If File.Exists(PathSettings & "\ActualWPassL.vds") And st.Contains("L") Then
                    File.Delete(PathSettings & "\ActualWPassL.vds")

                End If
                If File.Exists(PathSettings & "\ActualWPassR.vds") And st.Contains("R") Then
                    File.Delete(PathSettings & "\ActualWPassR.vds")

                End If

                ' The text of myPlot.dat, when present, becomes the pass Info with CR/LF pairs
                ' removed, so "A", CRLF, "B" gives "AB"; the file is then deleted.
                MyPassP = CaricaPassFromPLT(My.Application.Info.DirectoryPath & "\m3boxapp.plt")
                If File.Exists(My.Application.Info.DirectoryPath & "\myPlot.dat") Then
                    MyPassP.Info = File.ReadAllText(My.Application.Info.DirectoryPath & "\myPlot.dat").Replace(vbCrLf, "")
                    File.Delete(My.Application.Info.DirectoryPath & "\myPlot.dat")
                End If
                ' The plot pass is marked as a box and sized to its real bound plus the EBSetting
                ' borders. A bound 300 wide with borders of 10 on the left and 15 on the right
                ' gives a width of 325.
                With MyPassP
                    .UM = VSettings.UM
                    .Notes = ""
                    .Path = ""
                    .isBox = True
                    '  Calcolo del Bound reale
                    .Width = EBSetting.LeftBorder + PassBoundReal(MyPassP).Width + EBSetting.RightBorder
                    .Height = EBSetting.BottomBorder + PassBoundReal(MyPassP).Height + EBSetting.TopBorder

                End With
                ' The "L" and "R" tags let later reloads and the offset code find this pass's
                ' canvas and outline among canvasPP's children.
                Dim myC As New Canvas
                Dim myC1 As New Canvas
                myC.Tag = "L"
                myC1.Tag = "R"
                DoEvents(Dispatcher)
                If st.Contains("L") Then
                    ' Tagged children are gathered in a separate list and removed afterwards,
                    ' because removing them while enumerating Children would break the
                    ' enumeration.
                    ListaPassLeft.Clear()
                    'passo 1 sgancio la pasp dal canvas
                    Dim ll As New List(Of UIElement)
                    For Each elem In frmC.canvasPP.Children
                        If TypeOf (elem) Is Canvas Then
                            If DirectCast(elem, Canvas).Tag = "L" Then
                                ll.Add(elem)
                            End If
                        End If
                        If TypeOf (elem) Is Shapes.Rectangle Then 'rimuovo il rettangolo (margine)
                            If DirectCast(elem, Shapes.Rectangle).Tag = "L" Then
                                ll.Add(elem)
                            End If
                        End If
                    Next
                    For Each del In ll
                        canvasPP.Children.Remove(del)
                    Next

                    ' When both stations are chosen, the right station gets its own pass
                    ' loaded again from the same plot.
                    ListaPassLeft.Add(MyPassP)
                    myC.Background = New SolidColorBrush(Media.Colors.Transparent)
                    MyPassP.MyCanvas = myC

                    ' The pass canvas is sized with the same XVideo and YVideoTop scaling used for
                    ' offsets, then anchored to the left edge and the bottom of canvasPP by
                    ' setting its top to canvas height minus pass height.
                    myC.Width = XVideo(ConvertUM(MyPassP.UM, MyPassP.Width), canvasPP, ConvertUM("mm", Machine.Dimensione.Width))
                    myC.Height = YVideoTop(ConvertUM(MyPassP.UM, MyPassP.Height), canvasPP, ConvertUM("mm", Machine.Dimensione.Height))

                    canvasPP.Children.Add(myC)

                    Canvas.SetLeft(myC, 0)
                    Canvas.SetTop(myC, frmC.canvasPP.Height - myC.Height)

                    ' For each element, the layer, cut type and tool of its first pathgeo.count
                    ' apertures are collected in template order and passed to ReBuildForCut, so
                    ' Apertures must hold at least that many entries.
                    For Each p In MyPassP.PassElements
                        Dim mylayer As New List(Of Short)
                        Dim mycut As New List(Of EnumClass.TypeOfCut)
                        Dim myTool As New List(Of String)

                        mylayer.Clear()
                        mycut.Clear()
                        myTool.Clear()

                        For i = 0 To p.ObjTemplate.pathgeo.count - 1
                            mylayer.Add(p.Apertures(i).Layer)
                            mycut.Add(p.Apertures(i).CutType)
                            myTool.Add(p.Apertures(i).UtensileCode)
                        Next
                        p.ReBuildForCut(p.ObjTemplate.clone, mylayer, mycut, myTool)
                        p.Draw(myC, MyPassP.Width, MyPassP.Height, False)
                    Next
                    ' The outline rectangle is one unit larger than the pass canvas and sits at
                    ' the same position. It shares the station tag, so it is removed along with
                    ' the canvas on the next reload.
                    Dim rett As New Shapes.Rectangle
                    rett.Tag = "L"
                    rett.Width = myC.Width + 1
                    rett.Height = myC.Height + 1
                    rett.Fill = New SolidColorBrush(Media.Colors.Transparent)
                    rett.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                    rett.StrokeThickness = PEN_SIZE
                    canvasPP.Children.Add(rett)
                    Canvas.SetLeft(rett, 0)
                    Canvas.SetTop(rett, canvasPP.Height - myC.Height)

                    ' The layer panel is filled from the layers of the last left pass, which is
                    ' the pass just added.
                    SetLayer(LayerPresentiPass(ListaPassLeft(ListaPassLeft.Count - 1)), EnumClass.Stazioni.Stazione1)

                    ' Multiple spacing, offsets and material sizes are reset to 0 in both Text and
                    ' PreviousText, so the earlier layout is not applied to the new pass; the
                    ' outside cut is also unchecked.
                    updDistMulti1.Text = 0
                    updDistMulti1.PreviousText = 0
                    updDistX.Text = 0
                    updDistX.PreviousText = 0
                    updDistY.Text = 0
                    updDistY.PreviousText = 0
                    updMatSizeX1.Text = 0
                    updMatSizeX1.PreviousText = 0
                    updMatSizeY1.Text = 0
                    updMatSizeY1.PreviousText = 0
                    cbxOutsidecut.IsChecked = False
                    DoEvents(Dispatcher)
                End If
                If st.Contains("R") Then
                    ListaPassRight.Clear()
                    'passo 1 sgancio la pasp dal canvas
                    Dim ll As New List(Of UIElement)
                    For Each elem In canvasPP.Children
                        If TypeOf (elem) Is Canvas Then
                            If DirectCast(elem, Canvas).Tag = "R" Then
                                ll.Add(elem)
                            End If
                        End If
                        If TypeOf (elem) Is Shapes.Rectangle Then
                            If DirectCast(elem, Shapes.Rectangle).Tag = "R" Then
                                ll.Add(elem)
                            End If
                        End If
                    Next
                    For Each del In ll
                        canvasPP.Children.Remove(del)
                    Next

                    ' The properties set on the left pass are copied, so both passes share Info,
                    ' units, box flag and the border-inclusive size without measuring the bound
                    ' again.
                    If st.Contains("L") Then
                        Dim passL = MyPassP
                        MyPassP = CaricaPassFromPLT(My.Application.Info.DirectoryPath & "\m3boxapp.plt")
                        MyPassP.Info = passL.Info
                        MyPassP.UM = passL.UM
                        MyPassP.Notes = passL.Notes
                        MyPassP.Path = passL.Path
                        MyPassP.isBox = passL.isBox
                        MyPassP.Width = passL.Width
                        MyPassP.Height = passL.Height
                    End If
                    ListaPassRight.Add(MyPassP)

                    myC1.Background = New SolidColorBrush(Media.Colors.Transparent)
                    MyPassP.MyCanvas = myC1

                    myC1.Width = XVideo(ConvertUM(MyPassP.UM, MyPassP.Width), canvasPP, ConvertUM("mm", Machine.Dimensione.Width))
                    myC1.Height = YVideoTop(ConvertUM(MyPassP.UM, MyPassP.Height), canvasPP, ConvertUM("mm", Machine.Dimensione.Height))

                    canvasPP.Children.Add(myC1)
                    ' The right pass canvas and its outline are anchored to the right edge and the
                    ' bottom of canvasPP.
                    Canvas.SetLeft(myC1, frmC.canvasPP.Width - myC1.Width)
                    Canvas.SetTop(myC1, frmC.canvasPP.Height - myC1.Height)

                    For Each p In MyPassP.PassElements
                        ' Right-station elements are drawn directly with DrawForCut, using the
                        ' pass size, the box flag and -100 cast to Stazioni, rather than rebuilt
                        ' as on the left.
                        p.DrawForCut(myC1, CDbl(MyPassP.Width), CDbl(MyPassP.Height), MyPassP.isBox, False, CType(-100, EnumClass.Stazioni))
                    Next
                    Dim rett As New Shapes.Rectangle
                    rett.Tag = "R"
                    rett.Width = myC1.Width + 1
                    rett.Height = myC1.Height + 1
                    rett.Fill = New SolidColorBrush(Media.Colors.Transparent)
                    rett.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                    rett.StrokeThickness = PEN_SIZE
                    canvasPP.Children.Add(rett)
                    Canvas.SetLeft(rett, canvasPP.Width - myC1.Width)
                    Canvas.SetTop(rett, canvasPP.Height - myC1.Height)
                    SetLayer(LayerPresentiPass(ListaPassRight(ListaPassRight.Count - 1)), EnumClass.Stazioni.Stazione2)

                    updDistMulti2.Text = 0
                    updDistMulti2.PreviousText = 0
                    updDistX1.Text = 0
                    updDistX1.PreviousText = 0
                    updDistY1.Text = 0
                    updDistY1.PreviousText = 0
                    updMatSizeX2.Text = 0
                    updMatSizeX2.PreviousText = 0
                    updMatSizeY2.Text = 0
                    updMatSizeY2.PreviousText = 0
                    cbxOutsideCut1.IsChecked = False
                    DoEvents(Dispatcher)
                End If
                ' After either station is drawn, canvasPP is invalidated so it repaints.
                ' SetAccessories then runs, and SegnalaIncongruenzaAccessories reports any
                ' mismatch.
                canvasPP.InvalidateVisual()

                SetAccessories()
                SegnalaIncongruenzaAccessories()
            End If

            ' Material dimensions and machine parameters are reloaded whenever Activ is set, even
            ' when no file was handed over.
            MatDimension()
            ParametriMacchina.LoadMat()
            ParametriMacchina.loadMatDet()

            DoEvents(Dispatcher)
            Delay(0.5)

            ' The feeder controls are hidden, the sheet count is forced to 1 and auto-loading is
            ' unchecked when the machine has no loader or CicloAuto.FLG exists; the start button's
            ' content is then centred.
            If Machine.Caricatore = False Or File.Exists(PathSettings & "\CicloAuto.FLG") Then
                chkCaricaAuto.IsChecked = False
                updSheets.Text = 1
                cmdConfigFeeder.Visibility = Windows.Visibility.Hidden
                chkCaricaAuto.Visibility = Windows.Visibility.Hidden
                lblSheets.Visibility = Windows.Visibility.Hidden
                updSheets.Visibility = Windows.Visibility.Hidden
                cmdStartCut.VerticalContentAlignment = VerticalAlignment.Center
                imgSheet.Visibility = Windows.Visibility.Hidden
            Else
                chkCaricaAuto.Visibility = Windows.Visibility.Visible
                lblSheets.Visibility = Windows.Visibility.Visible
                updSheets.Visibility = Windows.Visibility.Visible
                cmdStartCut.VerticalContentAlignment = VerticalAlignment.Top
                imgSheet.Visibility = Windows.Visibility.Visible
            End If

            ' A flag value of "1" starts the cut by calling the click handler directly. The flag
            ' is then rewritten as "2" in every case, so the next activation does not start again,
            ' and the remaining file keeps the feeder controls hidden.
            If File.Exists(PathSettings & "\CicloAuto.FLG") Then
                If File.ReadAllText(PathSettings & "\CicloAuto.FLG") = "1" Then
                    cmdStartCut_Click(Me, Nothing)
                End If
                File.WriteAllText(PathSettings & "\CicloAuto.FLG", "2")
            End If

        End If
    End Sub


End Class
