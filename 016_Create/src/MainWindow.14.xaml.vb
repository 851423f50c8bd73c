' Two toolbar handlers merge the selected pass elements layer by layer into one new element. They
' differ only in merge order and in which original they keep. Each one checks CanMerge, records an
' undo step, sorts the selection by TopBounds area, merges each layer's video and draw geometries
' with MergePathGeo, and stops if any merged draw layer is empty. On success the selected shapes
' leave the canvas, one original is redrawn and put back into MyPassP.PassElements, and a new
' PassElement built from the merged draw geometries is drawn, added and selected. UNDO stays False
' from the recorded step to the end of the edit.
Imports VB = Microsoft.VisualBasic
Imports System.IO.Ports
Imports System.Drawing.Printing
Imports System.Linq
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports VSC = VStudioClass
Imports EC = VStudioClass.EnumClass
Imports SC = VStudioClass.StampaClass
Imports CC = VStudioClass.ConstClass
Imports clsT = _0_WPFLibrary.TypeStack
Imports clsE = _0_WPFLibrary.EventEmit
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows
Imports System.Windows.Threading
Imports UT = Create.UtilityTraslazioni

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Trims with the smallest element merged first. For example, areas 400 and 100 sort to [100,
    ''' 400], so 100 leads the merge, and after the later Reverse the 400 element is the original
    ''' kept.
    ''' </summary>
    Private Sub cmdTrimBottom_Click(sender As Object, e As RoutedEventArgs) Handles cmdTrimBottom.Click
        ' The refusal returns before any undo step is recorded and before UNDO changes, so a
        ' rejected merge leaves the history untouched.
        If Me.CanMerge() = False Then
            MsgBox(Lingua.MLingua(77, "Figures must have the same number of layer and the same cut type"), MsgBoxStyle.Information)
            Return
        End If
        Me.RimuoviFanAdorner()
        Me.addStepToUndoRedoList(True)  'inserisco una procedura in REDO
        ' UNDO is restored only by the handler's last line, which runs both when the merge
        ' succeeds and when it is cancelled for an empty layer.
        UNDO = False
        Dim PathGeometryandaLayer As New List(Of PathGeometry)
        Dim PathGeometryandaLayer_draw As New List(Of PathGeometry)
        Dim PathGeometryGroup As New List(Of PathGeometry)
        Dim PathGeometryReturnGroupForRemove As New List(Of PathGeometry)
        Dim AperturaObj As New List(Of Apertura)

        Dim i As Boolean
        PathGeometryGroup.Clear()
        PathGeometryReturnGroupForRemove.Clear()
        ' Sorts ascending by TopBounds width times height; List.Sort is unstable, so elements of
        ' equal area have no fixed order.
        Me.SelectedPassElements.Sort(Function(ui1 As PassElement, ui2 As PassElement) (ui1.TopBounds.Width * ui1.TopBounds.Height).CompareTo(ui2.TopBounds.Width * ui2.TopBounds.Height))
        ' Handles layers 0 through 8, nine at most. An element adds only the layers below its
        ' aperture count, and a layer that no element has adds no entry, so merged index n is
        ' layer n.
        For layer = 0 To 8
            PathGeometryandaLayer.Clear()
            PathGeometryandaLayer_draw.Clear()

            For Each ps In Me.SelectedPassElements
                If layer < ps.Apertures.Count Then
                    ' Video geometry feeds the on-screen result and draw geometry feeds the new
                    ' element; both take the same order, so the two lists stay paired per layer.
                    PathGeometryandaLayer.Add(ps.Apertures(layer).GeoDrawVideo.Geometry)
                    PathGeometryandaLayer_draw.Add(ps.Apertures(layer).GeoDraw.Geometry)
                End If
            Next

            If PathGeometryandaLayer.Count > 0 Then
                PathGeometryGroup.Add(Me.MergePathGeo(PathGeometryandaLayer, "T"))
                PathGeometryReturnGroupForRemove.Add(Me.MergePathGeo(PathGeometryandaLayer_draw, "T"))
            End If
        Next

        i = True
        ' One empty merged draw layer cancels the whole trim. By then the canvas and MyPassP are
        ' still unchanged, but the undo step has already been recorded.
        For Xc = 0 To PathGeometryReturnGroupForRemove.Count - 1
            If PathGeometryReturnGroupForRemove(Xc).Figures.Count = 0 Then
                i = False
                Exit For
            End If
        Next
        If i = True Then
            ' Removes the shapes held in selectedElements, which is a separate collection from
            ' SelectedPassElements.
            For Each objFigure In selectedElements
                Me.CanvasPP.Children.Remove(objFigure)
            Next
            ' After this reversal, index 0 holds the element with the largest area; that element
            ' is redrawn and kept.
            Me.SelectedPassElements.Reverse()
            Dim currPassElem As PassElement = Me.SelectedPassElements(0)
            currPassElem.Draw(Me.CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, False)
            ' Every selected element is taken out, including the kept one, which the next line
            ' adds back at the end of the list.
            For Each pe As PassElement In Me.SelectedPassElements
                MyPassP.PassElements.Remove(pe)
            Next
            MyPassP.PassElements.Add(currPassElem)

            Dim t As New _0_WPFLibrary.V000(PathGeometryReturnGroupForRemove)
            ' Adds one -1 distance for each template distance of SelectedPassElements(0).
            For ix As Integer = 0 To Me.SelectedPassElements(0).ObjTemplate.distances.count - 1
                t.Distances.Add(-1)
            Next

            Dim lista_Layer As New List(Of Short)
            ' Layer numbers, cut types and tool codes are copied index by index from the apertures
            ' of SelectedPassElements(0), relying on CanMerge for matching layer counts.
            For ix As Short = 0 To Me.SelectedPassElements(0).Apertures.Count - 1
                lista_Layer.Add(Me.SelectedPassElements(0).Apertures(ix).Layer)
            Next
            Dim lista_typeofcut As New List(Of VStudioClass.EnumClass.TypeOfCut)
            For ix As Short = 0 To Me.SelectedPassElements(0).Apertures.Count - 1
                lista_typeofcut.Add(Me.SelectedPassElements(0).Apertures(ix).CutType)
            Next
            Dim lista_utensili As New List(Of String)
            For ix As Short = 0 To Me.SelectedPassElements(0).Apertures.Count - 1
                lista_utensili.Add(Me.SelectedPassElements(0).Apertures(ix).UtensileCode)
            Next
            Dim NewPE As New PassElement(t, lista_Layer, lista_typeofcut, lista_utensili)
            ' The new element is sized from the material width and height text boxes, while the
            ' kept original uses MyPassP.Width and Height.
            NewPE.Draw(Me.CanvasPP, Me.updMatW.Text, Me.updMatH.Text, VSettings.ShowPelLabel, True)
            MyPassP.PassElements.Add(NewPE)

            ' Selects whatever is now the last child of CanvasPP.
            Me.SelectUIElement(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), True)
        End If
        Me.CanvasPP.Focus()
        UNDO = True
    End Sub

    ''' <summary>
    ''' Works like trim bottom except that the merge runs largest first: areas 400 and 100 become
    ''' [400, 100] before merging.
    ''' </summary>
    Private Sub cmdTrimTop_Click(sender As Object, e As RoutedEventArgs) Handles cmdTrimTop.Click
        If Me.CanMerge() = False Then
            MsgBox(Lingua.MLingua(77, "Figures must have the same number of layer and the same cut type"), MsgBoxStyle.Information)
            Return
        End If
        Me.RimuoviFanAdorner()
        Me.addStepToUndoRedoList(True)  'inserisco una procedura in REDO
        UNDO = False
        Dim PathGeometryandaLayer As New List(Of PathGeometry)
        Dim PathGeometryandaLayer_draw As New List(Of PathGeometry)
        Dim PathGeometryGroup As New List(Of PathGeometry)
        Dim PathGeometryReturnGroupForRemove As New List(Of PathGeometry)
        Dim AperturaObj As New List(Of Apertura)
        Dim i As Boolean
        PathGeometryGroup.Clear()
        PathGeometryReturnGroupForRemove.Clear()
        Me.SelectedPassElements.Sort(Function(ui1 As PassElement, ui2 As PassElement) (ui1.TopBounds.Width * ui1.TopBounds.Height).CompareTo(ui2.TopBounds.Width * ui2.TopBounds.Height))
        ' This handler reverses before the layer loop, so geometries reach MergePathGeo in
        ' descending area.
        Me.SelectedPassElements.Reverse()
        For layer = 0 To 8
            PathGeometryandaLayer.Clear()
            PathGeometryandaLayer_draw.Clear()

            For Each ps In Me.SelectedPassElements
                If layer < ps.Apertures.Count Then
                    PathGeometryandaLayer.Add(ps.Apertures(layer).GeoDrawVideo.Geometry)
                    PathGeometryandaLayer_draw.Add(ps.Apertures(layer).GeoDraw.Geometry)
                End If
            Next

            If PathGeometryandaLayer.Count > 0 Then
                PathGeometryGroup.Add(Me.MergePathGeo(PathGeometryandaLayer, "T"))
                PathGeometryReturnGroupForRemove.Add(Me.MergePathGeo(PathGeometryandaLayer_draw, "T"))
            End If
        Next

        i = True
        For Xc = 0 To PathGeometryReturnGroupForRemove.Count - 1
            If PathGeometryReturnGroupForRemove(Xc).Figures.Count = 0 Then
                i = False
                Exit For
            End If
        Next
        If i = True Then
            For Each objFigure In selectedElements
                Me.CanvasPP.Children.Remove(objFigure)
            Next
            ' Keeps the last in merge order, the smallest, which is 100 in the example. With two
            ' selected elements this is index 1.
            Dim currPassElem As PassElement = Me.SelectedPassElements(Me.SelectedPassElements.Count - 1)
            currPassElem.Draw(Me.CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, False)
            For Each pe As PassElement In Me.SelectedPassElements
                MyPassP.PassElements.Remove(pe)
            Next
            MyPassP.PassElements.Add(currPassElem)

            Dim t As New _0_WPFLibrary.V000(PathGeometryReturnGroupForRemove)
            ' Here SelectedPassElements(0) is the largest element, not the kept one, so the
            ' distances and aperture data come from it.
            For ix As Integer = 0 To Me.SelectedPassElements(0).ObjTemplate.distances.count - 1
                t.Distances.Add(-1)
            Next

            Dim lista_Layer As New List(Of Short)
            For ix As Short = 0 To Me.SelectedPassElements(0).Apertures.Count - 1
                lista_Layer.Add(Me.SelectedPassElements(0).Apertures(ix).Layer)
            Next
            Dim lista_typeofcut As New List(Of VStudioClass.EnumClass.TypeOfCut)
            For ix As Short = 0 To Me.SelectedPassElements(0).Apertures.Count - 1
                lista_typeofcut.Add(Me.SelectedPassElements(0).Apertures(ix).CutType)
            Next
            Dim lista_utensili As New List(Of String)
            For ix As Short = 0 To Me.SelectedPassElements(0).Apertures.Count - 1
                lista_utensili.Add(Me.SelectedPassElements(0).Apertures(ix).UtensileCode)
            Next
            Dim NewPE As New PassElement(t, lista_Layer, lista_typeofcut, lista_utensili)
            NewPE.Draw(Me.CanvasPP, Me.updMatW.Text, Me.updMatH.Text, VSettings.ShowPelLabel, True)
            MyPassP.PassElements.Add(NewPE)

            Me.SelectUIElement(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), True)
        End If
        ' Focus and the UNDO reset run whether or not the merge went ahead.
        Me.CanvasPP.Focus()
        UNDO = True
    End Sub

End Class
