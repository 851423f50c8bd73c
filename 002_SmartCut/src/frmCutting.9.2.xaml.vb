' Keeps parts of the cutting window consistent: each layer's reverse checkbox against the tools
' used on that layer, the Stacked/Auto choice, the external-head tool, the paired tab controls and
' the left station's outer offset fields. VerificaCongruenzaLayer decides, per layer and station,
' whether the reverse checkbox is forced on, forced off or left to the user. It then stores the
' layer settings and calls CanCutStacked, which disables stacked mode whenever any layer on either
' station is reversed. The offset handlers either shift the left passepartouts' origins and their
' drawn shapes by the change in the fields, or rebuild the multiple cut when ActualWPassL.vds
' exists. They then limit the outer cut modes to what the chosen tool allows. Passepartout lists,
' tools, machine and settings are read from LavorazioneShared.
#Region "Imports"

Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Input

Imports dorvoNix.ClassImpostazioni
Imports VStudioWDLL.LavorazioneShared
Imports VStudioClass.CostantiGlobali
Imports VStudioClass.EnumClass

Imports VStudioWDLL
Imports VStudioClass
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes


Imports Microsoft.VisualBasic.FileIO

Imports System.Data.SqlClient
Imports System.Windows.Markup


#End Region

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Click parts"

#Region "ConfForm"
    ''' <summary>
    ''' For each layer 1 to 12 it collects the tools of the apertures on that layer and reduces them
    ''' to two flags: Incisioni (top-face work) and ParteInferiore (bottom-face work). One flag
    ''' alone sets the layer's reverse checkbox to match and locks it. Both flags raise a warning
    ''' and leave the checkbox as it was. With neither flag, the user can choose. This runs on the
    ''' left station, and on the right one too when there are two real or virtual stations.
    ''' </summary>
    Private Sub VerificaCongruenzaLayer()
        'purtroppo è necessità
        'Il metodo va chiamato ad ogni spostamento o modifica dei tools
        '*************************************************
        'se premuto sulla faccia in alto, posso fare tutti gli elementi nella faccia in basso fino all'ultimo taglio
        'se premuto sulla faccia in basso, posso fare tutti gli elementi nella faccia in alto a partire dal primo taglio
        '*************************************************************************

        'lista dove frenare il taglio sulla faccia in basso (ognuno dei numeri nella lista corrisponde a un layer presente)
        Dim LayerPresentsLeft As List(Of Integer) = ListaLayerPresentiStazione(Stazioni.Left)
        ' The presence lists are built once before the loops; only layers in them take a face from
        ' LFaceDown.txt/RFaceDown.txt or from the pool.
        Dim LayerPresentsRight As List(Of Integer) = ListaLayerPresentiStazione(Stazioni.Right)

        ' FaceDownStop starts False by default like the other three flags; all four are only ever
        ' set True inside a layer pass and are cleared at its end, so nothing carries over to the
        ' next layer.
        Dim FaceDownStop As Boolean
        Dim FaceUpStop As Boolean = False
        Dim FaceUpStar As Boolean = False
        Dim FaceDownStar As Boolean = False

        'lista degli utensili che provengono dal conto faccia up
        Dim DownToolList As New List(Of Tools)

        'sinistra
        For layer As Integer = 1 To 12
            'ricerco l'utensile delle incisioni che stanno naturalmente in faccia giù
            For Each currentWPassepartout As WPassepartout In LavorazioneShared.ListaPassLeft
                For Each currentPassElement As PassElement In currentWPassepartout.PassElements
                    For Each gravureTools As Apertura In currentPassElement.Apertures
                        ' Every aperture on this layer adds its tool, so the same tool can appear
                        ' several times; repeats only set the same flags again.
                        If gravureTools.Layer = layer Then
                            DownToolList.Add(LavorazioneShared.GetToolByCode(gravureTools.UtensileCode))
                        End If
                        ' A Gravura cut marks the layer as top-face work and a GravuraBorso cut as
                        ' bottom-face work, whatever the tool flags say.
                        If gravureTools.Layer = layer And gravureTools.CutType = TypeOfCut.Gravura Then FaceUpStar = True
                        If gravureTools.Layer = layer And gravureTools.CutType = TypeOfCut.GravuraBorso Then FaceDownStar = True
                        ' Any aperture on this layer inside a passepartout marked FaceDownCut
                        ' forces bottom-face work further down.
                        If gravureTools.Layer = layer And currentWPassepartout.FaceDownCut Then FaceDownStop = True
                        ' AndAlso keeps GetToolByCode from running for apertures on other layers.
                        ' A tool whose DefaultSideCut is "FD" does not force a face; it only ticks
                        ' the checkbox when nothing else decides.
                        If gravureTools.Layer = layer AndAlso LavorazioneShared.GetToolByCode(gravureTools.UtensileCode).DefaultSideCut = "FD" Then FaceUpStop = True
                    Next
                Next
            Next

            ' AllNothingL stays True when every left passepartout has no elements, including when
            ' the list is empty; in that case FaceUpStop is cleared.
            Dim AllNothingL As Boolean = True
            For Each currentWPassepartout As WPassepartout In LavorazioneShared.ListaPassLeft
                If currentWPassepartout.PassElements.Count <> 0 Then AllNothingL = False
            Next
            If AllNothingL Then FaceUpStop = False

            Dim Incisioni As Boolean = False
            Dim ParteInferiore As Boolean = False

            'ricerco l'utensile nella lista di tutti gli utensili trovati, siccome le incisioni hanno sempre l'utensile e le misure uguali
            'sia da sotto che da sopra, allora ne carico uno prima e l'altro poi, non c'è motivo di differenziare
            For Each currentTool As Tools In DownToolList
                ' Only a tool with exactly one of TopSideCut and ReverseCut decides a face; a tool
                ' with both or neither sets nothing here.
                If currentTool.TopSideCut And Not currentTool.ReverseCut Then Incisioni = True
                If Not currentTool.TopSideCut And currentTool.ReverseCut Then ParteInferiore = True
            Next
            If FaceUpStar Then Incisioni = True
            If FaceDownStar Then ParteInferiore = True

            ' Face choices from outside the tools apply only to present layers: first the saved
            ' file, then the pool while it is sending to cut. They can disagree. For example, a
            ' file holding True sets ParteInferiore while a send with FaceDown False sets
            ' Incisioni, and the layer ends in the warning branch.
            If LayerPresentsLeft.Contains(layer) Then
                If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt") Then
                    ' The file text must be something CBool accepts, such as True, False or a
                    ' number.
                    If CBool(File.ReadAllText(LavorazioneShared.PathSettings & "\DimNesting\LFaceDown.txt")) Then
                        ParteInferiore = True
                    Else
                        Incisioni = True
                    End If
                End If
                If LavorazioneShared.WPool.SendingToCutNow Then
                    If LavorazioneShared.WPool.FaceDown Then
                        ParteInferiore = True
                    Else
                        Incisioni = True
                    End If
                End If
            End If

            If FaceDownStop Then ParteInferiore = True

            ' Example: a layer with one Gravura aperture (Incisioni) and one aperture in a
            ' FaceDownCut passepartout (ParteInferiore) only shows the message, and its checkbox
            ' keeps its earlier state and enabled flag.
            If Incisioni And ParteInferiore Then
                MsgBox(SharedLingua.MLingua(24, "Verify tools for layer ") & layer)
            ElseIf Incisioni Then
                LayerGetObject("CBOLREV", layer, Stazioni.Left).ischecked = False
                LayerGetObject("CBOLREV", layer, Stazioni.Left).IsEnabled = False
            ElseIf ParteInferiore Then
                LayerGetObject("CBOLREV", layer, Stazioni.Left).ischecked = True
                LayerGetObject("CBOLREV", layer, Stazioni.Left).IsEnabled = False
            Else
                ' With no forcing flag, a present layer whose tools default to FD is ticked but
                ' stays editable; otherwise the current tick is kept as the user left it.
                If FaceUpStop And LayerPresentsLeft.Contains(layer) Then
                    LayerGetObject("CBOLREV", layer, Stazioni.Left).ischecked = True
                End If
                LayerGetObject("CBOLREV", layer, Stazioni.Left).IsEnabled = True
            End If

            DownToolList.Clear()
            FaceUpStar = False
            FaceDownStop = False
            FaceUpStop = False
            FaceDownStar = False
        Next

        ' The right station's checkboxes are evaluated only on a two-station machine or with two
        ' virtual stations; otherwise they are left untouched.
        If LavorazioneShared.Machine.Stations = 2 Or LavorazioneShared.VSettings.Virtual2Stations Then
            'destra
            FaceUpStop = False
            ' The same rules as the left loop, applied to ListaPassRight, RFaceDown.txt and the
            ' right checkboxes; a change to one loop must be made in the other.
            For layer As Integer = 1 To 12
                'ricerco l'utensile delle incisioni che stanno naturalmente in faccia giù
                For Each currentWPassepartout As WPassepartout In LavorazioneShared.ListaPassRight
                    For Each currentPassElement As PassElement In currentWPassepartout.PassElements
                        For Each gravureTools As Apertura In currentPassElement.Apertures
                            If gravureTools.Layer = layer Then
                                DownToolList.Add(LavorazioneShared.GetToolByCode(gravureTools.UtensileCode))
                            End If
                            If gravureTools.Layer = layer And gravureTools.CutType = TypeOfCut.Gravura Then FaceUpStar = True
                            If gravureTools.Layer = layer And gravureTools.CutType = TypeOfCut.GravuraBorso Then FaceDownStar = True
                            If gravureTools.Layer = layer And currentWPassepartout.FaceDownCut Then FaceDownStop = True
                            If gravureTools.Layer = layer AndAlso LavorazioneShared.GetToolByCode(gravureTools.UtensileCode).DefaultSideCut = "FD" Then FaceUpStop = True
                        Next
                    Next
                Next

                Dim AllNothingR As Boolean = True
                For Each currentWPassepartout As WPassepartout In LavorazioneShared.ListaPassRight
                    If currentWPassepartout.PassElements.Count <> 0 Then AllNothingR = False
                Next
                If AllNothingR Then FaceUpStop = False

                Dim Incisioni As Boolean = False
                Dim ParteInferiore As Boolean = False

                'ricerco l'utensile nella lista di tutti gli utensili trovati, siccome le incisioni hanno sempre l'utensile e le misure uguali
                'sia da sotto che da sopra, allora ne carico uno prima e l'altro poi, non c'è motivo di differenziare
                For Each currentTool As Tools In DownToolList
                    If currentTool.TopSideCut And Not currentTool.ReverseCut Then Incisioni = True
                    If Not currentTool.TopSideCut And currentTool.ReverseCut Then ParteInferiore = True
                Next
                If FaceUpStar Then Incisioni = True
                If FaceDownStar Then ParteInferiore = True

                If LayerPresentsRight.Contains(layer) Then
                    If File.Exists(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt") Then
                        If CBool(File.ReadAllText(LavorazioneShared.PathSettings & "\DimNesting\RFaceDown.txt")) Then
                            ParteInferiore = True
                        Else
                            Incisioni = True
                        End If
                    End If
                    If LavorazioneShared.WPool.SendingToCutNow Then
                        If LavorazioneShared.WPool.FaceDown Then
                            ParteInferiore = True
                        Else
                            Incisioni = True
                        End If
                    End If
                End If

                If FaceDownStop Then ParteInferiore = True

                If Incisioni And ParteInferiore Then
                    MsgBox(SharedLingua.MLingua(24, "Verify tools for layer ") & layer)
                ElseIf Incisioni Then
                    LayerGetObject("CBOLREV", layer, Stazioni.Right).ischecked = False
                    LayerGetObject("CBOLREV", layer, Stazioni.Right).IsEnabled = False
                ElseIf ParteInferiore Then
                    LayerGetObject("CBOLREV", layer, Stazioni.Right).ischecked = True
                    LayerGetObject("CBOLREV", layer, Stazioni.Right).IsEnabled = False
                Else
                    If FaceUpStop And LayerPresentsRight.Contains(layer) Then
                        LayerGetObject("CBOLREV", layer, Stazioni.Right).ischecked = True
                    End If
                    LayerGetObject("CBOLREV", layer, Stazioni.Right).IsEnabled = True
                End If

                DownToolList.Clear()
                FaceUpStar = False
                FaceUpStop = False
                FaceDownStop = False
                FaceDownStar = False
            Next
        End If
        ' LayerSettingsToList runs after every checkbox has been set, so it sees the final states,
        ' and CanCutStacked then reads those same states.
        LayerSettingsToList()
        CanCutStacked()
    End Sub

    ''' <summary>
    ''' Stacked cutting is allowed only when no layer 1 to 12 on either station has its reverse
    ''' checkbox ticked. The first ticked one found disables the Stacked option, moves the choice to
    ''' Auto and ends the scan.
    ''' </summary>
    Private Sub CanCutStacked()
        'se ho un solo tool selezionato nella faccia alta o bassa, posso tagliare stacked abilitando la checkbox
        'al primo layer che incontra in sequenza bastante, se in automatico non posso più
        For L = 1 To 12
            ' The right station's checkboxes are read here whatever the number of stations.
            If LayerGetObject("CBOLREV", L, Stazioni.Right).ischecked Or LayerGetObject("CBOLREV", L, Stazioni.Left).ischecked Then
                If rdbStacked.IsChecked Then rdbAuto.IsChecked = True
                rdbStacked.IsEnabled = False
                rdbAuto.IsChecked = True
                Exit Sub
            End If
        Next
        rdbStacked.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Shared by all 24 reverse checkboxes, 12 without suffix and 12 with _2. A manual tick can
    ''' change whether stacked mode is available and how the passepartouts are drawn, so both
    ''' stations are redrawn.
    ''' </summary>
    Private Sub cbxReverse1_click(sender As Object, e As RoutedEventArgs) Handles cbxReverse1.Click, cbxReverse2.Click, cbxReverse3.Click, cbxReverse4.Click, cbxReverse5.Click, cbxReverse6.Click, cbxReverse7.Click, cbxReverse8.Click, cbxReverse9.Click, cbxReverse10.Click, cbxReverse11.Click, cbxReverse12.Click, cbxReverse1_2.Click, cbxReverse2_2.Click, cbxReverse3_2.Click, cbxReverse4_2.Click, cbxReverse5_2.Click, cbxReverse6_2.Click, cbxReverse7_2.Click, cbxReverse8_2.Click, cbxReverse9_2.Click, cbxReverse10_2.Click, cbxReverse11_2.Click, cbxReverse12_2.Click
        CanCutStacked()
        RedrawAllPass(Stazioni.Left)
        RedrawAllPass(Stazioni.Right)
    End Sub

#End Region

#Region "menu options"
    Private Sub Button10_Click(sender As Object, e As RoutedEventArgs) Handles Button10.Click
        ' With a debugger attached, the button runs funzioneDebug instead of opening the about
        ' dialog.
        If Not Debugger.IsAttached Then
            Dim aboutForm As New frmAbout
            aboutForm.ShowDialog()
        Else
            funzioneDebug()
        End If
    End Sub


#End Region

#Region "cutmode"
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        ' imgOutsideTool1.ToolTip holds the current external-head tool code. It is passed in as
        ' OldTool and overwritten with the new code, in the same way that the offset handlers read
        ' imgOutsideTool.ToolTip.
        Dim fToolSel As New SceltaToolDet
        fToolSel.SceltaPerTestaEsterna = True
        fToolSel.OldTool = imgOutsideTool1.ToolTip
        fToolSel.ShowDialog()
        ' An empty ChosenCode leaves the icon, tooltip, directions and distances unchanged.
        If fToolSel.ChosenCode <> "" Then
            imgOutsideTool1.Source = New BitmapImage(New Uri("/immagini/" & GetToolIconName(fToolSel.ChosenCode) & ".ico", UriKind.Relative))
            imgOutsideTool1.ToolTip = fToolSel.ChosenCode
            If LavorazioneShared.GetToolByCode(fToolSel.ChosenCode).Bilama Then
                HExtDir = 0
                VExtDir = 0
            End If
            ' The offsets are zeroed and applied. ImpostaDistanzeEsterna then sets the right
            ' station's external distances, and the apply handler runs once more after it.
            updDistX1.Text = CStr(0)
            updDistY1.Text = CStr(0)
            Call updDistX1_ButtonClick(Me, Nothing)
            Call ImpostaDistanzeEsterna(VStudioClass.EnumClass.Stazioni.Right)
            Call updDistX1_ButtonClick(Me, Nothing)
        End If
    End Sub
#End Region

#Region "MultiL"
    ''' <summary>
    ''' The left and right tab controls mirror each other's selected index. Setting the other index
    ''' raises its SelectionChanged, which sets this index to the value it already has; WPF raises
    ''' no event for an unchanged index, so the pair stops there. Errors during the sync are
    ''' ignored.
    ''' </summary>
    Private Sub TabControlLeftMULTIEXT_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabControlLeftMULTIEXT.SelectionChanged
        GeneraFileLingua(TabControlLeftMULTIEXT, Me.Title)
        Try
            TabControlRightMULTIEXT.SelectedIndex = TabControlLeftMULTIEXT.SelectedIndex
            BoldToSelectedTabs()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Syncs in the other direction. Only the left handler calls BoldToSelectedTabs, and it also
    ''' runs when this handler changes the left index.
    ''' </summary>
    Private Sub TabControlRightMULTIEXT_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TabControlRightMULTIEXT.SelectionChanged
        GeneraFileLingua(TabControlRightMULTIEXT, Me.Title)
        Try
            TabControlLeftMULTIEXT.SelectedIndex = TabControlRightMULTIEXT.SelectedIndex
        Catch ex As Exception
        End Try
    End Sub

    Private Sub updDistMulti1_KeyDown(sender As Object, e As KeyEventArgs) Handles updMatSizeX1.KeyDown, updMatSizeY1.KeyDown, updDistMulti1.KeyDown, updNpezziMultL.KeyDown
        ' Return or Tab in any of the four handled fields rebuilds the left multiple cut before
        ' MatDimension; F1 opens help page 6.
        If e.Key = Key.Return Or e.Key = Key.Tab Then
            UtenteHaFattoMultiplaL = True
            Call MultipleCut(Stazioni.Left)
            MatDimension()
        End If
        If e.Key = Key.F1 Then OpenHelp(6)
    End Sub
#End Region

#Region "distColEstL"

    ''' <summary>
    ''' Applies the left outer X/Y offsets. A Nothing argument, as when called from code, does the
    ''' same work as Return or Tab. The body matches updDistX_ButtonClick, so changes must be made
    ''' in both.
    ''' </summary>
    Private Sub updDistY_KeyDown(sender As Object, e As KeyEventArgs) Handles updDistX.KeyDown, updDistY.KeyDown
        If e Is Nothing OrElse (e.Key = Key.Return Or e.Key = Key.Tab) Then
            ResetResume()
            ' Without ActualWPassL.vds the edit is applied as a shift: each field's text minus its
            ' PreviousText. Example: X going from 10 to 15 with Y unchanged gives (5, 0). Every
            ' left passepartout origin then moves 5 in X, and each drawn shape tagged "L" moves
            ' right by 5 converted to screen units.
            If Not File.Exists(LavorazioneShared.PathSettings & "\ActualWPassL.vds") Then
                Dim vecchio As New Point(CDbl(updDistX.Text) - CDbl(updDistX.PreviousText), CDbl(updDistY.Text) - CDbl(updDistY.PreviousText))
                If vecchio.X <> 0 Or vecchio.Y <> 0 Then
                    ' Any non-zero shift empties lstTagliSquadraSX; a zero shift keeps it.
                    lstTagliSquadraSX.Clear()
                End If
                ' PreviousText is updated before anything moves, so the next event measures from
                ' here. A second Return with no edit gives a (0, 0) shift and moves nothing.
                updDistX.PreviousText = updDistX.Text
                updDistY.PreviousText = updDistY.Text
                For Each wPass As WPassepartout In LavorazioneShared.ListaPassLeft
                    wPass.Origin = New Point(wPass.Origin.X + vecchio.X, wPass.Origin.Y + vecchio.Y)
                Next
                For Each bars In canvasPP.Children
                    ' Only child Canvases, and Rectangles whose stroke is not blue, are moved;
                    ' blue-stroked rectangles stay where they are.
                    If TypeOf bars Is Canvas Or (TypeOf bars Is Rectangle AndAlso CType(CType(bars, Rectangle).Stroke, SolidColorBrush).Color <> Colors.Blue) Then
                        If bars.tag = "L" Then
                            ' Shifts are converted from the user's unit to canvas pixels against
                            ' the machine size in mm. Top is decreased for a positive Y shift
                            ' because the canvas Y axis points down.
                            Canvas.SetLeft(bars, Canvas.GetLeft(bars) + Utility.XVideo(Utility.ConvertUM(LavorazioneShared.VSettings.UM, vecchio.X), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                            Canvas.SetTop(bars, Canvas.GetTop(bars) - Utility.YVideoTop(Utility.ConvertUM(LavorazioneShared.VSettings.UM, vecchio.Y), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                        End If
                    End If
                Next
            Else
                ' With ActualWPassL.vds present, the layout is rebuilt by MultipleCut rather than
                ' shifted, and PreviousText is synced after the rebuild.
                UtenteHaFattoMultiplaL = True
                Call MultipleCut(Stazioni.Left)
                updDistX.PreviousText = updDistX.Text
                updDistY.PreviousText = updDistY.Text
            End If
            ' A Bilama outer tool allows only the Linear and LModeLLT modes; if the selected mode
            ' has just been disabled, Linear is selected.
            Dim A1 As Tools = LavorazioneShared.GetToolByCode(imgOutsideTool.ToolTip)
            If A1.Bilama Then
                AroundL.IsEnabled = False
                LinearL.IsEnabled = True
                LModeL.IsEnabled = False
                LModeLLT.IsEnabled = True
                BevelledL.IsEnabled = False
                If cboOutMode.Items(cboOutMode.SelectedIndex).isenabled = False Then
                    cboOutMode.SelectedItem = LinearL
                End If
            Else
                AroundL.IsEnabled = True
                LModeL.IsEnabled = True
                BevelledL.IsEnabled = True
                ' Other tools allow the L modes only with a 90 degree cutting angle, a single left
                ' passepartout, or LModeBevel.flg in the program folder. Otherwise a selected L
                ' mode falls back to Around before both are disabled. Example: a 45 degree tool
                ' with two passepartouts and no flag file loses both L modes.
                If A1.CuttingAngle = 90 Or LavorazioneShared.ListaPassLeft.Count = 1 Or File.Exists(My.Application.Info.DirectoryPath & "\LModeBevel.flg") Then
                    LModeL.IsEnabled = True
                    LModeLLT.IsEnabled = True
                Else
                    If cboOutMode.SelectedItem Is LModeL Or cboOutMode.SelectedItem Is LModeLLT Then
                        cboOutMode.SelectedItem = AroundL
                    End If
                    LModeL.IsEnabled = False
                    LModeLLT.IsEnabled = False
                End If
            End If
            ' MatDimension runs after both branches, so it sees either the shifted origins or the
            ' rebuilt multiple cut.
            MatDimension()
        End If
        ' F1 is tested outside the Return/Tab block; the Nothing check keeps a missing argument
        ' from being read.
        If (Not e Is Nothing AndAlso e.Key = Key.F1) Then OpenHelp(5)

    End Sub
    ''' <summary>
    ''' Runs for the spin buttons of the same two fields and always applies the change, because
    ''' there is no key to test.
    ''' </summary>
    Private Sub updDistX_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updDistX.ButtonClick, updDistY.ButtonClick
        ResetResume()
        If Not File.Exists(LavorazioneShared.PathSettings & "\ActualWPassL.vds") Then
            Dim vecchio As New Point(CDbl(updDistX.Text) - CDbl(updDistX.PreviousText), CDbl(updDistY.Text) - CDbl(updDistY.PreviousText))
            If vecchio.X <> 0 Or vecchio.Y <> 0 Then
                lstTagliSquadraSX.Clear()
            End If
            updDistX.PreviousText = updDistX.Text
            updDistY.PreviousText = updDistY.Text
            For Each wPass As WPassepartout In LavorazioneShared.ListaPassLeft
                wPass.Origin = New Point(wPass.Origin.X + vecchio.X, wPass.Origin.Y + vecchio.Y)
            Next
            For Each bars In canvasPP.Children
                If TypeOf bars Is Canvas Or (TypeOf bars Is Rectangle AndAlso CType(CType(bars, Rectangle).Stroke, SolidColorBrush).Color <> Colors.Blue) Then
                    If bars.tag = "L" Then
                        Canvas.SetLeft(bars, Canvas.GetLeft(bars) + Utility.XVideo(Utility.ConvertUM(LavorazioneShared.VSettings.UM, vecchio.X), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                        Canvas.SetTop(bars, Canvas.GetTop(bars) - Utility.YVideoTop(Utility.ConvertUM(LavorazioneShared.VSettings.UM, vecchio.Y), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                    End If
                End If
            Next
        Else
            UtenteHaFattoMultiplaL = True
            Call MultipleCut(Stazioni.Left)
            updDistX.PreviousText = updDistX.Text
            updDistY.PreviousText = updDistY.Text
        End If
        Dim A1 As Tools = LavorazioneShared.GetToolByCode(imgOutsideTool.ToolTip)
        If A1.Bilama Then
            AroundL.IsEnabled = False
            LinearL.IsEnabled = True
            LModeL.IsEnabled = False
            LModeLLT.IsEnabled = True
            BevelledL.IsEnabled = False
            If cboOutMode.Items(cboOutMode.SelectedIndex).isenabled = False Then
                cboOutMode.SelectedItem = LinearL
            End If
        Else
            AroundL.IsEnabled = True
            LModeL.IsEnabled = True
            BevelledL.IsEnabled = True
            If A1.CuttingAngle = 90 Or LavorazioneShared.ListaPassLeft.Count = 1 Or File.Exists(My.Application.Info.DirectoryPath & "\LModeBevel.flg") Then
                LModeL.IsEnabled = True
                LModeLLT.IsEnabled = True
            Else
                If cboOutMode.SelectedItem Is LModeL Or cboOutMode.SelectedItem Is LModeLLT Then
                    cboOutMode.SelectedItem = AroundL
                End If
                LModeL.IsEnabled = False
                LModeLLT.IsEnabled = False
            End If
        End If
        MatDimension()
    End Sub
#End Region

    ''' <summary>
    ''' Removes the left multiple cut, redraws the left station and hides cbxRifiloL. MatDimension
    ''' runs last so that it measures the cleared layout.
    ''' </summary>
    Private Sub cmdClearMulti_Click(sender As Object, e As RoutedEventArgs) Handles cmdClearMulti.Click
        Call clearMultipleCut(Stazioni.Left)
        Call RedrawAllPass(Stazioni.Left)
        cbxRifiloL.Visibility = Windows.Visibility.Hidden
        MatDimension()
    End Sub
#End Region

End Class
