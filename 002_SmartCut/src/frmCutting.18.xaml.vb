' Handles two toolbar actions on the cutting window: loading a job picked through the bar-code
' dialog, and loading the layout produced by the pool dialog. Both follow the same path. They
' clear the target station ("L" left, "R" right), fill LavorazioneShared.ListaPassLeft or
' ListaPassRight, and move each model origin by the station border offset. Canvas children tagged
' with the station letter get the same shift in screen units, then the passes are redrawn. Both
' also keep the DimNesting text files in PathSettings in step with what was loaded.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VStudioWDLL
Imports VStudioClass

Partial Public Class frmCutting
    Inherits System.Windows.Window

    Private Sub cmdBarCode_Click(sender As Object, e As RoutedEventArgs) Handles cmdBarCode.Click
        Dim _f As New frmBarCode
        _f.ShowDialog()
        ' An empty fileName means the dialog closed without choosing a job, so nothing is changed.
        If _f.fileName <> "" Then
            ' ResetResume runs before the existence check, so a missing file still leaves the
            ' resume state reset.
            ResetResume()
            If Not File.Exists(_f.fileName) Then
                MsgBox(SharedLingua.MLingua(56, "File not found"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            ' Keeps the path the user picked, because fileName is replaced below for SVG and VXML
            ' sources. The passes' Info gets this original path, not the converted file.
            Dim InfoFile As String = _f.fileName
            If _f.fileName.ToUpper.EndsWith(".SVG") Then
                ' The SVG is converted first, and the name convertiSVG returns is the one loaded.
                _f.fileName = convertiSVG(_f.fileName.ToUpper())
            ElseIf _f.fileName.ToUpper.EndsWith(".VXML") Then
                ' The VXML is imported into AppPassVXML.VDS, and that file is what gets loaded
                ' afterwards.
                XMLImport(_f.fileName.ToUpper(), LavorazioneShared.PathSettings & "\AppPassVXML.VDS")
                ' The source is moved only when the import succeeded, auto-delete is enabled, and
                ' a destination folder is set. Plain And evaluates all three conditions.
                If UltimoImportOk And LavorazioneShared.VSettings.VXMLAutoDeleteFile = True And LavorazioneShared.VSettings.VXMLDeletedDefaultPath <> "" Then
                    ' A same-named file already in the destination is removed first, since
                    ' File.Move fails when the target exists.
                    If File.Exists(LavorazioneShared.VSettings.VXMLDeletedDefaultPath & "\" & IO.Path.GetFileName(_f.fileName)) = True Then File.Delete(LavorazioneShared.VSettings.VXMLDeletedDefaultPath & "\" & IO.Path.GetFileName(_f.fileName))
                    File.Move(_f.fileName, LavorazioneShared.VSettings.VXMLDeletedDefaultPath & "\" & IO.Path.GetFileName(_f.fileName))
                End If
                _f.fileName = LavorazioneShared.PathSettings & "\AppPassVXML.VDS"
            End If
            ' File.Delete does nothing when the file is absent, so this needs no existence check.
            File.Delete(LavorazioneShared.PathSettings & "\DimaPieces.dat")
            LavorazioneShared.FromDimaPieces = 1
            ' Shapes are removed only when Stations is exactly "L". A value such as "LR" skips
            ' this block and the "R" block, though the Contains checks below still match it.
            If _f.Stations = "L" Then
                ' Matches are collected first and removed in a second loop, because removing from
                ' canvasPP.Children while enumerating it would break the enumeration.
                Dim _ListForRemove As New List(Of UIElement)

                For Each e1 As UIElement In canvasPP.Children
                    If TypeOf (e1) Is Canvas Then
                        If CType(e1, Canvas).Tag = "L" Then
                            _ListForRemove.Add(e1)
                        End If
                    End If
                    If TypeOf (e1) Is Rectangle Then
                        If CType(e1, Rectangle).Tag = "L" Then
                            _ListForRemove.Add(e1)
                        End If
                    End If

                Next
                For Each e1 As UIElement In _ListForRemove
                    canvasPP.Children.Remove(e1)
                Next
            End If
            If _f.Stations = "R" Then
                Dim _ListForRemove As New List(Of UIElement)
                For Each e1 As UIElement In canvasPP.Children
                    If TypeOf (e1) Is Canvas Then
                        If CType(e1, Canvas).Tag = "R" Then
                            _ListForRemove.Add(e1)
                        End If
                    End If
                    If TypeOf (e1) Is Rectangle Then
                        If CType(e1, Rectangle).Tag = "R" Then
                            _ListForRemove.Add(e1)
                        End If
                    End If
                Next
                For Each e1 As UIElement In _ListForRemove
                    canvasPP.Children.Remove(e1)
                Next
            End If

            ' Old nesting files for each station in the string are discarded, because they
            ' describe the layout being replaced.
            If _f.Stations.Contains("L") Then
                If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt") Then File.Delete(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt")
                If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt") Then File.Delete(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt")
            End If
            If _f.Stations.Contains("R") Then
                If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt") Then File.Delete(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt")
                If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt") Then File.Delete(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt")
            End If
            ' Outside cut is switched off before loading and switched back on at the end only when
            ' VSettings.CutExternal is set.
            cbxOutsidecut.IsChecked = False
            cbxOutsideCut1.IsChecked = False
            ' The dispatcher is pumped before and after CalcolaCanvasSize, so the load runs after
            ' pending UI work.
            DoEvents(Dispatcher)
            CalcolaCanvasSize()
            DoEvents(Dispatcher)
            carica(_f.fileName, _f.Stations)

            If _f.Stations.Contains("L") Then
                ' Model origins shift by the left offsets. With updDistX 10 and updDistY 5, an
                ' origin at (100,50) becomes (110,55).
                For Each p1 As WPassepartout In LavorazioneShared.ListaPassLeft
                    p1.Origin = New System.Windows.Point(p1.Origin.X + CDbl(updDistX.Text), p1.Origin.Y + CDbl(updDistY.Text))
                    DirectCast(p1, Passepartout).Info = InfoFile
                Next
                For Each s As Object In canvasPP.Children
                    If TypeOf (s) Is Canvas Or TypeOf (s) Is Rectangle Then
                        If s.tag = "L" Then
                            ' The same offset is converted to canvas units through XVideo against
                            ' the machine width in mm. The Y shift is subtracted from Top while
                            ' Origin.Y grows, so shapes move up on screen.
                            System.Windows.Controls.Canvas.SetLeft(s, System.Windows.Controls.Canvas.GetLeft(s) + XVideo(ConvertUM(LavorazioneShared.VSettings.UM, CDbl(updDistX.Text)), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                            System.Windows.Controls.Canvas.SetTop(s, System.Windows.Controls.Canvas.GetTop(s) - YVideoTop(ConvertUM(LavorazioneShared.VSettings.UM, CDbl(updDistY.Text)), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                        End If
                    End If
                Next
                ' Compares the text boxes with 0 through implicit conversion. Both stations are
                ' redrawn again unconditionally at the end.
                If updDistX.Text <> 0 Or updDistY.Text <> 0 Then
                    RedrawAllPass(EnumClass.Stazioni.Left)
                End If
            End If

            If _f.Stations.Contains("R") Then
                For Each p1 As WPassepartout In LavorazioneShared.ListaPassRight
                    ' The right station mirrors X: with updDistX1 10, an origin at (100,50)
                    ' becomes (90,50+updDistY1). The canvas shift below is subtracted from Left to
                    ' match.
                    p1.Origin = New System.Windows.Point(p1.Origin.X - CDbl(updDistX1.Text), p1.Origin.Y + CDbl(updDistY1.Text))
                    DirectCast(p1, Passepartout).Info = InfoFile
                Next
                For Each s As Object In canvasPP.Children
                    If TypeOf (s) Is Canvas Or TypeOf (s) Is Rectangle Then
                        If s.tag = "R" Then
                            System.Windows.Controls.Canvas.SetLeft(s, System.Windows.Controls.Canvas.GetLeft(s) - XVideo(ConvertUM(LavorazioneShared.VSettings.UM, CDbl(updDistX1.Text)), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                            System.Windows.Controls.Canvas.SetTop(s, System.Windows.Controls.Canvas.GetTop(s) - YVideoTop(ConvertUM(LavorazioneShared.VSettings.UM, CDbl(updDistY1.Text)), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                        End If
                    End If
                Next
                If updDistX1.Text <> 0 Or updDistY1.Text <> 0 Then
                    RedrawAllPass(EnumClass.Stazioni.Right)
                End If
            End If

            If LavorazioneShared.VSettings.CutExternal Then
                cbxOutsidecut.IsChecked = True
                cbxOutsideCut1.IsChecked = True
            End If
            RedrawAllPass(EnumClass.Stazioni.Left)
            RedrawAllPass(EnumClass.Stazioni.Right)
            MatDimension()
            LavorazioneShared.SetAccessories()
            SegnalaIncongruenzaAccessories()
        End If
    End Sub

    Private Sub cmdPool_Click(sender As Object, e As RoutedEventArgs) Handles cmdPool.Click
        ' With two physical or virtual stations, the prompt appears only when neither outside-cut
        ' box is checked. Yes checks both, No continues with both unchecked, and Cancel aborts.
        If LavorazioneShared.Machine.Stations = 2 Or (LavorazioneShared.VSettings.Virtual2Stations) Then
            If Not cbxOutsidecut.IsChecked And Not cbxOutsideCut1.IsChecked Then
                Dim rMsg As MsgBoxResult = MsgBox(SharedLingua.MLingua(73, "Taglio esterno non impostato. Procedere comunque ?"), MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel)
                If rMsg = MsgBoxResult.Yes Then
                    cbxOutsidecut.IsChecked = True
                    cbxOutsideCut1.IsChecked = True
                ElseIf rMsg = MsgBoxResult.Cancel Then
                    Exit Sub
                End If
            End If
            ' One border serves both stations, taken as the larger offset per axis. Left X 12 and
            ' right X 8 give BorderX 12.
            LavorazioneShared.WPool.BorderX = Math.Max(CDbl(updDistX1.Text), CDbl(updDistX.Text))
            LavorazioneShared.WPool.BorderY = Math.Max(CDbl(updDistY1.Text), CDbl(updDistY.Text))
        Else
            If Not cbxOutsidecut.IsChecked Then
                Dim rMsg As MsgBoxResult = MsgBox(SharedLingua.MLingua(73, "Taglio esterno non impostato. Procedere comunque ?"), MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel)
                If rMsg = MsgBoxResult.Yes Then
                    cbxOutsidecut.IsChecked = True
                ElseIf rMsg = MsgBoxResult.Cancel Then
                    Exit Sub
                End If
            End If
            ' With a single station, only the left offsets are used, converted implicitly from the
            ' text boxes.
            LavorazioneShared.WPool.BorderX = updDistX.Text
            LavorazioneShared.WPool.BorderY = updDistY.Text
        End If

        ' The flag file exists only while frmPool is open. It is deleted right after ShowDialog
        ' returns, whatever the dialog's result.
        File.WriteAllText(LavorazioneShared.PathSettings & "\PoolOpend.flg", "")
        Dim _f As New frmPool
        _f.Owner = Me
        _f.ShowDialog()
        File.Delete(LavorazioneShared.PathSettings & "\PoolOpend.flg")
        ' CutPool tells whether the pool layout should replace the station contents. Otherwise
        ' only the flag file cleanup above has happened.
        If _f.CutPool = True Then
            If _f.StationsPool.Contains("L") Then
                ClearLeft(False)
                ' The left station receives clones of each pool pass.
                LavorazioneShared.ListaPassLeft.AddRange(LavorazioneShared.WPool.ListaWPassDef.ConvertAll(Function(p) p.clone()))
                RedrawPool(EnumClass.Stazioni.Left)
                ' Layers are set from the last pass appended, which is the last pool pass.
                SetLayer(LavorazioneShared.LayerPresentiPass(LavorazioneShared.ListaPassLeft(LavorazioneShared.ListaPassLeft.Count - 1)), EnumClass.Stazioni.Left)
                ' The trim box is shown only for output modes other than indexes 0 and 4, and only
                ' when the station holds more than one pass.
                If frmC.cboOutMode.SelectedIndex <> 0 And frmC.cboOutMode.SelectedIndex <> 4 Then
                    If LavorazioneShared.ListaPassLeft.Count > 1 Then
                        cbxRifiloL.Visibility = Windows.Visibility.Visible
                    Else
                        cbxRifiloL.Visibility = Windows.Visibility.Hidden
                    End If
                Else
                    cbxRifiloL.Visibility = Windows.Visibility.Hidden
                End If
                For Each pas As WPassepartout In LavorazioneShared.ListaPassLeft
                    ' Pool passes are laid out without the border, so each origin is shifted by
                    ' BorderX and BorderY here. The right station subtracts X instead.
                    pas.Origin = New System.Windows.Point(pas.Origin.X + LavorazioneShared.WPool.BorderX, pas.Origin.Y + LavorazioneShared.WPool.BorderY)
                Next
                For Each s As Object In canvasPP.Children
                    ' Rectangles stroked blue are left in place, so they keep their screen
                    ' position. The cast assumes every rectangle's stroke is a SolidColorBrush.
                    If TypeOf (s) Is Canvas Or (TypeOf (s) Is Rectangle AndAlso CType(CType(s, Rectangle).Stroke, SolidColorBrush).Color <> Colors.Blue) Then
                        If s.tag = "L" Then
                            System.Windows.Controls.Canvas.SetLeft(s, System.Windows.Controls.Canvas.GetLeft(s) + XVideo(ConvertUM(LavorazioneShared.VSettings.UM, LavorazioneShared.WPool.BorderX), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                            System.Windows.Controls.Canvas.SetTop(s, System.Windows.Controls.Canvas.GetTop(s) - YVideoTop(ConvertUM(LavorazioneShared.VSettings.UM, LavorazioneShared.WPool.BorderY), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                        End If
                    End If
                Next
                Directory.CreateDirectory(LavorazioneShared.PathSettings & "\DimNesting")
                ' Records the pool size as width, dash, height, for example "600-400".
                ' CreateDirectory above makes sure DimNesting exists.
                File.WriteAllText(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt", LavorazioneShared.WPool.Widht & "-" & LavorazioneShared.WPool.Height)
            End If

            If _f.StationsPool.Contains("R") Then
                ClearRight(False)
                ' The right station receives the pool's own list entries, not clones.
                LavorazioneShared.ListaPassRight.AddRange(LavorazioneShared.WPool.ListaWPassDef)
                RedrawPool(EnumClass.Stazioni.Right)
                SetLayer(LavorazioneShared.LayerPresentiPass(LavorazioneShared.ListaPassRight(LavorazioneShared.ListaPassRight.Count - 1)), EnumClass.Stazioni.Right)

                If frmC.cboOutMode1.SelectedIndex <> 0 And frmC.cboOutMode1.SelectedIndex <> 4 Then
                    If LavorazioneShared.ListaPassRight.Count > 1 Then
                        cbxRifiloR.Visibility = Windows.Visibility.Visible
                    Else
                        cbxRifiloR.Visibility = Windows.Visibility.Hidden
                    End If
                Else
                    cbxRifiloR.Visibility = Windows.Visibility.Hidden
                End If

                For Each pas As WPassepartout In LavorazioneShared.ListaPassRight
                    pas.Origin = New System.Windows.Point(pas.Origin.X - LavorazioneShared.WPool.BorderX, pas.Origin.Y + LavorazioneShared.WPool.BorderY)
                Next
                For Each s As Object In canvasPP.Children
                    If TypeOf (s) Is Canvas Or (TypeOf (s) Is Rectangle AndAlso CType(CType(s, Rectangle).Stroke, SolidColorBrush).Color <> Colors.Blue) Then
                        If s.tag = "R" Then
                            System.Windows.Controls.Canvas.SetLeft(s, System.Windows.Controls.Canvas.GetLeft(s) - XVideo(ConvertUM(LavorazioneShared.VSettings.UM, LavorazioneShared.WPool.BorderX), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                            System.Windows.Controls.Canvas.SetTop(s, System.Windows.Controls.Canvas.GetTop(s) - YVideoTop(ConvertUM(LavorazioneShared.VSettings.UM, LavorazioneShared.WPool.BorderY), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                        End If
                    End If
                Next
                Directory.CreateDirectory(LavorazioneShared.PathSettings & "\DimNesting")
                File.WriteAllText(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt", LavorazioneShared.WPool.Widht & "-" & LavorazioneShared.WPool.Height)
            End If
            ' After either station is filled, layer consistency and material dimensions are
            ' rechecked. SendingToCutNow is then cleared on the shared pool.
            VerificaCongruenzaLayer()
            MatDimension()
            LavorazioneShared.WPool.SendingToCutNow = False
        End If
    End Sub

End Class
