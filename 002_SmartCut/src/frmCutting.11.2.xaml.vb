' Handles part of the cutting window: the right-station outside-cut offset fields, the station and
' cut-type tab headers, control-load flags, starting two external helper programs, and manual
' machine commands (clamp toggle, moving to either end of X, blade change). When an offset
' changes, one of two things happens. If ActualWPassR.vds is absent, the existing right-station
' passepartouts and their canvas shapes are shifted by the change. If it is present, the layout is
' rebuilt through MultipleCut. After either, the cutting-mode options are enabled to suit the
' selected tool. The machine commands zero the axes, send G-code and wait for it to finish; a
' CNCException is shown in the error tab, puts the machine in Emergency status and is appended to
' Emergency.log.
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL.LavorazioneShared.ShapeLoad
Imports VStudioClass
Imports VStudioClass.EnumClass


Imports WPFLibrary
Imports WPFLibrary.Utility

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input


Imports System.Windows.Media.Animation
Imports VStudioCommon

Imports frmLib.Shared
Imports frmLib.Shared.ScreenShot
Imports System.ComponentModel

Imports System.Windows.Threading
Imports System.Threading
Imports frmLib.Language
Imports System.Windows.Forms.Integration
Imports System.Windows.Media

Imports SmartCut.Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_
Imports SmartCut.Variabili_e_Funzioni_Pubbliche

Imports SmartCut.Utility

Imports SmartCut.TraceManager
Imports frmLib.Ricette

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Serves four multiple-cut fields of the right station. Tab commits the value just like Enter:
    ''' it flags the multiple cut as user-made, rebuilds it for the right station and then calls
    ''' MatDimension. F1 opens help topic 6 instead.
    ''' </summary>
    Private Sub updDistMulti2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updMatSizeX2.KeyDown, updMatSizeY2.KeyDown, updDistMulti2.KeyDown, updNpezziMultR.KeyDown
        If (e.Key = Key.Enter) Or (e.Key = Key.Tab) Then
            UtenteHaFattoMultiplaR = True
            MultipleCut(EnumClass.Stazioni.Right)
            MatDimension()
        End If
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(6)
        End If
    End Sub
    Private Sub cmdStop_IsKeyboardFocusedChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles cmdStop.IsKeyboardFocusedChanged

    End Sub
    ''' <summary>
    ''' A call with e set to Nothing runs the apply path without a key press. That is why the F1
    ''' check at the end tests e before reading e.Key.
    ''' </summary>
    Private Sub updDistY1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles updDistX1.KeyDown, updDistY1.KeyDown
        If e Is Nothing OrElse (e.Key = Key.Enter Or e.Key = Key.Tab) Then
            ResetResume()

            ' The presence of this settings file picks the path. If it is absent, the current
            ' passes are moved by the offset change. If it exists, the passes are regenerated from
            ' scratch by MultipleCut.
            If Not IO.File.Exists(PathSettings & "\ActualWPassR.vds") Then
                ' The change is the new text minus the previous text, both converted to numbers
                ' implicitly. For example, X going from 100 to 110 gives ResValueMove.X = 10, and
                ' Y going from 20 to 15 gives ResValueMove.Y = -5.
                Dim ResValueMove As New Point(updDistX1.Text - updDistX1.PreviousText, updDistY1.Text - updDistY1.PreviousText)
                ' Any real movement invalidates the stored right-station squaring cuts, so that
                ' list is emptied. Pressing Enter with no change leaves it intact.
                If ResValueMove.X <> 0 Or ResValueMove.Y <> 0 Then
                    lstTagliSquadraDX.Clear()
                End If
                ' PreviousText is stored before the shift is applied, so the next edit is measured
                ' from this value. Without it, pressing Enter again would apply the same shift a
                ' second time.
                updDistX1.PreviousText = updDistX1.Text
                updDistY1.PreviousText = updDistY1.Text

                For Each pass As WPassepartout In VStudioWDLL.LavorazioneShared.ListaPassRight
                    ' X is subtracted and Y is added. With ResValueMove (10, -5), an origin at
                    ' (500, 200) becomes (490, 195).
                    pass.Origin = New Point(pass.Origin.X - ResValueMove.X, pass.Origin.Y + ResValueMove.Y)
                Next

                For Each shp As Object In canvasPP.Children
                    ' Only child Canvases and rectangles whose solid stroke is not blue are moved,
                    ' so blue-outlined rectangles stay in place.
                    If TypeOf (shp) Is Canvas Or (TypeOf (shp) Is System.Windows.Shapes.Rectangle AndAlso CType(CType(shp, System.Windows.Shapes.Rectangle).Stroke, SolidColorBrush).Color <> Colors.Blue) Then
                        ' A Tag of "R" marks shapes that belong to the right station. Left-station
                        ' shapes on the same canvas are skipped.
                        If (shp.tag = "R") Then
                            ' The change is converted from the current measuring unit with
                            ' ConvertUM, then scaled to canvas pixels by XVideo/YVideoTop against
                            ' the machine size in mm. Both Left and Top are reduced. Top falls
                            ' while the pass Origin.Y rose, since WPF canvas Y grows downward.
                            Canvas.SetLeft(shp, Canvas.GetLeft(shp) - XVideo(ConvertUM(VSettings.UM, ResValueMove.X), canvasPP, ConvertUM("mm", Machine.Dimensione.Width)))
                            Canvas.SetTop(shp, Canvas.GetTop(shp) - YVideoTop(ConvertUM(VSettings.UM, ResValueMove.Y), canvasPP, ConvertUM("mm", Machine.Dimensione.Height)))
                        End If
                    End If
                Next
            Else
                ' In the file-driven path the layout is regenerated rather than shifted.
                ' PreviousText is updated afterwards, so the next change is measured from the new
                ' values.
                UtenteHaFattoMultiplaR = True
                MultipleCut(EnumClass.Stazioni.Right)
                updDistX1.PreviousText = updDistX1.Text
                updDistY1.PreviousText = updDistY1.Text
            End If
            ' The selected outside tool is identified by the code stored in the tooltip of
            ' imgOutsideTool1.
            Dim selectedTool As Tools = GetToolByCode(imgOutsideTool1.ToolTip)

            ' For a Bilama tool only the Linear and LModeRLT modes stay selectable. Around, LMode
            ' and Bevelled are disabled.
            If selectedTool.Bilama Then
                AroundR.IsEnabled = False
                LinearR.IsEnabled = True
                LModeR.IsEnabled = False
                LModeRLT.IsEnabled = True
                BevelledR.IsEnabled = False


                ' If the mode currently selected has just been disabled, the selection falls back
                ' to LinearR, so the combo never shows an unavailable mode.
                If cboOutMode1.Items(cboOutMode1.SelectedIndex).isenabled = False Then
                    cboOutMode1.SelectedItem = LinearR
                End If
            Else
                ' This branch does not touch LinearR, so it keeps whatever enabled state it
                ' already had.
                AroundR.IsEnabled = True
                LModeR.IsEnabled = True
                BevelledR.IsEnabled = True
                ' The L modes are allowed when the tool cuts at 90 degrees, when the right station
                ' has exactly one pass, or when LModeBevel.flg sits beside the executable. Or
                ' evaluates all three conditions, including the file check.
                If selectedTool.CuttingAngle = 90 Or ListaPassRight.Count = 1 Or IO.File.Exists(My.Application.Info.DirectoryPath & "\" & "LModeBevel" & ".flg") Then
                    LModeR.IsEnabled = True
                    LModeRLT.IsEnabled = True
                Else
                    ' A selected L mode is moved to AroundR before the L modes are disabled, so a
                    ' disabled item is never left selected.
                    If cboOutMode1.SelectedItem Is LModeR Or cboOutMode1.SelectedItem Is LModeRLT Then
                        cboOutMode1.SelectedItem = AroundR
                    End If
                    LModeR.IsEnabled = False
                    LModeRLT.IsEnabled = False
                End If
            End If

            MatDimension()
        End If
        ' F1 opens help topic 5 for the offset fields.
        If e IsNot Nothing AndAlso e.Key = Key.F1 Then
            Lingua.OpenHelp(5)
        End If
    End Sub

    ''' <summary>
    ''' Repeats the Enter path of updDistY1_KeyDown on every spinner button click, with no key test.
    ''' A change made to one of the two handlers must be mirrored in the other, or the two will act
    ''' differently.
    ''' </summary>
    Private Sub updDistX1_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles updDistX1.ButtonClick, updDistY1.ButtonClick
        ResetResume()

        If Not IO.File.Exists(PathSettings & "\ActualWPassR.vds") Then
            Dim ResValueMove As New Point(updDistX1.Text - updDistX1.PreviousText, updDistY1.Text - updDistY1.PreviousText)
            If ResValueMove.X <> 0 Or ResValueMove.Y <> 0 Then
                lstTagliSquadraDX.Clear()
            End If
            updDistX1.PreviousText = updDistX1.Text
            updDistY1.PreviousText = updDistY1.Text

            For Each pass As WPassepartout In VStudioWDLL.LavorazioneShared.ListaPassRight
                pass.Origin = New Point(pass.Origin.X - ResValueMove.X, pass.Origin.Y + ResValueMove.Y)
            Next

            For Each shp As Object In canvasPP.Children
                If TypeOf (shp) Is Canvas Or (TypeOf (shp) Is System.Windows.Shapes.Rectangle AndAlso CType(CType(shp, System.Windows.Shapes.Rectangle).Stroke, SolidColorBrush).Color <> Colors.Blue) Then
                    If (shp.tag = "R") Then
                        Canvas.SetLeft(shp, Canvas.GetLeft(shp) - XVideo(ConvertUM(VSettings.UM, ResValueMove.X), canvasPP, ConvertUM("mm", Machine.Dimensione.Width)))
                        Canvas.SetTop(shp, Canvas.GetTop(shp) - YVideoTop(ConvertUM(VSettings.UM, ResValueMove.Y), canvasPP, ConvertUM("mm", Machine.Dimensione.Height)))
                    End If
                End If
            Next
        Else
            UtenteHaFattoMultiplaR = True
            MultipleCut(EnumClass.Stazioni.Right)
            updDistX1.PreviousText = updDistX1.Text
            updDistY1.PreviousText = updDistY1.Text
        End If
        Dim selectedTool As Tools = GetToolByCode(imgOutsideTool1.ToolTip)

        If selectedTool.Bilama Then
            AroundR.IsEnabled = False
            LinearR.IsEnabled = True
            LModeR.IsEnabled = False
            LModeRLT.IsEnabled = True
            BevelledR.IsEnabled = False


            If cboOutMode1.Items(cboOutMode1.SelectedIndex).isenabled = False Then
                cboOutMode1.SelectedItem = LinearR
            End If
        Else
            AroundR.IsEnabled = True
            LModeR.IsEnabled = True
            BevelledR.IsEnabled = True
            If selectedTool.CuttingAngle = 90 Or ListaPassRight.Count = 1 Or IO.File.Exists(My.Application.Info.DirectoryPath & "\" & "LModeBevel" & ".flg") Then
                LModeR.IsEnabled = True
                LModeRLT.IsEnabled = True
            Else
                If cboOutMode1.SelectedItem Is LModeR Or cboOutMode1.SelectedItem Is LModeRLT Then
                    cboOutMode1.SelectedItem = AroundR
                End If
                LModeR.IsEnabled = False
                LModeRLT.IsEnabled = False
            End If
        End If

        MatDimension()
    End Sub

    ''' <summary>
    ''' Clears the right-station multiple cut, redraws every right-station pass, hides cbxRifiloR
    ''' and refreshes the material dimensions.
    ''' </summary>
    Private Sub Button11_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button11.Click
        clearMultipleCut(EnumClass.Stazioni.Right)
        RedrawAllPass(EnumClass.Stazioni.Right)
        cbxRifiloR.Visibility = Windows.Visibility.Hidden
        MatDimension()
    End Sub

    ''' <summary>
    ''' Each tab switch regenerates the language file for the tab control under the window title,
    ''' then restyles the headers.
    ''' </summary>
    Private Sub tabcontrolLayer_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles tabcontrolLayer.SelectionChanged
        Lingua.GeneraFileLingua(tabcontrolLayer, Me.Title)
        BoldToSelectedTabs()
    End Sub

    ''' <summary>
    ''' Each call builds new Label headers: the selected tab gets bold light-gray text and the other
    ''' gets normal dark-gray text. The two Try blocks are independent, so an error in the station
    ''' tabs (for example, fewer than two items) does not stop the cut-type tabs from being styled.
    ''' Errors are discarded in both.
    ''' </summary>
    Public Sub BoldToSelectedTabs()
        Try
            If tabcontrolLayer.SelectedIndex = 0 Then
                Dim myIntestazioneL As New Label
                myIntestazioneL.Foreground = New SolidColorBrush(Colors.LightGray)
                myIntestazioneL.FontWeight = FontWeights.Bold
                myIntestazioneL.Content = MLingua(5, "Left Station")

                Dim myIntestazioneR As New Label
                myIntestazioneR.Foreground = New SolidColorBrush(Colors.DarkGray)
                myIntestazioneR.FontWeight = FontWeights.Normal
                myIntestazioneR.Content = MLingua(6, "Right Station")

                ' Setting Header replaces the whole header object, so earlier styling is not
                ' reused between calls.
                CType(tabcontrolLayer.Items(0), TabItem).Header = myIntestazioneL
                CType(tabcontrolLayer.Items(1), TabItem).Header = myIntestazioneR
            Else
                Dim myIntestazioneL As New Label
                myIntestazioneL.Foreground = New SolidColorBrush(Colors.DarkGray)
                myIntestazioneL.FontWeight = FontWeights.Normal
                myIntestazioneL.Content = MLingua(5, "Left Station")

                Dim myIntestazioneR As New Label
                myIntestazioneR.Foreground = New SolidColorBrush(Colors.LightGray)
                myIntestazioneR.FontWeight = FontWeights.Bold
                myIntestazioneR.Content = MLingua(6, "Right Station")

                CType(tabcontrolLayer.Items(0), TabItem).Header = myIntestazioneL
                CType(tabcontrolLayer.Items(1), TabItem).Header = myIntestazioneR

            End If
        Catch ex As Exception
        End Try
        Try
            ' Only the left cut-type tab control's selection is read. The right control's headers
            ' are styled to match it, whatever the right control has selected.
            If TabControlLeftMULTIEXT.SelectedIndex = 0 Then
                Dim myIntestazioneLL As New Label
                myIntestazioneLL.Foreground = New SolidColorBrush(Colors.LightGray)
                myIntestazioneLL.FontWeight = FontWeights.Bold
                myIntestazioneLL.Content = MLingua(3, "Outside Cut")


                Dim myIntestazioneLR As New Label
                myIntestazioneLR.Foreground = New SolidColorBrush(Colors.DarkGray)
                myIntestazioneLR.FontWeight = FontWeights.Normal
                myIntestazioneLR.Content = MLingua(4, "Multiple Cut")

                CType(TabControlLeftMULTIEXT.Items(0), TabItem).Header = myIntestazioneLL
                CType(TabControlLeftMULTIEXT.Items(1), TabItem).Header = myIntestazioneLR
                '----------------------------------------------------------------
                Dim myIntestazioneRL As New Label
                myIntestazioneRL.Foreground = New SolidColorBrush(Colors.LightGray)
                myIntestazioneRL.FontWeight = FontWeights.Bold
                myIntestazioneRL.Content = MLingua(3, "Outside Cut")

                Dim myIntestazioneRR As New Label
                myIntestazioneRR.Foreground = New SolidColorBrush(Colors.DarkGray)
                myIntestazioneRR.FontWeight = FontWeights.Normal
                myIntestazioneRR.Content = MLingua(4, "Multiple Cut")

                ' The right control receives the same emphasis as the left one, because the branch
                ' was chosen from TabControlLeftMULTIEXT.
                CType(TabControlRightMULTIEXT.Items(0), TabItem).Header = myIntestazioneRL
                CType(TabControlRightMULTIEXT.Items(1), TabItem).Header = myIntestazioneRR
            Else
                Dim myIntestazioneLL As New Label
                myIntestazioneLL.Foreground = New SolidColorBrush(Colors.DarkGray)
                myIntestazioneLL.FontWeight = FontWeights.Normal
                myIntestazioneLL.Content = MLingua(3, "Outside Cut")

                Dim myIntestazioneLR As New Label
                myIntestazioneLR.Foreground = New SolidColorBrush(Colors.LightGray)
                myIntestazioneLR.FontWeight = FontWeights.Bold
                myIntestazioneLR.Content = MLingua(4, "Multiple Cut")

                CType(TabControlLeftMULTIEXT.Items(0), TabItem).Header = myIntestazioneLL
                CType(TabControlLeftMULTIEXT.Items(1), TabItem).Header = myIntestazioneLR
                '----------------------------------------------------------------
                Dim myIntestazioneRL As New Label
                myIntestazioneRL.Foreground = New SolidColorBrush(Colors.DarkGray)
                myIntestazioneRL.FontWeight = FontWeights.Normal
                myIntestazioneRL.Content = MLingua(3, "Outside Cut")

                Dim myIntestazioneRR As New Label
                myIntestazioneRR.Foreground = New SolidColorBrush(Colors.LightGray)
                myIntestazioneRR.FontWeight = FontWeights.Bold
                myIntestazioneRR.Content = MLingua(4, "Multiple Cut")

                CType(TabControlRightMULTIEXT.Items(0), TabItem).Header = myIntestazioneRL
                CType(TabControlRightMULTIEXT.Items(1), TabItem).Header = myIntestazioneRR
            End If
            ' Pumps the dispatcher so the new headers render before the method returns.
            DoEvents(Me.Dispatcher)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Each Loaded handler in this group only sets ControLoaded to True. Nothing here sets it back
    ''' to False.
    ''' </summary>
    Private Sub grdMainLeft_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdMainLeft.Loaded
        ControLoaded = True

    End Sub

    Private Sub grdMainRight_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdMainRightt.Loaded
        ControLoaded = True
    End Sub

    Private Sub grdOutsideRighe_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdOutsideRighe.Loaded
        ControLoaded = True
        ' The headers are restyled only once connessioneeseguita is set. Before that, loading
        ' these grids just marks the controls as loaded.
        If connessioneeseguita Then
            BoldToSelectedTabs()
        End If
    End Sub

    Private Sub grdMultipleRight_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdMultipleRight.Loaded
        ControLoaded = True
        If connessioneeseguita Then
            BoldToSelectedTabs()
        End If
    End Sub

    Private Sub grdOutsideLeft_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdOutsideLeft.Loaded
        ControLoaded = True
        If connessioneeseguita Then
            BoldToSelectedTabs()
        End If
    End Sub

    Private Sub grdMultipleLeft_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdMultipleLeft.Loaded
        ControLoaded = True
        If connessioneeseguita Then
            BoldToSelectedTabs()
        End If
    End Sub

    Private Sub Grid5_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Grid5.Loaded
        ControLoaded = True
    End Sub

    Private Sub Grid3_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Grid3.Loaded
        ControLoaded = True
    End Sub

    Private Sub grdMessAll_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdMessAll.Loaded
        ControLoaded = True
    End Sub

    Private Sub GrdCut_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles GrdCut.Loaded
        ControLoaded = True
    End Sub

    Private Sub GrdAbbassa3_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdAbbassa3.Loaded
        ControLoaded = True
    End Sub

    Private Sub grpCuttingProperty_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grpCuttingProperty.Loaded
        ControLoaded = True
    End Sub

    Private Sub grdAlertProf_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles grdAlertProf.Loaded
        ControLoaded = True
    End Sub

    Private Sub cmdCreate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCreate.Click
        ' If a Create process is already running, its window is brought forward by title.
        ' Otherwise Create.exe is started from the application folder.
        If Process.GetProcessesByName("Create").Length > 0 Then
            AppActivate("Create")
        Else
            Me.cmdCreate.IsEnabled = False
            DoEvents(Me.Dispatcher)
            Dim x As New Process
            x.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\Create.exe")
            x.Start()
            DoEvents(Me.Dispatcher)
            ' The sleep blocks the UI thread for two seconds with the button disabled. The
            ' DoEvents before it paints the disabled state. The DoEvents after it runs while the
            ' button is still disabled, so clicks queued during the wait reach a disabled button
            ' and do nothing.
            System.Threading.Thread.Sleep(2000)
            DoEvents(Me.Dispatcher)
            Me.cmdCreate.IsEnabled = True
            DoEvents(Me.Dispatcher)
        End If
    End Sub

    ''' <summary>
    ''' Handles cmdSettings.Click despite its name. It follows the same launch-or-activate pattern
    ''' as cmdCreate_Click, using WelraDor.exe.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSettings.Click
        ' The process name and the window title differ: the check uses "WelraDor", while
        ' AppActivate needs the title "Selnovel Settings".
        If Process.GetProcessesByName("WelraDor").Length > 0 Then
            AppActivate("Selnovel Settings")

        Else
            Me.cmdSettings.IsEnabled = False
            DoEvents(Me.Dispatcher)
            Dim x As New Process
            x.StartInfo = New ProcessStartInfo(My.Application.Info.DirectoryPath & "\WelraDor.exe")
            x.Start()
            DoEvents(Me.Dispatcher)
            System.Threading.Thread.Sleep(2000)
            DoEvents(Me.Dispatcher)
            Me.cmdSettings.IsEnabled = True
            DoEvents(Me.Dispatcher)
        End If
    End Sub


    ''' <summary>
    ''' With one station, the state of output BLOC_BASSI decides which Bloccaggi value is sent to
    ''' the left station. With more stations, output BLOC_BASSI_DX alone decides, and the same value
    ''' goes to both stations.
    ''' </summary>
    Private Sub cmdUnlock_PreviewMouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdUnlock.PreviewMouseLeftButtonUp, cmdUnlock2.PreviewMouseLeftButtonUp
        If VStudioWDLL.LavorazioneShared.Machine.Stations = 1 Then
            If VStudioWDLL.LavorazioneShared.Uscita(VStudioWDLL.LavorazioneShared.Machine.BLOC_BASSI) Then
                VStudioWDLL.LavorazioneShared.Bloccaggio(Bloccaggi.Bloccato, Stazioni.Left, True)
            Else
                VStudioWDLL.LavorazioneShared.Bloccaggio(Bloccaggi.Sbloccato, Stazioni.Left, True)
            End If
        Else
            If VStudioWDLL.LavorazioneShared.Uscita(VStudioWDLL.LavorazioneShared.Machine.BLOC_BASSI_DX) Then
                VStudioWDLL.LavorazioneShared.Bloccaggio(Bloccaggi.Bloccato, Stazioni.Left, True)
                VStudioWDLL.LavorazioneShared.Bloccaggio(Bloccaggi.Bloccato, Stazioni.Right, True)
            Else
                VStudioWDLL.LavorazioneShared.Bloccaggio(Bloccaggi.Sbloccato, Stazioni.Left, True)
                VStudioWDLL.LavorazioneShared.Bloccaggio(Bloccaggi.Sbloccato, Stazioni.Right, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' AzzeramentoAssi runs before the Try, so an exception it raises is not handled here. Inside
    ''' the Try, a CNCException from sending the move or from waiting for it to finish is caught.
    ''' </summary>
    Public Sub cmdToLeft_PreviewMouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdToLeft.PreviewMouseLeftButtonUp, cmdToLeft2.PreviewMouseLeftButtonUp
        VStudioWDLL.LavorazioneShared.AzzeramentoAssi()
        Try
            ' Rapid move (G0) to X0 at the machine's G0 speed, for example "G0 X0 F10000" when
            ' Velocità_G0 is 10000.
            VStudioWDLL.LavorazioneShared.OutCommand("G0 X0 F" & VStudioWDLL.LavorazioneShared.Machine.Velocità_G0, False)
            VStudioWDLL.LavorazioneShared.AttendiFineIstruzioni()
        Catch XX As VStudioWDLL.CNCException
            ' On a CNC error the error tab is shown with the description and message, and the
            ' window is re-enabled. The machine status is set to Emergency, and one timestamped
            ' line "description | message" is appended to Emergency.log. CreateDirectory leaves an
            ' existing folder as it is, so the append always has a folder to write to.
            SetActiveMessageGrid(TabItemError)
            lblErr1.Content = XX.Description
            lblErr2.Content = XX.Message
            lblErr2.Visibility = Windows.Visibility.Visible
            Me.IsEnabled = True
            VStudioWDLL.LavorazioneShared.StatoMacchina(VStudioClass.EnumClass.MachineStatus.Emergency)
            IO.Directory.CreateDirectory(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath)
            IO.File.AppendAllText(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath & "\" & "Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & XX.Description.ToString & " | " & XX.Message.ToString & vbCrLf)
        End Try
    End Sub

    Public Sub cmdToRight_PreviewMouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdToRight.PreviewMouseLeftButtonUp, cmdToRight2.PreviewMouseLeftButtonUp
        VStudioWDLL.LavorazioneShared.AzzeramentoAssi()
        Try
            ' The target X is the machine width. With a width of 3000 and a G0 speed of 10000 the
            ' command is "G0 X3000  F10000".
            VStudioWDLL.LavorazioneShared.OutCommand("G0 X" & VStudioWDLL.LavorazioneShared.Machine.Dimensione.Width & "  F" & VStudioWDLL.LavorazioneShared.Machine.Velocità_G0, False)
            VStudioWDLL.LavorazioneShared.AttendiFineIstruzioni()
        Catch XX As VStudioWDLL.CNCException
            SetActiveMessageGrid(TabItemError)
            lblErr1.Content = XX.Description
            lblErr2.Content = XX.Message
            lblErr2.Visibility = Windows.Visibility.Visible
            Me.IsEnabled = True
            VStudioWDLL.LavorazioneShared.StatoMacchina(VStudioClass.EnumClass.MachineStatus.Emergency)
            IO.Directory.CreateDirectory(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath)
            IO.File.AppendAllText(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath & "\" & "Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & XX.Description.ToString & " | " & XX.Message.ToString & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' After the axes are zeroed, a machine that has BladeChangeASHeadChange set runs the
    ''' head-change handler instead of the blade dialog. Otherwise FrmChangeBlade opens as a modal
    ''' dialog. A CNCException from either route is handled the same way as in the move commands.
    ''' </summary>
    Private Sub cmdChangeBlade_PreviewMouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdChangeBlade.PreviewMouseLeftButtonUp, cmdChangeBlade2.PreviewMouseLeftButtonUp
        VStudioWDLL.LavorazioneShared.AzzeramentoAssi()
        Try
            If VStudioWDLL.LavorazioneShared.Machine.BladeChangeASHeadChange Then
                ' Calls the head-change handler directly, with this window as sender and Nothing
                ' as the event args.
                cmdCambioTesta_PreviewMouseLeftButtonUp(Me, Nothing)
            Else
                Dim x As New FrmChangeBlade
                x.ShowDialog()
            End If
        Catch XX As VStudioWDLL.CNCException
            SetActiveMessageGrid(TabItemError)
            lblErr1.Content = XX.Description
            lblErr2.Content = XX.Message
            lblErr2.Visibility = Windows.Visibility.Visible
            Me.IsEnabled = True
            VStudioWDLL.LavorazioneShared.StatoMacchina(VStudioClass.EnumClass.MachineStatus.Emergency)
            IO.Directory.CreateDirectory(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath)
            IO.File.AppendAllText(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath & "\" & "Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & XX.Description.ToString & " | " & XX.Message.ToString & vbCrLf)
        End Try
    End Sub

End Class
