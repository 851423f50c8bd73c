' Spaces the selected drawing elements at a fixed gap from one element flagged as the spacing
' reference, horizontally, vertically or both, then restores the selection and refreshes the
' window. The reference's centre splits the other elements into two sides. Each side is ordered
' outward from the reference and chained, so each element is placed from the bounds of the one
' before it, starting from the reference. Bounds come from the PassElements each element contains,
' which GetListPassElementInUiElement collects. VSettings.ReferencedLayer decides whether the
' "Top" bounds or the bottom bounds drive placement. PosizionaUiEl moves each element, and only
' after every move are the selection, reference flag, adorner, position boxes, ruler and z-order
' updated.
Imports System.Windows.Threading
Imports System.Security.AccessControl
Imports System.Windows.Media.Animation
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports VB = Microsoft.VisualBasic

Imports System.Windows.Media.Effects
Imports System.Runtime.Serialization.Formatters.Binary
Imports Xceed.Wpf.AvalonDock
Imports Xceed.Wpf.AvalonDock.Layout
Imports Xceed.Wpf.AvalonDock.Layout.Serialization
Imports VectorGraphics
Imports System.Printing
Imports System.Windows.Documents
Imports MyTextBox

Imports pco
Imports SharpVectors.Converters
Imports SharpVectors.Renderers.Wpf
Imports System.Linq
Imports System.Xml.Linq
Imports System.Threading.Thread
Imports WPFLibrary

Imports System.Windows.Ink
Imports System.Windows.Xps.Serialization
Imports LicenseManager
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' x is the horizontal gap and y the vertical gap, and a value of zero or less skips that
    ''' direction. mode 0 sets the gap between facing edges, and any other mode sets the distance
    ''' between centres.
    ''' </summary>
    Private Sub SpaziaFigure20(ByVal x As Double, ByVal y As Double, ByVal mode As Integer)
        'mode 0 standard 1 centrato
        Dim initElement As UIElement
        ' This copy of the selection is taken before anything moves and is used at the end to
        ' reselect the same elements after DeselectAll.
        Dim listElementsSelected As New List(Of UIElement)
        For Each element In selectedElements
            listElementsSelected.Add(element)
        Next

        ' The reference is the first selected element flagged by GetAsSpacingReference. If no
        ' element is flagged, indexing the empty list throws.
        initElement = selectedElements.Where(Function(t) DrawingGroupExtendedProperty.GetAsSpacingReference(t)).ToList(0)

        If x > 0 Then
            Dim borderGroups As Double
            Dim referenceBounds = DrGr(initElement).Bounds
            ' Horizontal centre of the reference, rounded to 3 decimals. For example, Left 10 and
            ' Right 30 give 20.
            borderGroups = Math.Round((referenceBounds.Left + referenceBounds.Right) / 2, 3)
            Dim listTurnElements As New List(Of UIElement)
            Dim listGroupTurnElements As New List(Of UIElement)
            ' The first list holds the other elements whose centre lies right of borderGroups, the
            ' second those whose centre lies left of it.
            listTurnElements.InsertRange(0, selectedElements.Where(Function(t) t IsNot initElement AndAlso (DrGr(t).Bounds.Left + DrGr(t).Bounds.Right) / 2 >= borderGroups).ToList)
            listGroupTurnElements.InsertRange(0, selectedElements.Where(Function(t) t IsNot initElement AndAlso (DrGr(t).Bounds.Left + DrGr(t).Bounds.Right) / 2 < borderGroups).ToList)
            ' Left is rounded to 3 decimals so that values differing only by tiny errors compare
            ' equal. List.Sort is not stable, so ties keep no fixed order.
            listTurnElements.Sort(Function(ui1, ui2) As Integer
                                      Return Math.Round(DrGr(ui1).Bounds.Left, 3).CompareTo(Math.Round(DrGr(ui2).Bounds.Left, 3))
                                  End Function)
            listGroupTurnElements.Sort(Function(ui1, ui2) As Integer
                                           Return Math.Round(DrGr(ui1).Bounds.Left, 3).CompareTo(Math.Round(DrGr(ui2).Bounds.Left, 3))
                                       End Function)
            ' The list is sorted ascending and then reversed, so the left side also runs from the
            ' element nearest the reference outward.
            listGroupTurnElements.Reverse()
            ' The reference sits at index 0 of both lists, so each loop starts at 1 and places
            ' every element from the one before it, the first from the reference.
            listGroupTurnElements.Insert(0, initElement)
            listTurnElements.Insert(0, initElement)
            Dim newLeft As Double
            Dim newTop As Double
            For i = 1 To listTurnElements.Count - 1
                If VSettings.ReferencedLayer = "Top" Then
                    Dim GetBoundsPi1 = GetListPassElementInUiElement(listTurnElements(i - 1))
                    Dim GetBoundsPi2 = GetListPassElementInUiElement(listTurnElements(i))
                    Dim boundsPi1 = MultiSelectBoundRealFromList(GetBoundsPi1)
                    Dim boundsPi2 = MultiSelectBoundRealFromList(GetBoundsPi2)
                    If mode = 0 Then
                        ' Edge gap: the left edge goes x past the previous right edge, so a
                        ' previous Right of 50 with x 10 gives Left 60, and Top is kept. Format
                        ' turns the value into text with VSettings.FormatString, and the
                        ' assignment converts it back to Double, so positions take that format's
                        ' precision.
                        newLeft = Format(boundsPi1.Right + x, VSettings.FormatString)
                        newTop = Format(boundsPi2.Top, VSettings.FormatString)
                    Else
                        ' Centre gap: with a previous Left of 40 and Right of 60 (centre 50), x 30
                        ' and Width 20, Left becomes 70 and the new centre is 80, which is 30 from
                        ' 50.
                        newLeft = Format((boundsPi1.Right + boundsPi1.Left) / 2 + x - boundsPi2.Width / 2, VSettings.FormatString)
                        newTop = Format(boundsPi2.Top, VSettings.FormatString)
                    End If
                Else
                    Dim GetBoundsPi1 = GetListPassElementInUiElement(listTurnElements(i - 1))
                    Dim GetBoundsPi2 = GetListPassElementInUiElement(listTurnElements(i))
                    Dim GetBoundsPi3 = GetListPassElementInUiElement(listTurnElements(i))
                    ' Bottom-layer placement measures the gap on
                    ' MultiSelectBottomBoundRealFromList bounds but positions with
                    ' MultiSelectBoundRealFromList bounds of the same PassElements, since
                    ' GetBoundsPi2 and GetBoundsPi3 hold the same list.
                    Dim groupBoundsPi1 = MultiSelectBottomBoundRealFromList(GetBoundsPi1)
                    Dim groupBoundsPi2 = MultiSelectBottomBoundRealFromList(GetBoundsPi2)
                    Dim boundsPi3 = MultiSelectBoundRealFromList(GetBoundsPi3)
                    If mode = 0 Then
                        ' Subtracting the offset between the two kinds of bounds' Left edges puts
                        ' the bottom bounds x past the previous ones. For example, a previous
                        ' bottom Right of 50, x 10, and a bottom Left of 42 against a Left of 40
                        ' give 50 + 10 - 2 = 58, so the bottom bounds start at 60. The Top
                        ' expression reduces to boundsPi3.Top, which leaves the vertical position
                        ' unchanged.
                        newLeft = Format(groupBoundsPi1.Right + x - (groupBoundsPi2.Left - boundsPi3.Left), VSettings.FormatString)
                        newTop = Format(groupBoundsPi2.Top - (groupBoundsPi2.Top - boundsPi3.Top), VSettings.FormatString)
                    Else
                        ' The new Left is the previous bottom bounds' centre plus x, less half the
                        ' width of boundsPi3.
                        newLeft = Format((groupBoundsPi1.Right + groupBoundsPi1.Left) / 2 + x - boundsPi3.Width / 2, VSettings.FormatString)
                        newTop = Format(groupBoundsPi2.Top - (groupBoundsPi2.Top - boundsPi3.Top), VSettings.FormatString)
                    End If
                End If
                ' PosizionaUiEl receives the computed top-left point for this element.
                PosizionaUiEl(listTurnElements(i), New Point(newLeft, newTop))
            Next
            For i = 1 To listGroupTurnElements.Count - 1
                If VSettings.ReferencedLayer = "Top" Then
                    Dim GetBoundsPi1 = GetListPassElementInUiElement(listGroupTurnElements(i - 1))
                    Dim GetBoundsPi2 = GetListPassElementInUiElement(listGroupTurnElements(i))
                    Dim boundsPi1 = MultiSelectBoundRealFromList(GetBoundsPi1)
                    Dim boundsPi2 = MultiSelectBoundRealFromList(GetBoundsPi2)
                    If mode = 0 Then
                        ' This mirrors the right side: the right edge ends x before the previous
                        ' left edge. A previous Left of 100, x 10 and Width 30 give Left 60 and
                        ' Right 90.
                        newLeft = Format(boundsPi1.Left - x - boundsPi2.Width, VSettings.FormatString)
                        newTop = Format(boundsPi2.Top, VSettings.FormatString)
                    Else
                        newLeft = Format((boundsPi1.Left + boundsPi1.Right) / 2 - x - boundsPi2.Width / 2, VSettings.FormatString)
                        newTop = Format(boundsPi2.Top, VSettings.FormatString)
                    End If

                Else
                    Dim GetBoundsPi1 = GetListPassElementInUiElement(listGroupTurnElements(i - 1))
                    Dim GetBoundsPi2 = GetListPassElementInUiElement(listGroupTurnElements(i))
                    Dim GetBoundsPi3 = GetListPassElementInUiElement(listGroupTurnElements(i))
                    Dim groupBoundsPi1 = MultiSelectBottomBoundRealFromList(GetBoundsPi1)
                    Dim groupBoundsPi2 = MultiSelectBottomBoundRealFromList(GetBoundsPi2)
                    Dim boundsPi3 = MultiSelectBoundRealFromList(GetBoundsPi3)
                    If mode = 0 Then
                        ' The same offset correction applies here, and subtracting the bottom
                        ' bounds' width puts their right edge x before the previous bottom bounds'
                        ' left edge.
                        newLeft = Format(groupBoundsPi1.Left - x - (groupBoundsPi2.Left - boundsPi3.Left) - groupBoundsPi2.Width, VSettings.FormatString)
                        newTop = Format(groupBoundsPi2.Top - (groupBoundsPi2.Top - boundsPi3.Top), VSettings.FormatString)
                    Else
                        newLeft = Format((groupBoundsPi1.Left + groupBoundsPi1.Right) / 2 - x - boundsPi3.Width / 2, VSettings.FormatString)
                        newTop = Format(groupBoundsPi2.Top - (groupBoundsPi2.Top - boundsPi3.Top), VSettings.FormatString)
                    End If
                End If
                PosizionaUiEl(listGroupTurnElements(i), New Point(newLeft, newTop))
            Next
        End If

        ' When both gaps are positive, this vertical pass runs after the horizontal one has
        ' already moved the elements.
        If y > 0 Then
            Dim borderGroups As Double
            Dim referenceBounds = DrGr(initElement).Bounds
            ' Vertical centre of the reference: the first list holds the other elements whose
            ' centre lies above it on the canvas, the second those whose centre lies below it.
            borderGroups = Math.Round((referenceBounds.Top + referenceBounds.Bottom) / 2, 3)

            Dim listTurnElements As New List(Of UIElement)
            Dim listGroupTurnElements As New List(Of UIElement)
            listTurnElements.InsertRange(0, selectedElements.Where(Function(t) t IsNot initElement AndAlso (DrGr(t).Bounds.Top + DrGr(t).Bounds.Bottom) / 2 < borderGroups).ToList)
            listGroupTurnElements.InsertRange(0, selectedElements.Where(Function(t) t IsNot initElement AndAlso (DrGr(t).Bounds.Top + DrGr(t).Bounds.Bottom) / 2 >= borderGroups).ToList)
            ' Comparing ui2 with ui1 sorts by Top from largest to smallest, so this list, whose
            ' centres are smaller than the reference's, starts with the element nearest the
            ' reference.
            listTurnElements.Sort(Function(ui1, ui2) As Integer
                                      Return Math.Round(DrGr(ui2).Bounds.Top, 3).CompareTo(Math.Round(DrGr(ui1).Bounds.Top, 3))
                                  End Function)
            listGroupTurnElements.Sort(Function(ui1, ui2) As Integer
                                           Return Math.Round(DrGr(ui2).Bounds.Top, 3).CompareTo(Math.Round(DrGr(ui1).Bounds.Top, 3))
                                       End Function)
            ' Reversing gives ascending Top, so this list, whose centres are at or past the
            ' reference's, also starts with the element nearest the reference.
            listGroupTurnElements.Reverse()
            listGroupTurnElements.Insert(0, initElement)
            listTurnElements.Insert(0, initElement)
            Dim newLeft As Double
            Dim newTop As Double
            For i = 1 To listTurnElements.Count - 1
                If VSettings.ReferencedLayer = "Top" Then
                    Dim GetBoundsPi1 = GetListPassElementInUiElement(listTurnElements(i - 1))
                    Dim GetBoundsPi2 = GetListPassElementInUiElement(listTurnElements(i))
                    Dim boundsPi1 = MultiSelectBoundRealFromList(GetBoundsPi1)
                    Dim boundsPi2 = MultiSelectBoundRealFromList(GetBoundsPi2)
                    If mode = 0 Then
                        newLeft = Format(boundsPi2.Left, VSettings.FormatString)
                        ' Each Top lands y past the previous Bottom, so a previous Bottom of 80
                        ' with y 5 gives Top 85, and Left is kept.
                        newTop = Format(boundsPi1.Bottom + y, VSettings.FormatString)
                    Else
                        newLeft = Format(boundsPi2.Left, VSettings.FormatString)
                        ' The distance between centres is y: a previous Top of 60 and Bottom of 80
                        ' (centre 70), with y 25 and Height 10, give Top 90 and centre 95.
                        newTop = Format((boundsPi1.Bottom + boundsPi1.Top) / 2 + y - boundsPi2.Height / 2, VSettings.FormatString)
                    End If

                Else
                    Dim GetBoundsPi1 = GetListPassElementInUiElement(listTurnElements(i - 1))
                    Dim GetBoundsPi2 = GetListPassElementInUiElement(listTurnElements(i))
                    Dim GetBoundsPi3 = GetListPassElementInUiElement(listTurnElements(i))
                    Dim groupBoundsPi1 = MultiSelectBottomBoundRealFromList(GetBoundsPi1)
                    Dim groupBoundsPi2 = MultiSelectBottomBoundRealFromList(GetBoundsPi2)
                    Dim boundsPi3 = MultiSelectBoundRealFromList(GetBoundsPi3)
                    If mode = 0 Then
                        ' The Left expression reduces to boundsPi3.Left. The Top subtracts the
                        ' offset between the two kinds of bounds' Top edges, so the gap of y is
                        ' kept on the bottom bounds.
                        newLeft = Format(groupBoundsPi2.Left - (groupBoundsPi2.Left - boundsPi3.Left), VSettings.FormatString)
                        newTop = Format(groupBoundsPi1.Bottom + y - (groupBoundsPi2.Top - boundsPi3.Top), VSettings.FormatString)
                    Else
                        newLeft = Format(groupBoundsPi2.Left - (groupBoundsPi2.Left - boundsPi3.Left), VSettings.FormatString)
                        newTop = Format((groupBoundsPi1.Bottom + groupBoundsPi1.Top) / 2 + y - boundsPi3.Height / 2, VSettings.FormatString)
                    End If
                End If
                PosizionaUiEl(listTurnElements(i), New Point(newLeft, newTop))
            Next
            For i = 1 To listGroupTurnElements.Count - 1
                If VSettings.ReferencedLayer = "Top" Then
                    Dim GetBoundsPi1 = GetListPassElementInUiElement(listGroupTurnElements(i - 1))
                    Dim GetBoundsPi2 = GetListPassElementInUiElement(listGroupTurnElements(i))
                    Dim boundsPi1 = MultiSelectBoundRealFromList(GetBoundsPi1)
                    Dim boundsPi2 = MultiSelectBoundRealFromList(GetBoundsPi2)
                    If mode = 0 Then
                        newLeft = Format(boundsPi2.Left, VSettings.FormatString)
                        ' The Bottom ends y before the previous Top, so a previous Top of 100, y 5
                        ' and Height 20 give Top 75, and Left is kept.
                        newTop = Format(boundsPi1.Top - y - boundsPi2.Height, VSettings.FormatString)
                    Else
                        newLeft = Format(boundsPi2.Left, VSettings.FormatString)
                        newTop = Format((boundsPi1.Top + boundsPi1.Bottom) / 2 - y - boundsPi2.Height / 2, VSettings.FormatString)
                    End If
                Else
                    Dim GetBoundsPi1 = GetListPassElementInUiElement(listGroupTurnElements(i - 1))
                    Dim GetBoundsPi2 = GetListPassElementInUiElement(listGroupTurnElements(i))
                    Dim GetBoundsPi3 = GetListPassElementInUiElement(listGroupTurnElements(i))
                    Dim groupBoundsPi1 = MultiSelectBottomBoundRealFromList(GetBoundsPi1)
                    Dim groupBoundsPi2 = MultiSelectBottomBoundRealFromList(GetBoundsPi2)
                    Dim boundsPi3 = MultiSelectBoundRealFromList(GetBoundsPi3)
                    If mode = 0 Then
                        newLeft = Format(groupBoundsPi2.Left - (groupBoundsPi2.Left - boundsPi3.Left), VSettings.FormatString)
                        ' Subtracting the bottom bounds' height and the Top offset puts the bottom
                        ' bounds' lower edge y before the previous bottom bounds' Top.
                        newTop = Format(groupBoundsPi1.Top - y - (groupBoundsPi2.Top - boundsPi3.Top) - groupBoundsPi2.Height, VSettings.FormatString)
                    Else
                        newLeft = Format(groupBoundsPi2.Left - (groupBoundsPi2.Left - boundsPi3.Left), VSettings.FormatString)
                        newTop = Format((groupBoundsPi1.Top + groupBoundsPi1.Bottom) / 2 - y - boundsPi3.Height / 2, VSettings.FormatString)
                    End If
                End If
                PosizionaUiEl(listGroupTurnElements(i), New Point(newLeft, newTop))
            Next
        End If
        DeselectAll()
        For Each element In listElementsSelected
            SelectUIElement(element, False)
            ' The loop clears the reference flag on every element, the reference included, so the
            ' next step sets it again on the reference alone.
            DrawingGroupExtendedProperty.SetAsSpacingReference(element, False)
        Next
        DrawingGroupExtendedProperty.SetAsSpacingReference(initElement, True)
        RefreshResizingAdorner()
        Dim m1, m2 As Double
        ' The position boxes show the selection's top-left from the same kind of bounds the layer
        ' setting used for placement. The "Top" layer fills updPosX and updPosY, and any other
        ' layer fills the Bottom boxes.
        If VSettings.ReferencedLayer = "Top" Then
            m1 = MultiSelectBoundReal(False).Left
            m2 = MultiSelectBoundReal(False).Top
            updPosX.Text = m1
            updPosY.Text = m2
        Else
            m1 = MultiSelectBottomBoundReal(False).Left
            m2 = MultiSelectBottomBoundReal(False).Top
            updPosXBottom.Text = m1
            updPosYBottom.Text = m2
        End If

        ' Ruler, z-order and interface refresh run last, after all moves and the rebuilt
        ' selection.
        UpdateRuler()
        SetZindex()
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' Collects, in MyPassP.PassElements order, each PassElement that UiElementContainsPassElement
    ''' finds inside the element's DrGr, and returns an empty list when none match. The bound
    ''' helpers used above compute each element's placement bounds from this list.
    ''' </summary>
    Private Function GetListPassElementInUiElement(ByRef UiEl As UIElement) As List(Of PassElement)
        Dim ListPassElement As New List(Of PassElement)
        For Each Pi In MyPassP.PassElements
            If UiElementContainsPassElement(Pi, DrGr(UiEl)) Then
                ListPassElement.Add(Pi)
            End If
        Next
        Return ListPassElement
    End Function

End Class
