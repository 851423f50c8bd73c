' Restores a saved layout for one side of the cutting table and redraws it on the canvasPP
' preview. clearMultipleCut runs only when that side's .vds file exists in PathSettings. It
' removes that side's shapes and list entries, loads a WPassepartout from the file, and draws it
' as a canvas with an outline rectangle over it. It then deletes the file, so a second call with
' the same station does nothing. Shared state is the LavorazioneShared lists and the tag "L" or
' "R" that marks which drawn elements belong to each side.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Xaml
Imports MyTextBox
Imports SharpVectors.Converters
Imports SharpVectors.Renderers
Imports SharpVectors.Renderers.Wpf
Imports System.Windows.Interop
Imports SmartCut.Macchina_I_O
Imports VStudioWDLL
Imports System.Windows.Threading
Imports Brushes = System.Windows.Media.Brushes
Imports Point = System.Windows.Point
Imports VStudioClass

Partial Class frmCutting
    Inherits Window
    Implements System.Windows.Markup.IComponentConnector


    ''' <summary>
    ''' Any station other than SX takes the right-hand branch, which mirrors the left one except for
    ''' how the origin is computed.
    ''' </summary>
    Private Sub clearMultipleCut(ByVal stazione As EnumClass.Stazioni)
        If stazione = EnumClass.Stazioni.SX Then
            ' The existence of this file is the only trigger; without it the left side is left
            ' untouched, including UtenteHaFattoMultiplaL.
            If System.IO.File.Exists(LavorazioneShared.PathSettings & "\ActualWPassL.vds") Then
                UtenteHaFattoMultiplaL = False

                LavorazioneShared.lstTagliSquadraSX.Clear()
                LavorazioneShared.ListaPassLeft.Clear()
                ' Matches are collected first and removed afterwards, because removing from
                ' Children inside the For Each would invalidate the enumerator and throw.
                Dim elementstoRemove As New List(Of System.Windows.UIElement)
                For Each element As System.Windows.UIElement In canvasPP.Children
                    ' Only Canvas and Rectangle children tagged "L" are removed; other shapes and
                    ' right-side elements stay on canvasPP.
                    If TypeOf element Is System.Windows.Controls.Canvas AndAlso CType(element, System.Windows.Controls.Canvas).Tag = "L" Then
                        elementstoRemove.Add(element)
                    End If
                    If TypeOf element Is Rectangle AndAlso CType(element, System.Windows.Shapes.Rectangle).Tag = "L" Then
                        elementstoRemove.Add(element)
                    End If
                Next
                For Each element In elementstoRemove
                    canvasPP.Children.Remove(element)
                Next
                Dim WPass As WPassepartout = WPassepartout.LoadFromFile(LavorazioneShared.PathSettings & "\ActualWPassL.vds")

                Dim myChild As New Canvas
                WPass.MyCanvas = myChild
                myChild.Tag = "L"
                If WPass.Path.Trim <> "" Then
                    myChild.ToolTip = WPass.Path
                Else
                    myChild.ToolTip = "Untitled"
                End If
                ' The float suffix is appended after the path or "Untitled" has been chosen, so it
                ' decorates either one.
                If WPass.isFloat Then myChild.ToolTip = myChild.ToolTip & " (Float Mat)"
                myChild.Background = New SolidColorBrush(Colors.DarkGray)
                ' Box layouts get a transparent background, so only the dashed outline set further
                ' down marks them.
                If WPass.isBox Then myChild.Background = New SolidColorBrush(Colors.Transparent)
                WPass.MyCanvas = myChild
                ' The size is scaled to screen pixels from the layout's own unit, relative to the
                ' machine dimension, so the preview keeps the table's proportions.
                myChild.Width = XVideo(ConvertUM(WPass.UM, WPass.Width), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                myChild.Height = YVideoTop(ConvertUM(WPass.UM, WPass.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                ' Z-index 1 keeps the content canvas under the outline rectangle, which gets
                ' z-index 2.
                System.Windows.Controls.Panel.SetZIndex(myChild, 1)
                canvasPP.Children.Add(myChild)
                ' The text box values are converted to Double implicitly; non-numeric text makes
                ' this line throw before anything is drawn.
                WPass.Origin = New System.Windows.Point(updDistX.Text, updDistY.Text)
                System.Windows.Controls.Canvas.SetLeft(myChild, XVideo(ConvertUM(WPass.UM, WPass.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                ' The top is the origin's screen Y minus the screen height, so the origin is the
                ' bottom-left corner. For example, YVideo 300 and YVideoTop 80 give Top = 220.
                System.Windows.Controls.Canvas.SetTop(myChild, YVideo(ConvertUM(WPass.UM, WPass.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) _
                - YVideoTop(ConvertUM(WPass.UM, WPass.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                Dim myChild2 As New Rectangle
                myChild2.Tag = "L"
                ' Hit testing is off so mouse events and the tooltip reach the canvas underneath.
                myChild2.IsHitTestVisible = False
                ' The extra pixel lets the stroke enclose the canvas edges rather than sit inside
                ' them.
                myChild2.Width = myChild.Width + 1
                myChild2.Height = myChild.Height + 1
                myChild2.Fill = New SolidColorBrush(Colors.Transparent)
                myChild2.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))

                myChild2.StrokeThickness = LavorazioneShared.PEN_SIZE
                ' The dash array 4,4 is in multiples of StrokeThickness, giving equal dashes and
                ' gaps.
                If WPass.isBox Then
                    myChild2.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim myCol = New System.Windows.Media.DoubleCollection()
                    myCol.Add(4)
                    myCol.Add(4)
                    myChild2.StrokeDashArray = myCol
                End If
                canvasPP.Children.Add(myChild2)
                ' The outline uses exactly the same Left/Top formula as the canvas, so the two
                ' stay aligned.
                System.Windows.Controls.Canvas.SetLeft(myChild2, XVideo(ConvertUM(WPass.UM, WPass.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                System.Windows.Controls.Canvas.SetTop(myChild2, YVideo(ConvertUM(WPass.UM, WPass.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) _
                - YVideoTop(ConvertUM(WPass.UM, WPass.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                System.Windows.Controls.Panel.SetZIndex(myChild2, 2)
                ' Each element draws itself into the content canvas using the layout's width and
                ' height in its own unit, not in screen pixels.
                For Each pe As PassElement In WPass.PassElements
                    pe.Draw(myChild, WPass.Width, WPass.Height, False)
                Next

                ' The list was cleared above, so after this it holds only the restored layout.
                LavorazioneShared.ListaPassLeft.Add(WPass)
                ' Deleting the file makes the restore one-shot.
                System.IO.File.Delete(LavorazioneShared.PathSettings & "\ActualWPassL.vds")

                ' The size, spacing and piece-count fields are zeroed so the multiple-cut inputs
                ' start empty after the restore.
                updMatSizeX1.Text = 0
                updMatSizeY1.Text = 0

                updDistMulti1.Text = 0
                updNpezziMultL.Text = 0

            End If

        Else
            ' Unlike the left branch, the right flag is reset before the file check, so it becomes
            ' False even when nothing is restored.
            UtenteHaFattoMultiplaR = False

            If System.IO.File.Exists(LavorazioneShared.PathSettings & "\ActualWPassR.vds") Then
                LavorazioneShared.lstTagliSquadraDX.Clear()
                LavorazioneShared.ListaPassRight.Clear()
                Dim elementstoRemove As New List(Of System.Windows.UIElement)
                For Each element As System.Windows.UIElement In canvasPP.Children
                    ' Only elements tagged "R" are removed, leaving the left-side drawing intact.
                    If TypeOf element Is System.Windows.Controls.Canvas AndAlso CType(element, System.Windows.Controls.Canvas).Tag = "R" Then
                        elementstoRemove.Add(element)
                    End If
                    If TypeOf element Is Rectangle AndAlso CType(element, System.Windows.Shapes.Rectangle).Tag = "R" Then
                        elementstoRemove.Add(element)
                    End If
                Next
                For Each element In elementstoRemove
                    canvasPP.Children.Remove(element)
                Next
                Dim WPass As WPassepartout = WPassepartout.LoadFromFile(LavorazioneShared.PathSettings & "\ActualWPassR.vds")

                Dim myChild As New Canvas
                WPass.MyCanvas = myChild
                myChild.Tag = "R"
                If WPass.Path.Trim <> "" Then
                    myChild.ToolTip = WPass.Path
                Else
                    myChild.ToolTip = "Untitled"
                End If
                If WPass.isFloat Then myChild.ToolTip = myChild.ToolTip & " (Float Mat)"
                myChild.Background = New SolidColorBrush(Colors.DarkGray)
                If WPass.isBox Then myChild.Background = New SolidColorBrush(Colors.Transparent)
                WPass.MyCanvas = myChild
                ' Same scaling as the left side, so the right layout's screen size follows the
                ' same rules.
                myChild.Width = XVideo(ConvertUM(WPass.UM, WPass.Width), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                myChild.Height = YVideoTop(ConvertUM(WPass.UM, WPass.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                System.Windows.Controls.Panel.SetZIndex(myChild, 1)

                canvasPP.Children.Add(myChild)
                ' The right layout is measured back from the machine's right-hand zero rather than
                ' from the left edge.
                Dim WmatR As Double = LavorazioneShared.Machine.X_ZeroPezzoDX
                ' X = right zero converted into the layout's unit, minus the layout width, minus
                ' the typed offset. For example, 3000 / 1 − 800 − 50 gives 2150, so the right edge
                ' sits at 2950, 50 units in from the zero. Y comes straight from updDistY1.
                WPass.Origin = New System.Windows.Point(WmatR / ConvertUM(WPass.UM, LavorazioneShared.VSettings.ConvertFactor) - WPass.Width - updDistX1.Text, updDistY1.Text)
                System.Windows.Controls.Canvas.SetLeft(myChild, XVideo(ConvertUM(WPass.UM, WPass.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                System.Windows.Controls.Canvas.SetTop(myChild, YVideo(ConvertUM(WPass.UM, WPass.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) _
                - YVideoTop(ConvertUM(WPass.UM, WPass.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                Dim myChild2 As New System.Windows.Shapes.Rectangle
                myChild2.Tag = "R"
                myChild2.IsHitTestVisible = False
                myChild2.Width = myChild.Width + 1
                myChild2.Height = myChild.Height + 1
                myChild2.Fill = New SolidColorBrush(Colors.Transparent)
                myChild2.Stroke = New SolidColorBrush(Hex2RGB("#89000000"))
                ' The outline uses the shared pen size, the same as on the left side.
                myChild2.StrokeThickness = LavorazioneShared.PEN_SIZE
                If WPass.isBox Then
                    myChild2.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim myCol = New System.Windows.Media.DoubleCollection()
                    myCol.Add(4)
                    myCol.Add(4)
                    myChild2.StrokeDashArray = myCol
                End If
                canvasPP.Children.Add(myChild2)
                System.Windows.Controls.Canvas.SetLeft(myChild2, XVideo(ConvertUM(WPass.UM, WPass.Origin.X), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                System.Windows.Controls.Canvas.SetTop(myChild2, YVideo(ConvertUM(WPass.UM, WPass.Origin.Y), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) _
                - YVideoTop(ConvertUM(WPass.UM, WPass.Height), canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                System.Windows.Controls.Panel.SetZIndex(myChild2, 2)
                ' Drawing happens after the canvas is added and positioned, as in the left branch.
                For Each pe As PassElement In WPass.PassElements
                    pe.Draw(myChild, WPass.Width, WPass.Height, False)
                Next

                ' The restored layout becomes the only entry in the right-side list.
                LavorazioneShared.ListaPassRight.Add(WPass)
                ' The file is removed so the right side is not restored twice.
                System.IO.File.Delete(LavorazioneShared.PathSettings & "\ActualWPassR.vds")

                ' The right-side inputs are zeroed just as the left ones are.
                updMatSizeX2.Text = 0
                updMatSizeY2.Text = 0

                updDistMulti2.Text = 0
                updNpezziMultR.Text = 0
            End If


        End If
    End Sub


End Class
