' Opens a job file into the cutting window and resets the workspace for the left (L) and/or right
' (R) station the dialog returns. For each chosen station it removes that station's Canvas and
' Rectangle shapes from canvasPP and deletes its nesting files. It then zeroes the offset fields,
' clears the outside-cut boxes, recomputes the canvas size and loads the file through carica.
' Finally it rotates and shifts each station's passepartouts, both in the model lists and on
' screen, and redraws when needed.
#Region "Imports"

Imports VStudioClass.EnumClass
Imports VStudioWDLL
Imports System.IO
Imports System.Windows.Controls
Imports System.threading
Imports System.Xaml
Imports System.Windows.Markup
Imports System.Windows.Shapes
Imports System.Windows

#End Region

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Click"

    Private Sub cmdopen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOpen.Click

        Dim op As New OpenSave
        op.ShowDialog()

        ' Work happens only when the dialog returned a path; on cancel the canvas is left as it
        ' is, but MatDimension still runs at the end.
        If op.FileToLoad <> "" Then

            If op.Stations.Contains("L") Then

                ' Matching shapes are gathered first and removed in a second loop, because
                ' changing canvasPP.Children inside its own For Each would invalidate the
                ' enumerator.
                Dim lista As New List(Of UIElement)
                For Each el As UIElement In canvasPP.Children
                    If TypeOf el Is Canvas Then
                        If CType(el, Canvas).Tag = "L" Then
                            lista.Add(el)
                        End If

                    End If

                    If TypeOf el Is Rectangle Then
                        If CType(el, Rectangle).Tag = "L" Then
                            lista.Add(el)
                        End If
                    End If
                Next

                For Each el As UIElement In lista
                    canvasPP.Children.Remove(el)
                Next

            End If

            If op.Stations.Contains("R") Then

                Dim lista As New List(Of UIElement)
                For Each el As UIElement In canvasPP.Children
                    If TypeOf el Is Canvas Then
                        If CType(el, Canvas).Tag = "R" Then
                            lista.Add(el)
                        End If
                    End If

                    If TypeOf el Is Rectangle Then
                        If CType(el, Rectangle).Tag = "R" Then
                            lista.Add(el)
                        End If
                    End If
                Next

                For Each el As UIElement In lista
                    canvasPP.Children.Remove(el)
                Next

            End If


            If op.Stations.Contains("L") Then

                ' Each chosen station's FaceDown and Nest files under DimNesting are deleted
                ' before carica runs, so the earlier nesting files for that station are gone when
                ' the new job loads.
                If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt") Then
                    File.Delete(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt")
                End If

                If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt") Then
                    File.Delete(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt")
                End If
            End If

            If op.Stations.Contains("R") Then

                If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt") Then
                    File.Delete(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt")
                End If

                If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt") Then
                    File.Delete(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt")
                End If
            End If

            ' The offsets are set to zero before loading, so the shifts below add nothing unless
            ' something changes these fields in between.
            updDistX.Text = 0
            updDistY.Text = 0

            updDistX1.Text = 0
            updDistY1.Text = 0

            cbxOutsidecut.IsChecked = False
            cbxOutsideCut1.IsChecked = False

            ' DoEvents runs before and after CalcolaCanvasSize, letting queued dispatcher work
            ' complete before the canvas is sized and before the file is loaded.
            DoEvents(Dispatcher)

            CalcolaCanvasSize()

            DoEvents(Dispatcher)

            carica(op.FileToLoad, op.Stations)

            If op.Stations.Contains("L") Then

                For Each pass As WPassepartout In LavorazioneShared.ListaPassLeft

                    ' Rotation by -90 degrees is applied to the model before the offset, so the
                    ' shift acts on the rotated origin.
                    If op.Rotation Then
                        pass.Ruota(-90.0#)
                    End If

                    pass.Origin = New Point(pass.Origin.X + updDistX.Text, pass.Origin.Y + updDistY.Text)

                Next


                For Each Pass As Object In canvasPP.Children
                    If TypeOf Pass Is Canvas Or TypeOf Pass Is Rectangle Then
                        If Pass.tag = "L" Then

                            ' The same offset is converted from the settings unit to canvas units
                            ' against the machine size. It is added to Left and subtracted from
                            ' Top, because canvas Top grows downward.
                            Canvas.SetLeft(Pass, Canvas.GetLeft(Pass) + XVideo(ConvertUM(LavorazioneShared.VSettings.UM, updDistX.Text), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                            Canvas.SetTop(Pass, Canvas.GetTop(Pass) - YVideoTop(ConvertUM(LavorazioneShared.VSettings.UM, updDistY.Text), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                        End If
                    End If
                Next

                ' A full redraw of the left station is done only when a rotation or a nonzero
                ' offset actually changed the geometry.
                If op.Rotation Or updDistX.Text <> 0 Or updDistY.Text <> 0 Then
                    RedrawAllPass(Stazioni.Left)
                End If

            End If

            If op.Stations.Contains("R") Then

                For Each pass As WPassepartout In LavorazioneShared.ListaPassRight

                    If op.Rotation Then
                        pass.Ruota(-90.0#)
                    End If

                    ' Right-station X is measured back from X_ZeroPezzoDX, so the piece's right
                    ' edge sits at that zero minus the offset. For example, a zero of 3000, a
                    ' width of 800 and an offset of 50 give X = 3000 - 800 - 50 = 2150.
                    pass.Origin = New Point(LavorazioneShared.Machine.X_ZeroPezzoDX - CType(pass, Passepartout).Width - updDistX1.Text, pass.Origin.Y + updDistY1.Text)

                Next

                For Each Pass As Object In canvasPP.Children
                    If TypeOf Pass Is Canvas Or TypeOf Pass Is Rectangle Then
                        If Pass.tag = "R" Then

                            ' Left is decreased here, mirroring the right station's X, which runs
                            ' leftward from its zero.
                            Canvas.SetLeft(Pass, Canvas.GetLeft(Pass) - XVideo(ConvertUM(LavorazioneShared.VSettings.UM, updDistX1.Text), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                            Canvas.SetTop(Pass, Canvas.GetTop(Pass) - YVideoTop(ConvertUM(LavorazioneShared.VSettings.UM, updDistY1.Text), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                        End If
                    End If
                Next

                If op.Rotation Or updDistX1.Text <> 0 Or updDistY1.Text <> 0 Then
                    RedrawAllPass(Stazioni.Right)
                End If

            End If

            ' When CutExternal is set, both outside-cut boxes are re-checked after loading, which
            ' undoes the earlier reset.
            If LavorazioneShared.VSettings.CutExternal Then
                cbxOutsidecut.IsChecked = True
                cbxOutsideCut1.IsChecked = True
            End If

        End If

        ' MatDimension runs whether or not a file was loaded.
        MatDimension()

    End Sub

#End Region

End Class
