' Merges cut paths whose end points touch into longer single paths. The button handler merges a
' selection that OKperUnioneTracciati has checked. UnioneTracciatiAutomatica picks and groups its
' own candidates. Both routines turn each aperture's line-segment figures into point lists, chain
' them with UnioneTracciati, take the source elements out of MyPassP.PassElements, and add one new
' PassElement per chain built from a V000. The new element copies the cut index, blade lift and
' oval overcut of the sources. After that the canvas is redrawn from MyPassP.PassElements. The
' same file also holds the autosave timer tick and the Bézier point and length helpers.
Imports System.Data.OleDb
Imports System.IO
Imports System.Drawing.Printing
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports VStudioClass
Imports SharpVectors.Converters
Imports SharpVectors.Renderers.Wpf
Imports _0_WPFLibrary
Imports System.Printing

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Quote Stuff"


    ''' <summary>
    ''' Runs only when OKperUnioneTracciati passes, so every selected element shares the same tool,
    ''' layer, cut type and CutIndex, and that lets the first element stand for all of them.
    ''' </summary>
    Private Sub cmdUnione_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdUnione.Click
        If Me.OKperUnioneTracciati Then
            Dim passelements As New List(Of PassElement)
            For i As Integer = 0 To SelectedPassElements.Count - 1
                passelements.Add(SelectedPassElements(i))
            Next

            ' Blade lift and oval overcut come from the first selected element only and are
            ' stamped onto every merged result.
            Dim OvalOvercut As Double = SelectedPassElements(0).OvalOvercut
            Dim LiftBlade As Boolean = SelectedPassElements(0).LiftBlade

            Dim TracciatiUniti As New List(Of List(Of Point))
            Dim Tracciati As New List(Of List(Of Point))
            Dim Tracciato As New List(Of Point)
            For Each pe As PassElement In passelements
                For Each apz In pe.Apertures
                    ' Every segment must be a LineSegment, or DirectCast throws
                    ' InvalidCastException. Each figure becomes one point list: its start point
                    ' followed by each segment end.
                    For Each pf As PathFigure In CType(apz.GeoDraw.Geometry, PathGeometry).Figures
                        Tracciato = New List(Of Point)
                        Tracciato.Add(pf.StartPoint)
                        For j As Integer = 0 To pf.Segments.Count - 1
                            Tracciato.Add(DirectCast(pf.Segments(j), LineSegment).Point)
                        Next
                        Tracciati.Add(Tracciato)
                    Next
                Next
            Next

            ' UnioneTracciati empties Tracciati while chaining. Figures that touch nothing come
            ' back as chains of their own.
            TracciatiUniti = Me.UnioneTracciati(Tracciati)
            For Each pe As PassElement In passelements
                ' The originals are removed before the replacements are added, so the merged paths
                ' replace them instead of being drawn twice.
                MyPassP.PassElements.Remove(pe)
            Next
            Dim SingleGeo As New PathGeometry
            Dim listLayerIndex As New List(Of Short)
            Dim listCutType As New List(Of EnumClass.TypeOfCut)
            Dim listUtensili As New List(Of String)
            ' The layer, cut type and tool lists hold a single entry each, taken from the first
            ' aperture of the first element. The same lists are shared by every new element.
            listLayerIndex.Add(CShort(passelements(0).Apertures(0).Layer))
            listCutType.Add(passelements(0).Apertures(0).CutType)
            listUtensili.Add(passelements(0).Apertures(0).UtensileCode)
            For Each Tracciato In TracciatiUniti
                SingleGeo = New PathGeometry
                Dim SinglePathF As New PathFigure With {.StartPoint = New Point(Tracciato(0).X, Tracciato(0).Y)}
                For i As Integer = 1 To Tracciato.Count - 1
                    SinglePathF.Segments.Add(New LineSegment(New Point(Tracciato(i).X, Tracciato(i).Y), True))
                Next
                ' Nearly closes a chain whose ends lie within 0.1 mm but are not identical. The
                ' last vertex is moved onto the start point. The check needs more than two
                ' segments, so short chains stay open.
                If Millimetri(Distanza(SinglePathF.StartPoint, DirectCast(SinglePathF.Segments(SinglePathF.Segments.Count - 1), LineSegment).Point)) <= 0.1 And SinglePathF.StartPoint <> DirectCast(SinglePathF.Segments(SinglePathF.Segments.Count - 1), LineSegment).Point And SinglePathF.Segments.Count > 2 Then
                    SinglePathF.Segments(SinglePathF.Segments.Count - 1) = New LineSegment(New Point(SinglePathF.StartPoint.X, SinglePathF.StartPoint.Y), True)
                End If
                SingleGeo.Figures.Add(SinglePathF)
                Dim Vector0000 As New V000(New List(Of PathGeometry) From {SingleGeo})

                ' One PassElement per merged chain. Its apertures also get the CutIndex, blade
                ' lift and overcut, because those are read per aperture elsewhere.
                Dim pe As New PassElement(DirectCast(Vector0000, Object), listLayerIndex, listCutType, listUtensili)
                pe.CutIndex = passelements(0).CutIndex
                pe.LiftBlade = LiftBlade
                pe.OvalOvercut = OvalOvercut
                MyPassP.PassElements.Add(pe)
                For Each a In pe.Apertures
                    a.CutIndex = passelements(0).CutIndex
                    a.LiftBlade = LiftBlade
                    a.OvalOvercut = OvalOvercut
                Next
            Next

            DeselectAll()
            AggiornaInterfaccia()
            ' The whole canvas is cleared and every remaining element redrawn, so the removed
            ' originals disappear.
            CanvasPP.Children.Clear()
            For Each pe As PassElement In MyPassP.PassElements
                pe.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, False, False)
            Next
            AggiornaInterfaccia()
            AggiornaStatusBar()
        End If
    End Sub

    ''' <summary>
    ''' Selection mode applies when anything is selected. Then only selected elements are merged,
    ''' and rejected ones are reselected afterwards. Otherwise every element in MyPassP is scanned
    ''' and rejected ones are silently left alone.
    ''' </summary>
    Private Sub UnioneTracciatiAutomatica()
        Dim lavorazioniscartate As New List(Of PassElement)
        Dim CategorieDaUnire As New List(Of EnumClass.TypeOfCut) From {EnumClass.TypeOfCut.FoldingCut, EnumClass.TypeOfCut.PartCut, EnumClass.TypeOfCut.PerforantedPart, EnumClass.TypeOfCut.PerforantedZipper, EnumClass.TypeOfCut.PerforatedFolding}
        Dim PassElementList As New List(Of PassElement)
        Dim SoloSelezionati As Boolean

        If SelectedPassElements.Count > 0 Then
            SoloSelezionati = True
            For Each pe As PassElement In SelectedPassElements
                ' The first aperture's cut type must be one of the five categories. Every aperture
                ' must share that cut type and tool, and must sit on layer 1.
                If CategorieDaUnire.Contains(pe.Apertures(0).CutType) Then
                    Dim TutteApertureUguali As Boolean = True
                    For i As Integer = 0 To pe.Apertures.Count - 1
                        If pe.Apertures(i).UtensileCode <> pe.Apertures(0).UtensileCode Or Not pe.Apertures(i).CutType = pe.Apertures(0).CutType Or Not pe.Apertures(i).Layer = 1 Then TutteApertureUguali = False
                        If Not TutteApertureUguali Then Exit For
                    Next
                    If TutteApertureUguali Then
                        PassElementList.Add(pe)
                    Else
                        lavorazioniscartate.Add(pe)
                    End If
                Else
                    lavorazioniscartate.Add(pe)
                End If
            Next
        Else
            For Each pe As PassElement In MyPassP.PassElements
                If CategorieDaUnire.Contains(pe.Apertures(0).CutType) Then
                    Dim TutteApertureUguali As Boolean = True
                    For i As Integer = 0 To pe.Apertures.Count - 1
                        If pe.Apertures(i).UtensileCode <> pe.Apertures(0).UtensileCode Or Not pe.Apertures(i).CutType = pe.Apertures(0).CutType Or Not pe.Apertures(i).Layer = 1 Then TutteApertureUguali = False
                        If Not TutteApertureUguali Then Exit For
                    Next
                    If TutteApertureUguali Then PassElementList.Add(pe)
                End If
            Next
        End If

        Dim PassElementListOrdered As New List(Of List(Of PassElement))
        ' Groups candidates by the first aperture's cut type and tool and by CutIndex. Groups are
        ' only created when no match exists, so each key has one group and at most one match is
        ' found. A group of one element is still rebuilt as a fresh element.
        For Each pe As PassElement In PassElementList
            Dim Trovato As Boolean = False
            For i As Integer = 0 To PassElementListOrdered.Count - 1
                If PassElementListOrdered(i)(0).Apertures(0).CutType = pe.Apertures(0).CutType And PassElementListOrdered(i)(0).Apertures(0).UtensileCode = pe.Apertures(0).UtensileCode And PassElementListOrdered(i)(0).CutIndex = pe.CutIndex Then
                    PassElementListOrdered(i).Add(pe)
                    Trovato = True
                End If
            Next
            If Not Trovato Then
                Dim listapecorrente As New List(Of PassElement)
                listapecorrente.Add(pe)
                PassElementListOrdered.Add(listapecorrente)
            End If
        Next


        DeselectAll()
        For Each LP As List(Of PassElement) In PassElementListOrdered
            Dim selectedPE As New List(Of PassElement)
            Dim OCIndex As String = LP(0).CutIndex
            Dim OvalOvercut As Double = LP(0).OvalOvercut
            Dim LiftBlade As Boolean = LP(0).LiftBlade
            For i As Integer = 0 To LP.Count - 1
                selectedPE.Add(LP(i))
            Next

            ' Same flattening as the button handler, and every segment must again be a
            ' LineSegment. This path has no near-closure step.
            Dim TracciatiUniti As New List(Of List(Of Point))
            Dim Tracciati As New List(Of List(Of Point))
            Dim Tracciato As New List(Of Point)
            For Each pe As PassElement In selectedPE
                For Each apz In pe.Apertures
                    For Each pf As PathFigure In CType(apz.GeoDraw.Geometry, PathGeometry).Figures
                        Tracciato = New List(Of Point)
                        Tracciato.Add(pf.StartPoint)
                        For j As Integer = 0 To pf.Segments.Count - 1
                            Tracciato.Add(DirectCast(pf.Segments(j), LineSegment).Point)
                        Next
                        Tracciati.Add(Tracciato)
                    Next
                Next
            Next

            TracciatiUniti = Me.UnioneTracciati(Tracciati)
            For Each pe As PassElement In selectedPE
                MyPassP.PassElements.Remove(pe)
            Next
            Dim SingleGeo As New PathGeometry
            Dim listLayerIndex As New List(Of Short)
            Dim listCutType As New List(Of EnumClass.TypeOfCut)
            Dim listUtensili As New List(Of String)
            listLayerIndex.Add(CShort(selectedPE(0).Apertures(0).Layer))
            listCutType.Add(selectedPE(0).Apertures(0).CutType)
            listUtensili.Add(selectedPE(0).Apertures(0).UtensileCode)
            For Each Tracciato In TracciatiUniti
                SingleGeo = New PathGeometry
                Dim SinglePathF As New PathFigure With {.StartPoint = New Point(Tracciato(0).X, Tracciato(0).Y)}
                For i As Integer = 1 To Tracciato.Count - 1
                    SinglePathF.Segments.Add(New LineSegment(New Point(Tracciato(i).X, Tracciato(i).Y), True))
                Next
                SingleGeo.Figures.Add(SinglePathF)
                Dim Vector0000 As New V000(New List(Of PathGeometry) From {SingleGeo})

                Dim pe As New PassElement(DirectCast(Vector0000, Object), listLayerIndex, listCutType, listUtensili)
                ' This path copies CutIndex onto the new element and its apertures, so regrouping
                ' on a later run still works.
                pe.CutIndex = OCIndex
                pe.LiftBlade = LiftBlade
                pe.OvalOvercut = OvalOvercut
                MyPassP.PassElements.Add(pe)
                For Each a In pe.Apertures
                    a.CutIndex = OCIndex
                    a.LiftBlade = LiftBlade
                    a.OvalOvercut = OvalOvercut
                Next
                ' In selection mode each new element is marked selected, so the selection still
                ' covers the merged work.
                If SoloSelezionati Then
                    pe.isSelected = True
                    SelectedPassElements.Add(pe)
                End If
            Next
        Next
        ' Rejected elements were never removed. They are only reselected, because DeselectAll
        ' cleared their state earlier.
        If SoloSelezionati Then
            For Each pe As PassElement In lavorazioniscartate
                pe.isSelected = True
                SelectedPassElements.Add(pe)
            Next
        End If

        AggiornaInterfaccia()
        ' Only Image children are removed before redrawing, unlike the full Clear in the button
        ' handler. Other canvas children survive, and SetZindex then restores the stacking order.
        Dim cancellami As New List(Of UIElement)
        For Each UI As UIElement In CanvasPP.Children
            If TypeOf UI Is Image Then cancellami.Add(UI)
        Next
        For Each UI As UIElement In cancellami
            CanvasPP.Children.Remove(UI)
        Next
        For Each pe As PassElement In MyPassP.PassElements
            pe.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, False, False)
        Next
        SetZindex()
        AggiornaInterfaccia()
        AggiornaStatusBar()
    End Sub
    ''' <summary>
    ''' Returns False for fewer than two selected elements. Otherwise it returns True only if every
    ''' element has TemplateCode "V000" (in any letter case) and every aperture matches the first
    ''' element's tool, layer, cut type and CutIndex.
    ''' </summary>
    Private Function OKperUnioneTracciati() As Boolean
        If SelectedPassElements.Count < 2 Then Return False
        Dim TypeOfCut As EnumClass.TypeOfCut = SelectedPassElements(0).Apertures(0).CutType
        Dim LayerIndex As Integer = SelectedPassElements(0).Apertures(0).Layer
        Dim UtensileCode As String = SelectedPassElements(0).Apertures(0).UtensileCode
        Dim OverCutIndex As String = SelectedPassElements(0).CutIndex
        Dim TutteUguali As Boolean = True
        For Each pe As PassElement In SelectedPassElements
            If Not pe.TemplateCode.ToUpper = "V000" Then
                TutteUguali = False
                Exit For
            End If
            For Each ap As Apertura In pe.Apertures
                If ap.UtensileCode <> UtensileCode Or Not ap.Layer = LayerIndex Or Not ap.CutType = TypeOfCut Or Not pe.CutIndex = OverCutIndex Then
                    TutteUguali = False

                    Exit For
                End If
            Next
            If Not TutteUguali Then Exit For
        Next
        Return TutteUguali
    End Function
    ''' <summary>
    ''' A greedy chaining pass that consumes TracciatiIn, leaving it empty. Index 0 seeds a chain.
    ''' The loop repeatedly takes the first other path with an end within 0.3 mm of either end of
    ''' the chain, joins it, and removes it, until nothing matches. Then the seed is dropped and the
    ''' chain is output. Each path needs at least two points. Example: [(0,0),(10,0)] plus
    ''' [(10,0),(20,0)] becomes [(0,0),(20,0)].
    ''' </summary>
    Public Function UnioneTracciati(ByVal TracciatiIn As List(Of List(Of Point))) As List(Of List(Of Point))
        Dim ListOutput As New List(Of List(Of Point))
        Dim TolleranzaDistanzaPunti As Double = ConvertUM("MM", 0.3)
        While TracciatiIn.Count > 0
            Dim IndexPunteggio As Integer = 0
            Dim Tracciato As New List(Of Point)
            ' The chain is a copy, so inserting points never changes the seed list still held at
            ' index 0.
            Tracciato.InsertRange(0, TracciatiIn(0))
            While IndexPunteggio <> -1
                IndexPunteggio = -1
                ' The search starts at 1, so the seed never matches itself. Matches always have
                ' index 1 or more, so removing them keeps the seed at index 0.
                For i As Integer = 1 To TracciatiIn.Count - 1
                    ' Chain start touches the other path's start. The shared point is dropped and
                    ' the rest is reversed before prepending, so the points stay in order along
                    ' the chain.
                    If Distanza(Tracciato(0), TracciatiIn(i)(0)) <= TolleranzaDistanzaPunti Then
                        Dim tracciato1 As New List(Of Point)
                        tracciato1.InsertRange(0, TracciatiIn(i))
                        tracciato1.RemoveAt(0)
                        ' If the joined neighbour, the chain start and the next chain point lie on
                        ' one line going the same way, the chain's start vertex is redundant and
                        ' removed. The two collinear segments become one.
                        If StessaRettaStessaDirezione(tracciato1(0), Tracciato(0), Tracciato(1)) Then Tracciato.RemoveAt(0)
                        tracciato1.Reverse()
                        Tracciato.InsertRange(0, tracciato1)
                        IndexPunteggio = i
                        Exit For
                    ElseIf Distanza(Tracciato(0), TracciatiIn(i)(TracciatiIn(i).Count - 1)) <= TolleranzaDistanzaPunti Then
                        Dim tracciato1 As New List(Of Point)
                        tracciato1.InsertRange(0, TracciatiIn(i))
                        tracciato1.RemoveAt(tracciato1.Count - 1)
                        If StessaRettaStessaDirezione(tracciato1(tracciato1.Count - 1), Tracciato(0), Tracciato(1)) Then Tracciato.RemoveAt(0)
                        Tracciato.InsertRange(0, tracciato1)
                        IndexPunteggio = i
                        Exit For
                    ElseIf Distanza(Tracciato(Tracciato.Count - 1), TracciatiIn(i)(0)) <= TolleranzaDistanzaPunti Then
                        Dim tracciato1 As New List(Of Point)
                        tracciato1.InsertRange(0, TracciatiIn(i))
                        tracciato1.RemoveAt(0)
                        If StessaRettaStessaDirezione(Tracciato(Tracciato.Count - 2), Tracciato(Tracciato.Count - 1), tracciato1(0)) Then Tracciato.RemoveAt(Tracciato.Count - 1)
                        Tracciato.InsertRange(Tracciato.Count, tracciato1)
                        IndexPunteggio = i
                        Exit For
                    ElseIf Distanza(Tracciato(Tracciato.Count - 1), TracciatiIn(i)(TracciatiIn(i).Count - 1)) <= TolleranzaDistanzaPunti Then
                        Dim tracciato1 As New List(Of Point)
                        tracciato1.InsertRange(0, TracciatiIn(i))
                        tracciato1.RemoveAt(tracciato1.Count - 1)
                        If StessaRettaStessaDirezione(Tracciato(Tracciato.Count - 2), Tracciato(Tracciato.Count - 1), tracciato1(tracciato1.Count - 1)) Then Tracciato.RemoveAt(Tracciato.Count - 1)
                        tracciato1.Reverse()
                        Tracciato.InsertRange(Tracciato.Count, tracciato1)
                        IndexPunteggio = i
                        Exit For
                    End If
                Next
                If IndexPunteggio <> -1 Then TracciatiIn.RemoveAt(IndexPunteggio)
            End While
            ' Only the seed is left at index 0 once no more joins occur. Removing it lets the
            ' outer loop seed the next chain from the remaining paths.
            TracciatiIn.RemoveAt(0)
            ListOutput.Add(Tracciato)
        End While
        Return ListOutput
    End Function

    ''' <summary>
    ''' True when p1→p2 and p2→p3 lie on one line and Direzione reports the same value for both
    ''' steps. Slopes and intercepts are rounded to 4 decimals. Example: (0,0),(1,2),(2,4) gives
    ''' slope 2 and intercept 0 for all three points, so the answer rests on Direzione.
    ''' </summary>
    Public Function StessaRettaStessaDirezione(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point) As Boolean
        If p1.X = p2.X And p2.X = p3.X Then
            If Direzione(p1, p2) = Direzione(p2, p3) Then Return True
        Else
            ' If only p1 and p2 share X, this division gives an infinite slope that cannot equal a
            ' finite one. Identical p1 and p2 give NaN, which never compares equal. Either way the
            ' result is False.
            Dim coeff1 As Double = Math.Round(((p2.Y - p1.Y) / (p2.X - p1.X)), 4)
            Dim coeff2 As Double = Math.Round(((p3.Y - p2.Y) / (p3.X - p2.X)), 4)
            Dim q1 As Double
            Dim q2 As Double
            Dim q3 As Double
            If coeff1 = coeff2 Then
                q1 = Math.Round((p1.Y - coeff1 * p1.X), 4)
                q2 = Math.Round((p2.Y - coeff1 * p2.X), 4)
                q3 = Math.Round((p3.Y - coeff1 * p3.X), 4)
                If q1 = q2 And q2 = q3 Then
                    If Direzione(p1, p2) = Direzione(p2, p3) Then Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Does nothing while the part has no elements. An unsaved part goes to AutoSaved.vds in the
    ''' application folder. A saved part is written to its own path, and any leftover autosave file
    ''' is deleted; File.Delete does not fail when that file is absent.
    ''' </summary>
    Private Sub timerAutoSaveTick(sender As Object, e As EventArgs)
        If MyPassP.PassElements.Count > 0 Then
            If MyPassP.path = "" Then
                Salva(My.Application.Info.DirectoryPath & "\AutoSaved" & ".vds")
            Else
                Salva(MyPassP.path)
                File.Delete(My.Application.Info.DirectoryPath & "\AutoSaved" & ".vds")
            End If
        End If
    End Sub

#End Region


#Region "Quote Stuff"

    ''' <summary>
    ''' Uses the expanded polynomial form with Single coefficients and needs at least four control
    ''' points. At t=0 it returns cp(0), and at t=1 the terms sum to cp(3).
    ''' </summary>
    Public Function PointOnCubicBezier(cp As List(Of Point), t As Single) As Point
        Dim ax, bx, cx As Single
        Dim ay, by, cy As Single
        Dim tSquared, tCubed As Single
        Dim result As New Point()


        cx = (3.0 * (cp(1).X - cp(0).X))
        bx = (3.0 * (cp(2).X - cp(1).X)) - cx
        ax = cp(3).X - cp(0).X - cx - bx

        cy = 3.0 * (cp(1).Y - cp(0).Y)
        by = 3.0 * (cp(2).Y - cp(1).Y) - cy
        ay = cp(3).Y - cp(0).Y - cy - by

        tSquared = t * t
        tCubed = tSquared * t

        result.X = (ax * tCubed) + (bx * tSquared) + (cx * t) + cp(0).X
        result.Y = (ay * tCubed) + (by * tSquared) + (cy * t) + cp(0).Y

        Return result
    End Function

    ''' <summary>
    ''' Bernstein form of a quadratic curve. For example, t=0.5 weights the points 0.25, 0.5 and
    ''' 0.25.
    ''' </summary>
    Public Function PointOnQuadraticBezier(p0 As Point, p1 As Point, p2 As Point, t As Single) As Point
        Dim x As Double = Math.Pow((1 - t), 2) * p0.X + 2 * t * (1 - t) * p1.X + Math.Pow(t, 2) * p2.X
        Dim y As Double = Math.Pow((1 - t), 2) * p0.Y + 2 * t * (1 - t) * p1.Y + Math.Pow(t, 2) * p2.Y
        Return New Point(x, y)
    End Function
    ''' <summary>
    ''' Estimates the length of a cubic curve by summing 500 straight chords between evenly spaced
    ''' parameter values. The chord total can never exceed the true arc length, and is exact when
    ''' all control points lie evenly on one straight line.
    ''' </summary>
    Private Function CalcoloLunghezzaBezier(cplist As List(Of Point)) As Double
        Dim Lunghezza As Double
        Dim PuntoPrecedente As Point
        Dim PuntoSuccessivo As Point
        PuntoPrecedente = PointOnCubicBezier(cplist, 0)
        For i As Integer = 1 To 500
            PuntoSuccessivo = PointOnCubicBezier(cplist, i / 500)
            Lunghezza = Lunghezza + Distanza(PuntoPrecedente, PuntoSuccessivo)
            PuntoPrecedente = New Point(PuntoSuccessivo.X, PuntoSuccessivo.Y)
        Next
        Return Lunghezza
    End Function
#End Region

End Class
