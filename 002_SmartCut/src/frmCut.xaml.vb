' Lays out repeated copies of one mat design across a board for the left or right station, draws
' them on canvasPP and rebuilds that station's piece list. MultipleCut reads board size, margins
' and spacing from the form's text boxes. It then calls DividiCartone or
' DividiCartoneSenzaRuotare, which fill LavorazioneShared.RisultatoOttimo with up to four blocks
' of columns and rows, and places one piece per grid cell until the optional piece limit is
' reached. The model piece lives in ActualWPassL.vds or ActualWPassR.vds: it is saved from the
' first listed piece when the file is absent and reloaded for every placed copy. Afterwards it
' calls RedrawAllPass and sets which outside-cut modes can be chosen for the current tool and
' piece count.
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports VStudioWDLL.cFunzioni.VB6
Imports VStudioWDLL
Imports VStudioClass
Imports System.Diagnostics.Process
Imports System.Globalization.NumberStyles
Imports System.IO
Imports System.Windows.Media
Imports PxlConverterWrap
Imports SmartCut.cPxlConverter

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' StazioneSX takes the left branch, with the *1 size boxes, updDistX/updDistY, ListaPassLeft
    ''' and elements tagged "L". Any other station value takes the right branch, with the *2 boxes,
    ''' updDistX1/updDistY1, ListaPassRight and tag "R". Text boxes are read with CDbl/CSng, so a
    ''' non-numeric entry throws. Nothing changes when a board side is zero, the list is empty, or
    ''' the layout finds no rows.
    ''' </summary>
    Private Sub MultipleCut(Stazione As EnumClass.Stazioni)
        ResetResume()

        If Stazione = VStudioClass.EnumClass.Stazioni.StazioneSX Then
            'Verifico se posso tagliare  e se cè del margine solo per il pezzo Sx
            If CDbl(updMatSizeX1.Text) > 0 And CDbl(updMatSizeY1.Text) > 0 And ListaPassLeft.Count > 0 Then
                ' And binds tighter than Or, so layout is refused when either board side is
                ' shorter than both piece sides. It goes ahead when each board side reaches at
                ' least the smaller piece side. Example: a 400x600 piece on a 500x350 board is
                ' refused, because 350 is below both 400 and 600. VB And/Or evaluate every
                ' operand.
                If Not (CDbl(updMatSizeX1.Text) < ListaPassLeft(0).Width And CDbl(updMatSizeX1.Text) < ListaPassLeft(0).Height Or CDbl(updMatSizeY1.Text) < ListaPassLeft(0).Width And CDbl(updMatSizeY1.Text) < ListaPassLeft(0).Height) Then
                    ' Nesting output files left from an earlier left-side layout are removed
                    ' before the new layout is made.
                    If File.Exists(PathSettings & "\DimNesting\LFaceDown.txt") Then File.Delete(PathSettings & "\DimNesting\LFaceDown.txt")
                    If File.Exists(PathSettings & "\DimNesting\LNest.txt") Then File.Delete(PathSettings & "\DimNesting\LNest.txt")
                    VerificaCongruenzaLayer()
                    ' The model file is written from the first listed piece only when it is
                    ' missing. An existing file is kept even if ListaPassLeft(0) now differs, and
                    ' every copy below is loaded from that file.
                    If Not File.Exists(PathSettings & "\ActualWPassL.vds") Then Salva(PathSettings & "\ActualWPassL.vds", ListaPassLeft.Item(0))
                    Dim ModelPass As WPassepartout = WPassepartout.LoadFromFile(PathSettings & "\ActualWPassL.vds")
                    ' IsChecked is a nullable Boolean. When it is Nothing, the comparison yields
                    ' Nothing, which If treats as False, so an indeterminate check box selects the
                    ' no-rotation branch. In both calls the two margin boxes fill the four margin
                    ' arguments in the order X, Y, Y, X.
                    If frmC.chkNotRotateL.IsChecked <> True Then
                        'dividi cartone
                        DividiCartone(CSng(updMatSizeX1.Text), CSng(updMatSizeY1.Text), ModelPass.Width, ModelPass.Height, CSng(updDistX.Text), CSng(updDistY.Text), CSng(updDistY.Text), CSng(updDistX.Text), CSng(updDistMulti1.Text), False)
                    Else
                        'dividi cartone SENZA ROTAZIONE
                        DividiCartoneSenzaRuotare(CSng(updMatSizeX1.Text), CSng(updMatSizeY1.Text), ModelPass.Width, ModelPass.Height, CSng(updDistX.Text), CSng(updDistY.Text), CSng(updDistY.Text), CSng(updDistX.Text), CSng(updDistMulti1.Text), False)
                    End If

                    ' The code reads RisultatoOttimo as follows: rows 0 to 3 are blocks, column 0
                    ' is the count along X, column 1 the count along Y, column 2 is 1 for a turned
                    ' block, and columns 3 and 4 are offsets subtracted from board width and
                    ' height. If every block has zero along Y, the old pieces and drawing remain.
                    If Not (LavorazioneShared.RisultatoOttimo(0, 1) = 0 And LavorazioneShared.RisultatoOttimo(1, 1) = 0 And LavorazioneShared.RisultatoOttimo(2, 1) = 0 And LavorazioneShared.RisultatoOttimo(3, 1) = 0) Then

                        'Pulisco la lista dei tagli precedentemente impostati (SOLO PER QUESTO LATO)
                        LavorazioneShared.lstTagliSquadraSX.Clear()
                        ' After this clear the list holds only the copies placed below.
                        ' ListaPassLeft(0) is gone from here on, so the model is read back from
                        ' its file.
                        ListaPassLeft.Clear()


                        ' Elements are collected first and removed afterwards, because removing
                        ' from Children inside the For Each would change the collection being
                        ' enumerated. Only Canvas and Rectangle elements tagged "L" are removed,
                        ' so the right station's drawing stays.
                        Dim lstRef As New List(Of UIElement)
                        'Pulisco dallo schermo tutto
                        For Each lbl As UIElement In canvasPP.Children
                            If TypeOf lbl Is System.Windows.Controls.Canvas = True Then
                                ' Tag is an Object compared late-bound as a string, so an element
                                ' with no tag does not match and is kept.
                                If CType(lbl, System.Windows.Controls.Canvas).Tag = "L" Then
                                    lstRef.Add(lbl)
                                End If
                            End If

                            If TypeOf lbl Is Rectangle = True Then
                                If CType(lbl, Rectangle).Tag = "L" Then
                                    lstRef.Add(lbl)
                                End If
                            End If
                        Next

                        For Each label As UIElement In lstRef
                            canvasPP.Children.Remove(label)
                        Next

                        'Work area
                        Dim testorect As New Rectangle
                        ' The work-area outline is tagged like the pieces, so the next call
                        ' removes it with them.
                        testorect.Tag = "L"
                        ' Board sizes are scaled to screen with the machine dimensions in mm as
                        ' full scale; one pixel is added, as for each piece outline.
                        testorect.Width = CDbl(updMatSizeX1.Text).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)) + 1
                        testorect.Height = CDbl(updMatSizeY1.Text).YVideoTop(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) + 1
                        testorect.Fill = New SolidColorBrush(Colors.Transparent)
                        testorect.Stroke = New SolidColorBrush(Colors.Blue)
                        testorect.StrokeThickness = LavorazioneShared.PEN_SIZE
                        canvasPP.Children.Add(testorect)
                        ' Only the top is set. Canvas.Left stays unset, which Canvas lays out as
                        ' 0, so the left work area starts at the canvas's left edge.
                        Canvas.SetTop(testorect, CDbl(updMatSizeY1.Text).YVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))


                        'PP
                        Dim R, i, EndPos As Integer

                        R = 0
                        EndPos = 1000000
                        ' EndPos caps the number of placed copies, with 1000000 used when the box
                        ' holds 0. Assigning the Double to an Integer rounds it, with halves going
                        ' to the even neighbour.
                        If CDbl(updNpezziMultL.Text) <> 0 Then EndPos = CDbl(updNpezziMultL.Text)

                        Dim k As Integer = 0
                        Do
                            ' The far X and Y edges of block k are the board size minus the
                            ' block's offsets; copies are packed from these edges toward zero.
                            Dim NuovoLeftLatoVideo As Double = CDbl(updMatSizeX1.Text) - LavorazioneShared.RisultatoOttimo(k, 3)
                            Dim NuovoTopLatoVideo As Double = CDbl(updMatSizeY1.Text) - LavorazioneShared.RisultatoOttimo(k, 4)

                            ' j and i count down, so left copies enter ListaPassLeft starting from
                            ' the cell with the smallest X and Y, moving outward. A block with a
                            ' zero count adds nothing, because For from 0 To 1 Step -1 never runs.
                            For j As Single = LavorazioneShared.RisultatoOttimo(k, 1) To 1 Step -1
                                For i = LavorazioneShared.RisultatoOttimo(k, 0) To 1 Step -1
                                    ' Once R reaches EndPos, the remaining cells are skipped, but
                                    ' the loops still run to their end.
                                    If R < EndPos Then
                                        ' Every copy is read again from the model file, then given
                                        ' its own canvas, origin and turn.
                                        Dim MyPass As WPassepartout = WPassepartout.LoadFromFile(PathSettings & "\ActualWPassL.vds")
                                        '------------------------------------------------------------------------------------------------------------------
                                        'FRONTE
                                        'disegna pp

                                        Dim PPObjA As New System.Windows.Controls.Canvas
                                        MyPass.MyCanvas = PPObjA

                                        PPObjA.Tag = "L"
                                        ' The tooltip shows the design path, or "Untitled" when
                                        ' the path is blank, with a suffix for float mats.
                                        If MyPass.Path.Trim <> "" Then PPObjA.ToolTip = MyPass.Path Else PPObjA.ToolTip = "Untitled"
                                        If MyPass.isFloat Then PPObjA.ToolTip &= " (Float Mat)"
                                        PPObjA.Background = New SolidColorBrush(Colors.DarkGray)
                                        ' Box designs get a transparent background here and a
                                        ' dashed gray outline below.
                                        If MyPass.isBox Then PPObjA.Background = New SolidColorBrush(Colors.Transparent)
                                        MyPass.MyCanvas = PPObjA

                                        ' ConvertUM brings the design's own unit to the scale
                                        ' XVideo expects, with the machine width in mm as the
                                        ' full-scale reference.
                                        PPObjA.Width = ConvertUM(MyPass.UM, MyPass.Width).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                                        PPObjA.Height = ConvertUM(MyPass.UM, MyPass.Height).YVideoTop(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                                        Panel.SetZIndex(PPObjA, 1)
                                        ' For a turned block the piece is rotated by -90 and a new
                                        ' canvas is built, so the canvas's size and contents are
                                        ' read after the turn. The canvas made before the turn is
                                        ' never added to canvasPP.
                                        If LavorazioneShared.RisultatoOttimo(k, 2) = 1 Then

                                            MyPass.Ruota(-90)
                                            MyPass.Rotate = True
                                            MyPass.RotationAngle = -90

                                            PPObjA = New System.Windows.Controls.Canvas
                                            MyPass.MyCanvas = PPObjA

                                            PPObjA.Tag = "L"
                                            If MyPass.Path.Trim <> "" Then PPObjA.ToolTip = MyPass.Path Else PPObjA.ToolTip = "Untitled"
                                            If MyPass.isFloat Then PPObjA.ToolTip &= " (Float Mat)"
                                            PPObjA.Background = New SolidColorBrush(Colors.DarkGray)
                                            If MyPass.isBox Then PPObjA.Background = New SolidColorBrush(Colors.Transparent)
                                            MyPass.MyCanvas = PPObjA
                                            PPObjA.Width = ConvertUM(MyPass.UM, MyPass.Width).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                                            PPObjA.Height = ConvertUM(MyPass.UM, MyPass.Height).YVideoTop(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                                            Panel.SetZIndex(PPObjA, 1)

                                        End If

                                        canvasPP.Children.Add(PPObjA)

                                        ' Origin is the near corner of cell (i, j): far edge minus
                                        ' i piece widths minus i-1 gaps. Example with board 1000,
                                        ' offset 10, width 300 and gap 5: i = 1 gives 990-300 =
                                        ' 690, i = 2 gives 990-600-5 = 385, and i = 3 gives 80.
                                        ' The block therefore spans 80 to 990.
                                        MyPass.Origin = New Point(NuovoLeftLatoVideo - i * MyPass.Width - (i - 1) * CDbl(updDistMulti1.Text), NuovoTopLatoVideo - j * MyPass.Height - (j - 1) * CDbl(updDistMulti1.Text))
                                        Canvas.SetLeft(PPObjA, ConvertUM(MyPass.UM, MyPass.Origin.X).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))

                                        ' The top is the mapped Origin.Y less the scaled piece
                                        ' height, the same formula used for the outline, so the
                                        ' canvas and its outline coincide.
                                        Canvas.SetTop(PPObjA, ConvertUM(MyPass.UM, MyPass.Origin.Y).YVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - ConvertUM(MyPass.UM, MyPass.Height).YVideoTop(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))


                                        'Disegna pp
                                        Dim PpObj As New Rectangle
                                        PpObj.Tag = "L"
                                        ' The outline ignores hit testing, so mouse input reaches
                                        ' the piece canvas under it. ZIndex 2 draws it above that
                                        ' canvas, which has ZIndex 1.
                                        PpObj.IsHitTestVisible = False
                                        ' The outline is one pixel larger than the canvas,
                                        ' matching the work-area outline.
                                        PpObj.Width = PPObjA.Width + 1
                                        PpObj.Height = PPObjA.Height + 1
                                        PpObj.Fill = New SolidColorBrush(Colors.Transparent)
                                        PpObj.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                                        PpObj.StrokeThickness = LavorazioneShared.PEN_SIZE
                                        If MyPass.isBox Then
                                            PpObj.Stroke = New SolidColorBrush(Colors.Gray)
                                            ' WPF reads a dash array in multiples of the stroke
                                            ' thickness, so this gives 4 on, 4 off.
                                            Dim myDashArrayCollection As New DoubleCollection
                                            myDashArrayCollection.Add(4)
                                            myDashArrayCollection.Add(4)
                                            PpObj.StrokeDashArray = myDashArrayCollection
                                        End If
                                        canvasPP.Children.Add(PpObj)
                                        Canvas.SetLeft(PpObj, ConvertUM(MyPass.UM, MyPass.Origin.X).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                                        Canvas.SetTop(PpObj, ConvertUM(MyPass.UM, MyPass.Origin.Y).YVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - ConvertUM(MyPass.UM, MyPass.Height).YVideoTop(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                                        Panel.SetZIndex(PpObj, 2)

                                        'Aggiunge elementi passepartout
                                        For Each pel As PassElement In MyPass.PassElements
                                            ' Each design element draws itself into the piece
                                            ' canvas from the piece's width and height after any
                                            ' turn.
                                            pel.Draw(PPObjA, MyPass.Width, MyPass.Height, False)
                                        Next 'pel

                                        ' Pieces are listed in placement order; R counts them
                                        ' against EndPos.
                                        ListaPassLeft.Add(MyPass)
                                        R += 1
                                    End If
                                Next
                            Next
                            ' k runs from 0 to 3, covering every row of RisultatoOttimo.
                            k += 1
                        Loop Until k > 3


                        ' Called only once ListaPassLeft holds the new copies, since it is given
                        ' nothing but the station.
                        RedrawAllPass(EnumClass.Stazioni.StazioneSX)

                        ' The trim check box shows only when the output mode index is neither 0
                        ' nor 4 and more than one copy was placed. This test reads
                        ' frmC.cboOutMode, while the tool rules below use cboOutMode.
                        If (frmC.cboOutMode.SelectedIndex <> 0 And frmC.cboOutMode.SelectedIndex <> 4) Then
                            If LavorazioneShared.ListaPassLeft.Count > 1 Then
                                cbxRifiloL.Visibility = Visibility.Visible
                            Else
                                cbxRifiloL.Visibility = Visibility.Hidden
                            End If
                        Else
                            cbxRifiloL.Visibility = Visibility.Hidden
                        End If


                        ' The piece-limit box is lowered to the number actually placed: 12 asked
                        ' on a board that fits 8 becomes 8. A box holding 0 is left alone.
                        If CDbl(updNpezziMultL.Text) > ListaPassLeft.Count Then updNpezziMultL.Text = LavorazioneShared.ListaPassLeft.Count

                        'Checking tool (outside)
                        Dim t As Tools = GetToolByCode(Me.imgOutsideTool.ToolTip)
                        ' A Bilama tool disables Around, LMode and Bevelled and enables Linear and
                        ' LModeLLT. If the currently selected combo item is now disabled
                        ' (late-bound IsEnabled), Linear is selected instead.
                        If t.Bilama = True Then
                            AroundL.IsEnabled = False
                            LinearL.IsEnabled = True
                            LModeL.IsEnabled = False
                            LModeLLT.IsEnabled = True
                            BevelledL.IsEnabled = False
                            If cboOutMode.Items(cboOutMode.SelectedIndex).isenabled = False Then cboOutMode.SelectedItem = LinearL
                        Else
                            AroundL.IsEnabled = True
                            LModeL.IsEnabled = True
                            BevelledL.IsEnabled = True
                            ' Otherwise the L modes stay enabled only for a 90 degree tool, a
                            ' single copy, or an LModeBevel.flg file in the application folder. Or
                            ' does not short-circuit, so all three are evaluated.
                            If t.CuttingAngle = 90 Or
                        LavorazioneShared.ListaPassLeft.Count = 1 Or
                        File.Exists(My.Application.Info.DirectoryPath & "\LModeBevel.flg") Then
                                LModeL.IsEnabled = True
                                LModeLLT.IsEnabled = True

                            Else
                                ' A selected L mode is moved to Around before the L items are
                                ' disabled, so the combo does not keep a disabled selection.
                                If cboOutMode.SelectedItem Is LModeL Or cboOutMode.SelectedItem Is LModeLLT Then cboOutMode.SelectedItem = AroundL
                                LModeL.IsEnabled = False
                                LModeLLT.IsEnabled = False
                            End If
                        End If

                    End If
                End If
            End If
        Else
            'Verifico se posso tagliare  e se cè del margine solo per il pezzo DX
            If CDbl(updMatSizeX2.Text) > 0 And CDbl(updMatSizeY2.Text) > 0 And ListaPassRight.Count > 0 Then
                ' The same size test as the left side, made against the first right-side piece.
                If Not (CDbl(updMatSizeX2.Text) < ListaPassRight(0).Width And CDbl(updMatSizeX2.Text) < ListaPassRight(0).Height Or CDbl(updMatSizeY2.Text) < ListaPassRight(0).Width And CDbl(updMatSizeY2.Text) < ListaPassRight(0).Height) Then
                    If File.Exists(PathSettings & "\DimNesting\RFaceDown.txt") Then File.Delete(PathSettings & "\DimNesting\RFaceDown.txt")
                    If File.Exists(PathSettings & "\DimNesting\RNest.txt") Then File.Delete(PathSettings & "\DimNesting\RNest.txt")
                    VerificaCongruenzaLayer()
                    ' The right station keeps its model in its own file, apart from the left one.
                    If Not File.Exists(PathSettings & "\ActualWPassR.vds") Then Salva(PathSettings & "\ActualWPassR.vds", ListaPassRight.Item(0))
                    Dim ModelPass As WPassepartout = WPassepartout.LoadFromFile(PathSettings & "\ActualWPassR.vds")

                    ' As on the left, an indeterminate check box selects the no-rotation branch.
                    If frmC.chkNotRotateR.IsChecked <> True Then
                        'dividi cartone
                        DividiCartone(CSng(updMatSizeX2.Text), CSng(updMatSizeY2.Text), ModelPass.Width, ModelPass.Height, CSng(updDistX1.Text), CSng(updDistY1.Text), CSng(updDistY1.Text), CSng(updDistX1.Text), CSng(updDistMulti2.Text), False)
                    Else
                        'dividi cartone SENZA ROTAZIONE
                        DividiCartoneSenzaRuotare(CSng(updMatSizeX2.Text), CSng(updMatSizeY2.Text), ModelPass.Width, ModelPass.Height, CSng(updDistX1.Text), CSng(updDistY1.Text), CSng(updDistY1.Text), CSng(updDistX1.Text), CSng(updDistMulti2.Text), False)
                    End If

                    ' If no block has rows, the right-side pieces and drawing stay as they were.
                    If Not (LavorazioneShared.RisultatoOttimo(0, 1) = 0 And LavorazioneShared.RisultatoOttimo(1, 1) = 0 And LavorazioneShared.RisultatoOttimo(2, 1) = 0 And LavorazioneShared.RisultatoOttimo(3, 1) = 0) Then

                        'Pulisco la lista dei tagli precedentemente impostati (SOLO PER QUESTO LATO)
                        LavorazioneShared.lstTagliSquadraDX.Clear()
                        ListaPassRight.Clear()

                        ' Only elements tagged "R" are collected and removed, leaving the left
                        ' station's drawing in place.
                        Dim lstRef As New List(Of UIElement)

                        'Pulisco dallo schermo tutto
                        For Each lbl As UIElement In canvasPP.Children
                            If TypeOf lbl Is System.Windows.Controls.Canvas = True Then
                                If CType(lbl, System.Windows.Controls.Canvas).Tag = "R" Then
                                    lstRef.Add(lbl)
                                End If
                            End If

                            If TypeOf lbl Is Rectangle = True Then
                                If CType(lbl, Rectangle).Tag = "R" Then
                                    lstRef.Add(lbl)
                                End If
                            End If
                        Next

                        For Each label As UIElement In lstRef
                            canvasPP.Children.Remove(label)
                        Next

                        'Work area
                        Dim testorect As New Rectangle
                        testorect.Tag = "R"
                        testorect.Width = CDbl(updMatSizeX2.Text).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)) + 1
                        testorect.Height = CDbl(updMatSizeY2.Text).YVideoTop(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) + 1
                        testorect.Fill = New SolidColorBrush(Colors.Transparent)
                        testorect.Stroke = New SolidColorBrush(Colors.Blue)
                        testorect.StrokeThickness = LavorazioneShared.PEN_SIZE
                        canvasPP.Children.Add(testorect)
                        Canvas.SetTop(testorect, CDbl(updMatSizeY2.Text).YVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                        ' The right work area is anchored at the machine's right-side zero. Its
                        ' left edge is X_ZeroPezzoDX in mm minus the board width, so the board's
                        ' far X edge lies on that zero.
                        Canvas.SetLeft(testorect, (ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX) - CDbl(updMatSizeX2.Text)).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))

                        'minus
                        For eIndex As Integer = 0 To 3
                            ' Blocks with no columns or no rows keep their offset.
                            If LavorazioneShared.RisultatoOttimo(eIndex, 1) > 0 And LavorazioneShared.RisultatoOttimo(eIndex, 0) > 0 Then
                                Dim myLength As Single
                                If LavorazioneShared.RisultatoOttimo(eIndex, 2) = 0 Then
                                    myLength = LavorazioneShared.RisultatoOttimo(eIndex, 3) + LavorazioneShared.RisultatoOttimo(eIndex, 0) * ModelPass.Width + (LavorazioneShared.RisultatoOttimo(eIndex, 0) - 1) * CDbl(updDistMulti2.Text)
                                Else
                                    myLength = LavorazioneShared.RisultatoOttimo(eIndex, 3) + LavorazioneShared.RisultatoOttimo(eIndex, 0) * ModelPass.Height + (LavorazioneShared.RisultatoOttimo(eIndex, 0) - 1) * CDbl(updDistMulti2.Text)
                                End If
                                LavorazioneShared.RisultatoOttimo(eIndex, 3) = CDbl(updMatSizeX2.Text) - myLength
                            End If
                        Next

                        'PP
                        Dim R, EndPos As Integer

                        R = 0
                        EndPos = 1000000
                        If CDbl(updNpezziMultR.Text) <> 0 Then EndPos = CDbl(updNpezziMultR.Text)

                        Dim k As Integer = 0
                        Do
                            ' Continuing the example, the far edge is 1000-80 = 920, so the block
                            ' runs from 10 to 920. The margin kept is the same as on the left side
                            ' but measured from the opposite edge.
                            Dim NuovoLeftLatoVideo As Double = CDbl(updMatSizeX2.Text) - LavorazioneShared.RisultatoOttimo(k, 3)
                            Dim NuovoTopLatoVideo As Double = CDbl(updMatSizeY2.Text) - LavorazioneShared.RisultatoOttimo(k, 4)

                            For j As Single = LavorazioneShared.RisultatoOttimo(k, 1) To 1 Step -1
                                ' i counts up here, unlike the left side, so right copies are
                                ' listed starting from the copy nearest the block's far X edge and
                                ' moving toward the board's left edge.
                                For i As Single = 1 To LavorazioneShared.RisultatoOttimo(k, 0)
                                    If R < EndPos Then
                                        ' This name differs from the one saved above only in
                                        ' letter case; Windows paths ignore case, so it resolves
                                        ' to the same model file.
                                        Dim MyPass As WPassepartout = WPassepartout.LoadFromFile(PathSettings & "\ActualWPassr.vds")
                                        ''------------------------------------------------------------------------------------------------------------------
                                        ''FRONTE
                                        'disegna pp

                                        Dim PPObjR = New System.Windows.Controls.Canvas
                                        MyPass.MyCanvas = PPObjR

                                        PPObjR.Tag = "R"

                                        If MyPass.Path.Trim <> "" Then PPObjR.ToolTip = MyPass.Path Else PPObjR.ToolTip = "Untitled"
                                        If MyPass.isFloat Then PPObjR.ToolTip &= " (Float Mat)"
                                        PPObjR.Background = New SolidColorBrush(Colors.DarkGray)
                                        If MyPass.isBox Then PPObjR.Background = New SolidColorBrush(Colors.Transparent)
                                        MyPass.MyCanvas = PPObjR

                                        PPObjR.Width = ConvertUM(MyPass.UM, MyPass.Width).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                                        PPObjR.Height = ConvertUM(MyPass.UM, MyPass.Height).YVideoTop(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                                        Panel.SetZIndex(PPObjR, 1)

                                        ' The turn is handled as on the left side; here Rotate and
                                        ' RotationAngle are set after the new canvas is built.
                                        If LavorazioneShared.RisultatoOttimo(k, 2) = 1 Then
                                            MyPass.Ruota(-90)

                                            PPObjR = New System.Windows.Controls.Canvas
                                            MyPass.MyCanvas = PPObjR

                                            PPObjR.Tag = "R"
                                            If MyPass.Path.Trim <> "" Then PPObjR.ToolTip = MyPass.Path Else PPObjR.ToolTip = "Untitled"
                                            If MyPass.isFloat Then PPObjR.ToolTip &= " (Float Mat)"


                                            PPObjR.Background = New SolidColorBrush(Colors.DarkGray)
                                            If MyPass.isBox Then PPObjR.Background = New SolidColorBrush(Colors.Transparent)
                                            MyPass.MyCanvas = PPObjR
                                            PPObjR.Width = ConvertUM(MyPass.UM, MyPass.Width).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                                            PPObjR.Height = ConvertUM(MyPass.UM, MyPass.Height).YVideoTop(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                                            Panel.SetZIndex(PPObjR, 1)
                                            MyPass.Rotate = True
                                            MyPass.RotationAngle = -90
                                        End If

                                        canvasPP.Children.Add(PPObjR)
                                        'disegna pp
                                        MyPass.Origin = New Point(ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX) - CDbl(updMatSizeX2.Text) + NuovoLeftLatoVideo - i * MyPass.Width - (i - 1) * CDbl(updDistMulti2.Text), NuovoTopLatoVideo - j * MyPass.Height - (j - 1) * CDbl(updDistMulti2.Text))
                                        Canvas.SetLeft(PPObjR, ConvertUM(MyPass.UM, MyPass.Origin.X).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                                        Canvas.SetTop(PPObjR, ConvertUM(MyPass.UM, MyPass.Origin.Y).YVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - ConvertUM(MyPass.UM, MyPass.Height).YVideoTop(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))


                                        'Disegna pp
                                        Dim PpObj As New Rectangle
                                        PpObj.Tag = "R"
                                        PpObj.IsHitTestVisible = False
                                        PpObj.Width = PPObjR.Width + 1
                                        PpObj.Height = PPObjR.Height + 1
                                        PpObj.Fill = New SolidColorBrush(Colors.Transparent)
                                        PpObj.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                                        PpObj.StrokeThickness = LavorazioneShared.PEN_SIZE
                                        If MyPass.isBox = True Then
                                            PpObj.Stroke = New SolidColorBrush(Colors.Gray)
                                            Dim myDashArrayCollection As New DoubleCollection
                                            myDashArrayCollection.Add(4)
                                            myDashArrayCollection.Add(4)
                                            PpObj.StrokeDashArray = myDashArrayCollection
                                        End If
                                        canvasPP.Children.Add(PpObj)
                                        Canvas.SetLeft(PpObj, ConvertUM(MyPass.UM, MyPass.Origin.X).XVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                                        Canvas.SetTop(PpObj, ConvertUM(MyPass.UM, MyPass.Origin.Y).YVideo(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - ConvertUM(MyPass.UM, MyPass.Height).YVideoTop(canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                                        Panel.SetZIndex(PpObj, 2)

                                        'Aggiunge elementi passepartout
                                        For Each pel As PassElement In MyPass.PassElements
                                            pel.Draw(PPObjR, MyPass.Width, MyPass.Height, False)
                                        Next 'pel

                                        ' Right pieces are listed in placement order; R counts
                                        ' them against EndPos.
                                        ListaPassRight.Add(MyPass)

                                        R += 1
                                    End If
                                Next
                            Next
                            k += 1
                        Loop Until k > 3

                        ' Called only once ListaPassRight holds the new copies.
                        RedrawAllPass(EnumClass.Stazioni.StazioneDX)

                        ' The right piece-limit box is lowered to the number placed; a box holding
                        ' 0 is left alone.
                        If CDbl(updNpezziMultR.Text) > ListaPassRight.Count Then updNpezziMultR.Text = LavorazioneShared.ListaPassRight.Count

                        ' The right trim box follows the same rule as the left, read from
                        ' frmC.cboOutMode1.
                        If (frmC.cboOutMode1.SelectedIndex <> 0 And frmC.cboOutMode1.SelectedIndex <> 4) Then
                            If LavorazioneShared.ListaPassRight.Count > 1 Then
                                cbxRifiloR.Visibility = Visibility.Visible
                            Else
                                cbxRifiloR.Visibility = Visibility.Hidden
                            End If
                        Else
                            cbxRifiloR.Visibility = Visibility.Hidden
                        End If


                        'Checking tool (outside)
                        Dim t As Tools = GetToolByCode(Me.imgOutsideTool1.ToolTip)
                        ' The right items follow the same Bilama rules, falling back to LinearR.
                        If t.Bilama = True Then
                            AroundR.IsEnabled = False
                            LinearR.IsEnabled = True
                            LModeR.IsEnabled = False
                            LModeRLT.IsEnabled = True
                            BevelledR.IsEnabled = False
                            If cboOutMode1.Items(cboOutMode1.SelectedIndex).isenabled = False Then cboOutMode1.SelectedItem = LinearR
                        Else
                            AroundR.IsEnabled = True
                            LModeR.IsEnabled = True
                            BevelledR.IsEnabled = True
                            ' The same three conditions keep the right L modes enabled.
                            If t.CuttingAngle = 90 Or
                        LavorazioneShared.ListaPassRight.Count = 1 Or
                        File.Exists(My.Application.Info.DirectoryPath & "\LModeBevel.flg") Then
                                LModeR.IsEnabled = True
                                LModeRLT.IsEnabled = True
                            Else
                                ' A selected right L mode is moved to AroundR before the L items
                                ' are disabled.
                                If cboOutMode1.SelectedItem Is LModeR Or cboOutMode1.SelectedItem Is LModeRLT Then cboOutMode1.SelectedItem = AroundR
                                LModeR.IsEnabled = False
                                LModeRLT.IsEnabled = False
                            End If
                        End If

                    End If

                End If
            End If
        End If

    End Sub

End Class
