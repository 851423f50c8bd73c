' Handles the main window's File and Edit menus. It saves the current passepartout design to a
' .vds file, starts a new design, forwards edit commands to the toolbar handlers, and imports FU2
' files one at a time or as a batch. Every save first builds a new Vkey and stops with a warning
' when no dongle is found, then passes the chosen name to Salva. Starting a new design asks
' whether to save, then reloads settings and resets the canvas, model, mat-size list and toggles.
' Both FU2 importers call that same handler first and then read NewPassCancelled to learn whether
' they may go on.
Imports System.Xml
Imports System.IO
Imports System.Windows.Controls.Primitives
Imports System.Math
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Set True on entry to menuItem4_Click and set False only after the reset has run, so any
    ''' early exit (Cancel, missing dongle, dismissed save dialog, declined overwrite) leaves it
    ''' True for the FU2 importers to test.
    ''' </summary>
    Private NewPassCancelled As Boolean

    Private Sub MenuItem2_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSaveAs.Click
        ' The key state is read from a new Vkey instance on every save rather than being cached,
        ' so the dongle is checked again each time.
        Dongle = New Vkey
        If Dongle.NoKeyFound Then MsgBox(MLingua(80, "Dongle not found. DEMO LICENSE CAN'T SAVE"), MsgBoxStyle.Exclamation) : Exit Sub
        Dim fu As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog
        fu.Filter = "Passepartout files (.vds)|*.vds"
        ' A stored path preselects that file in the dialog, while a design with no path opens in
        ' the default passepartout folder.
        If MyPassP.Path <> "" Then
            ' Doubled backslashes in the stored path, except a leading network prefix, are
            ' collapsed before it is given to the dialog.
            fu.FileName = If(MyPassP.Path.StartsWith("\\"), "\", "") & MyPassP.Path.Replace("\\", "\")
        Else
            fu.InitialDirectory = VSettings.DefaultPasspartoutPath & "\"
        End If
        Dim writesucc As Boolean
        Try
            ' ShowDialog returns a nullable Boolean, and a cancelled dialog converts to False. If
            ' it throws, the message shows the stored path and writesucc keeps its default False,
            ' so nothing is saved.
            writesucc = fu.ShowDialog()
        Catch ex As Exception
            MsgBox(ex.Message & " - " & MyPassP.Path)
        End Try
        If writesucc Then
            ' The check ignores case: "frame" becomes "frame.VDS", while "frame.vds" is kept as
            ' typed.
            If Not fu.FileName.ToUpper.EndsWith(".VDS") Then
                fu.FileName &= ".VDS"
            End If
            ' The new path is stored before Salva runs, so a later Save targets this file, with an
            ' overwrite prompt, instead of opening a dialog.
            MyPassP.Path = fu.FileName
            Salva(fu.FileName)
            addTo10Recent(fu.FileName)
            dopNamePass.Content = fu.SafeFileName
        End If
    End Sub

    Private Sub MenuItem3_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSave.Click
        Dongle = New Vkey
        If Dongle.NoKeyFound Then MsgBox(MLingua(80, "Dongle not found. DEMO LICENSE CAN'T SAVE"), MsgBoxStyle.Exclamation) : Exit Sub

        ' With no stored path, a dialog picks the name. Otherwise the stored file is written, and
        ' a Yes/No prompt appears only when that file already exists on disk.
        If MyPassP.Path = "" Then
            Dim fu As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog
            fu.InitialDirectory = VSettings.DefaultPasspartoutPath
            fu.Filter = "Passepartout files (.vds)|*.vds"
            Dim writesucc As Boolean
            writesucc = fu.ShowDialog()
            If writesucc Then
                If Not fu.FileName.ToUpper.EndsWith(".VDS") Then
                    fu.FileName &= ".VDS"
                End If
                Salva(fu.FileName)
                addTo10Recent(fu.FileName)
            End If
            dopNamePass.Content = fu.SafeFileName
        Else
            If File.Exists(MyPassP.Path) Then
                If MsgBox(MLingua(78, "Sure to save and overwrite the file?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    Salva(MyPassP.Path)
                End If
            Else
                Salva(MyPassP.Path)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the editor to an empty design, optionally saving first. Both FU2 importers also call
    ''' it before they load anything.
    ''' </summary>
    Private Sub menuItem4_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemNew.Click
        NewPassCancelled = True
        Dim a As Integer
        ' MsgBox returns 6 for Yes, 7 for No and 2 for Cancel. Cancel skips everything, No clears
        ' without saving, and Yes saves first and clears only if the save went ahead.
        a = MsgBox(MLingua(79, "Save the current passepartout?"), MsgBoxStyle.YesNoCancel)
        If Not a = 2 Then
            If a = 7 Then
                ' The undo history is reset only once the design is really cleared, so it is kept on
                ' every cancel, including when the FU2 import handlers call this method.
                ListForUndoRedo.Clear()
                ActualUndoStep = -1000
                ' Settings are reloaded from settings.xml on every No or saved Yes, so the toggles and
                ' borders below show the saved defaults, not the last session's state.
                Dim tmp As String = (PathSettings & "\settings\settings.xml")
                VSettings = New VStudioClass.Setting(tmp)
                CanvasPP.Children.Clear()
                MyPassP.PassElements.Clear()
                MyPassP.Path = ""
                MyPassP.isBox = False
                MyPassP.isFloat = False
                MyPassP.Floats.Clear()
                cboDefMatSize.Items.Clear()
                cboDefMatSize.Text = "Standard Sizes"
                ' Each standard size is listed again. The entry flagged IsDefault sets both the
                ' fields and the model size; if several are flagged the last one wins, and with
                ' none flagged the previous width and height remain.
                For Each i As DefaultSizes In DefaultMatSizes
                    cboDefMatSize.Items.Add(i.Description)
                    If i.IsDefault Then
                        updMatW.Text = i.SizeX
                        updMatH.Text = i.SizeY
                        MyPassP.Width = i.SizeX
                        MyPassP.Height = i.SizeY
                    End If
                Next
                dopNamePass.Content = ""
                txtNotes.Text = ""
                cmdSnapToBorder.IsChecked = VSettings.SnapToBorder
                cmdAutoSize.IsChecked = VSettings.DynamicOutside
                cmdLabel.IsChecked = VSettings.ShowPelLabel
                cmdAutoZI.IsChecked = VSettings.AutoZIndex
                ' Both settings are compared upper-cased, so "top" or "c" in the file count as
                ' well; any other value unchecks the toggle.
                If VSettings.ReferencedLayer.ToUpper = "TOP" Then
                    cmdReferencedLayer.IsChecked = True
                Else
                    cmdReferencedLayer.IsChecked = False
                End If
                If VSettings.SelectionMode.ToUpper = "C" Then
                    cmdCont.IsChecked = True
                Else
                    cmdCont.IsChecked = False
                End If
                updBottomB.Text = Format(VSettings.BottomBorder, VSettings.FormatString)
                updTopB.Text = Format(VSettings.TopBorder, VSettings.FormatString)
                updLeftB.Text = Format(VSettings.LeftBorder, VSettings.FormatString)
                updRightB.Text = Format(VSettings.RightBorder, VSettings.FormatString)
                cbxSingleProportional.IsChecked = False
                cbxGroupProportional.IsChecked = False
                ' The canvas size is recomputed after the mat width and height are set, and the
                ' interface is refreshed last.
                CalcolaCanvasSize()
                AggiornaInterfaccia()
            End If
            If a = 6 Then
                Dongle = New Vkey
                ' Without a dongle the method exits before saving or clearing, so the design stays
                ' and NewPassCancelled stays True.
                If Dongle.NoKeyFound Then MsgBox(MLingua(80, "Dongle not found. DEMO LICENSE CAN'T SAVE"), MsgBoxStyle.Exclamation) : Exit Sub
                If MyPassP.Path = "" Then
                    Dim fu As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog
                    fu.InitialDirectory = VSettings.DefaultPasspartoutPath
                    fu.Filter = "Passepartout files (.vds)|*.vds"
                    Dim writesucc As Boolean
                    writesucc = fu.ShowDialog()
                    ' Dismissing this dialog, like declining the overwrite prompt below, leaves
                    ' the current design untouched and NewPassCancelled True.
                    If writesucc Then
                        Salva(fu.FileName)
                    Else
                        Exit Sub
                    End If
                Else
                    If MsgBox(MLingua(78, "Sure to save and overwrite the file?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                        Salva(MyPassP.Path)
                    Else
                        Exit Sub
                    End If
                End If
                ' Reset as for No above, now that the design is saved.
                ListForUndoRedo.Clear()
                ActualUndoStep = -1000
                VSettings = New VStudioClass.Setting(PathSettings & "\settings\settings.xml")
                CanvasPP.Children.Clear()
                MyPassP.PassElements.Clear()
                MyPassP.isBox = False
                MyPassP.isFloat = False
                MyPassP.Floats.Clear()
                cboDefMatSize.Items.Clear()
                cboDefMatSize.Text = "Standard Sizes"
                MyPassP.Path = ""
                For Each i As DefaultSizes In DefaultMatSizes
                    cboDefMatSize.Items.Add(i.Description)
                    If i.IsDefault Then
                        updMatW.Text = i.SizeX
                        updMatH.Text = i.SizeY
                        MyPassP.Width = i.SizeX
                        MyPassP.Height = i.SizeY
                    End If
                Next
                txtNotes.Text = ""
                cmdSnapToBorder.IsChecked = VSettings.SnapToBorder
                cmdAutoSize.IsChecked = VSettings.DynamicOutside
                cmdLabel.IsChecked = VSettings.ShowPelLabel
                cmdAutoZI.IsChecked = VSettings.AutoZIndex
                If VSettings.ReferencedLayer.ToUpper = "TOP" Then
                    cmdReferencedLayer.IsChecked = True
                Else
                    cmdReferencedLayer.IsChecked = False
                End If
                If VSettings.SelectionMode.ToUpper = "C" Then
                    cmdCont.IsChecked = True
                Else
                    cmdCont.IsChecked = False
                End If
                updBottomB.Text = Format(VSettings.BottomBorder, VSettings.FormatString)
                updTopB.Text = Format(VSettings.TopBorder, VSettings.FormatString)
                updLeftB.Text = Format(VSettings.LeftBorder, VSettings.FormatString)
                updRightB.Text = Format(VSettings.RightBorder, VSettings.FormatString)
                cbxSingleProportional.IsChecked = False
                cbxGroupProportional.IsChecked = False
                ActualCutindex = 1
                CalcolaCanvasSize()
                AggiornaInterfaccia()
            End If
            ' Reached only after No or a completed Yes, because Cancel skips the whole block.
            NewPassCancelled = False
            ' The dispatcher's queued work is run before and after each focus call, letting layout
            ' and input settle before focus moves into the mat width field.
            DoEvents(Dispatcher)
            updMatW.Focus()
            DoEvents(Dispatcher)
            updMatW.internalFocus()
            DoEvents(Dispatcher)
        End If
    End Sub

    Private Sub MenuItem5_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemDel.Click
        ' The toolbar handlers receive Me as sender and Nothing as event args, so they must not
        ' read e.
        cmdElimina_Click(Me, Nothing)
    End Sub

    Private Sub MenuItem6_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemCopy.Click
        cmdCopy_Click(Me, Nothing)
    End Sub

    Private Sub MenuItem7_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemPaste.Click
        cmdPaste_Click(Me, Nothing)
    End Sub

    Private Sub MenuItem8_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemUndo.Click
        cmdUndo_Click(Me, Nothing)
    End Sub
    Private Sub MenuItem9_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemRedo.Click
        cmdRedo_Click(Me, Nothing)
    End Sub
    Private Sub MenuItem10_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSelAll.Click
        selectAll()
    End Sub

    Private Sub MenuItem11_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemCut2.Click
        ' Copy runs before delete so the selection still exists when it is copied.
        cmdCopy_Click(Me, Nothing)
        cmdElimina_Click(Me, Nothing)
    End Sub

    Private Sub mnuItemFU2_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemFU2.Click
        Dim a As New Openfu2
        a.ShowDialog()
        ' Loading runs only when the dialog left a non-empty file name. A Nothing string compares
        ' equal to "" in VB, so an unset name is skipped as well.
        If a.FileToLoad IsNot Nothing And a.FileToLoad <> "" Then
            ' This handler returns no result, so its outcome is read from NewPassCancelled
            ' before the file below is loaded.
            menuItem4_Click(Me, Nothing)
            If NewPassCancelled Then Exit Sub
            LeggiFU2(a.FileToLoad)
        End If
    End Sub

    Private Sub mnuItemBatchFU2_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemBatchFU2.Click
        Dim a As New frmBatchFU2Converter
        a.ShowDialog()
        ' Nothing happens unless the converter dialog reports Ok. After that, the current design
        ' is first offered for saving through menuItem4_Click, and the batch stops if that was
        ' cancelled.
        If Not a.Ok Then Exit Sub


        menuItem4_Click(Me, Nothing)
        If NewPassCancelled Then Exit Sub
        DoEvents(Dispatcher)
        Me.Cursor = Cursors.Wait
        DoEvents(Dispatcher)
        Dim b As New frmWait
        ' The topmost wait window stays visible while the main window is disabled, so no input
        ' reaches the editor during the loop.
        b.Topmost = True
        b.Show()
        Me.IsEnabled = False
        ' Every file under the FU2 base folder, including those in subfolders, is converted in
        ' turn.
        Dim FU2files As List(Of String) = FileHelper.GetFilesRecursive(a.FU2BasePath)
        Dim newFU2 As String
        Me.Cursor = Cursors.Wait
        Dim FU2item As String
        For Each FU2item In FU2files
            ' Example: FU2BasePath "C:\In", VDSBasePath "D:\Out" and "C:\In\a\x.fu2" give
            ' "D:\Out\a\x.fu2", which is upper-cased to "D:\OUT\A\X.FU2" and then becomes
            ' "D:\OUT\A\X.VDS". The base path is replaced before upper-casing and Replace is
            ' case-sensitive, so it must match the case of the listed paths.
            newFU2 = FU2item.Replace(a.FU2BasePath, a.VDSBasePath).ToUpper.Replace(".FU2", ".VDS")
            Dim baseName As String = newFU2.Replace(".VDS", "")
            Dim lastSlash As String = baseName.LastIndexOf("\")
            ' Cutting "D:\OUT\A\X" at its last backslash gives "D:\OUT\A". CreateDirectory builds
            ' any missing levels and does nothing if the folder already exists.
            System.IO.Directory.CreateDirectory(baseName.Substring(0, lastSlash))
            VDSFromFU2(FU2item, newFU2)
            ' Canvas, elements and path are cleared after each conversion, so the next file starts
            ' from an empty design with the default mat size.
            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            MyPassP.Path = ""
            cboDefMatSize.Items.Clear()
            cboDefMatSize.Text = "Standard Sizes"
            For Each i As DefaultSizes In DefaultMatSizes
                cboDefMatSize.Items.Add(i.Description)
                If i.IsDefault Then
                    updMatW.Text = i.SizeX
                    updMatH.Text = i.SizeY
                    MyPassP.Width = i.SizeX
                    MyPassP.Height = i.SizeY
                End If
            Next
            dopNamePass.Content = ""
            txtNotes.Text = ""
            ' Yielding to the dispatcher on each pass keeps the wait window and the wait cursor
            ' drawn during a long batch.
            DoEvents(Dispatcher)
            Me.Cursor = Cursors.Wait

        Next

        CanvasPP.Children.Clear()
        MyPassP.PassElements.Clear()
        MyPassP.Path = ""
        cboDefMatSize.Items.Clear()
        cboDefMatSize.Text = "Standard Sizes"
        For Each i As DefaultSizes In DefaultMatSizes
            cboDefMatSize.Items.Add(i.Description)
            If i.IsDefault Then
                updMatW.Text = i.SizeX
                updMatH.Text = i.SizeY
                MyPassP.Width = i.SizeX
                MyPassP.Height = i.SizeY
            End If
        Next
        dopNamePass.Content = ""
        txtNotes.Text = ""
        ' The toggles and borders come from VSettings as loaded by the earlier menuItem4_Click
        ' reset; the settings are not reloaded here.
        cmdSnapToBorder.IsChecked = VSettings.SnapToBorder
        cmdAutoSize.IsChecked = VSettings.DynamicOutside
        cmdLabel.IsChecked = VSettings.ShowPelLabel
        cmdAutoZI.IsChecked = VSettings.AutoZIndex
        updBottomB.Text = Format(VSettings.BottomBorder, VSettings.FormatString)
        updTopB.Text = Format(VSettings.TopBorder, VSettings.FormatString)
        updLeftB.Text = Format(VSettings.LeftBorder, VSettings.FormatString)
        updRightB.Text = Format(VSettings.RightBorder, VSettings.FormatString)
        CalcolaCanvasSize()
        AggiornaInterfaccia()
        DoEvents(Dispatcher)
        Me.Cursor = Cursors.Arrow
        ' The main window is re-enabled and the wait window closed only after the final reset, and
        ' then the completion message is shown.
        Me.IsEnabled = True
        b.Close()
        MsgBox(MLingua(127, "Conversione Terminata"))
    End Sub

    Private Sub Exit_Click(sender As Object, e As RoutedEventArgs) Handles [Exit].Click
        Me.Close()
    End Sub
End Class
