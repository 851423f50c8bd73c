' Window handlers for four jobs, all sharing MyPassP, CanvasPP and VSettings. Parameter buttons
' set a template parameter to half a difference and reapply it. A status-file handshake with an
' outside program writes STATUS values and ends the process when the file reads 32 or 8. The
' return button either saves and resets the layout or writes a size summary and saves it. A
' cut-index mode must be entered with setCutIndex and left with EndSetCutIndex; it hides menus and
' draws red number labels tagged "R" on the canvas.
Imports System.IO
Imports System.Globalization.CultureInfo
Imports System.Windows.Markup
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Printing
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Shapes
Imports System.Net.Mail
Imports System.Windows.Interop
Imports System.ComponentModel.Design
Partial Public Class MainWindow
    Inherits System.Windows.Window



    ''' <summary>
    ''' Works only on the first selected element and only for template "M018"; other codes do
    ''' nothing. Example: height 100 and p2 40 put 30 in UpdP8.
    ''' </summary>
    Private Sub cmdP8_Click(sender As Object, e As RoutedEventArgs) Handles cmdP8.Click
        Dim selPassElement As PassElement
        selPassElement = SelectedPassElements(0)
        Select Case selPassElement.TemplateCode
            Case "M018"
                Dim newp2 As Double
                ' Format rounds to VSettings.FormatString before the text converts back to Double,
                ' so the field gets the rounded value.
                newp2 = Format((selPassElement.ObjTemplate.height - selPassElement.ObjTemplate.p2) / 2, VSettings.FormatString)
                UpdP8.Text = newp2
                ' The new P8 text is applied through the same handler as the P1 update button,
                ' called with no event arguments.
                UpdP1_ButtonClick(Me, Nothing)

        End Select
    End Sub

    Private Sub timerSpeciality(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' A failed write gets one retry; if the retry also fails, the error is dropped and the
            ' next tick tries again.
            File.WriteAllText(statusFileName, "STATUS=1")
        Catch ex As Exception
            Try
                File.WriteAllText(statusFileName, "STATUS=1")
            Catch ex2 As Exception

            End Try
        End Try
    End Sub
    ''' <summary>
    ''' The process ends as soon as the status file reads STATUS=32 or STATUS=8. A failed read is
    ''' retried once and then ignored until the next tick.
    ''' </summary>
    Private Sub timerSpecialityRead(ByVal sender As Object, ByVal e As EventArgs)
        ' StatoSpeciality is called twice per test, so the file is read twice. End stops the
        ' process at once, without the usual window closing.
        Try
            'Se il programma finisce torna alla stampatrice
            If StatoSpeciality() = 32 Or StatoSpeciality() = 8 Then
                End
            End If
        Catch ex As Exception
            Try
                If StatoSpeciality() = 32 Or StatoSpeciality() = 8 Then
                    End
                End If

            Catch ex2 As Exception

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The number after "=" in the status file ("STATUS=8" gives 8).
    ''' </summary>
    Private Function StatoSpeciality() As Double
        ' If the text has no "=", IndexOf gives -1 and Substring starts at 0, so Val reads the
        ' whole text. Val stops at the first non-numeric character, so "STATUS=8" and a trailing
        ' line break both give 8.
        Dim stato As String = File.ReadAllText(statusFileName)
        Return Val(stato.Substring(stato.IndexOf("=") + 1))
    End Function

    ''' <summary>
    ''' The two branches are independent; each compares VSettings.Pos in upper case, so the
    ''' setting's case does not matter.
    ''' </summary>
    Private Sub cmdRetPos_Click(sender As Object, e As RoutedEventArgs) Handles cmdRetPos.Click
        If VSettings.Pos.ToUpper = "SPECIALITYSOFT" Then
            ' The status writer stops, and the exit watcher starts polling every 50,000,000 ticks,
            ' which is 5 seconds.
            tmrSpecialitySoft.Stop()
            tmrSpecialitySoftForExit.Interval = New TimeSpan(50000000)
            AddHandler tmrSpecialitySoftForExit.Tick, AddressOf timerSpecialityRead

            tmrSpecialitySoftForExit.Start()

            ' The extension test ignores case: "job" becomes "job.fu2", while "JOB.FU2" stays as
            ' it is.
            If Not Fu2FileName.ToUpper.EndsWith(".FU2") Then
                Fu2FileName = Fu2FileName & ".fu2"
            End If
            ScriviFU2(Fu2FileName)
            ' After saving, the layout is cleared and the mat size is reset from DefaultMatSizes.
            ' If several entries are marked default, the last one wins.
            Me.CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            MyPassP.Path = ""
            cboDefMatSize.Items.Clear()
            cboDefMatSize.Text = "Standard Sizes"

            For Each Dms As DefaultSizes In DefaultMatSizes
                cboDefMatSize.Items.Add(Dms.Description)
                If Dms.IsDefault Then
                    updMatW.Text = Dms.SizeX
                    updMatH.Text = Dms.SizeY
                    MyPassP.Width = Dms.SizeX
                    MyPassP.Height = Dms.SizeY
                End If
            Next
            ' CalcolaCanvasSize runs after MyPassP's width and height are set, so the canvas
            ' follows the default size.
            CalcolaCanvasSize()
            dopNamePass.Content = ""

            Me.WindowState = WindowState.Minimized
            ' STATUS=2 is written only after the save and reset, and once the window is minimized.
            File.WriteAllText(statusFileName, "STATUS=2")
        End If

        If VSettings.Pos.ToUpper = "FRAMEREADY" Then
            ' Str gives a leading space for positive numbers, which Trim removes. The notes start
            ' as "W|H", and each aperture then adds "#code|w|h".
            txtNotes.Text = Str(Format(MyPassP.Width, VSettings.FormatString)).Trim & "|" & Str(Format(MyPassP.Height, VSettings.FormatString)).Trim
            For Each obj As PassElement In MyPassP.PassElements
                For i As Integer = 0 To obj.Apertures.Count - 1
                    Dim PVerticali As Apertura = obj.Apertures(i)
                    ' For "Testo" elements only aperture index 1 is written, and its size is the
                    ' template's own width and height, with no distances added.
                    If obj.TemplateCode <> "Testo" Or i = 1 Then
                        Dim w As Double = obj.ObjTemplate.width
                        Dim H As Double = obj.ObjTemplate.height
                        If obj.TemplateCode <> "Testo" Then
                            ' Aperture i adds twice each of the first i distances. Example: width
                            ' 50, height 70 and distances(0)=5 give 50|70 for aperture 0 and 60|80
                            ' for aperture 1.
                            For e0 As Integer = 1 To i
                                w = w + (2 * obj.ObjTemplate.distances(e0 - 1))
                                H = H + (2 * obj.ObjTemplate.distances(e0 - 1))
                            Next
                        End If
                        txtNotes.Text = txtNotes.Text & "#" & obj.TemplateCode & "|" & Str(Format(w, VSettings.FormatString)).Trim & "|" & Str(Format(H, VSettings.FormatString)).Trim
                    End If

                Next
            Next
            If Not Directory.Exists(VSettings.PosCommonPath) Then
                Directory.CreateDirectory(VSettings.PosCommonPath)
            End If
            ' The folder is created if needed; the file is named after FrameReadyOrder with a .VDS
            ' extension.
            Salva(VSettings.PosCommonPath & "\" & FrameReadyOrder & ".VDS")
            Me.WindowState = WindowState.Minimized

        End If


    End Sub

    ''' <summary>
    ''' The menus are cut down to Tools, and the cut-index item is relabelled "Done" so that it ends
    ''' the mode.
    ''' </summary>
    Private Sub setCutIndex()
        Maximize()
        Me.mnuFile.Visibility = Visibility.Collapsed
        Me.mnuEdit.Visibility = Visibility.Collapsed
        Me.mnuItemhelp.Visibility = Visibility.Collapsed
        Me.mnuItemTools.Visibility = Visibility.Visible
        Me.mnuItemMaximizeL.Visibility = Visibility.Collapsed
        Me.mnuItemMaximizeR.Visibility = Visibility.Collapsed
        Me.mnuItemMaximize.Visibility = Visibility.Collapsed

        Me.mnuItemWindow.Visibility = Visibility.Collapsed
        Me.mnuItemPrint.Visibility = Visibility.Collapsed
        Me.mnuItemExportPLT.Visibility = Visibility.Collapsed
        Me.mnuItemRuler.Visibility = Visibility.Collapsed
        Me.mnuItemCutIndex.Header = MLingua(121, "Done")
        DoEvents(Me.Dispatcher)
        SettingCutIndex = True
        ' Numbering goes on after the highest index already set. Indices 0, 2 and 3 give 4; with
        ' no indices set, numbering starts at 1.
        ActualCutindex = GetMaxCutIndex() + 1
        RefreshCutIndex()
    End Sub
    Private Function GetMaxCutIndex() As Integer
        ' MaxValue starts at 0, so negative cut indices never raise it and an empty list returns
        ' 0.
        Dim MaxValue As Integer = 0

        For Each pel As PassElement In MyPassP.PassElements
            If pel.CutIndex > MaxValue Then
                MaxValue = pel.CutIndex
            End If
        Next
        GetMaxCutIndex = MaxValue
    End Function
    Private Sub EndSetCutIndex()
        Maximize()
        Me.mnuFile.Visibility = Visibility.Visible
        Me.mnuEdit.Visibility = Visibility.Visible
        Me.mnuItemhelp.Visibility = Visibility.Visible
        Me.mnuItemTools.Visibility = Visibility.Visible
        Me.mnuItemMaximizeL.Visibility = Visibility.Visible
        Me.mnuItemMaximizeR.Visibility = Visibility.Visible
        Me.mnuItemMaximize.Visibility = Visibility.Visible
        Me.mnuItemWindow.Visibility = Visibility.Visible
        ' The reset item is also shown here, although setCutIndex never hides it.
        Me.mnuItemCutIndexReset.Visibility = Visibility.Visible
        Me.mnuItemPrint.Visibility = Visibility.Visible
        Me.mnuItemExportPLT.Visibility = Visibility.Visible
        Me.mnuItemRuler.Visibility = Visibility.Visible
        Me.mnuItemCutIndex.Header = MLingua(122, "Set Cut Index")
        DoEvents(Me.Dispatcher)
        SettingCutIndex = False
        ActualCutindex = 1
        Dim lst As New List(Of Image)
        ' The "R" images are gathered first and removed afterwards, so Children is not changed
        ' while it is being enumerated.
        For Each obj In Me.CanvasPP.Children
            If obj.GetType.Name = "Image" Then
                If obj.tag = "R" Then
                    lst.Add(obj)
                End If
            End If
        Next

        For Each lblImm As Image In lst
            CanvasPP.Children.Remove(lblImm)
        Next
        SetZindex()
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Every existing "R" label is removed, and then one label is drawn for each element from its
    ''' current CutIndex.
    ''' </summary>
    Private Sub RefreshCutIndex()
        DoEvents(Me.Dispatcher)
        Cursor = Cursors.Wait
        DoEvents(Me.Dispatcher)
        Dim lst As New List(Of Image)
        For Each obj In Me.CanvasPP.Children
            If obj.GetType.Name = "Image" Then
                If obj.tag = "R" Then
                    lst.Add(obj)
                End If
            End If
        Next

        For Each lblImm As Image In lst
            CanvasPP.Children.Remove(lblImm)
        Next

        For Each pel As PassElement In MyPassP.PassElements
            Cursor = Cursors.Wait
            Dim fontsize As Double
            Dim Sottosquadro As Double
            Dim CutindexBox As String
            ' "00" gives two digits: 3 becomes "03" and 12 stays "12".
            CutindexBox = Format(pel.CutIndex, "00")
            ' The text size follows the mat width: a width of 720 gives 20.
            fontsize = MyPassP.Width / 36
            Sottosquadro = MyPassP.Width / 36
            Dim LX As Double = pel.TopBoundsreal.Left
            ' The label starts at the element's left bound and sits 7 mm below its bottom, in the
            ' units ConvertUM returns.
            Dim LY As Double = pel.TopBoundsreal.Bottom + ConvertUM("mm", 7)


            Dim PathTesto As New _0_WPFLibrary.Testo(0.3, 10, LX, LY, CutindexBox, "Tahoma", _0_WPFLibrary.Testo.AlignType.Left, 0)
            Dim ratio As Double = PathTesto.Width / PathTesto.Height

            Dim SC6 As New ScaleTransform
            ' The text is scaled to fontsize wide and fontsize/ratio high, which keeps its aspect.
            ' Example: 40×10 text with fontsize 20 gives 20×5.
            SC6.ScaleX = fontsize / PathTesto.Width
            SC6.ScaleY = fontsize / ratio / PathTesto.Height
            PathTesto.Scale(SC6)
            Dim gr As New GeometryDrawing
            gr.Brush = New SolidColorBrush(Colors.Transparent)
            gr.Pen = New Pen(New SolidColorBrush(Colors.Red), 2)
            ' The scaled text is mapped into canvas screen coordinates, and the image is then
            ' placed with XVideo/YVideo from the same LX and LY.
            gr.Geometry = FunzioniGrafiche.PathGeometryToVideoCoord(PathTesto.PathGeo(0), CanvasPP, MyPassP.Width, MyPassP.Height)
            Dim s As New DrawingGroup
            s.Children.Add(gr)

            Dim t3 As New DrawingGroup
            t3.Children.Add(s)
            ' 0.99 is also the opacity value RefreshLabel tests to pick its single-element branch.
            t3.Opacity = 0.99

            Dim drImage3 As New DrawingImage(t3)
            Dim myImage3 As New Image()

            myImage3.Source = drImage3
            ' The "R" tag is the only thing EndSetCutIndex and RefreshCutIndex use to find these
            ' images.
            myImage3.Tag = "R"
            CanvasPP.Children.Add(myImage3)

            Canvas.SetLeft(myImage3, FunzioniGrafiche.XVideo(LX, CanvasPP, MyPassP.Width))
            Canvas.SetTop(myImage3, FunzioniGrafiche.YVideo(LY, CanvasPP, MyPassP.Height))
            ' Z-index 10000 places the labels above the other canvas children.
            Panel.SetZIndex(myImage3, 10000)
        Next
        Cursor = Cursors.Arrow
    End Sub

    Private Sub mnuItemCutIndexReset_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemCutIndexReset.Click
        ' Indices are cleared only after a Yes. ActualCutindex still goes back to 1 either way,
        ' and the labels are redrawn only while in cut-index mode.
        If MsgBox(MLingua(123, "Sure to reset all cut index?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = vbYes Then
            For Each pel As PassElement In MyPassP.PassElements
                pel.CutIndex = 0
            Next
        End If
        If SettingCutIndex Then
            RefreshCutIndex()

        End If
        ActualCutindex = 1
    End Sub

    Private Sub cbxSingleProportional_Click(sender As Object, e As RoutedEventArgs) Handles cbxSingleProportional.Click
        ' IsChecked is nullable; Nothing counts as false here and enables cmdSwapOpening.
        If cbxSingleProportional.IsChecked Then
            cmdSwapOpening.IsEnabled = False
        Else
            cmdSwapOpening.IsEnabled = True
        End If
    End Sub


    Private Sub cmdP2_Click(sender As Object, e As RoutedEventArgs) Handles cmdP2.Click
        Dim selPassElement As PassElement
        selPassElement = SelectedPassElements(0)
        ' For non-corner "X014" templates, P2 becomes (width - p1)/2; for example, width 80 and p1
        ' 20 give 30.
        If Not isCornerLike(selPassElement) Then
            Select Case selPassElement.TemplateCode
                Case "X014"
                    Dim newp1 As Double
                    newp1 = Format((selPassElement.ObjTemplate.width - selPassElement.ObjTemplate.p1) / 2, VSettings.FormatString)
                    UpdP2.Text = newp1
                    UpdP1_ButtonClick(Me, Nothing)
            End Select
        Else
            Dim sourceCorner As _0_WPFLibrary.C999
            ' C1 is the default; UpdActiveCorner text other than "1" to "4" keeps it.
            sourceCorner = CType(selPassElement.ObjTemplate, _0_WPFLibrary.C000).C1
            Select Case UpdActiveCorner.Text
                Case "1"
                    sourceCorner = (CType(selPassElement.ObjTemplate, _0_WPFLibrary.C000).C1)
                Case "2"
                    sourceCorner = (CType(selPassElement.ObjTemplate, _0_WPFLibrary.C000).C2)
                Case "3"
                    sourceCorner = (CType(selPassElement.ObjTemplate, _0_WPFLibrary.C000).C3)
                Case "4"
                    sourceCorner = (CType(selPassElement.ObjTemplate, _0_WPFLibrary.C000).C4)

            End Select
            If sourceCorner IsNot Nothing Then
                Select Case sourceCorner.CornerCode
                    Case "C001", "C002", "C003", "C004"


                    Case "C005"

                End Select

            End If
        End If


    End Sub



    ''' <summary>
    ''' Every entry in lista must be an Image, since the loop casts each one. With labels on, an
    ''' image at opacity 0.99 refreshes the label of the first element it contains. Any other image
    ''' shows the combined bounds of all the elements it contains, as "W X H". With labels off, only
    ''' LabelAdorner adorners are removed.
    ''' </summary>
    Private Sub RefreshLabel(ByVal lista As List(Of UIElement))
        For Each img As Image In lista
            If VSettings.ShowPelLabel = True Then
                If DrGr(img).Opacity = 0.99 Then
                    For Each pel As PassElement In MyPassP.PassElements
                        If UiElementContainsPassElement(pel, DrGr(img)) Then
                            pel.RefreshInfoLabel(img)
                            Exit For
                        End If

                    Next
                Else

                    If VSettings.ShowPelLabel = True Then
                        Dim lista1 As New List(Of PassElement)
                        For Each pel As PassElement In MyPassP.PassElements
                            If UiElementContainsPassElement(pel, DrGr(img)) Then
                                lista1.Add(pel)
                            End If
                        Next
                        Dim infolayer2 As AdornerLayer
                        Dim mylabel As New Label
                        mylabel.Content = Format(MultiSelectBoundRealFromList(lista1).Width, VSettings.FormatString) & " X " & Format(MultiSelectBoundRealFromList(lista1).Height, VSettings.FormatString)
                        ' The old label adorner is removed first, so the image never carries two
                        ' size labels.
                        RimuoviLabelAdorner(img)
                        infolayer2 = AdornerLayer.GetAdornerLayer(img)
                        Dim InfoLabeladorner As New LabelAdorner.LAbelAdorner(img, mylabel)
                        infolayer2.Add(InfoLabeladorner)
                    End If
                End If
            Else
                Dim adlay As AdornerLayer
                adlay = AdornerLayer.GetAdornerLayer(img)
                Dim ads As Adorner() = adlay.GetAdorners(img)
                ' GetAdorners returns Nothing when the image has no adorners, so that case is
                ' skipped.
                If (ads IsNot Nothing) Then
                    For Each ad As Adorner In ads
                        If TypeOf ad Is LabelAdorner.LAbelAdorner Then
                            adlay.Remove(ad)
                        End If
                    Next ad
                End If
            End If
        Next
    End Sub

End Class
