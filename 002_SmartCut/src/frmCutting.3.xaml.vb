' Responds to every activation of the cutting window by refreshing its state and taking in any job
' another program has left on disk. While a cut runs or the form is initializing, it only deals
' with an incoming AppPass.vds and then exits. Otherwise it reloads settings and sets which helper
' buttons and the QR box are shown. When Activ is set, it reads the hand-off files in a fixed
' order: commandlineargsCUT.dat may turn a path or a /FR: directive into AppPass.vds, and then
' either AppPass.vds or m3box.plt is loaded onto the left station, the right station or both. Each
' hand-off file is deleted or renamed once read, so the next activation does not load the same job
' again. Material data and the feeder controls are refreshed afterwards, and CicloAuto.FLG can
' start the cut automatically.
Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Input
Imports System.Windows.Markup

Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports System.Windows.Media.Animation
Imports SharpVectors.Renderers.Wpf
Imports System.Xml

Partial Public Class frmCutting
    Inherits Window

    ''' <summary>
    ''' Runs on every activation, including when a dialog opened here closes, so each hand-off file
    ''' must be consumed as soon as it is read.
    ''' </summary>
    Private Sub frmCutting_Activated(sender As System.Object, e As System.EventArgs) Handles Me.Activated

        ' Busy guard: while LavorazioneON or Initializing is set, nothing is reloaded and the
        ' current job stays untouched.
        If LavorazioneON Or Initializing Then
            ' The file is discarded only while cutting. If the form is only initializing, the file
            ' stays on disk and is loaded as a normal job on a later activation.
            If IO.File.Exists(PathSettings & "\AppPass.vds") And LavorazioneON Then
                MsgBox(SharedLingua.MLingua(108, "SmartCut is cutting"), MsgBoxStyle.Exclamation)
                IO.File.Delete(PathSettings & "\AppPass.vds")
                Delay(0.4)
                Me.WindowState = Windows.WindowState.Normal
                Me.Activate()
                Me.Focus()
            End If

            ' Pumps pending dispatcher work before leaving; none of the loading logic below runs
            ' in this state.
            DoEvents(Me.Dispatcher)
            Exit Sub


        Else

            DoEvents(Me.Dispatcher)

            Try
                ' Each helper button is visible only while a process with the matching name is
                ' running, and Hidden keeps its layout space. If the process query fails, the
                ' empty Catch leaves the button as it was.
                If Process.GetProcessesByName("Create").Length > 0 Then

                    Me.cmdCreate.Visibility = Visibility.Visible
                Else

                    Me.cmdCreate.Visibility = Visibility.Hidden
                End If
            Catch ex As Exception
            End Try




            Try
                If Process.GetProcessesByName("EasyBox").Length > 0 Then
                    Me.cmdEasyBox.Visibility = Visibility.Visible
                Else

                    Me.cmdEasyBox.Visibility = Visibility.Hidden
                End If
            Catch ex As Exception
            End Try


            Try
                If Process.GetProcessesByName("ImageCut").Length > 0 Then
                    Me.cmdImageCut.Visibility = Visibility.Visible

                Else
                    Me.cmdImageCut.Visibility = Visibility.Hidden
                End If
            Catch ex As Exception
            End Try


            ' Same process check, but here the result drives cmdSettings rather than a button with
            ' the process's name.
            Try
                If Process.GetProcessesByName("WelraDor").Length > 0 Then
                    Me.cmdSettings.Visibility = Visibility.Visible

                Else
                    Me.cmdSettings.Visibility = Visibility.Hidden
                End If
            Catch ex As Exception
            End Try



            DoEvents(Me.Dispatcher)


            ' Under a debugger, the settings root is three directory levels above the executable's
            ' folder plus VirtualApplicationPath. For example, an exe in X\a\b\c gives
            ' X\VirtualApplicationPath.
            If Debugger.IsAttached Then

                PathSettings = IO.Directory.GetParent(IO.Directory.GetParent(IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                PathSettings &= "\VirtualApplicationPath"
            Else

                PathSettings = My.Application.Info.DirectoryPath
            End If


            ' Settings are read from settings.xml again on every activation. PrimaProfiloLMode is
            ' then overwritten with the session value, so the fresh file read does not replace the
            ' value held for this session.
            VSettings = New VStudioClass.Setting(PathSettings & "\settings\settings.xml")
            VSettings.PrimaProfiloLMode = PrimaProfiloLModeSessione
            DoEvents(Me.Dispatcher)
            LayerSettingsToList()

            DoEvents(Me.Dispatcher)

            Me.WindowState = Windows.WindowState.Normal
            Me.Activate()
            Me.Focus()

            ' When ImportDaBarQRCodeParlante is set, both logical and keyboard focus go to txtQR
            ' so keystrokes land in the QR box. Otherwise focus goes to the start button and the
            ' QR box is hidden.
            If VSettings.ImportDaBarQRCodeParlante Then

                Me.cmdReader.Visibility = Visibility.Visible
                Me.txtQR.Visibility = Visibility.Visible
                txtQR.Focus()
                Keyboard.Focus(txtQR)
                DoEvents(Me.Dispatcher)

            Else
                cmdStartCut.Focus()
                Keyboard.Focus(cmdStartCut)
                Me.txtQR.Visibility = Visibility.Hidden
                DoEvents(Me.Dispatcher)
            End If


            ' Job loading and the material and feeder refresh happen only when Activ is true;
            ' otherwise the handler ends after the focus work above.
            If Activ Then

                ' EBSetting is loaded before any branch runs, because the m3box.plt branch sizes
                ' the box from its borders.
                EBSetting = New VStudioClass.EBSettings(PathSettings & "\settings\EBsettings.xml")

                ' commandlineargsCUT.dat is deleted right after reading. Its second line (index 1)
                ' holds either a file path or a /FR: directive. The checks below are separate Ifs,
                ' each testing that line independently.
                If IO.File.Exists(My.Application.Info.DirectoryPath & "\commandlineargsCUT.dat") Then
                    Dim linea() As String = IO.File.ReadAllLines(My.Application.Info.DirectoryPath & "\commandlineargsCUT.dat")
                    IO.File.Delete(My.Application.Info.DirectoryPath & "\commandlineargsCUT.dat")

                    ' The extension test is case-insensitive because the line is upper-cased
                    ' first; File.Exists uses the original text.
                    If linea(1).ToUpper.EndsWith(".VXML") And IO.File.Exists(linea(1)) Then
                        XMLImport(linea(1), "")
                    End If


                    ' After convertiSVG, the code expects AppPassSVG.vds in the settings folder
                    ' and renames it to AppPass.vds. File.Delete does not throw when its target is
                    ' absent, but File.Move throws if the source is missing or the target still
                    ' exists.
                    If linea(1).ToUpper.EndsWith(".SVG") And IO.File.Exists(linea(1)) Then


                        convertiSVG(linea(1))
                        IO.File.Delete(PathSettings & "\AppPass.vds")
                        IO.File.Move(PathSettings & "\AppPassSVG.vds", PathSettings & "\AppPass.vds")

                    End If
                    ' A .VDS path is copied in as AppPass.vds, so the shared loading block below
                    ' treats it like any other handed-off job.
                    If linea(1).ToUpper.EndsWith(".VDS") And IO.File.Exists(linea(1)) Then


                        IO.File.Delete(PathSettings & "\AppPass.vds")
                        IO.File.Copy(linea(1), PathSettings & "\AppPass.vds")

                    End If
                    ' The /FR: text is split on "|": field 0 is a name and field 1 a type. For
                    ' example, "/FR:JOB1|VDS" copies PosCommonPath\JOB1.VDS. Any other type calls
                    ' GeneraPass with fields 2 to 5 through Val, so "/FR:A|T|300|200|5|7" gives
                    ' GeneraPass(300, 200, "T", 5, 7); Val yields 0 for non-numeric text.
                    If linea(1).StartsWith("/FR:") Then

                        Dim splitter() As String = linea(1).Replace("/FR:", "").Split("|"c)
                        Select Case splitter(1)
                        Case "VDS"
                            'This file should be already present in common path
                            If IO.File.Exists(VSettings.PosCommonPath & "\" & splitter(0) & ".VDS") Then
                                ' This copy passes True to overwrite an existing target, unlike
                                ' the earlier copies, which delete the target first.
                                IO.File.Copy(VSettings.PosCommonPath & "\" & splitter(0) & ".VDS", PathSettings & "\AppPass.vds", True)
                            End If

                        Case Else
                            GeneraPass(Val(splitter(2)), Val(splitter(3)), splitter(1), Val(splitter(4)), Val(splitter(5)))

                        End Select


                    End If
                End If
                DoEvents(Me.Dispatcher)
                ' AppPass.vds is turned into AppPass1.vds by delete, copy and delete. The original
                ' is gone before loading starts, so neither a later activation nor the busy guard
                ' sees it again.
                If IO.File.Exists(PathSettings & "\AppPass.vds") Then

                    DoEvents(Me.Dispatcher)

                    IO.File.Delete(PathSettings & "\AppPass1.vds")
                    IO.File.Copy(PathSettings & "\AppPass.vds", PathSettings & "\AppPass1.vds")
                    IO.File.Delete(PathSettings & "\AppPass.vds")
                    ' The station string defaults to "L" and may contain "L", "R" or both. On
                    ' two-station or virtual two-station setups, the order of precedence is:
                    ' deststation.dat (consumed once read), then a fixed UsaSoloStazione, then the
                    ' frmStations dialog, whose Nothing result falls back to "L".
                    Dim stazione As String = "L"
                    If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
                        If IO.File.Exists(PathSettings & "\deststation.dat") Then
                            stazione = IO.File.ReadAllText(PathSettings & "\deststation.dat")
                            IO.File.Delete(PathSettings & "\deststation.dat")
                        Else
                            If VSettings.UsaSoloStazione = Stazioni.Left Then
                                stazione = "L"
                            ElseIf VSettings.UsaSoloStazione = Stazioni.Right Then
                                stazione = "R"

                            Else
                                ' The dialog is modal, so loading waits for the operator's choice;
                                ' closing it without a choice leaves stations as Nothing.
                                Dim f As New frmStations
                                f.ShowDialog()
                                If Not f.stations Is Nothing Then

                                    stazione = f.stations
                                Else

                                    stazione = "L"
                                End If
                            End If

                        End If
                    End If

                    ' The tests use Contains, so any string holding both letters, such as "LR",
                    ' loads both stations from the one file in a single carica call with "LR".
                    If stazione.Contains("R") And stazione.Contains("L") Then


                        ' cancella LFaceDown.txt in modo, se esiste, da non farlo rileggere in carica()

                        Try
                            IO.File.Delete(PathSettings & "\DimNesting\LFaceDown.txt")
                        Catch ex As Exception
                        End Try
                        ' cancella Lnest.txt in modo, se esiste, da non farlo rileggere in carica()
                        Try
                            IO.File.Delete(PathSettings & "\DimNesting\LNest.txt")
                        Catch ex As Exception
                        End Try
                        ' cancella RFaceDown.txt in modo, se esiste, da non farlo rileggere in carica()

                        Try
                            IO.File.Delete(PathSettings & "\DimNesting\RFaceDown.txt")
                        Catch ex As Exception
                        End Try
                        ' cancella Rnest.txt in modo, se esiste, da non farlo rileggere in carica()
                        Try
                            IO.File.Delete(PathSettings & "\DimNesting\RNest.txt")
                        Catch ex As Exception
                        End Try
                        ' The cbxRifilo box of each station that receives the new job is hidden.
                        cbxRifiloL.Visibility = Windows.Visibility.Hidden
                        cbxRifiloR.Visibility = Windows.Visibility.Hidden
                        ' Both stations are redrawn after a single carica call for the pair.
                        carica(PathSettings & "\AppPass1.vds", "LR")
                        RedrawAllPass(Stazioni.Left)
                        RedrawAllPass(Stazioni.Right)

                    ElseIf stazione.Contains("L") And Not stazione.Contains("R") Then


                        ' cancella LFaceDown.txt in modo, se esiste, da non farlo rileggere in carica()

                        Try
                            IO.File.Delete(PathSettings & "\DimNesting\LFaceDown.txt")
                        Catch ex As Exception
                        End Try
                        ' cancella Lnest.txt in modo, se esiste, da non farlo rileggere in carica()
                        Try
                            IO.File.Delete(PathSettings & "\DimNesting\LNest.txt")
                        Catch ex As Exception
                        End Try
                        cbxRifiloL.Visibility = Windows.Visibility.Hidden
                        ' The single-station cases delete only that station's DimNesting files and
                        ' redraw only that station.
                        carica(PathSettings & "\AppPass1.vds", "L")
                        RedrawAllPass(Stazioni.Left)
                    ElseIf stazione.Contains("R") And Not stazione.Contains("L") Then


                        Try
                            IO.File.Delete(PathSettings & "\DimNesting\RFaceDown.txt")
                        Catch ex As Exception
                        End Try
                        ' cancella Rnest.txt in modo, se esiste, da non farlo rileggere in carica()
                        Try
                            IO.File.Delete(PathSettings & "\DimNesting\RNest.txt")
                        Catch ex As Exception
                        End Try
                        cbxRifiloR.Visibility = Windows.Visibility.Hidden

                        carica(PathSettings & "\AppPass1.vds", "R")
                        RedrawAllPass(Stazioni.Right)

                    End If

                    ' The working copy is removed as soon as carica has read it.
                    IO.File.Delete(PathSettings & "\AppPass1.vds")

                    ' For each loaded station, either the user's multiple-cut layout is reapplied
                    ' through MultipleCut, or the new job is shifted by a nonzero X or Y offset.
                    ' The Text values are compared with 0 through late-bound numeric conversion.
                    If stazione.Contains("L") Then
                        If UtenteHaFattoMultiplaL Then
                            MultipleCut(Stazioni.Left)
                        Else
                            If updDistX.Text <> 0 Or updDistY.Text <> 0 Then

                                For Each p As WPassepartout In ListaPassLeft
                                    ' in questo caso sarà in UM del file più che in UM dell'utente
                                    ' non posso mettere solo con ConvertUm(VSettings.UM...... perchè
                                    'la misura è già in inches o in mm e non la devo convertire più!!
                                    p.Origin = New Windows.Point(p.Origin.X + updDistX.Text, p.Origin.Y + updDistY.Text)
                                Next
                                ' spostamento passate
                                For Each el As Object In canvasPP.Children

                                    ' Only Canvas and Rectangle children tagged "L" belong to the
                                    ' left job. They move by the same offsets converted to canvas
                                    ' units, and Y is subtracted because Canvas Top grows
                                    ' downward, so a positive updDistY moves the drawing up by
                                    ' YVideoTop of that value.
                                    If TypeOf (el) Is Canvas Or TypeOf (el) Is Rectangle Then


                                        If el.tag = "L" Then

                                            Canvas.SetLeft(CType(el, Windows.UIElement), Canvas.GetLeft(CType(el, Windows.UIElement)) + XVideo(ConvertUM(VSettings.UM, updDistX.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Width)))
                                            Canvas.SetTop(CType(el, Windows.UIElement), Canvas.GetTop(CType(el, Windows.UIElement)) - YVideoTop(ConvertUM(VSettings.UM, updDistY.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Height)))

                                        End If
                                    End If
                                Next
                                ' Redraws only after both the pass origins and the on-screen
                                ' shapes have been shifted.
                                RedrawAllPass(Stazioni.Left)
                            End If
                        End If
                    End If

                    DoEvents(Me.Dispatcher)

                    If stazione.Contains("R") Then
                        If UtenteHaFattoMultiplaR Then
                            MultipleCut(Stazioni.Right)
                        Else
                            ' The right station mirrors X: origins subtract updDistX1 and shapes
                            ' move left, so an origin X of 50 with an offset of 10 becomes 40. Y
                            ' is handled as on the left.
                            If updDistX1.Text <> 0 Or updDistY1.Text <> 0 Then

                                For Each p As WPassepartout In ListaPassRight
                                    ' in questo caso sarà in UM del file più che in UM dell'utente
                                    ' non posso mettere solo con ConvertUm(VSettings.UM...... perchè
                                    'la misura è già in inches o in mm e non la devo convertire più!!
                                    p.Origin = New Windows.Point(p.Origin.X - updDistX1.Text, p.Origin.Y + updDistY1.Text)
                                Next
                                ' spostamento passate
                                For Each el As Object In canvasPP.Children

                                    If TypeOf (el) Is Canvas Or TypeOf (el) Is Rectangle Then

                                        If el.tag = "R" Then

                                            Canvas.SetLeft(CType(el, Windows.UIElement), Canvas.GetLeft(CType(el, Windows.UIElement)) - XVideo(ConvertUM(VSettings.UM, updDistX1.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Width)))
                                            Canvas.SetTop(CType(el, Windows.UIElement), Canvas.GetTop(CType(el, Windows.UIElement)) - YVideoTop(ConvertUM(VSettings.UM, updDistY1.Text), canvasPP, ConvertUM("mm", Machine.Dimensione.Height)))

                                        End If
                                    End If
                                Next
                                RedrawAllPass(Stazioni.Right)
                            End If
                        End If
                    End If
                    ' s2 takes the code of the first enabled tool marked DefaultOutside. When such
                    ' a tool exists, both aperture scans are skipped and the outside-tool icons
                    ' stay unchanged.
                    Dim s2 As String = ""
                    For Each tt As Tools In ListaTools
                        If tt.DefaultOutside = True And tt.Enabled Then

                            s2 = tt.ToolCode
                            Exit For
                        End If
                    Next
                    ' ss ends as "" when no aperture uses an external-cutting tool, as the single
                    ' code when all such apertures agree, or as "TesteDiverse" when two codes
                    ' differ. For example, codes A, A give A, while A, B give the marker. Exit For
                    ' leaves only the aperture loop, but later apertures compare against the
                    ' marker and set it again.
                    Dim ss As String = ""
                    If s2 = "" Then
                        ' controlla che lungo tutto il perimetro del passepartout o della scatola non ci siano aperture con taglio esterno che utilizzino teste diverse
                        For Each p As Passepartout In ListaPassLeft

                            For Each pep As PassElement In p.PassElements
                                For Each ap As Apertura In pep.Apertures
                                    ' GetToolByCode must return a tool for every aperture code
                                    ' here, because CanCutExternal is read straight from its
                                    ' result.
                                    If GetToolByCode(ap.UtensileCode).CanCutExternal Then
                                        If ss = "" Then

                                            ss = ap.UtensileCode
                                        Else
                                            If ap.UtensileCode <> ss Then
                                                ss = "TesteDiverse"
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        Next

                    End If
                    ' The icon changes only when a single tool was agreed. With no external tool,
                    ' or with mixed tools, the previous icon and tooltip remain. The image comes
                    ' from a relative resource path built from GetToolIconName.
                    If ss <> "" And ss <> "TesteDiverse" Then
                        imgOutsideTool.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ss) & ".ico", UriKind.Relative))
                        imgOutsideTool.ToolTip = ss
                    End If
                    DoEvents(Me.Dispatcher)

                    ' ss is reset so the right-station result does not inherit the left one.
                    ss = ""
                    If s2 = "" Then
                        ' controlla che lungo tutto il perimetro del passepartout o della scatola non ci siano aperture con taglio esterno che utilizzino teste diverse
                        For Each p As Passepartout In ListaPassRight

                            For Each pep As PassElement In p.PassElements
                                For Each ap As Apertura In pep.Apertures
                                    If GetToolByCode(ap.UtensileCode).CanCutExternal Then
                                        If ss = "" Then

                                            ss = ap.UtensileCode
                                        Else
                                            If ap.UtensileCode <> ss Then
                                                ss = "TesteDiverse"
                                                Exit For
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        Next

                    End If
                    ' Same rule as for the left icon, applied to imgOutsideTool1 with the
                    ' right-station result.
                    If ss <> "" And ss <> "TesteDiverse" Then
                        imgOutsideTool1.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(ss) & ".ico", UriKind.Relative))
                        imgOutsideTool1.ToolTip = ss
                    End If

                    ' Unchecking and then re-checking, with a dispatcher pump between, raises the
                    ' Unchecked and Checked handlers again for the newly loaded job. Setting True
                    ' on an already checked box would raise nothing.
                    If cbxOutsidecut.IsChecked Then

                        cbxOutsidecut.IsChecked = False
                        DoEvents(Me.Dispatcher)

                        cbxOutsidecut.IsChecked = True
                    End If

                    If cbxOutsideCut1.IsChecked Then

                        cbxOutsideCut1.IsChecked = False
                        DoEvents(Me.Dispatcher)

                        cbxOutsideCut1.IsChecked = True
                    End If


                ElseIf IO.File.Exists(My.Application.Info.DirectoryPath & "\m3box.plt") Then

                    ' m3box.plt is copied to m3boxapp.plt and the original deleted, so it is read
                    ' once. This branch runs only when no AppPass.vds was handed off.
                    IO.File.Copy(My.Application.Info.DirectoryPath & "\m3box.plt", My.Application.Info.DirectoryPath & "\m3boxapp.plt", True)
                    IO.File.Delete(My.Application.Info.DirectoryPath & "\m3box.plt")

                    ' Station choice works as above, except deststation.dat is not consulted. The
                    ' dialog is created up front but shown only when no fixed station is
                    ' configured.
                    Dim stazione As String = "L"
                    Dim f As New frmStations
                    If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
                        If VSettings.UsaSoloStazione = Stazioni.Left Then
                            stazione = "L"
                        ElseIf VSettings.UsaSoloStazione = Stazioni.Right Then
                            stazione = "R"

                        Else
                            f.ShowDialog()
                            If Not f.stations Is Nothing Then

                                stazione = f.stations
                            Else

                                stazione = "L"
                            End If
                        End If

                    End If
                    ' The ActualWPassL or ActualWPassR file of each chosen station is deleted
                    ' before the box replaces that station's job.
                    If IO.File.Exists(PathSettings & "\ActualWPassL.vds") And stazione.Contains("L") Then
                        IO.File.Delete(PathSettings & "\ActualWPassL.vds")
                    End If
                    If IO.File.Exists(PathSettings & "\ActualWPassR.vds") And stazione.Contains("R") Then
                        IO.File.Delete(PathSettings & "\ActualWPassR.vds")
                    End If

                    MyPassP = CaricaPassFromPLT(My.Application.Info.DirectoryPath & "\m3boxapp.plt")
                    If IO.File.Exists(My.Application.Info.DirectoryPath & "\myPlot.dat") Then
                        ' The optional myPlot.dat text becomes Info with CRLF pairs stripped, and
                        ' the file is then deleted.
                        MyPassP.Info = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\myPlot.dat").Replace(vbCrLf, "")
                        IO.File.Delete(My.Application.Info.DirectoryPath & "\myPlot.dat")
                    End If
                    With MyPassP

                        .UM = VSettings.UM
                        .Notes = ""
                        .Path = ""
                        .isBox = True
                        ' The box size is the real bound of the plotted geometry plus the EB
                        ' borders. A 300 x 200 bound with left and right borders of 20 and bottom
                        ' and top borders of 15 gives 340 x 230.
                        .Width = EBSetting.LeftBorder + PassBoundReal(MyPassP).Width + EBSetting.RightBorder
                        .Height = EBSetting.BottomBorder + PassBoundReal(MyPassP).Height + EBSetting.TopBorder

                    End With
                    ' Both canvases are tagged so that the removal loops and the offset code can
                    ' find each station's drawing by Tag.
                    Dim c0 As New Canvas
                    Dim c1 As New Canvas

                    c0.Tag = "L"
                    c1.Tag = "R"
                    DoEvents(Me.Dispatcher)

                    If stazione.Contains("L") Then


                        ' The left station's job is replaced completely: its list is cleared and
                        ' its tagged shapes are removed before the box is added.
                        ListaPassLeft.Clear()

                        ' Shapes are collected first and removed afterwards, because removing from
                        ' Children inside the For Each would change the collection being
                        ' enumerated.
                        Dim lElement As New List(Of UIElement)
                        For Each u As UIElement In frmC.canvasPP.Children
                            If TypeOf u Is Canvas Then
                                If CType(u, Canvas).Tag = "L" Then
                                    lElement.Add(u)
                                End If
                            End If
                            If TypeOf u Is Rectangle Then
                                If CType(u, Rectangle).Tag = "L" Then
                                    lElement.Add(u)
                                End If
                            End If
                        Next
                        For Each u As UIElement In lElement
                            canvasPP.Children.Remove(u)
                        Next
                        ' When both stations are chosen, the same MyPassP instance goes into both
                        ' lists, and its MyCanvas ends as c1 because the right block runs after
                        ' this one.
                        ListaPassLeft.Add(MyPassP)

                        c0.Background = New SolidColorBrush(Colors.Transparent)
                        MyPassP.MyCanvas = c0
                        ' The canvas size converts the box size from its own UM to canvas units
                        ' scaled to the machine size. The drawing is anchored bottom-left: Left is
                        ' 0 and Top is the canvas height minus the drawing height.
                        c0.Width = XVideo(ConvertUM(MyPassP.UM, MyPassP.Width), canvasPP, ConvertUM("mm", Machine.Dimensione.Width))
                        c0.Height = YVideoTop(ConvertUM(MyPassP.UM, MyPassP.Height), canvasPP, ConvertUM("mm", Machine.Dimensione.Height))

                        canvasPP.Children.Add(c0)

                        Canvas.SetLeft(c0, 0)
                        Canvas.SetTop(c0, frmC.canvasPP.Height - c0.Height)

                        For Each pep As PassElement In MyPassP.PassElements

                            ' For each path of the element's template, the aperture at the same
                            ' index supplies the layer, cut type and tool code, so Apertures needs
                            ' at least as many entries as pathgeo. The element is rebuilt from a
                            ' clone of the template before being drawn on c0.
                            Dim L As New List(Of Int16)
                            Dim Tc As New List(Of TypeOfCut)
                            Dim sc As New List(Of String)
                            L.Clear()
                            Tc.Clear()
                            sc.Clear()
                            For j As Integer = 0 To pep.ObjTemplate.pathgeo.count - 1

                                L.Add(pep.Apertures(j).Layer)
                                Tc.Add(pep.Apertures(j).CutType)
                                sc.Add(pep.Apertures(j).UtensileCode)
                            Next
                            pep.ReBuildForCut(pep.ObjTemplate.clone, L, Tc, sc)
                            pep.Draw(c0, MyPassP.Width, MyPassP.Height, False)


                        Next
                        ' The outline rectangle is one unit larger than the drawing and shares its
                        ' Tag and corner, so it is removed and shifted together with the drawing.
                        Dim r As New Rectangle
                        r.Tag = "L"
                        r.Width = c0.Width + 1
                        r.Height = c0.Height + 1
                        r.Fill = New SolidColorBrush(Colors.Transparent)
                        r.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))

                        r.StrokeThickness = PEN_SIZE
                        canvasPP.Children.Add(r)
                        Canvas.SetLeft(r, 0)
                        Canvas.SetTop(r, canvasPP.Height - c0.Height)
                        ' The layers offered for the station come from the last pass in its list,
                        ' which is the box just added.
                        SetLayer(LayerPresentiPass(ListaPassLeft.Item(ListaPassLeft.Count - 1)), Stazioni.Left)
                        ' Both Text and PreviousText are zeroed, so the new box starts with no
                        ' offset, spacing or material size on this station and the two values
                        ' agree. The outside-cut box is cleared rather than toggled.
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
                        DoEvents(Me.Dispatcher)
                    End If
                    If stazione.Contains("R") Then

                        ListaPassRight.Clear()

                        Dim lElement As New List(Of UIElement)
                        For Each u As UIElement In canvasPP.Children
                            If TypeOf u Is Canvas Then
                                If CType(u, Canvas).Tag = "R" Then
                                    lElement.Add(u)
                                End If
                            End If
                            If TypeOf u Is Rectangle Then
                                If CType(u, Rectangle).Tag = "R" Then
                                    lElement.Add(u)
                                End If
                            End If
                        Next
                        For Each u As UIElement In lElement
                            canvasPP.Children.Remove(u)
                        Next

                        ListaPassRight.Add(MyPassP)


                        c1.Background = New SolidColorBrush(Colors.Transparent)

                        MyPassP.MyCanvas = c1

                        c1.Width = XVideo(ConvertUM(MyPassP.UM, MyPassP.Width), canvasPP, ConvertUM("mm", Machine.Dimensione.Width))
                        c1.Height = YVideoTop(ConvertUM(MyPassP.UM, MyPassP.Height), canvasPP, ConvertUM("mm", Machine.Dimensione.Height))

                        canvasPP.Children.Add(c1)

                        ' The right drawing is anchored bottom-right: Left is the canvas width
                        ' minus the drawing width. Its elements go through DrawForCut with isBox
                        ' and Stazioni.NESSUNA, rather than the rebuild and Draw used on the left.
                        Canvas.SetLeft(c1, frmC.canvasPP.Width - c1.Width)
                        Canvas.SetTop(c1, frmC.canvasPP.Height - c1.Height)

                        For Each pep As PassElement In MyPassP.PassElements

                            pep.DrawForCut(c1, MyPassP.Width, MyPassP.Height, MyPassP.isBox, False, Stazioni.NESSUNA)

                        Next
                        Dim r As New Rectangle
                        r.Tag = "R"
                        r.Width = c1.Width + 1
                        r.Height = c1.Height + 1
                        r.Fill = New SolidColorBrush(Colors.Transparent)
                        r.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))

                        r.StrokeThickness = PEN_SIZE
                        canvasPP.Children.Add(r)
                        Canvas.SetLeft(r, canvasPP.Width - c1.Width)
                        Canvas.SetTop(r, canvasPP.Height - c1.Height)
                        SetLayer(LayerPresentiPass(ListaPassRight.Item(ListaPassRight.Count - 1)), Stazioni.Right)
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
                        DoEvents(Me.Dispatcher)
                    End If
                    ' Once both stations are handled, the canvas is invalidated and the
                    ' accessories are set and then checked once.
                    canvasPP.InvalidateVisual()
                    SetAccessories()
                    SegnalaIncongruenzaAccessories()
                End If

                ' The material data refresh runs whenever Activ is true, whether or not a job was
                ' loaded.
                MatDimension()
                ParametriMacchina.LoadMat()
                ParametriMacchina.loadMatDet()

                DoEvents(Me.Dispatcher)


                Delay(0.5)

                ' The feeder controls are hidden and the sheet count is forced to 1 when the
                ' machine has no Caricatore or when CicloAuto.FLG exists. The start button's
                ' content is centered in that case and top-aligned when the sheet controls are
                ' shown.
                If Not Machine.Caricatore Or IO.File.Exists(PathSettings & "\CicloAuto.FLG") Then
                    chkCaricaAuto.IsChecked = False
                    updSheets.Text = 1

                    cmdConfigFeeder.Visibility = Windows.Visibility.Hidden
                    chkCaricaAuto.Visibility = Windows.Visibility.Hidden
                    lblSheets.Visibility = Windows.Visibility.Hidden
                    updSheets.Visibility = Windows.Visibility.Hidden

                    Me.cmdStartCut.VerticalContentAlignment = Windows.VerticalAlignment.Center
                    imgSheet.Visibility = Windows.Visibility.Hidden
                Else
                    chkCaricaAuto.Visibility = Windows.Visibility.Visible
                    lblSheets.Visibility = Windows.Visibility.Visible
                    updSheets.Visibility = Windows.Visibility.Visible
                    Me.cmdStartCut.VerticalContentAlignment = Windows.VerticalAlignment.Top
                    imgSheet.Visibility = Windows.Visibility.Visible
                End If

                AggiornaIconaRicalcoloFogli()

                ' If CicloAuto.FLG holds exactly "1", the cut starts by calling the click handler
                ' with Nothing as its arguments. The file is then rewritten to "2", so later
                ' activations do not start again, while the file's presence keeps the feeder
                ' controls hidden.
                If IO.File.Exists(PathSettings & "\CicloAuto.FLG") Then
                    If IO.File.ReadAllText(PathSettings & "\CicloAuto.FLG") = "1" Then

                        cmdStartCut_Click(Me, Nothing)
                    End If
                    IO.File.WriteAllText(PathSettings & "\CicloAuto.FLG", "2")

                End If
            End If
        End If
    End Sub
End Class
