' Redraws the passepartouts of one station on canvasPP from the shared left or right list, and
' maps F1 presses to numbered help topics. RedrawAllPass first calls LayerSettingsToList, then
' removes that station's old canvases and border rectangles, found by their "L" or "R" tag, and
' rebuilds one canvas plus one border per passepartout. Each element then draws itself into its
' canvas, every rectangle is raised to z-order 1000, and AggiornaVisibilitaTrimFirst runs last.
' The checkbox click handlers start this redraw for station 1 or 2, and the KeyDown handlers and
' help choose which help page opens.
Imports VStudioWDLL.DorvoNix.mdlPrincipale
Imports VStudioClass.EnumClass
Imports VStudioWDLL
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.ServiceModel

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Redraw max pesi"
    ''' <summary>
    ''' Only Stazione1 and Stazione2 have a drawing branch; with any other value nothing is removed
    ''' or drawn, but the z-order pass and AggiornaVisibilitaTrimFirst at the end still run.
    ''' </summary>
    Private Sub RedrawAllPass(stazione As VStudioClass.EnumClass.Stazioni)
        ' Called on every redraw, before any child is removed or added.
        LayerSettingsToList()
        If stazione = Stazioni.Stazione1 Then
            '####################################################
            'aggiorno la sola lista sinistra

            Dim TempList As New List(Of UIElement)
            ' Matches go into TempList and are removed in a second loop, because removing from
            ' canvasPP.Children while For Each walks it would throw InvalidOperationException.
            For Each Child As UIElement In canvasPP.Children
                If TypeOf Child Is Canvas AndAlso CType(Child, Canvas).Tag = "L" Then  'rimuovo il canvas
                    TempList.Add(Child)
                ElseIf TypeOf Child Is Rectangle AndAlso (CType(Child, Rectangle).Tag = "L" _
                        And CType(Child, Rectangle).Stroke.ToString <> Colors.Blue.ToString) Then 'rimuovo il rettangolo tranne quello manuale
                    TempList.Add(Child)
                End If
            Next
            For Each ChildToRemove As UIElement In TempList
                canvasPP.Children.Remove(ChildToRemove)
            Next
            ' Every pass gets a fresh canvas, and MyCanvas is pointed at it so later code reaches
            ' the drawn canvas through the pass itself.
            For Each PassL As WPassepartout In LavorazioneShared.ListaPassLeft
                Dim newCanvas As New Canvas()
                PassL.MyCanvas = newCanvas
                newCanvas.Tag = "L"
                ' A blank Path gives the tooltip "Untitled"; a float mat then has " (Float Mat)"
                ' appended, so it reads "Untitled (Float Mat)".
                If PassL.Path.Trim <> "" Then
                    newCanvas.ToolTip = PassL.Path
                Else
                    newCanvas.ToolTip = "Untitled"
                End If
                If PassL.isFloat Then newCanvas.ToolTip = newCanvas.ToolTip & " (Float Mat)"
                newCanvas.Background = New SolidColorBrush(Colors.DarkGray)
                ' Box passes get a transparent background here and a gray dashed border below, so
                ' they show only as an outline.
                If PassL.isBox Then newCanvas.Background = New SolidColorBrush(Colors.Transparent)
                PassL.MyCanvas = newCanvas
                ' Both the pass size and the machine size go through ConvertUM, the machine size
                ' starting from "mm", so the pass is scaled against the machine extent on
                ' canvasPP.
                newCanvas.Width = Utility.XVideo(Utility.ConvertUM(PassL.UM, PassL.Width), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                newCanvas.Height = Utility.YVideoTop(Utility.ConvertUM(PassL.UM, PassL.Height), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                Panel.SetZIndex(newCanvas, 1)
                canvasPP.Children.Add(newCanvas)
                Canvas.SetLeft(newCanvas, Utility.XVideo(Utility.ConvertUM(PassL.UM, PassL.Origin.X), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                ' The screen height is subtracted from the screen Y of the origin, so the canvas
                ' reaches upward from it; if YVideo gives 400 and YVideoTop gives 120, Top is 280
                ' and the canvas spans 280 to 400.
                Canvas.SetTop(newCanvas, Utility.YVideo(Utility.ConvertUM(PassL.UM, PassL.Origin.Y), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - Utility.YVideoTop(Utility.ConvertUM(PassL.UM, PassL.Height), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                ' The border is one unit wider and taller than the canvas and shares its Left and
                ' Top; with hit testing off, mouse input passes through it to the canvas below.
                Dim borderRectangle As New Rectangle
                borderRectangle.Tag = "L"
                borderRectangle.IsHitTestVisible = False
                borderRectangle.Width = newCanvas.Width + 1
                borderRectangle.Height = newCanvas.Height + 1
                borderRectangle.Fill = New SolidColorBrush(Colors.Transparent)
                borderRectangle.Stroke = New SolidColorBrush(Utility.Hex2RGB("#89000000"))
                borderRectangle.StrokeThickness = LavorazioneShared.PEN_SIZE
                If PassL.isBox Then
                    borderRectangle.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim dashedLine As New System.Windows.Media.DoubleCollection
                    dashedLine.Add(4)
                    dashedLine.Add(4)
                    ' A dash array of 4, 4 draws dashes and gaps of equal length, measured in
                    ' multiples of the stroke thickness.
                    borderRectangle.StrokeDashArray = dashedLine
                End If
                canvasPP.Children.Add(borderRectangle)
                Canvas.SetLeft(borderRectangle, Utility.XVideo(Utility.ConvertUM(PassL.UM, PassL.Origin.X), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(borderRectangle, Utility.YVideo(Utility.ConvertUM(PassL.UM, PassL.Origin.Y), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - Utility.YVideoTop(Utility.ConvertUM(PassL.UM, PassL.Height), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                ' This z-index 2 lasts only until the loop at the end of the method sets every
                ' rectangle to 1000.
                Panel.SetZIndex(borderRectangle, 2)
                For Each PElem As PassElement In PassL.PassElements
                    ' Elements get the pass Width and Height in the pass's own unit, not the
                    ' screen size; the False argument is passed the same way for both stations.
                    PElem.DrawForCut(newCanvas, PassL.Width, PassL.Height, PassL.isBox, False, Stazioni.Stazione1)
                Next
            Next


        End If
        ' A separate If rather than ElseIf, but the two station values exclude each other, so at
        ' most one branch runs per call.
        If stazione = Stazioni.Stazione2 Then
            '#########################################################
            'aggiorno la sola lista destra

            Dim TempList As New List(Of UIElement)
            For Each Child As UIElement In canvasPP.Children
                ' Mirrors the station 1 branch, using tag "R" and ListaPassRight, so the left
                ' side's elements are left as they are.
                If TypeOf Child Is Canvas AndAlso CType(Child, Canvas).Tag = "R" Then 'rimuovo il canvas
                    TempList.Add(Child)
                ElseIf TypeOf Child Is Rectangle AndAlso (CType(Child, Rectangle).Tag = "R" _
                    And CType(Child, Rectangle).Stroke.ToString <> Colors.Blue.ToString) Then 'rimuovo il rettangolo tranne quello manuale
                    TempList.Add(Child)
                End If
            Next
            For Each ChildToRemove As UIElement In TempList
                canvasPP.Children.Remove(ChildToRemove)
            Next
            For Each PassR As WPassepartout In LavorazioneShared.ListaPassRight
                Dim newCanvas As New Canvas()
                PassR.MyCanvas = newCanvas
                newCanvas.Tag = "R"
                If PassR.Path.Trim <> "" Then
                    newCanvas.ToolTip = PassR.Path
                Else
                    newCanvas.ToolTip = "Untitled"
                End If
                If PassR.isFloat Then newCanvas.ToolTip = newCanvas.ToolTip & " (Float Mat)"
                newCanvas.Background = New SolidColorBrush(Colors.DarkGray)
                If PassR.isBox Then newCanvas.Background = New SolidColorBrush(Colors.Transparent)
                PassR.MyCanvas = newCanvas
                newCanvas.Width = Utility.XVideo(Utility.ConvertUM(PassR.UM, PassR.Width), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                newCanvas.Height = Utility.YVideoTop(Utility.ConvertUM(PassR.UM, PassR.Height), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                Panel.SetZIndex(newCanvas, 1)
                canvasPP.Children.Add(newCanvas)
                Canvas.SetLeft(newCanvas, Utility.XVideo(Utility.ConvertUM(PassR.UM, PassR.Origin.X), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(newCanvas, Utility.YVideo(Utility.ConvertUM(PassR.UM, PassR.Origin.Y), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - Utility.YVideoTop(Utility.ConvertUM(PassR.UM, PassR.Height), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                Dim borderRectangle As New Rectangle
                borderRectangle.Tag = "R"
                borderRectangle.IsHitTestVisible = False
                borderRectangle.Width = newCanvas.Width + 1
                borderRectangle.Height = newCanvas.Height + 1
                borderRectangle.Fill = New SolidColorBrush(Colors.Transparent)
                borderRectangle.Stroke = New SolidColorBrush(Utility.Hex2RGB("#89000000"))
                borderRectangle.StrokeThickness = LavorazioneShared.PEN_SIZE
                If PassR.isBox Then
                    borderRectangle.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim dashedLine As New System.Windows.Media.DoubleCollection
                    dashedLine.Add(4)
                    dashedLine.Add(4)
                    borderRectangle.StrokeDashArray = dashedLine
                End If
                canvasPP.Children.Add(borderRectangle)
                Canvas.SetLeft(borderRectangle, Utility.XVideo(Utility.ConvertUM(PassR.UM, PassR.Origin.X), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(borderRectangle, Utility.YVideo(Utility.ConvertUM(PassR.UM, PassR.Origin.Y), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - Utility.YVideoTop(Utility.ConvertUM(PassR.UM, PassR.Height), canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
                Panel.SetZIndex(borderRectangle, 2)
                For Each PElem As PassElement In PassR.PassElements
                    PElem.DrawForCut(newCanvas, PassR.Width, PassR.Height, PassR.isBox, False, Stazioni.Stazione2)
                Next
            Next
        End If
        ' This covers every Rectangle on canvasPP, including the kept blue one and the other
        ' station's borders, so all borders sit above the pass canvases at z-index 1.
        For Each Child As UIElement In canvasPP.Children
            If TypeOf Child Is Rectangle Then   'devo riportare i rettangoli allo z-order 1000
                Panel.SetZIndex(Child, 1000)
            End If
        Next
        ' Runs after the new canvases exist, so it sees the redrawn state.
        AggiornaVisibilitaTrimFirst()

    End Sub
#End Region

    ''' <summary>
    ''' Any of the twelve station 1 checkboxes redraws only the left list.
    ''' </summary>
    Private Sub cbxEn11_Click_1(sender As Object, e As RoutedEventArgs) Handles cbxEn11.Click, cbxEn10.Click, cbxEn9.Click, cbxEn8.Click, cbxEn7.Click, cbxEn6.Click, cbxEn5.Click, cbxEn4.Click, cbxEn3.Click, cbxEn2.Click, cbxEn12.Click, cbxEn1.Click
        RedrawAllPass(Stazioni.Stazione1)
    End Sub
    ''' <summary>
    ''' The twelve "_2" checkboxes redraw only the right list.
    ''' </summary>
    Private Sub cbxEn12_2_Click(sender As Object, e As RoutedEventArgs) Handles cbxEn12_2.Click, cbxEn11_2.Click, cbxEn10_2.Click, cbxEn9_2.Click, cbxEn8_2.Click, cbxEn7_2.Click, cbxEn6_2.Click, cbxEn5_2.Click, cbxEn4_2.Click, cbxEn3_2.Click, cbxEn2_2.Click, cbxEn1_2.Click
        RedrawAllPass(Stazioni.Stazione2)
    End Sub
#Region "F1 KeyDown"
    ''' <summary>
    ''' With nothing focused, topic 8 opens if the message grid of TabItemMessLav is active,
    ''' otherwise topic 1.
    ''' </summary>
    Private Sub help()
        If System.Windows.Input.Keyboard.FocusedElement Is Nothing Then
            If IsActiveMessageGrid(TabItemMessLav) Then
                Lingua.OpenHelp(8)
            Else
                Lingua.OpenHelp(1)
            End If
            Exit Sub
        End If
        ' The check uses the runtime type name in upper case, so only controls of exactly TextBox
        ' or TabItem type stop the generic topic; a subclass with another name does not.
        If System.Windows.Input.Keyboard.FocusedElement.GetType().Name.ToString.ToUpper = "TEXTBOX" OrElse _
           System.Windows.Input.Keyboard.FocusedElement.GetType().Name.ToString.ToUpper = "TABITEM" Then Exit Sub
        ' Otherwise it makes the same 8-or-1 choice as in the case with nothing focused.
        If IsActiveMessageGrid(TabItemMessLav) Then
            Lingua.OpenHelp(8)
        Else
            Lingua.OpenHelp(1)
        End If
    End Sub
    ''' <summary>
    ''' Both station tabs map F1 to topic 3, the same topic as the txtL fields.
    ''' </summary>
    Private Sub TabItemStation1_KeyDown(sender As Object, e As KeyEventArgs) Handles TabItemStation1.KeyDown
        If e.Key = Key.F1 Then Lingua.OpenHelp(3)
    End Sub
    Private Sub TabItemStation2_KeyDown(sender As Object, e As KeyEventArgs) Handles TabItemStation2.KeyDown
        If e.Key = Key.F1 Then Lingua.OpenHelp(3)
    End Sub
    ''' <summary>
    ''' The two ext tabs share topic 5.
    ''' </summary>
    Private Sub TabItemRext_KeyDown(sender As Object, e As KeyEventArgs) Handles TabItemRext.KeyDown
        If e.Key = Key.F1 Then Lingua.OpenHelp(5)
    End Sub
    Private Sub TabItemLext_KeyDown(sender As Object, e As KeyEventArgs) Handles TabItemLext.KeyDown
        If e.Key = Key.F1 Then Lingua.OpenHelp(5)
    End Sub
    ''' <summary>
    ''' The two multi tabs share topic 6.
    ''' </summary>
    Private Sub TabItemLMulti_KeyDown(sender As Object, e As KeyEventArgs) Handles TabItemLMulti.KeyDown
        If e.Key = Key.F1 Then Lingua.OpenHelp(6)
    End Sub
    Private Sub TabItemRMulti_KeyDown(sender As Object, e As KeyEventArgs) Handles TabItemRMulti.KeyDown
        If e.Key = Key.F1 Then Lingua.OpenHelp(6)
    End Sub
    ''' <summary>
    ''' These up-down controls open topic 8, the same topic help picks when the message grid is
    ''' active.
    ''' </summary>
    Private Sub updMoltTempi_KeyDown(sender As Object, e As KeyEventArgs) Handles updMoltTempi.KeyDown
        If e.Key = Key.F1 Then Lingua.OpenHelp(8)
    End Sub
    Private Sub updPezziRedo_KeyDown(sender As Object, e As KeyEventArgs) Handles updPezziRedo.KeyDown
        If e.Key = Key.F1 Then Lingua.OpenHelp(8)
    End Sub
    ''' <summary>
    ''' All twelve txtL text boxes share one handler and open topic 3.
    ''' </summary>
    Private Sub txtL1_KeyDown(sender As Object, e As KeyEventArgs) Handles txtL1.KeyDown, txtL2.KeyDown, txtL3.KeyDown, txtL4.KeyDown, txtL5.KeyDown, txtL6.KeyDown, txtL7.KeyDown, txtL8.KeyDown, txtL9.KeyDown, txtL10.KeyDown, txtL11.KeyDown, txtL12.KeyDown
        If e.Key = Key.F1 Then Lingua.OpenHelp(3)
    End Sub
    Private Sub updRoxyOgni_KeyDown(sender As Object, e As KeyEventArgs) Handles updRoxyOgni.KeyDown
        If e.Key = Key.F1 Then Lingua.OpenHelp(8)
    End Sub
#End Region
End Class
