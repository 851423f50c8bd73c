' Adds canvas-editing routines to the main window: exporting the pass layout to an SVG file built
' from a text template, splitting or merging the geometry of selected pass elements, checking the
' font combo box, and a wizard that lays out a fixed set of cuts. The geometry routines share one
' flow: build a WPF PathGeometry of line segments, wrap it in a V000, S001 or S002 shape, make a
' PassElement from layer, cut-type and tool lists, Draw it on CanvasPP with the material size
' text, and add it to MyPassP.PassElements. Split and merge act only when the selected drawing's
' opacity is exactly 0.99, and they finish by calling cmdElimina_Click. The wizard instead selects
' each new element and groups them at the end.
Imports System.IO
Imports System.Drawing.Printing
Imports VStudioClass.WpfEngine
Imports VStudioClass.GeneralFunctions
Imports VStudioClass.StringFunctions
Imports VStudioClass.EnumClass
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Controls


Imports System.Windows.Documents


''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Canvas Mouse Conrol Declaration"

#End Region


    ''' <summary>
    ''' Fills the template PathSettings\test.txt and writes the result to PathSettings\test.svg.
    ''' Every figure of every aperture of every pass element becomes one SVG path element.
    ''' </summary>
    Private Sub SaveSVG()
        ' The template must already exist, because ReadAllText throws if the file is missing.
        Dim Tex As String = System.IO.File.ReadAllText(PathSettings & "\test.txt")

        Dim OtherElement As String = ""

        For Each Pass As PassElement In MyPassP.PassElements

            For Each Open As Apertura In Pass.Apertures
                ' Clone gives SVG.invertiY a copy to change, so the geometry shown on the canvas
                ' is left as it is.
                Dim Geo As PathGeometry = Open.GeoDraw.Geometry.Clone
                SVG.invertiY(Geo)
                For Each Figure As PathFigure In Geo.Figures
                    OtherElement &= " <path d=" & Chr(34)
                    ' ToString follows the current culture, so the comma is swapped for the dot
                    ' SVG expects, e.g. 12,5 becomes 12.5.
                    OtherElement &= "M " & Figure.StartPoint.X.ToString.Replace(",", ".") & " " & Figure.StartPoint.Y.ToString.Replace(",", ".")

                    ' Every segment must be a LineSegment: an arc or Bezier segment here would
                    ' raise an InvalidCastException.
                    For Each Seg As LineSegment In Figure.Segments
                        OtherElement &= " L " & Seg.Point.X.ToString.Replace(",", ".") & " " & Seg.Point.Y.ToString.Replace(",", ".")
                    Next
                    ' Each path is ended with z whatever the figure's IsClosed value, and is drawn
                    ' as an unfilled black outline 0.5 wide.
                    OtherElement &= " z" & Chr(34) & "   fill=" & Chr(34) & "none" & Chr(34) & " stroke=" & Chr(34) & "black" & Chr(34) & " stroke-width=" & Chr(34) & "0.5" & Chr(34) & "/>"
                Next
            Next
        Next

        ' --WIDTH--, --HEIGHT-- and WRITE HERE are the placeholders the template must contain; a
        ' missing placeholder is simply left unreplaced.
        Tex = Tex.Replace("--WIDTH--", MyPassP.Width.ToString.Replace(",", ".") & " mm")
        Tex = Tex.Replace("--HEIGHT--", MyPassP.Height.ToString.Replace(",", ".") & " mm")
        Tex = Tex.Replace("WRITE HERE", OtherElement)
        ' Overwrites any previous test.svg.
        System.IO.File.WriteAllText(PathSettings & "\test.svg", Tex)
    End Sub

    ''' <summary>
    ''' Splits the first selected pass element so that each figure of each of its apertures becomes
    ''' a separate pass element.
    ''' </summary>
    Private Sub esplodiFigurePerScatole()
        ' Nothing happens unless the selected element's drawing has opacity exactly 0.99.
        If FunzioniGrafiche.DrGr(selectedElement).Opacity = 0.99 Then
            If Me.SelectedPassElements(0).Apertures.Count = 1 Then
                ' One aperture holding one figure has nothing to split, so the method leaves
                ' without adding or deleting anything.
                If CType(Me.SelectedPassElements(0).Apertures.Item(0).GeoDraw.Geometry, PathGeometry).Figures.Count = 1 Then Exit Sub
            End If

            ''''' converto in Questo caso dopo aver compreso che sono figure differenti in pratica
            For Each apert As Apertura In Me.SelectedPassElements(0).Apertures
                Dim p As PathGeometry = CType(apert.GeoDraw.Geometry, PathGeometry)
                For Each Pfig As PathFigure In p.Figures

                    Dim myG As New PathGeometry
                    ' Only the start point and segment points are copied: IsClosed keeps its
                    ' default False, and every copied segment is stroked.
                    Dim myPF As New PathFigure
                    myPF.StartPoint = Pfig.StartPoint

                    For i As Integer = 0 To Pfig.Segments.Count - 1
                        myPF.Segments.Add(New LineSegment(CType(Pfig.Segments(i), LineSegment).Point, True))
                    Next
                    myG.Figures.Add(myPF)

                    ' The new element takes the layer, tool code and cut type of the aperture the
                    ' figure came from.
                    Dim mynewv000 As New _0_WPFLibrary.V000(New List(Of PathGeometry) From {myG})
                    Dim miolayer As Integer = apert.Layer
                    Dim myLayerList As New List(Of Short)
                    myLayerList.Add(miolayer)
                    Dim myCutTypeList As New List(Of VStudioClass.EnumClass.TypeOfCut)
                    Dim myToolList As New List(Of String)
                    myToolList.Add(apert.UtensileCode)
                    myCutTypeList.Add(apert.CutType)
                    Dim newp As New PassElement(mynewv000, myLayerList, myCutTypeList, myToolList)
                    newp.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                    MyPassP.PassElements.Add(newp)

                Next
            Next
            ' The delete handler runs only after all the pieces have been added to MyPassP.
            Me.cmdElimina_Click(Me, Nothing)

        End If
    End Sub

    ''' <summary>
    ''' Merges each selected pass element into a single V000 element. All figures from all of its
    ''' apertures go into one PathGeometry.
    ''' </summary>
    Private Sub ConvertToV000()
        If FunzioniGrafiche.DrGr(selectedElement).Opacity = 0.99 Then
            ' The undo step is recorded before any change. UNDO stays False until the delete below
            ' has run, then it is set back.
            addStepToUndoRedoList(True)
            UNDO = False
            For cu As Integer = 0 To Me.SelectedPassElements.Count - 1
                ' One merged geometry is built per selected element, e.g. apertures with 2 and 1
                ' figures give one geometry with 3 figures.
                Dim myG As New PathGeometry
                For Each apert As Apertura In Me.SelectedPassElements(cu).Apertures
                    Dim p As PathGeometry = CType(apert.GeoDraw.Geometry, PathGeometry)
                    For Each Pfig As PathFigure In p.Figures
                        Dim myPF As New PathFigure
                        myPF.StartPoint = Pfig.StartPoint
                        For i As Integer = 0 To Pfig.Segments.Count - 1
                            myPF.Segments.Add(New LineSegment(CType(Pfig.Segments(i), LineSegment).Point, True))
                        Next
                        myG.Figures.Add(myPF)
                    Next
                Next

                Dim mynewv000 As New _0_WPFLibrary.V000(New List(Of PathGeometry) From {myG})
                ' Layer, tool and cut type come from the last aperture (index Count - 1), so each
                ' selected element needs at least one aperture.
                Dim miolayer As Integer = (Me.SelectedPassElements(cu).Apertures.Item(Me.SelectedPassElements(cu).Apertures.Count - 1)).Layer
                Dim myLayerList As New List(Of Short)
                myLayerList.Add(miolayer)
                Dim myCutTypeList As New List(Of VStudioClass.EnumClass.TypeOfCut)
                Dim myToolList As New List(Of String)
                myToolList.Add((Me.SelectedPassElements(cu).Apertures.Item(Me.SelectedPassElements(cu).Apertures.Count - 1)).UtensileCode)

                myCutTypeList.Add((Me.SelectedPassElements(cu).Apertures.Item(Me.SelectedPassElements(cu).Apertures.Count - 1)).CutType)
                Dim newp As New PassElement(mynewv000, myLayerList, myCutTypeList, myToolList)
                newp.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                MyPassP.PassElements.Add(newp)
            Next
            ' The selected originals are handed to the delete handler after the merged copies have
            ' been added.
            Me.cmdElimina_Click(Me, Nothing)
            UNDO = True
            AggiornaInterfaccia()
        End If
    End Sub

    ''' <summary>
    ''' Items may be ComboBoxItem objects, compared by Content, or plain values, compared directly.
    ''' Both comparisons are late-bound. Returns True on the first match and False for an empty
    ''' list.
    ''' </summary>
    Private Function FontExist(ByVal NomeFont As String) As Boolean
        For Each fontItem In Me.cboTextFont.Items
            If TypeOf fontItem Is ComboBoxItem Then
                If fontItem.Content = NomeFont Then
                    Return True
                End If
            Else
                If fontItem = NomeFont Then
                    Return True

                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Calls OpenSVG with fixed arguments.
    ''' </summary>
    Private Sub mnuItemSVG_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSVG.Click
        OpenSVG(False, "", True)
    End Sub

    ''' <summary>
    ''' Lays out four panels side by side with cuts on the top layer. First an outer rectangle, then
    ''' six vertical cuts, then two openings centred in the first and last panels; everything is
    ''' selected as it is added and grouped at the end.
    ''' </summary>
    Private Sub BuildDFWizard(ByVal ExtW As Double, ByVal ExtH As Double, ByVal OpenW As Double, ByVal OpenH As Double, ByVal Thick As Double, ByVal OpToolCode As String, ByVal ExtToolCode As String, ByVal VToolCode As String, ByVal Oval As Boolean)
        Dim line As LineSegment
        Dim myMiniPath As PathGeometry

        Dim myCanvasGeomFig As New PathFigure
        Dim myCanvasGeom As New System.Collections.Generic.List(Of PathGeometry)
        Dim myV000 As _0_WPFLibrary.V000


        Dim mylayerlist As New System.Collections.Generic.List(Of Int16)
        Dim myCutTypeList As New List(Of VStudioClass.EnumClass.TypeOfCut)
        Dim myToolList As New List(Of String)
        Dim pe As PassElement

        ' Every element of the layout shares this single layer.
        Dim MaxLayer As Integer = GetMaxLayer()

        Dim RaggioCU As Double = ConvertUM("mm", GetToolByCode(ExtToolCode).CalibrationThickness)
        Dim Gam As Double
        ' A 90 degree cutting angle gives no inset. Otherwise the inset is (Thick - RaggioCU) *
        ' tan(angle), e.g. Thick 3, RaggioCU 1 and 45 degrees give Gam = 2.
        If GetToolByCode(ExtToolCode).CuttingAngle = 90 Then
            Gam = 0
        Else
            Gam = (Thick - RaggioCU) * Math.Tan(GetToolByCode(ExtToolCode).CuttingAngle * Math.PI / 180)

        End If
        ' The vertical cuts run this far past the top and bottom edges.
        Dim DistanzaLame As Double = ConvertUM("mm", 2.0)


        '--------------------------
        '   GUIDE ESTERNE
        '--------------------------

        myCanvasGeomFig = New PathFigure
        myCanvasGeomFig.IsClosed = True
        ' The rectangle is 4 * ExtW + 8 * Thick wide and ExtH high, shrunk by Gam on every side.
        ' It is traced from the bottom-right corner counter-clockwise back to its start.
        myCanvasGeomFig.StartPoint = New Point(ExtW * 4 + 8 * Thick - Gam, ExtH - Gam)
        line = New LineSegment(New Point(ExtW * 4 + 8 * Thick - Gam, 0 + Gam), True)
        myCanvasGeomFig.Segments.Add(line)

        line = New LineSegment(New Point(0 + Gam, 0 + Gam), True)
        myCanvasGeomFig.Segments.Add(line)

        line = New LineSegment(New Point(0 + Gam, ExtH - Gam), True)
        myCanvasGeomFig.Segments.Add(line)

        line = New LineSegment(New Point(ExtW * 4 + 8 * Thick - Gam, ExtH - Gam), True)
        myCanvasGeomFig.Segments.Add(line)

        myMiniPath = New PathGeometry
        myMiniPath.Figures.Add(myCanvasGeomFig)
        myCanvasGeom.Add(myMiniPath)

        myV000 = New _0_WPFLibrary.V000(myCanvasGeom)

        ' These same list objects are passed to every PassElement below and later cleared and
        ' refilled, so any change to that order must keep in mind that the objects are shared.
        mylayerlist.Add(MaxLayer)
        myToolList.Add(ExtToolCode)

        myCutTypeList.Add(VStudioClass.EnumClass.TypeOfCut.E0013010)
        pe = New PassElement(myV000, mylayerlist, myCutTypeList, myToolList)
        pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        ' LiftBlade is set only on the outer rectangle, and only after it has been drawn.
        pe.LiftBlade = True

        MyPassP.PassElements.Add(pe)
        ' The new element is taken to be the last child of CanvasPP, so Draw must add exactly one
        ' child for this selection to pick the right element.
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
        '--------------------------
        '   GUIDE INTERNE
        '       1 VERTICALE
        '--------------------------
        myCanvasGeomFig = New PathFigure
        myCanvasGeomFig.IsClosed = False
        ' Vertical cuts are open lines from ExtH + DistanzaLame to -DistanzaLame. With ExtW 100
        ' and Thick 3, the six x positions are 100, 106, 209, 215, 318 and 324, giving panels 100,
        ' 103, 103 and 100 wide.
        myCanvasGeomFig.StartPoint = New Point(ExtW, ExtH + DistanzaLame)
        line = New LineSegment(New Point(ExtW, 0 - DistanzaLame), True)
        myCanvasGeomFig.Segments.Add(line)
        myMiniPath = New PathGeometry
        myMiniPath.Figures.Add(myCanvasGeomFig)
        ' myCanvasGeom is emptied and reused, so each V000 is built from a list holding only the
        ' current line.
        myCanvasGeom.Clear()

        myCanvasGeom.Add(myMiniPath)
        myV000 = New _0_WPFLibrary.V000(myCanvasGeom)

        ' Every vertical cut uses VToolCode and cut type E0013020. Both lists stay unchanged until
        ' the openings.
        myToolList.Clear()
        myToolList.Add(VToolCode)
        myCutTypeList.Clear()
        myCutTypeList.Add(VStudioClass.EnumClass.TypeOfCut.E0013020)
        pe = New PassElement(myV000, mylayerlist, myCutTypeList, myToolList)
        pe.CutIndex = 1
        pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(pe)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)


        ' Verticale N.2
        myCanvasGeomFig = New PathFigure
        myCanvasGeomFig.IsClosed = False
        myCanvasGeomFig.StartPoint = New Point(ExtW + 2 * Thick, ExtH + DistanzaLame)
        line = New LineSegment(New Point(ExtW + 2 * Thick, 0 - DistanzaLame), True)
        myCanvasGeomFig.Segments.Add(line)
        myMiniPath = New PathGeometry
        myMiniPath.Figures.Add(myCanvasGeomFig)
        myCanvasGeom.Clear()
        myCanvasGeom.Add(myMiniPath)
        myV000 = New _0_WPFLibrary.V000(myCanvasGeom)
        ' CutIndex numbers the cuts 1 to 6 from left to right, and 7 and 8 go to the openings.
        pe = New PassElement(myV000, mylayerlist, myCutTypeList, myToolList)
        pe.CutIndex = 2
        pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(pe)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        ' Verticale N.3
        myCanvasGeomFig = New PathFigure
        myCanvasGeomFig.IsClosed = False
        myCanvasGeomFig.StartPoint = New Point(2 * ExtW + 3 * Thick, ExtH + DistanzaLame)
        line = New LineSegment(New Point(2 * ExtW + 3 * Thick, 0 - DistanzaLame), True)
        myCanvasGeomFig.Segments.Add(line)
        myMiniPath = New PathGeometry
        myMiniPath.Figures.Add(myCanvasGeomFig)
        myCanvasGeom.Clear()
        myCanvasGeom.Add(myMiniPath)
        myV000 = New _0_WPFLibrary.V000(myCanvasGeom)
        pe = New PassElement(myV000, mylayerlist, myCutTypeList, myToolList)
        pe.CutIndex = 3
        pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(pe)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        ' Verticale N.4
        myCanvasGeomFig = New PathFigure
        myCanvasGeomFig.IsClosed = False
        myCanvasGeomFig.StartPoint = New Point(2 * ExtW + 5 * Thick, ExtH + DistanzaLame)
        line = New LineSegment(New Point(2 * ExtW + 5 * Thick, 0 - DistanzaLame), True)
        myCanvasGeomFig.Segments.Add(line)
        myMiniPath = New PathGeometry
        myMiniPath.Figures.Add(myCanvasGeomFig)
        myCanvasGeom.Clear()
        myCanvasGeom.Add(myMiniPath)
        myV000 = New _0_WPFLibrary.V000(myCanvasGeom)
        pe = New PassElement(myV000, mylayerlist, myCutTypeList, myToolList)
        pe.CutIndex = 4
        pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(pe)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)


        ' Verticale N.5
        myCanvasGeomFig = New PathFigure
        myCanvasGeomFig.IsClosed = False
        myCanvasGeomFig.StartPoint = New Point(3 * ExtW + 6 * Thick, ExtH + DistanzaLame)
        line = New LineSegment(New Point(3 * ExtW + 6 * Thick, 0 - DistanzaLame), True)
        myCanvasGeomFig.Segments.Add(line)
        myMiniPath = New PathGeometry
        myMiniPath.Figures.Add(myCanvasGeomFig)
        myCanvasGeom.Clear()
        myCanvasGeom.Add(myMiniPath)
        myV000 = New _0_WPFLibrary.V000(myCanvasGeom)
        pe = New PassElement(myV000, mylayerlist, myCutTypeList, myToolList)
        pe.CutIndex = 5
        pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(pe)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)

        ' Verticale N.6
        myCanvasGeomFig = New PathFigure
        myCanvasGeomFig.IsClosed = False
        myCanvasGeomFig.StartPoint = New Point(3 * ExtW + 8 * Thick, ExtH + DistanzaLame)
        line = New LineSegment(New Point(3 * ExtW + 8 * Thick, 0 - DistanzaLame), True)
        myCanvasGeomFig.Segments.Add(line)
        myMiniPath = New PathGeometry
        myMiniPath.Figures.Add(myCanvasGeomFig)
        myCanvasGeom.Clear()
        myCanvasGeom.Add(myMiniPath)
        myV000 = New _0_WPFLibrary.V000(myCanvasGeom)
        pe = New PassElement(myV000, mylayerlist, myCutTypeList, myToolList)
        pe.CutIndex = 6
        pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(pe)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
        '-----------------------------------------------------
        '         FORI
        '-----------------------------------------------------
        Dim tl As New Point((ExtW - OpenW) / 2, (ExtH - OpenH) / 2)
        ' tl centres the opening in the first panel and tr in the last, which starts at 3 * ExtW +
        ' 8 * Thick. E.g. ExtW 100, ExtH 80, OpenW 60, OpenH 50, Thick 3 give tl (20, 15) and tr
        ' (344, 15).
        Dim tr As New Point(3 * ExtW + 8 * Thick + (ExtW - OpenW) / 2, (ExtH - OpenH) / 2)


        ' The openings switch to OpToolCode and cut type E0013010, the same cut type as the outer
        ' rectangle.
        myToolList.Clear()
        myToolList.Add(OpToolCode)
        myCutTypeList.Clear()
        myCutTypeList.Add(VStudioClass.EnumClass.TypeOfCut.E0013010)


        ' Oval picks an S002 shape; otherwise S001 is used. Both take the same arguments.
        If Oval = True Then
            Dim s002 As New _0_WPFLibrary.S002(OpenW, OpenH, 1, New List(Of Double), tl.X, tl.Y)

            pe = New PassElement(s002, mylayerlist, myCutTypeList, myToolList)
            pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        Else
            Dim S001 As New _0_WPFLibrary.S001(OpenW, OpenH, 1, New List(Of Double), tl.X, tl.Y)
            pe = New PassElement(S001, mylayerlist, myCutTypeList, myToolList)
            pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        End If


        ' CutIndex is set after Draw here, while the vertical cuts set it before Draw.
        pe.CutIndex = 7
        MyPassP.PassElements.Add(pe)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)


        If Oval = True Then
            Dim s002 As New _0_WPFLibrary.S002(OpenW, OpenH, 1, New List(Of Double), tr.X, tr.Y)

            pe = New PassElement(s002, mylayerlist, myCutTypeList, myToolList)
            pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
        Else
            Dim s001 As New _0_WPFLibrary.S001(OpenW, OpenH, 1, New List(Of Double), tr.X, tr.Y)
            pe = New PassElement(s001, mylayerlist, myCutTypeList, myToolList)
            pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)

        End If

        pe.CutIndex = 8


        MyPassP.PassElements.Add(pe)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False)
        ' The group handler runs on the eight elements that were selected one by one above, then
        ' the interface is refreshed.
        cmdGroup_Click(Me, Nothing)
        AggiornaInterfaccia()

    End Sub


End Class
