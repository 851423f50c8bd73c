' Handles several MainWindow tasks: swapping the template of the selected shapes while keeping
' their size, position, rotation and cut settings; showing or hiding the side panel columns of
' GridPrincipale; opening a help topic when F1 is pressed; and working out bounding rectangles of
' shapes. The template swap works on shared state. It uses VariabiliGlobali.MyPassP.PassElements
' and the children of CanvasPP, and treats the last entry of each as the shape just drawn. It
' turns VariabiliGlobali.UNDO off while it runs and VSettings.DynamicOutside off until it ends,
' then restores both. The panel toggles use a column's MinWidth as the open or closed flag.
Imports VStudioClass.EnumClass
Imports System.Collections.Generic
Imports System.Printing
Imports System.Windows.Controls.Primitives
Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports _0_WPFLibrary
Imports System.Windows.Media.Effects
Imports System.Windows.Markup
Imports System.Windows.Ink
Imports SharpVectors.Converters
Imports System.Windows.Media.Media3D
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Replaces each selected PassElement with a shape drawn from the template picked in
    ''' SceltaTemplate. Each new shape keeps the old one's template size, top-left corner,
    ''' per-aperture layer, tool code and cut type, distances, rotation, CutIndex, Groups and
    ''' OvalOvercut. It then merges the canvas images of each group back into one group and selects
    ''' everything it added.
    ''' </summary>
    Private Sub changeTemplateMulti()
        ' DynamicOutside is held off while the new shapes are drawn and is put back to this saved
        ' value near the end.
        Dim DynamicOutsidebefore As Boolean = VariabiliGlobali.VSettings.DynamicOutside
        VariabiliGlobali.VSettings.DynamicOutside = False
        ' The undo step is recorded once, before anything changes, and UNDO stays False so that
        ' the delete and redraws below add no steps of their own.
        addStepToUndoRedoList(True)
        VariabiliGlobali.UNDO = False
        Dim sceta As New SceltaTemplate
        sceta.ShowDialog()
        ' The old elements are copied to a fixed list before the delete, so the loop still has
        ' them even if the delete changes SelectedPassElements.
        Dim PEsselect As New List(Of PassElement)
        For Each pp As PassElement In SelectedPassElements
            PEsselect.Add(pp)
        Next
        Dim nuov As New List(Of PassElement)
        Dim countsel As Integer
        ' An empty TemplateScelto means no template was chosen. In that case nothing is deleted,
        ' nuov stays empty and the reselection step is skipped.
        If sceta.TemplateScelto <> "" Then
            cmdElimina_Click(Me, Nothing)
            ' Children left after the delete. Every child added after this, the new shapes or
            ' the group images that replace them, is reselected at the end.
            countsel = CanvasPP.Children.Count
            For Each pp As PassElement In PEsselect
                ' The size comes from the old template's width and height, not from the geometry.
                ' The anchor is the top-left corner of the bounds of aperture 0.
                Dim w1 As Double = pp.ObjTemplate.width
                Dim h1 As Double = pp.ObjTemplate.height
                pp.UpdatePositionAndBounds()
                Dim pInizio As New Point
                pp.UpdatePositionAndBounds()
                Dim tmpBound As Rect = _0_WPFLibrary.TrasformGeo.FiguresBound(pp.Apertures(0).GeoDraw.Geometry, 0)
                pInizio = New Point(tmpBound.Left, tmpBound.Top)
                Dim layerss As New List(Of Short)
                Dim typss As New List(Of TypeOfCut)
                Dim utss As New List(Of String)
                Dim distss As New List(Of Double)
                ' These lists are filled in aperture order, so index k of each list describes
                ' aperture k of the old shape.
                For Each ap In pp.Apertures
                    layerss.Add(ap.Layer)
                    utss.Add(ap.UtensileCode)
                    typss.Add(ap.CutType)
                Next
                For Each dist In pp.ObjTemplate.distances
                    distss.Add(dist)
                Next
                VariabiliGlobali.UNDO = False
                Dim len As Integer = VariabiliGlobali.selectedElements.Count
                ' DrawChosenTemplate appends the new shape. The lines below treat the last
                ' PassElements entry and the last canvas child as that shape.
                DrawChosenTemplate(sceta.TemplateScelto, w1, h1, pInizio, layerss, typss, utss, distss)
                VariabiliGlobali.UNDO = False
                ' Rotation is applied only when it is nonzero. The rotated image is then moved
                ' back so its corner sits at pInizio again.
                If pp.RotationAngle <> 0 Then
                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).RotationAngle = pp.RotationAngle
                    VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Rotate(pp.RotationAngle)

                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), pInizio)
                End If
                ' The new element is given the old element's CutIndex, OvalOvercut and the same
                ' Groups object, so the grouping pass below can find it.
                VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).CutIndex = pp.CutIndex
                VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).Groups = pp.Groups
                VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1).OvalOvercut = pp.OvalOvercut
                nuov.Add(VariabiliGlobali.MyPassP.PassElements(VariabiliGlobali.MyPassP.PassElements.Count - 1))
                AggiornaInterfaccia()
            Next
        End If
        FillGroupsToPaste(nuov)


        Dim l As New List(Of Image)
        Try
            ' Runs once for each group number from the lowest to the highest in GroupsToPaste,
            ' including numbers that no new element uses.
            For j As Integer = GroupsToPaste.Min To GroupsToPaste.Max
                Dim ld As New List(Of DrawingGroup)
                For Each pp As PassElement In nuov

                    If pp.Groups.Contains(j) Then

                        For Each elmCanv As UIElement In CanvasPP.Children
                            If TypeOf elmCanv Is Image Then
                                Dim dg As DrawingGroup = DirectCast((DirectCast(elmCanv, Image).Source), DrawingImage).Drawing

                                Dim containsPel As Boolean = UiElementContainsPassElement(pp, dg)


                                ' Tracking images in l keeps an image that holds several elements
                                ' of the same group from being added to ld more than once.
                                If containsPel And Not l.Contains(elmCanv) Then
                                    ld.Add(DirectCast((DirectCast(elmCanv, Image).Source), DrawingImage).Drawing)
                                    l.Add(elmCanv)

                                End If
                            End If

                        Next
                    End If

                Next
                ' Sorting by area and then reversing puts the largest drawing first. For example,
                ' areas 50 and 200 reach CreateGroup as 200 and then 50.
                ld.Sort(Function(ui1, ui2) ((ui1.Bounds.Width * ui1.Bounds.Height).CompareTo((ui2.Bounds.Width * ui2.Bounds.Height))))
                ld.Reverse()
                CreateGroup(ld)
                ld.Clear()

                ' The images just merged by CreateGroup are taken off the canvas, so only the
                ' grouped result stays for them.
                For Each img As Image In l
                    If CanvasPP.Children.Contains(img) Then
                        CanvasPP.Children.Remove(img)
                    End If
                Next
                l.Clear()


            Next


        Catch ex As Exception

        End Try
        If sceta.TemplateScelto <> "" Then
            DeselectAll()
            ' With 10 children left after the delete and 13 now, i runs from 1 to 3 and selects
            ' children 12, 11 and 10, the three added last.
            For i As Integer = 1 To CanvasPP.Children.Count - countsel

                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - i), False)
            Next
        End If

        VariabiliGlobali.VSettings.DynamicOutside = DynamicOutsidebefore
        ' RefreshLabel is given every image on the canvas, not only the new ones.
        Dim list1 As New List(Of UIElement)
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                list1.Add(el)
            End If
        Next
        RefreshLabel(list1)
        ' Undo recording comes back on only after all the drawing, grouping and selection above is
        ' done.
        VariabiliGlobali.UNDO = True
    End Sub
    ''' <summary>
    ''' Runs the same toggle as Maximize, which opens or closes both side panels together.
    ''' </summary>
    Private Sub mnuItemMaximize_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemMaximize.Click
        Maximize()
    End Sub
    ''' <summary>
    ''' Opens or closes both side panels together. Columns 0 to 3 form the left side and columns 5
    ''' and 6 the right; column 4 is never changed.
    ''' </summary>
    Private Sub Maximize()

        ' Only the MinWidth of column 0 is checked. If the left panel was closed by MaximizeLeft
        ' while the right one stayed open, this branch reopens both.
        If GridPrincipale.ColumnDefinitions(0).MinWidth = 0 Then


            ' The MinWidth values are set before the widths so that the restored widths match what
            ' MaximizeLeft and MaximizeRight set. The one difference is column 6, whose MinWidth
            ' here is 330.03 instead of 300.75.
            GridPrincipale.ColumnDefinitions(0).MinWidth = 169.7
            GridPrincipale.ColumnDefinitions(6).MinWidth = 330.03
            GridPrincipale.ColumnDefinitions(0).Width = New GridLength(300.75)
            GridPrincipale.ColumnDefinitions(1).Width = New GridLength(0.5)
            GridPrincipale.ColumnDefinitions(2).Width = New GridLength(47.01)
            GridPrincipale.ColumnDefinitions(3).Width = New GridLength(0.5)
            GridPrincipale.ColumnDefinitions(5).Width = New GridLength(47.5)
            GridPrincipale.ColumnDefinitions(6).Width = New GridLength(330.03)

            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()

        Else
            ' Closing sets every side column and both MinWidth flags to zero, so the next call
            ' takes the opening branch.
            GridPrincipale.ColumnDefinitions(0).MinWidth = 0
            GridPrincipale.ColumnDefinitions(6).MinWidth = 0
            GridPrincipale.ColumnDefinitions(0).Width = New GridLength(0)
            GridPrincipale.ColumnDefinitions(1).Width = New GridLength(0)
            GridPrincipale.ColumnDefinitions(2).Width = New GridLength(0)
            GridPrincipale.ColumnDefinitions(3).Width = New GridLength(0)
            GridPrincipale.ColumnDefinitions(5).Width = New GridLength(0)
            GridPrincipale.ColumnDefinitions(6).Width = New GridLength(0)

            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()
        End If

        ' The canvas is redone the same way in every branch: z-order is set, selection is cleared,
        ' the interface is refreshed and z-order is set again, with DoEvents on the Dispatcher
        ' after each pass.
        SetZindex()
        DoEvents(Dispatcher)
        DeselectAll()
        AggiornaInterfaccia()
        SetZindex()
        DoEvents(Dispatcher)



    End Sub


    ''' <summary>
    ''' Opens or closes only the right panel, columns 5 and 6, and uses the MinWidth of column 6 as
    ''' its flag.
    ''' </summary>
    Private Sub MaximizeRight()

        If GridPrincipale.ColumnDefinitions(6).MinWidth = 0 Then


            ' The minimum width, 300.75, is kept below the restored width, 330.03, so the column
            ' can be narrowed somewhat but not to zero.
            GridPrincipale.ColumnDefinitions(6).MinWidth = 300.75
            GridPrincipale.ColumnDefinitions(6).Width = New GridLength(330.03)
            GridPrincipale.ColumnDefinitions(5).Width = New GridLength(47.5)

            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()

        Else

            GridPrincipale.ColumnDefinitions(6).MinWidth = 0

            GridPrincipale.ColumnDefinitions(6).Width = New GridLength(0)
            GridPrincipale.ColumnDefinitions(5).Width = New GridLength(0)

            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()
        End If

        SetZindex()
        DoEvents(Dispatcher)
        DeselectAll()
        AggiornaInterfaccia()
        SetZindex()
        DoEvents(Dispatcher)



    End Sub
    ''' <summary>
    ''' Opens or closes only the left panel, columns 0 to 3, and uses the MinWidth of column 0 as
    ''' its flag. That is the same flag Maximize reads.
    ''' </summary>
    Private Sub MaximizeLeft()

        If GridPrincipale.ColumnDefinitions(0).MinWidth = 0 Then


            GridPrincipale.ColumnDefinitions(0).MinWidth = 169.7

            GridPrincipale.ColumnDefinitions(0).Width = New GridLength(300.75)
            GridPrincipale.ColumnDefinitions(1).Width = New GridLength(0.5)
            GridPrincipale.ColumnDefinitions(2).Width = New GridLength(47.01)
            GridPrincipale.ColumnDefinitions(3).Width = New GridLength(0.5)


            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()

        Else
            GridPrincipale.ColumnDefinitions(0).MinWidth = 0

            GridPrincipale.ColumnDefinitions(0).Width = New GridLength(0)
            GridPrincipale.ColumnDefinitions(1).Width = New GridLength(0)
            GridPrincipale.ColumnDefinitions(2).Width = New GridLength(0)
            GridPrincipale.ColumnDefinitions(3).Width = New GridLength(0)


            Selnovel_Designer_Suite_SizeChanged(Me, Nothing)
            CalcolaCanvasSize()
        End If

        SetZindex()
        DoEvents(Dispatcher)
        DeselectAll()
        AggiornaInterfaccia()
        SetZindex()
        DoEvents(Dispatcher)



    End Sub

    ''' <summary>
    ''' Both the checked and unchecked handlers write the box's current state to LiftBlade of the
    ''' first selected element. There must be at least one selected element when either event fires.
    ''' </summary>
    Private Sub CheckBox1_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBox1.Checked
        SelectedPassElements(0).LiftBlade = CheckBox1.IsChecked.Value
    End Sub

    Private Sub CheckBox1_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CheckBox1.Unchecked
        SelectedPassElements(0).LiftBlade = CheckBox1.IsChecked.Value
    End Sub

    ''' <summary>
    ''' Leaves array mode. It enables again the menus and toolbars, sets the figure count back to 1
    ''' and applies it through the count's button handler before the array panel is closed, so the
    ''' preview goes back to one figure.
    ''' </summary>
    Private Sub cmdCancelArray_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancelArray.Click
        DockPanelMenu.IsEnabled = True
        TabItemPreferiti.IsEnabled = True
        DockPanelToggle.IsEnabled = True
        DockPanelTool.IsEnabled = True
        DockPanelTool2.IsEnabled = True
        DockPanelTool3.IsEnabled = True
        updNFigureArray.Text = 1
        updNFigureArray_ButtonClick(Me, Nothing)
        cmdCloseArray_Click(Me, Nothing)
        mnuItemCutIndex.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Opens help topic 1 unless focus is on a TextBox or a TabItem, which have their own F1
    ''' topics. The check compares only the type's short name, so a control of a derived type with a
    ''' different name gets topic 1.
    ''' </summary>
    Private Sub help()
        If Keyboard.FocusedElement Is Nothing OrElse (Keyboard.FocusedElement.GetType().Name.ToString().ToUpper() <> "TEXTBOX" AndAlso Keyboard.FocusedElement.GetType().Name.ToString().ToUpper() <> "TABITEM") Then
            Lingua.OpenHelp(1)
        End If
    End Sub

    ''' <summary>
    ''' Opens topic 4 only when the tab item itself has focus. F1 pressed inside a control on this
    ''' tab does nothing here.
    ''' </summary>
    Private Sub tabitemPosit_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tabitemPosit.KeyDown
        If e.Key = Key.F1 AndAlso Keyboard.FocusedElement IsNot Nothing AndAlso Keyboard.FocusedElement.GetType().Name.ToString().ToUpper() = "TABITEM" Then
            Lingua.OpenHelp(4)

        End If
    End Sub

    ''' <summary>
    ''' Opens topic 8 for F1 wherever focus is inside this tab. Most of the tab handlers below work
    ''' the same way, each with its own topic number.
    ''' </summary>
    Private Sub tabitemOpenings_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tabitemOpenings.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(8)

        End If
    End Sub

    Private Sub tabitemAdvance_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tabitemAdvance.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(11)

        End If
    End Sub

    Private Sub tabitemText_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tabitemText.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(16)

        End If
    End Sub

    Private Sub tabItemArray_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tabItemArray.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(9)

        End If
    End Sub

    Private Sub TabItemPreferiti_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TabItemPreferiti.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(2)

        End If
    End Sub

    ''' <summary>
    ''' Uses topic 16, the same topic as tabitemText.
    ''' </summary>
    Private Sub txtText_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtText.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(16)

        End If
    End Sub

    Private Sub tabitemMP_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tabitemMP.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(17)

        End If
    End Sub

    Private Sub tabItemNotes_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tabItemNotes.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(19)

        End If
    End Sub

    Private Sub txtNotes_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtNotes.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(18)

        End If
    End Sub

    ''' <summary>
    ''' Like tabitemPosit, opens topic 20 only when the tab item itself has focus.
    ''' </summary>
    Private Sub tabitemProp_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tabitemProp.KeyDown
        If e.Key = Key.F1 AndAlso Keyboard.FocusedElement IsNot Nothing AndAlso Keyboard.FocusedElement.GetType().Name.ToString().ToUpper() = "TABITEM" Then
            Lingua.OpenHelp(20)

        End If
    End Sub

    Private Sub tabitemPar_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tabitemPar.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(23)

        End If
    End Sub

    Private Sub tabitemCutPro_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tabitemCutPro.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(24)

        End If
    End Sub

    Private Sub TabItemGrouop_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles TabItemGrouop.KeyDown
        If e.Key = Key.F1 Then
            Lingua.OpenHelp(21)

        End If
    End Sub

    ''' <summary>
    ''' Returns the union of the geometry bounds of every aperture. It covers all elements when
    ''' AllChildren is True and only the selected ones otherwise. For example, aperture bounds
    ''' (0,0,10,5) and (20,-3,5,5) give minx 0, miny -3, maxx 25 and maxy 5, which is
    ''' Rect(0,-3,25,8).
    ''' </summary>
    Private Function MultiSelectBoundReal(Optional ByVal AllChildren As Boolean = False) As Rect
        ' The starting values of plus and minus 100000000 work as limits only while all
        ' coordinates stay inside that range.
        Dim minx As Double = 100000000
        Dim miny As Double = 100000000
        Dim maxx As Double = -100000000
        Dim maxy As Double = -100000000

        If AllChildren Then
            For Each pp As PassElement In VariabiliGlobali.MyPassP.PassElements

                For Each ap As Apertura In pp.Apertures
                    If ap.GeoDraw.Geometry.Bounds.Left < minx Then
                        minx = ap.GeoDraw.Geometry.Bounds.Left
                    End If
                    If ap.GeoDraw.Geometry.Bounds.Right > maxx Then
                        maxx = ap.GeoDraw.Geometry.Bounds.Right
                    End If
                    If ap.GeoDraw.Geometry.Bounds.Top < miny Then
                        miny = ap.GeoDraw.Geometry.Bounds.Top
                    End If
                    If ap.GeoDraw.Geometry.Bounds.Bottom > maxy Then
                        maxy = ap.GeoDraw.Geometry.Bounds.Bottom
                    End If
                Next

            Next
        Else
            For Each pp As PassElement In SelectedPassElements
                For Each ap As Apertura In pp.Apertures
                    If ap.GeoDraw.Geometry.Bounds.Left < minx Then
                        minx = ap.GeoDraw.Geometry.Bounds.Left
                    End If
                    If ap.GeoDraw.Geometry.Bounds.Right > maxx Then
                        maxx = ap.GeoDraw.Geometry.Bounds.Right
                    End If
                    If ap.GeoDraw.Geometry.Bounds.Top < miny Then
                        miny = ap.GeoDraw.Geometry.Bounds.Top
                    End If
                    If ap.GeoDraw.Geometry.Bounds.Bottom > maxy Then
                        maxy = ap.GeoDraw.Geometry.Bounds.Bottom
                    End If
                Next
            Next
        End If

        Dim TL As New Point(minx, miny)
        Dim Br As New Point(maxx, maxy)

        ' Rect(Point, Point) orders the corners itself. With no apertures, the result is the
        ' square from -100000000 to 100000000 on both axes, not an empty rect.
        Return New Rect(TL, Br)
    End Function
    ''' <summary>
    ''' Does the same as MultiSelectBoundReal for a list given by the caller. An empty list also
    ''' returns the large square made from the starting values.
    ''' </summary>
    Private Function MultiSelectBoundRealFromList(ByVal lista As List(Of PassElement)) As Rect
        Dim minx As Double = 100000000
        Dim miny As Double = 100000000
        Dim maxx As Double = -100000000
        Dim maxy As Double = -100000000


        For Each pp As PassElement In lista
            For Each ap As Apertura In pp.Apertures
                If ap.GeoDraw.Geometry.Bounds.Left < minx Then
                    minx = ap.GeoDraw.Geometry.Bounds.Left
                End If
                If ap.GeoDraw.Geometry.Bounds.Right > maxx Then
                    maxx = ap.GeoDraw.Geometry.Bounds.Right
                End If
                If ap.GeoDraw.Geometry.Bounds.Top < miny Then
                    miny = ap.GeoDraw.Geometry.Bounds.Top
                End If
                If ap.GeoDraw.Geometry.Bounds.Bottom > maxy Then
                    maxy = ap.GeoDraw.Geometry.Bounds.Bottom
                End If
            Next
        Next


        Dim TL As New Point(minx, miny)
        Dim Br As New Point(maxx, maxy)

        Return New Rect(TL, Br)
    End Function
    ''' <summary>
    ''' Uses a single aperture per element: aperture 0, or aperture 1 for a TESTO element that has
    ''' more than one. It leaves out elements whose template has LargeVG set, unless every element
    ''' in the set has it set.
    ''' </summary>
    Private Function MultiSelectBottomBoundReal(Optional ByVal AllChildren As Boolean = False) As Rect
        Dim minx As Double = 100000000
        Dim miny As Double = 100000000
        Dim maxx As Double = -100000000
        Dim maxy As Double = -100000000
        If AllChildren Then

            ' thrls stays True only when every element is LargeVG. With three elements of which
            ' one is LargeVG, thrls is False and only the other two count. With all three LargeVG,
            ' all three count.
            Dim thrls As Boolean = True
            For Each ppp As PassElement In VariabiliGlobali.MyPassP.PassElements
                If ppp.ObjTemplate.largevg = False Then
                    thrls = False
                    Exit For
                End If
            Next

            For Each pp As PassElement In VariabiliGlobali.MyPassP.PassElements
                If pp.ObjTemplate.LargeVG = False Or thrls Then
                    Dim apToFind = pp.Apertures(0)
                    ' ToUpper makes the TESTO match case-insensitive. A TESTO element with a
                    ' single aperture falls back to aperture 0.
                    If pp.TemplateCode.ToUpper = "TESTO" AndAlso pp.Apertures.Count > 1 Then
                        apToFind = pp.Apertures(1)
                    End If

                    If apToFind.GeoDraw.Geometry.Bounds.Left < minx Then
                        minx = apToFind.GeoDraw.Geometry.Bounds.Left
                    End If
                    If apToFind.GeoDraw.Geometry.Bounds.Right > maxx Then
                        maxx = apToFind.GeoDraw.Geometry.Bounds.Right
                    End If
                    If apToFind.GeoDraw.Geometry.Bounds.Top < miny Then
                        miny = apToFind.GeoDraw.Geometry.Bounds.Top
                    End If
                    If apToFind.GeoDraw.Geometry.Bounds.Bottom > maxy Then
                        maxy = apToFind.GeoDraw.Geometry.Bounds.Bottom
                    End If
                End If
            Next
        Else

            ' Same filter as above, applied to the current selection. An empty selection leaves
            ' thrls True and adds nothing.
            Dim thrls As Boolean = True
            For Each ppp As PassElement In SelectedPassElements
                If ppp.ObjTemplate.largevg = False Then
                    thrls = False
                    Exit For
                End If
            Next

            For Each pp As PassElement In SelectedPassElements
                If pp.ObjTemplate.LargeVG = False Or thrls Then
                    Dim apToFind = pp.Apertures(0)
                    If pp.TemplateCode.ToUpper = "TESTO" AndAlso pp.Apertures.Count > 1 Then
                        apToFind = pp.Apertures(1)
                    End If

                    If apToFind.GeoDraw.Geometry.Bounds.Left < minx Then
                        minx = apToFind.GeoDraw.Geometry.Bounds.Left
                    End If
                    If apToFind.GeoDraw.Geometry.Bounds.Right > maxx Then
                        maxx = apToFind.GeoDraw.Geometry.Bounds.Right
                    End If
                    If apToFind.GeoDraw.Geometry.Bounds.Top < miny Then
                        miny = apToFind.GeoDraw.Geometry.Bounds.Top
                    End If
                    If apToFind.GeoDraw.Geometry.Bounds.Bottom > maxy Then
                        maxy = apToFind.GeoDraw.Geometry.Bounds.Bottom
                    End If
                End If
            Next

        End If
        Dim TL As New Point(minx, miny)
        Dim Br As New Point(maxx, maxy)

        ' When no element passes the filter, the result is the same square made from the starting
        ' values as in MultiSelectBoundReal.
        Return New Rect(TL, Br)
    End Function

End Class
