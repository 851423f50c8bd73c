' Redraws the cutting-table preview of one station on canvasPP by swapping out that station's
' passepartout canvases and frames and rebuilding them from the shared lists in LavorazioneShared.
' Every shape is tagged "L" or "R" so a later redraw of the same station removes only its own
' shapes and leaves the other station's in place. Machine coordinates go to the screen through
' XVideo, YVideo and YVideoTop, scaled by the machine table size from ConvertUM("mm", ...). For
' the right station, origins are first mirrored against X_ZeroPezzoDX, and nested pieces then
' follow the pieces that contain them.
Imports VStudioWDLL
Imports VStudioClass
Imports System.Printing
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.Windows.Threading

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Both branches follow the same order: remove old shapes, call VerificaCongruenzaLayer, draw
    ''' the optional nesting outline, then add one canvas and one frame per passepartout and let
    ''' each PassElement draw into that canvas. FullBounds is not read here.
    ''' </summary>
    Private Sub RedrawNesting(Stazione As EnumClass.Stazioni, FullBounds As Rect)
        If Stazione = EnumClass.Stazioni.Left Then
            ' Matches are gathered first and removed in a second loop because removing items from
            ' canvasPP.Children while For Each walks it would invalidate the enumerator.
            Dim ElemToRemove As New List(Of UIElement)
            For Each e As UIElement In canvasPP.Children
                If TypeOf (e) Is Canvas AndAlso CType(e, Canvas).Tag = "L" Then
                    ElemToRemove.Add(e)
                End If
                If TypeOf (e) Is Rectangle AndAlso CType(e, Rectangle).Tag = "L" Then
                    ElemToRemove.Add(e)
                End If
            Next
            For Each e As UIElement In ElemToRemove
                canvasPP.Children.Remove(e)
            Next
            VerificaCongruenzaLayer()
            'DEBUG 26-11-2020  - Pass Code
            If IO.File.Exists(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt") Then
                ' The file holds a width and a height joined by a hyphen; for example "600-400"
                ' gives DimNesting(0)="600" and DimNesting(1)="400". Both strings are passed to
                ' XVideo and YVideoTop unconverted.
                Dim DimNesting() = Split(IO.File.ReadAllText(LavorazioneShared.PathSettings & "\DimNesting\LNest.txt"), "-")
                Dim GNestOrigin As New Rectangle
                GNestOrigin.Tag = "L"
                GNestOrigin.Width = XVideo(DimNesting(0), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                GNestOrigin.Height = YVideoTop(DimNesting(1), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                GNestOrigin.Fill = New SolidColorBrush(Colors.Transparent)
                GNestOrigin.Stroke = New SolidColorBrush(Colors.Blue)
                GNestOrigin.StrokeThickness = LavorazioneShared.PEN_SIZE
                canvasPP.Children.Add(GNestOrigin)
                ' The top comes from YVideo of the height, so the blue outline is placed from the
                ' table's Y zero up to that height. On the left station its X starts at table
                ' zero.
                Canvas.SetTop(GNestOrigin, YVideo(DimNesting(1), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                Canvas.SetLeft(GNestOrigin, XVideo(0, canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
            End If
            For Each p As WPassepartout In LavorazioneShared.ListaPassLeft
                Dim MyC As New Canvas
                p.MyCanvas = MyC
                MyC.Tag = "L"
                ' A blank or whitespace-only path shows "Untitled", and float mats get a suffix on
                ' whichever text was chosen.
                If p.Path.Trim <> "" Then
                    MyC.ToolTip = p.Path
                Else
                    MyC.ToolTip = "Untitled"
                End If
                If p.isFloat Then
                    MyC.ToolTip = MyC.ToolTip & " (Float Mat)"
                End If
                MyC.Background = New SolidColorBrush(Colors.DarkGray)
                ' Box pieces get a transparent background, so only the dashed frame added below
                ' marks them out.
                If p.isBox Then MyC.Background = New SolidColorBrush(Colors.Transparent)
                p.MyCanvas = MyC
                MyC.Width = XVideo(ConvertUM(p.UM, p.Width), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                MyC.Height = YVideoTop(ConvertUM(p.UM, p.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                Panel.SetZIndex(MyC, 1)
                canvasPP.Children.Add(MyC)
                Canvas.SetLeft(MyC, XVideo(ConvertUM(p.UM, p.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                ' YVideo gives the screen position of the piece's Y origin. Subtracting the
                ' piece's on-screen height from it gives the top edge, because WPF measures Top
                ' downward.
                Canvas.SetTop(MyC, YVideo(ConvertUM(p.UM, p.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(p.UM, p.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                Dim Frame As New Rectangle
                Frame.Tag = "L"
                ' The frame is not hit-testable, so mouse input and the tooltip reach the canvas
                ' under it even though the frame has the higher ZIndex.
                Frame.IsHitTestVisible = False
                ' The frame is one unit larger than the canvas in each direction, so its stroke
                ' still shows around the canvas's edge.
                Frame.Width = MyC.Width + 1
                Frame.Height = MyC.Height + 1
                Frame.Fill = New SolidColorBrush(Colors.Transparent)
                Frame.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                Frame.StrokeThickness = LavorazioneShared.PEN_SIZE
                If p.isBox Then
                    Frame.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim dc As New DoubleCollection
                    dc.Add(4)
                    dc.Add(4)
                    ' Dashes of 4 with gaps of 4, in multiples of StrokeThickness, set box
                    ' outlines apart from the solid frames of real pieces.
                    Frame.StrokeDashArray = dc
                End If

                canvasPP.Children.Add(Frame)
                Canvas.SetLeft(Frame, XVideo(ConvertUM(p.UM, p.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(Frame, YVideo(ConvertUM(p.UM, p.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(p.UM, p.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                ' ZIndex 2 puts the frame above the piece canvas, which uses 1.
                Panel.SetZIndex(Frame, 2)
                ' Elements draw into MyC using the piece's unconverted Width and Height, so they
                ' share the piece's own unit and local coordinates.
                For Each pel As PassElement In p.PassElements
                    pel.DrawForCut(MyC, p.Width, p.Height, p.isBox, False, Stazione)
                Next

            Next

        Else
            ' Same two-pass removal as the left station, limited to shapes tagged "R".
            Dim ElemToRemove As New List(Of UIElement)
            For Each e As UIElement In canvasPP.Children
                If TypeOf (e) Is Canvas AndAlso CType(e, Canvas).Tag = "R" Then
                    ElemToRemove.Add(e)
                End If
                If TypeOf (e) Is Rectangle AndAlso CType(e, Rectangle).Tag = "R" Then
                    ElemToRemove.Add(e)
                End If
            Next
            For Each e As UIElement In ElemToRemove
                canvasPP.Children.Remove(e)
            Next
            VerificaCongruenzaLayer()
            'DEBUG 26-11-2020  - Pass Code
            If IO.File.Exists(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt") Then
                Dim DimNesting() = Split(IO.File.ReadAllText(LavorazioneShared.PathSettings & "\DimNesting\RNest.txt"), "-")
                Dim GNestOrigin As New Rectangle
                GNestOrigin.Tag = "R"
                GNestOrigin.Width = XVideo(DimNesting(0), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                GNestOrigin.Height = YVideoTop(DimNesting(1), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                GNestOrigin.Fill = New SolidColorBrush(Colors.Transparent)
                GNestOrigin.Stroke = New SolidColorBrush(Colors.Blue)
                GNestOrigin.StrokeThickness = LavorazioneShared.PEN_SIZE
                canvasPP.Children.Add(GNestOrigin)
                Canvas.SetTop(GNestOrigin, YVideo(DimNesting(1), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                ' The right outline is right-aligned to the right-station zero: its left edge is
                ' X_ZeroPezzoDX minus the nesting width, so with a zero of 3000 and a width of 600
                ' it starts at 2400.
                Canvas.SetLeft(GNestOrigin, XVideo(ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX) - DimNesting(0), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
            End If
            ' Mode "N" sorts by CodNesting in ascending order, so every piece comes after the
            ' piece one nesting level above it. In the other mode, sorting by area and then
            ' calling Reverse leaves the largest pieces first.
            If LavorazioneShared.VSettings.NestingMode = "N" Then
                LavorazioneShared.ListaPassRight.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout)
                                                          Return ui1.CodNesting.CompareTo(ui2.CodNesting)
                                                      End Function)
            Else
                'DEBUG 15-02-2019 - Sort per Aria
                LavorazioneShared.ListaPassRight.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout)
                                                          Return (ui1.Width * ui1.Height).CompareTo(ui2.Width * ui2.Height)
                                                      End Function)
                LavorazioneShared.ListaPassRight.Reverse()

            End If

            ' Every unmoved origin is saved before the drawing loop changes Origin. The
            ' containment tests below compare a piece against the original position of another
            ' piece that may already have been moved.
            For Each p As WPassepartout In LavorazioneShared.ListaPassRight
                'DEBUG 15-02-2019 - Salvo l'origine originale
                p.OriginalOrigin = New Point(p.Origin.X, p.Origin.Y)
            Next


            For Each p As WPassepartout In LavorazioneShared.ListaPassRight
                Dim MyC As New Canvas
                p.MyCanvas = MyC
                MyC.Tag = "R"
                If p.Path.Trim <> "" Then
                    MyC.ToolTip = p.Path
                Else
                    MyC.ToolTip = "Untitled"
                End If
                If p.isFloat Then
                    MyC.ToolTip = MyC.ToolTip & " (Float Mat)"
                End If
                MyC.Background = New SolidColorBrush(Colors.DarkGray)
                If p.isBox Then MyC.Background = New SolidColorBrush(Colors.Transparent)
                p.MyCanvas = MyC
                MyC.Width = XVideo(ConvertUM(p.UM, p.Width), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                MyC.Height = YVideoTop(ConvertUM(p.UM, p.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                Panel.SetZIndex(MyC, 1)
                canvasPP.Children.Add(MyC)

                If LavorazioneShared.VSettings.NestingMode = "N" Then
                    ' A nested piece searches for a piece at the level above whose original
                    ' rectangle contains its own original origin. The first such piece wins, and
                    ' if none is found the Origin stays as loaded.
                    If p.CodNesting <> 0 Then
                        For Each NesPass As WPassepartout In LavorazioneShared.ListaPassRight
                            If NesPass.CodNesting = p.CodNesting - 1 Then
                                Dim r As New Rect(NesPass.OriginalOrigin.X, NesPass.OriginalOrigin.Y, NesPass.Width, NesPass.Height)

                                If r.Contains(p.OriginalOrigin) Then
                                    ' The piece moves in X by the same amount as its container,
                                    ' keeping its offset inside it; Y is unchanged. This uses the
                                    ' container's new Origin only if the container was already
                                    ' handled earlier in this loop.
                                    p.Origin = New Point(NesPass.Origin.X + (p.Origin.X - NesPass.OriginalOrigin.X), p.Origin.Y)
                                    Exit For
                                End If
                            End If
                        Next
                    Else
                        'Primo pezzo nesting
                        p.Origin = New Point(ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX) - p.Origin.X - p.Width, p.Origin.Y)
                    End If
                Else
                    'DEBUG 20-01-2020 - NESTING automatico impostazione vicinanza
                    'DEBUG 15-02-2019 - Pezzi attaccati a sinistra
                    Dim dist As Double = ConvertUM("mm", 0.3)
                    ' Nested pieces are handled the same way as in mode "N", but the list order
                    ' here comes from area, not from CodNesting.
                    If p.CodNesting <> 0 Then
                        For Each NesPass As WPassepartout In LavorazioneShared.ListaPassRight
                            If NesPass.CodNesting = p.CodNesting - 1 Then
                                Dim r As New Rect(NesPass.OriginalOrigin.X, NesPass.OriginalOrigin.Y, NesPass.Width, NesPass.Height)

                                If r.Contains(p.OriginalOrigin) Then
                                    p.Origin = New Point(NesPass.Origin.X + (p.Origin.X - NesPass.OriginalOrigin.X), p.Origin.Y)
                                    Exit For
                                End If
                            End If
                        Next
                    Else
                        'Primo pezzo nesting
                        If p.isBox = False Then
                            ' A top-level, non-box piece whose original origin lies inside another
                            ' top-level piece follows that piece instead of being mirrored on its
                            ' own.
                            Dim Attaccato As Boolean = False
                            For Each NesPass As WPassepartout In LavorazioneShared.ListaPassRight
                                If NesPass.CodNesting = 0 And Not NesPass Is p Then
                                    ' The rectangle's left and lower edges move in by dist while
                                    ' its right and upper edges stay put. A piece starting exactly
                                    ' on the other piece's left or lower edge, or less than dist
                                    ' inside it, does not attach. With an origin of (0,0) and a
                                    ' size of 500x400, X must be from 0.3 to 500.
                                    Dim r As New Rect(NesPass.OriginalOrigin.X + dist, NesPass.OriginalOrigin.Y + dist, NesPass.Width - dist, NesPass.Height - dist)
                                    If r.Contains(p.OriginalOrigin) Then
                                        p.Origin = New Point(NesPass.Origin.X + (p.Origin.X - NesPass.OriginalOrigin.X), p.Origin.Y)
                                        Attaccato = True
                                        Exit For
                                    End If
                                End If
                            Next
                            ' When no piece contains it, the piece is mirrored about
                            ' X_ZeroPezzoDX, as in mode "N".
                            If Attaccato = False Then
                                p.Origin = New Point(ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX) - p.Origin.X - p.Width, p.Origin.Y)
                            End If
                        Else
                            ' Box pieces never attach to another piece; they are always mirrored
                            ' on their own.
                            p.Origin = New Point(ConvertUM("mm", LavorazioneShared.Machine.X_ZeroPezzoDX) - p.Origin.X - p.Width, p.Origin.Y)

                        End If

                    End If


                End If

                ' Placement uses the Origin just computed, so the right-station canvas appears at
                ' the mirrored or attached position, not at the loaded one.
                Canvas.SetLeft(MyC, XVideo(ConvertUM(p.UM, p.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(MyC, YVideo(ConvertUM(p.UM, p.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(p.UM, p.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                Dim Frame As New Rectangle
                Frame.Tag = "R"
                ' The frame is built as on the left station: not hit-testable, one unit larger,
                ' dashed gray for boxes, and placed at the same computed position.
                Frame.IsHitTestVisible = False
                Frame.Width = MyC.Width + 1
                Frame.Height = MyC.Height + 1
                Frame.Fill = New SolidColorBrush(Colors.Transparent)
                Frame.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                Frame.StrokeThickness = LavorazioneShared.PEN_SIZE
                If p.isBox Then
                    Frame.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim dc As New DoubleCollection
                    dc.Add(4)
                    dc.Add(4)
                    Frame.StrokeDashArray = dc
                End If
                canvasPP.Children.Add(Frame)
                Canvas.SetLeft(Frame, XVideo(ConvertUM(p.UM, p.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(Frame, YVideo(ConvertUM(p.UM, p.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(p.UM, p.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                Panel.SetZIndex(Frame, 2)
                ' PassElement drawing is relative to MyC, so moving the canvas carries its
                ' elements without changing their coordinates.
                For Each pel As PassElement In p.PassElements
                    pel.DrawForCut(MyC, p.Width, p.Height, p.isBox, False, Stazione)
                Next

            Next

        End If

    End Sub


End Class
