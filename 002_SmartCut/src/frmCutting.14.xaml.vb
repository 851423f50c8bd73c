' Builds the cutting canvas's right-click menu and the station resets it offers, launches the
' EasyBox and ImageCut executables, and wires F1 help, initial focus and language setup. A
' right-click creates a menu whose items call ClearLeft or ClearRight. Each clear empties that
' station's lists in VStudioWDLL.LavorazioneShared, removes its tagged shapes from canvasPP,
' re-enables its twelve layer rows with default material codes, zeroes its size fields and deletes
' its nesting and pass files under PathSettings. The overloads taking DisattivaEsterna reset the
' offset, outside-cut and trim controls only when that flag is True. The lists are shared statics,
' so every other reader of LavorazioneShared sees them cleared.
Imports VStudioClass.EnumClass
Imports VStudioClass
Imports dorvoNix

Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Input

Imports System.Threading

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' A new ContextMenu is built on every right-click and assigned to canvasPP, so the items match
    ''' the current station settings instead of those from an earlier click.
    ''' </summary>
    Private Sub canvasPP_MouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles canvasPP.MouseRightButtonDown
        ' While LavorazioneON is True the menu is not rebuilt, and any menu an earlier
        ' right-click assigned is removed from the canvas.
        If VStudioWDLL.LavorazioneShared.LavorazioneON = True Then canvasPP.ContextMenu = Nothing : Exit Sub
        Dim cm As ContextMenu
        cm = New ContextMenu
        Dim mi As MenuItem
        mi = New MenuItem
        mi.Header = (VStudioClass.SharedLingua.MLingua(106, "Clear Left"))
        cm.Items.Add(mi)
        ' VB's relaxed delegate conversion lets a parameterless Sub serve as the Click handler,
        ' dropping the sender and event arguments.
        AddHandler mi.Click, AddressOf ClearLeft
        ' Clear Right appears only when the machine has two stations or Virtual2Stations is on, so
        ' a one-station setup shows just Clear Left.
        If VStudioWDLL.LavorazioneShared.Machine.Stations = 2 Or VStudioWDLL.LavorazioneShared.VSettings.Virtual2Stations = True Then
            mi = New MenuItem
            mi.Header = VStudioClass.SharedLingua.MLingua(107, "Clear Right")
            cm.Items.Add(mi)
            AddHandler mi.Click, AddressOf ClearRight
        End If
        canvasPP.ContextMenu = cm
    End Sub
    ''' <summary>
    ''' Full reset of the left (Sinistra) station. It always zeroes the offsets and sets the
    ''' outside-cut box from CutExternal, unlike ClearLeft(Boolean).
    ''' </summary>
    Private Sub ClearLeft()
        VStudioWDLL.LavorazioneShared.lstTagliSquadraSX.Clear()
        VStudioWDLL.LavorazioneShared.ListaPassLeft.Clear()
        Dim sc As UIElement
        Dim sc2 As New List(Of UIElement)
        ' Matches are collected first and removed in a second loop, because removing from Children
        ' while For Each walks it would break the enumeration.
        For Each sc In canvasPP.Children
            If TypeOf sc Is Canvas Then
                ' Only Canvas and Rectangle children tagged "L" are taken; right-side shapes and
                ' other element types stay on the canvas.
                If CType(sc, Canvas).Tag = "L" Then
                    sc2.Add(sc)
                End If
            End If
            If TypeOf sc Is Rectangle Then
                If CType(sc, Rectangle).Tag = "L" Then
                    sc2.Add(sc)
                End If
            End If
        Next
        For Each sc In sc2
            canvasPP.Children.Remove(sc)
        Next
        ' Layers run from 1 to 12 inclusive. Each row's checkbox is re-enabled and ticked, and its
        ' text is reset to the station's default material code for that layer, so every layer is
        ' active after a clear.
        For k As Integer = 1 To 12
            LayerGetObject("CBOLEN", k, EnumClass.Stazioni.Sinistra).isenabled = True
            LayerGetObject("CBOLEN", k, EnumClass.Stazioni.Sinistra).ischecked = True
            LayerGetObject("TXTL", k, EnumClass.Stazioni.Sinistra).isenabled = True
            LayerGetObject("TXTL", k, EnumClass.Stazioni.Sinistra).text = VStudioWDLL.LavorazioneShared.MatCodePredefinito(EnumClass.Stazioni.Sinistra, k)
            LayerGetObject("CMDMAT", k, EnumClass.Stazioni.Sinistra).isenabled = True
            LayerGetObject("CMDMD", k, EnumClass.Stazioni.Sinistra).isenabled = True
            LayerGetObject("CBOLREV", k, EnumClass.Stazioni.Sinistra).isenabled = True
        Next
        ' The Integer 0 is converted implicitly to the text "0".
        updMatSizeX1.Text = 0
        updMatSizeY1.Text = 0
        updDistMulti1.Text = 0
        updDistX.Text = 0
        updDistY.Text = 0
        ' The box is unchecked and then re-ticked when VSettings.CutExternal is True, so it ends
        ' up matching that setting. For example, CutExternal True leaves it checked.
        cbxOutsidecut.IsChecked = False
        If VStudioWDLL.LavorazioneShared.VSettings.CutExternal = True Then cbxOutsidecut.IsChecked = True
        ' The trim checkbox is left ticked but hidden.
        cbxRifiloL.IsChecked = True
        cbxRifiloL.Visibility = Windows.Visibility.Collapsed
        ' File.Delete does nothing when the file is absent. A missing folder or a locked file
        ' throws, and that exception is swallowed here.
        Try
            File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt")
        Catch ex As Exception
        End Try
        Try
            File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\LNest.txt")
        Catch ex As Exception
        End Try
        Try
            File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\ActualWPassL.vds")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors ClearLeft for the right (Destra) station, using "R" tags, lstTagliSquadraDX,
    ''' ListaPassRight and the right-side controls (suffix 1 or 2).
    ''' </summary>
    Private Sub ClearRight()
        VStudioWDLL.LavorazioneShared.lstTagliSquadraDX.Clear()
        VStudioWDLL.LavorazioneShared.ListaPassRight.Clear()
        Dim sc As UIElement
        Dim sc2 As New List(Of UIElement)
        For Each sc In canvasPP.Children
            If TypeOf sc Is Canvas Then
                If CType(sc, Canvas).Tag = "R" Then
                    sc2.Add(sc)
                End If
            End If
            If TypeOf sc Is Rectangle Then
                If CType(sc, Rectangle).Tag = "R" Then
                    sc2.Add(sc)
                End If
            End If
        Next
        For Each sc In sc2
            canvasPP.Children.Remove(sc)
        Next
        For k As Integer = 1 To 12
            LayerGetObject("CBOLEN", k, EnumClass.Stazioni.Destra).isenabled = True
            LayerGetObject("CBOLEN", k, EnumClass.Stazioni.Destra).ischecked = True
            LayerGetObject("TXTL", k, EnumClass.Stazioni.Destra).isenabled = True
            LayerGetObject("TXTL", k, EnumClass.Stazioni.Destra).text = VStudioWDLL.LavorazioneShared.MatCodePredefinito(EnumClass.Stazioni.Destra, k)
            LayerGetObject("CMDMAT", k, EnumClass.Stazioni.Destra).isenabled = True
            LayerGetObject("CMDMD", k, EnumClass.Stazioni.Destra).isenabled = True
            LayerGetObject("CBOLREV", k, EnumClass.Stazioni.Destra).isenabled = True
        Next
        updMatSizeX2.Text = 0
        updMatSizeY2.Text = 0
        updDistMulti2.Text = 0
        updDistX1.Text = 0
        updDistY1.Text = 0
        cbxOutsideCut1.IsChecked = False
        If VStudioWDLL.LavorazioneShared.VSettings.CutExternal = True Then cbxOutsideCut1.IsChecked = True
        cbxRifiloR.IsChecked = True
        cbxRifiloR.Visibility = Windows.Visibility.Collapsed
        ' Each right-side delete has its own Try, as on the left side, so a failure on one file
        ' does not stop the other deletes.
        Try
            If IO.File.Exists(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt") Then IO.File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt")
        Catch ex As Exception
        End Try
        Try
            If IO.File.Exists(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\RNest.txt") Then IO.File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\RNest.txt")
        Catch ex As Exception
        End Try
        Try
            ' No Exists check here: an absent ActualWPassR.vds passes silently, and any other
            ' failure is swallowed.
            IO.File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\ActualWPassR.vds")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Keeps the outside-cut state unless told otherwise. Lists, shapes, layer rows and size fields
    ''' are always reset, but the offsets, outside-cut box and trim box change only when
    ''' DisattivaEsterna is True.
    ''' </summary>
    Private Sub ClearLeft(ByVal DisattivaEsterna As Boolean)
        VStudioWDLL.LavorazioneShared.lstTagliSquadraSX.Clear()
        VStudioWDLL.LavorazioneShared.ListaPassLeft.Clear()
        Dim sc As UIElement
        Dim sc2 As New List(Of UIElement)
        For Each sc In canvasPP.Children
            If TypeOf sc Is Canvas Then
                If CType(sc, Canvas).Tag = "L" Then
                    sc2.Add(sc)
                End If
            End If
            If TypeOf sc Is Rectangle Then
                If CType(sc, Rectangle).Tag = "L" Then
                    sc2.Add(sc)
                End If
            End If
        Next
        For Each sc In sc2
            canvasPP.Children.Remove(sc)
        Next
        For k As Integer = 1 To 12
            LayerGetObject("CBOLEN", k, EnumClass.Stazioni.Sinistra).isenabled = True
            LayerGetObject("CBOLEN", k, EnumClass.Stazioni.Sinistra).ischecked = True
            LayerGetObject("TXTL", k, EnumClass.Stazioni.Sinistra).isenabled = True
            LayerGetObject("TXTL", k, EnumClass.Stazioni.Sinistra).text = VStudioWDLL.LavorazioneShared.MatCodePredefinito(EnumClass.Stazioni.Sinistra, k)
            LayerGetObject("CMDMAT", k, EnumClass.Stazioni.Sinistra).isenabled = True
            LayerGetObject("CMDMD", k, EnumClass.Stazioni.Sinistra).isenabled = True
            LayerGetObject("CBOLREV", k, EnumClass.Stazioni.Sinistra).isenabled = True
        Next
        updMatSizeX1.Text = 0
        updMatSizeY1.Text = 0
        updDistMulti1.Text = 0
        ' ClearLeft(False) keeps updDistX, updDistY and cbxOutsidecut as they were.
        ' ClearLeft(True) zeroes the offsets and unchecks the box without looking at CutExternal,
        ' so it ends unchecked even when CutExternal is True.
        If DisattivaEsterna = True Then
            updDistX.Text = 0
            updDistY.Text = 0
            cbxOutsidecut.IsChecked = False
            cbxRifiloL.IsChecked = True
            cbxRifiloL.Visibility = Windows.Visibility.Collapsed
        End If
        Try
            File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt")
        Catch ex As Exception
        End Try
        Try
            File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\LNest.txt")
        Catch ex As Exception
        End Try
        Try
            File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\ActualWPassL.vds")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Right-station counterpart of ClearLeft(Boolean), with the same DisattivaEsterna rule applied
    ''' to the right-side offset and checkbox controls.
    ''' </summary>
    Private Sub ClearRight(ByVal DisattivaEsterna As Boolean)
        VStudioWDLL.LavorazioneShared.lstTagliSquadraDX.Clear()
        VStudioWDLL.LavorazioneShared.ListaPassRight.Clear()
        Dim sc As UIElement
        Dim sc2 As New List(Of UIElement)
        For Each sc In canvasPP.Children
            If TypeOf sc Is Canvas Then
                If CType(sc, Canvas).Tag = "R" Then
                    sc2.Add(sc)
                End If
            End If
            If TypeOf sc Is Rectangle Then
                If CType(sc, Rectangle).Tag = "R" Then
                    sc2.Add(sc)
                End If
            End If
        Next
        For Each sc In sc2
            canvasPP.Children.Remove(sc)
        Next
        For k As Integer = 1 To 12
            LayerGetObject("CBOLEN", k, EnumClass.Stazioni.Destra).isenabled = True
            LayerGetObject("CBOLEN", k, EnumClass.Stazioni.Destra).ischecked = True
            LayerGetObject("TXTL", k, EnumClass.Stazioni.Destra).isenabled = True
            LayerGetObject("TXTL", k, EnumClass.Stazioni.Destra).text = VStudioWDLL.LavorazioneShared.MatCodePredefinito(EnumClass.Stazioni.Destra, k)
            LayerGetObject("CMDMAT", k, EnumClass.Stazioni.Destra).isenabled = True
            LayerGetObject("CMDMD", k, EnumClass.Stazioni.Destra).isenabled = True
            LayerGetObject("CBOLREV", k, EnumClass.Stazioni.Destra).isenabled = True
        Next
        updMatSizeX2.Text = 0
        updMatSizeY2.Text = 0
        updDistMulti2.Text = 0
        ' With True the right outside-cut box always ends unchecked. With False the offsets and
        ' checkboxes are left untouched.
        If DisattivaEsterna = True Then
            updDistX1.Text = 0
            updDistY1.Text = 0
            cbxOutsideCut1.IsChecked = False
            cbxRifiloR.IsChecked = True
            cbxRifiloR.Visibility = Windows.Visibility.Collapsed
        End If

        Try
            If IO.File.Exists(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt") Then IO.File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt")
        Catch ex As Exception
        End Try
        Try
            If IO.File.Exists(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\RNest.txt") Then IO.File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\DimNesting\RNest.txt")
        Catch ex As Exception
        End Try
        Try
            IO.File.Delete(VStudioWDLL.LavorazioneShared.PathSettings & "\ActualWPassR.vds")
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Delegates to the shared SaveLog, passing False.
    ''' </summary>
    Private Sub ButtonDia_Click(sender As Object, e As RoutedEventArgs) Handles ButtonDia.Click
        VStudioWDLL.LavorazioneShared.SaveLog(False)
    End Sub

    ''' <summary>
    ''' If an EasyBox process already exists, its window is brought forward instead of starting a
    ''' second copy.
    ''' </summary>
    Private Sub cmdEasyBox_Click(sender As Object, e As RoutedEventArgs) Handles cmdEasyBox.Click
        If Process.GetProcessesByName("EasyBox").Length > 0 Then
            AppActivate("EasyBox")
            Exit Sub
        End If
        ' The button is disabled and the dispatcher pumped so the disabled state is drawn before
        ' the blocking Start and two-second Sleep.
        cmdEasyBox.IsEnabled = False
        DoEvents(Me.Dispatcher)
        Dim p As New System.Diagnostics.Process
        ' The executable is expected beside this application's own directory. An exception from
        ' Start is not caught and leaves this handler with the button still disabled.
        p.StartInfo = New System.Diagnostics.ProcessStartInfo(My.Application.Info.DirectoryPath & "\EasyBox.exe")
        p.Start()
        DoEvents(Me.Dispatcher)
        System.Threading.Thread.Sleep(2000)
        ' Pumping while the button is still disabled lets clicks queued during the Sleep be
        ' processed and ignored, so they cannot start another copy.
        DoEvents(Me.Dispatcher)
        cmdEasyBox.IsEnabled = True
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Both stations' offsets are zeroed and updDistX_ButtonClick is run directly, as if that
    ''' button had been pressed, before control passes to ImageCut.
    ''' </summary>
    Private Sub cmdImageCut_Click(sender As Object, e As RoutedEventArgs) Handles cmdImageCut.Click
        updDistX.Text = 0
        updDistY.Text = 0
        updDistX1.Text = 0
        updDistY1.Text = 0
        updDistX_ButtonClick(Me, Nothing)
        If Process.GetProcessesByName("ImageCut").Length > 0 Then
            ' Me.Close does not end this handler, so InitCnc and the activation still run after
            ' the window closes on a non-BELDENO PLC.
            If VStudioWDLL.LavorazioneShared.Machine.PLCBy <> VStudioClass.EnumClass.PLCBYCODE.BELDENO Then Me.Close()
            beldenoISOClass.InitCnc()
            AppActivate("ImageCut")
            Exit Sub
        End If
        cmdImageCut.IsEnabled = False
        DoEvents(Me.Dispatcher)
        Dim p As New System.Diagnostics.Process
        p.StartInfo = New System.Diagnostics.ProcessStartInfo(My.Application.Info.DirectoryPath & "\ImageCut.exe")
        p.Start()
        DoEvents(Me.Dispatcher)
        System.Threading.Thread.Sleep(2000)
        DoEvents(Me.Dispatcher)
        cmdImageCut.IsEnabled = True
        DoEvents(Me.Dispatcher)
        ' After a fresh launch, a non-BELDENO PLC gets CloseCnc and the window closes, while
        ' BELDENO keeps the window open. The already-running path calls InitCnc instead.
        If VStudioWDLL.LavorazioneShared.Machine.PLCBy <> VStudioClass.EnumClass.PLCBYCODE.BELDENO Then
            CloseCnc()
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Opens KeyRequestWindow modally; ShowDialog blocks until that window closes.
    ''' </summary>
    Private Sub funzioneDebug()
        Dim r As New KeyRequestWindow
        r.ShowDialog()
    End Sub

    ''' <summary>
    ''' F1 on either cut-only group opens help topic 9. KeyDown bubbles, so it also fires for keys
    ''' pressed in child controls that do not handle them.
    ''' </summary>
    Private Sub grpCutOnlyR_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles grpCutOnlyL.KeyDown, grpCutOnlyR.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(9)
        End If
    End Sub

    Private Sub cboCutOnlyL_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles cboCutOnlyL.KeyDown, cboCutOnlyR.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(9)
        End If
    End Sub

    ''' <summary>
    ''' The cutting-property group, the stacking and auto radio buttons and cbxBottomUp all map F1
    ''' to help topic 4.
    ''' </summary>
    Private Sub grpCuttingProperty_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles grpCuttingProperty.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(4)
        End If
    End Sub

    Private Sub rdbAuto_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles rdbStacked.KeyDown, rdbAuto.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(4)
        End If
    End Sub

    Private Sub cbxBottomUp_KeyDown_1(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles cbxBottomUp.KeyDown
        If e.Key = Key.F1 Then
            OpenHelp(4)
        End If
    End Sub

    ''' <summary>
    ''' Both logical and keyboard focus are set. If grpCutOnlyR also loads, whichever Loaded handler
    ''' runs last keeps keyboard focus.
    ''' </summary>
    Private Sub cboCutOnlyL_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles cboCutOnlyL.Loaded
        cboCutOnlyL.Focus()
        Keyboard.Focus(cboCutOnlyL)
    End Sub

    Private Sub grpCutOnlyR_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles grpCutOnlyR.Loaded
        cboCutOnlyR.Focus()
        Keyboard.Focus(cboCutOnlyR)
    End Sub

    ''' <summary>
    ''' Language setup for the grid waits until it has loaded, and passes the window Title along.
    ''' </summary>
    Private Sub grdCutMode_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles grdCutMode.Loaded
        ImpostaLingua(grdCutMode, Title)
    End Sub

End Class
