' Builds two new pass elements from the "TL" geometry of the first selected element's template,
' then removes the selection and resizes. The thickness read from updCornerStrip offsets every
' computed point. For P014 templates the start sits lower by that thickness and the end inset is
' one thickness rather than two. The first element reuses the template path, with a lead-in and a
' closing line, and the cut tool. The second is a new outer path with a default-outside tool.
Imports System
Imports System.Collections.Generic
Imports System.IO.Compression
Imports System.Printing
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Windows.Markup
Imports System.Windows.Data.Binding
Imports System.Windows.Controls
Imports System.Timers
Imports Microsoft.Win32
Imports _0_WPFLibrary
Imports System.Windows.Threading
Imports System.Data
Imports pco
Imports MyTextBox
Imports VStudioClass
Imports SharpVectors.Renderers
Imports SharpVectors.Renderers.Wpf
Imports SharpVectors.Dom
Imports SharpVectors.Converters.Settings
Imports SharpVectors.Rendering
Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub cmdCornerSample_Click(sender As Object, e As RoutedEventArgs) Handles cmdCornerSample.Click
        Dim SPessR As Double
        SPessR = CType(updCornerStrip.Text, Double)
        ' A zero or negative thickness, or an empty txtC4, leaves everything unchanged, because
        ' the undo step is only recorded after this check.
        If SPessR <= 0 Or txtC4.Text = "" Then Return
        addStepToUndoRedoList(True)
        Dim c4 As C999
        c4 = pelObjTemplate(SelectedPassElements(0)).c4
        Dim g2 As List(Of PathGeometry)
        g2 = c4.GetGeometries("TL")
        Dim rn As List(Of Short) = New List(Of Short)
        rn.Add(1)
        Dim rDir As List(Of EnumClass.TypeOfCut)
        rDir = New List(Of EnumClass.TypeOfCut)
        rDir.Add(TypeOfCut.normalCut) '0 percorso fisico, 1 percorso Geometrico
        Dim listatooli As List(Of String)
        listatooli = New List(Of String)
        listatooli.Add(VariabiliGlobali.VSettings.CutTool)
        Dim LarghReale As Double
        ' Real sizes exclude Sporgenza; all later coordinates are relative to these and shifted
        ' down by vcutH.
        LarghReale = SelectedPassElements(0).bottomBoundsreal.Width - c4.Sporgenza.Width
        Dim AltezzaReale As Double
        AltezzaReale = SelectedPassElements(0).bottomBoundsreal.Height - c4.Sporgenza.Height
        Dim vcutW As Double
        vcutW = g2(0).Bounds.Width - c4.Sporgenza.Width
        Dim vcutH As Double
        ' Example: SPessR 2, real bounds 100x50, Sporgenza 5x3, TL bounds 40x20 gives LarghReale
        ' 95, AltezzaReale 47, vcutH 47-20-2+3 = 28, so a P014 start is (0,-28), otherwise
        ' (0,-26).
        vcutH = AltezzaReale - g2(0).Bounds.Height - SPessR + c4.Sporgenza.Height
        ' The old start point becomes the first segment's target before the start is moved, so the
        ' original shape stays intact and gains a lead-in line.
        g2(0).Figures(0).Segments.Insert(0, New LineSegment(g2(0).Figures(0).StartPoint, True))
        If TypeOf (SelectedPassElements(0).ObjTemplate) Is P014 Then
            g2(0).Figures(0).StartPoint = New Point(0, -vcutH)
        Else
            g2(0).Figures(0).StartPoint = New Point(0, (-vcutH) + SPessR)
        End If

        If TypeOf (SelectedPassElements(0).ObjTemplate) Is P014 Then
            ' With the example numbers this closing point is (93,17) for P014 and (91,17)
            ' otherwise.
            g2(0).Figures(0).Segments.Add(New LineSegment(New Point(LarghReale - SPessR, AltezzaReale - SPessR - vcutH), True))
        Else
            g2(0).Figures(0).Segments.Add(New LineSegment(New Point(LarghReale - (2.0 * SPessR), AltezzaReale - SPessR - vcutH), True))
        End If

        Dim v000stripAngleTL As V000
        v000stripAngleTL = New V000(g2)
        Dim ps2 As PassElement = New PassElement(v000stripAngleTL, rn, rDir, listatooli)
        ps2.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        VariabiliGlobali.MyPassP.PassElements.Add(ps2)
        listatooli.Clear()
        Dim ToolCodeStrip As String
        ' The first enabled tool flagged DefaultOutside is preferred; without one the configured
        ' cut tool is used.
        If VariabiliGlobali.ListaTool.Where(Function(tool) tool.DefaultOutside = True And tool.Enabled = True).ToList.Count > 0 Then
            ToolCodeStrip = VariabiliGlobali.ListaTool.Where(Function(tool) tool.DefaultOutside = True And tool.Enabled = True).First.ToolCode
        Else
            ToolCodeStrip = VariabiliGlobali.VSettings.CutTool
        End If
        listatooli.Add(ToolCodeStrip)


        'seconda parte periferica
        Dim myPathGeometry As PathGeometry = New PathGeometry()
        ' Create a PathFigure
        Dim myPathFigure As PathFigure = New PathFigure()
        If TypeOf (SelectedPassElements(0).ObjTemplate) Is P014 Then
            myPathFigure.StartPoint = New Point(0, -vcutH)  'StartPoint = vCut : quadratura in basso a sinistra
        Else
            myPathFigure.StartPoint = New Point(0, (-vcutH) + SPessR)  'StartPoint = vCut : quadratura in basso a sinistra
        End If

        ' The outer path steps left by one thickness, rises to the full height, runs across, then
        ' drops one thickness to the same closing point as the first path.
        myPathFigure.Segments.Add(New LineSegment(New Point(-SPessR, -vcutH), True))

        myPathFigure.Segments.Add(New LineSegment(New Point(-SPessR, AltezzaReale - vcutH), True))
        myPathFigure.Segments.Add(New LineSegment(New Point(LarghReale - SPessR, AltezzaReale - vcutH), True))

        If TypeOf (SelectedPassElements(0).ObjTemplate) Is P014 Then
            myPathFigure.Segments.Add(New LineSegment(New Point(LarghReale - SPessR, AltezzaReale - SPessR - vcutH), True))
        Else
            myPathFigure.Segments.Add(New LineSegment(New Point(LarghReale - (2.0 * SPessR), AltezzaReale - SPessR - vcutH), True))
        End If

        myPathGeometry.Figures.Add(myPathFigure)
        ' The list is emptied so the second V000 is built from only the new outer geometry.
        g2.Clear()
        g2.Add(myPathGeometry)
        v000stripAngleTL = New V000(g2)
        ps2 = New PassElement(v000stripAngleTL, rn, rDir, listatooli)
        ps2.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        VariabiliGlobali.MyPassP.PassElements.Add(ps2)
        ' UNDO is False only during this call and is then set to True, not to its previous value.
        VariabiliGlobali.UNDO = False
        cmdElimina_Click(Me, Nothing)
        VariabiliGlobali.UNDO = True
        Dim oldDynamicOutside As Boolean
        oldDynamicOutside = VariabiliGlobali.VSettings.DynamicOutside
        ' AutoSize runs with DynamicOutside forced on, and the user's setting is put back
        ' afterwards.
        VariabiliGlobali.VSettings.DynamicOutside = True
        AutoSize(False)
        VariabiliGlobali.VSettings.DynamicOutside = oldDynamicOutside
    End Sub
End Class
