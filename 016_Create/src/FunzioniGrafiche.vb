' Copy of 011_ImageCut/src/FunzioniGrafiche.vb (through 004_EasyBox's copy, which adds Hex2RGB, EllipsPointAt and moveToXYGroup),
' plus for Create: ArcoPer3Punti and getPointAtAngle (as in 002 Utility), InscrivedRect (as in 023 FunzioniEsub),
' ConvertiRotazionePositiva and FiguraNonChiusa (as in 023 Lavorazione/LavorazioneShared) and islinea.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Media.Effects
''' <summary>
''' Geometry here is kept in real units and drawn on a Canvas in pixels: the X/Y Video functions
''' turn real values into canvas coordinates, and the X/Y Real functions turn them back. The plain Y
''' pair flips the axis so that real Y grows upward from the canvas bottom, while the Top variants
''' keep the canvas's downward Y.
''' </summary>
Module FunzioniGrafiche

    ''' <summary>
    ''' While the global Zooming flag is True no effect is built and Nothing is returned, so
    ''' whatever receives the result shows no bevel. Otherwise a linear-profile bevel is made from
    ''' the four optional parameters.
    ''' </summary>
    Public Function Bevel(Optional Width As Double = 1.2, Optional Angle As Double = 250, Optional Relief As Double = 0.12, Optional Smooth As Double = 0.5) As BevelBitmapEffect
        If Zooming = True Then
            Return Nothing
        Else
            Return New BevelBitmapEffect With {.BevelWidth = Width, .LightAngle = Angle, .Relief = Relief, .Smoothness = Smooth, .EdgeProfile = EdgeProfile.Linear}
        End If
    End Function

    ''' <summary>
    ''' Scales a real X by canvas pixels per real unit; for example, a 500-pixel-wide canvas showing
    ''' 1000 units maps x = 200 to 100.
    ''' </summary>
    Public Function XVideo(ByVal x As Double, ByVal plotCanvas As Canvas, ByVal RealXCanv As Double) As Double
        XVideo = x * plotCanvas.Width / RealXCanv
    End Function

    Public Function YVideo(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYCanv As Double) As Double
        ' Real Y = 0 falls on the canvas bottom. With a height of 500 pixels showing 1000 units, y
        ' = 200 gives 500 - 100 = 400.
        YVideo = plotCanvas.Height - y * plotCanvas.Height / RealYCanv 'Cambiato inversione Y su 12 agosto
    End Function

    ''' <summary>
    ''' Same scale as YVideo but with no flip, so real 0 stays at the canvas top; use it only for
    ''' values measured downward, such as heights or offsets.
    ''' </summary>
    Public Function YVideoTop(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYCanv As Double) As Double
        YVideoTop = y * plotCanvas.Height / RealYCanv
    End Function
    ''' <summary>
    ''' Exact inverse of XVideo for the same canvas width and RealXcanv: pixel 100 on a 500-wide
    ''' canvas showing 1000 units gives 200.
    ''' </summary>
    Public Function XReal(ByVal x As Double, ByVal plotCanvas As Canvas, ByVal RealXcanv As Double) As Double
        XReal = x * RealXcanv / plotCanvas.Width
    End Function

    ''' <summary>
    ''' Inverse of YVideo: pixel 400 on a 500-high canvas showing 1000 units gives (500 - 400) *
    ''' 1000 / 500 = 200.
    ''' </summary>
    Public Function YReal(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYcanv As Double) As Double
        YReal = (plotCanvas.Height - y) * RealYcanv / plotCanvas.Height
    End Function
    Public Function YRealTop(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYcanv As Double) As Double
        YRealTop = y * RealYcanv / plotCanvas.Height
    End Function
    ''' <summary>
    ''' Builds a new PathGeometry and leaves originalpg untouched, mapping every start point and
    ''' segment point through XVideo and YVideo. Only line, arc and cubic Bezier segments are
    ''' carried over. Every copied segment is created stroked.
    ''' </summary>
    Public Function PathGeometryToVideoCoord(ByVal originalpg As PathGeometry, ByVal plotCanvas As Canvas, ByVal RealXcanv As Double, ByVal RealYcanv As Double) As PathGeometry
        Dim pg As New PathGeometry
        For Each pf As PathFigure In originalpg.Figures
            Dim copiaPf As New PathFigure() With {.StartPoint = New Point(XVideo(pf.StartPoint.X, plotCanvas, RealXcanv), YVideo(pf.StartPoint.Y, plotCanvas, RealYcanv))}

            ' PS is typed Object so that .point, .point1 and the rest are resolved by late binding
            ' for whichever segment type it holds.
            For Each PS As Object In pf.Segments
                ' An arc keeps only its end point and is rebuilt as a straight LineSegment, so its
                ' size and sweep are not carried into the copy.
                If TypeOf PS Is LineSegment Or TypeOf PS Is ArcSegment Then
                    Dim Pnt As New Point
                    Pnt = New Point(XVideo(PS.point.X, plotCanvas, RealXcanv), YVideo(PS.point.Y, plotCanvas, RealYcanv))
                    Dim LSG As New LineSegment(Pnt, True)
                    copiaPf.Segments.Add(LSG)
                End If

                If TypeOf PS Is BezierSegment Then
                    Dim P1 As New Point(XVideo(PS.point1.X, plotCanvas, RealXcanv), YVideo(PS.point1.Y, plotCanvas, RealYcanv))
                    Dim P2 As New Point(XVideo(PS.point2.X, plotCanvas, RealXcanv), YVideo(PS.point2.Y, plotCanvas, RealYcanv))
                    Dim P3 As New Point(XVideo(PS.point3.X, plotCanvas, RealXcanv), YVideo(PS.point3.Y, plotCanvas, RealYcanv))
                    copiaPf.Segments.Add(New BezierSegment(P1, P2, P3, True))
                End If
            Next

            pg.Figures.Add(copiaPf)
        Next

        PathGeometryToVideoCoord = pg
    End Function
    ''' <summary>
    ''' Mirror of PathGeometryToVideoCoord through XReal and YReal, with the same rules: arcs become
    ''' straight lines to their end point, and only line, arc and Bezier segments are copied.
    ''' </summary>
    Public Function PathGeometryToRealCoord(ByVal originalpg As PathGeometry, ByVal plotCanvas As Canvas, ByVal RealXcanv As Double, ByVal RealYcanv As Double) As PathGeometry
        Dim pg As New PathGeometry
        For Each pf As PathFigure In originalpg.Figures
            Dim copiaPf As New PathFigure() With {.StartPoint = New Point(XReal(pf.StartPoint.X, plotCanvas, RealXcanv), YReal(pf.StartPoint.Y, plotCanvas, RealYcanv))}

            For Each PS As Object In pf.Segments
                If TypeOf PS Is LineSegment Or TypeOf PS Is ArcSegment Then
                    Dim Pnt As New Point
                    Pnt = New Point(XReal(PS.point.X, plotCanvas, RealXcanv), YReal(PS.point.Y, plotCanvas, RealYcanv))
                    Dim LSG As New LineSegment(Pnt, True)
                    copiaPf.Segments.Add(LSG)
                End If

                If TypeOf PS Is BezierSegment Then
                    Dim P1 As New Point(XReal(PS.point1.X, plotCanvas, RealXcanv), YReal(PS.point1.Y, plotCanvas, RealYcanv))
                    Dim P2 As New Point(XReal(PS.point2.X, plotCanvas, RealXcanv), YReal(PS.point2.Y, plotCanvas, RealYcanv))
                    Dim P3 As New Point(XReal(PS.point3.X, plotCanvas, RealXcanv), YReal(PS.point3.Y, plotCanvas, RealYcanv))
                    copiaPf.Segments.Add(New BezierSegment(P1, P2, P3, True))
                End If
            Next

            pg.Figures.Add(copiaPf)
        Next

        PathGeometryToRealCoord = pg
    End Function
    ''' <summary>
    ''' Finds the index in MyPassP.PassElements of the element whose first aperture's GeoDrawVideo
    ''' is the very same object as the group's first child. The match is by reference, not by value,
    ''' and -1 means no element matched.
    ''' </summary>
    Public Function IndividuaPassElementInPassP(Gchild As DrawingGroup) As Integer

        For xmpc As Integer = 0 To MyPassP.PassElements.Count - 1
            If MyPassP.PassElements(xmpc).Apertures(0).GeoDrawVideo Is Gchild.Children(0) Then
                Return xmpc
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' The element must be an Image whose Source is a DrawingImage. Any other element makes the
    ''' casts throw.
    ''' </summary>
    Public Function DrGr(ByRef Uiel As UIElement) As DrawingGroup
        Return CType(CType(Uiel, Image).Source, DrawingImage).Drawing
    End Function

    ''' <summary>
    ''' ColorConverter accepts strings such as "#RRGGBB", "#AARRGGBB" or a named colour. Its Object
    ''' result is converted to Color on return.
    ''' </summary>
    Function Hex2RGB(hex As String) As Windows.Media.Color
        Dim col As New Windows.Media.ColorConverter
        Return col.ConvertFrom(hex)
    End Function

    ''' <summary>
    ''' Forwards the arguments unchanged to Varie.EllipsPointAt.
    ''' </summary>
    Function EllipsPointAt(X As Double, Y As Double, angle As Double) As Windows.Point
        Return Varie.EllipsPointAt(X, Y, angle)
    End Function

    ''' <summary>
    ''' Moves every geometry in originalIm by (x,y) - pMin; pMin is the group's MinXYGroup taken
    ''' before the move. The real-unit geometry is rebuilt by the caller (PosizionaUiEl).
    ''' </summary>
    Public Sub moveToXYGroup(ByRef originalIm As DrawingGroup, ByVal x As Double, ByVal y As Double, ByVal pMin As Point)
        For Each child As Drawing In originalIm.Children
            If TypeOf (child) Is DrawingGroup Then
                ' Nested groups are walked with the same pMin, so every drawing in the tree moves
                ' by the same offset. Any child that is not a group must be a GeometryDrawing, or
                ' the cast below throws.
                moveToXYGroup(child, x, y, pMin)
            Else
                CType(child, GeometryDrawing).Geometry = TrasformGeo.AddValToPoint(CType(child, GeometryDrawing).Geometry, x - pMin.X, y - pMin.Y)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Circle through three points, with the centre in p0 and the radius in r.
    ''' </summary>
    Sub ArcoPer3Punti(a As Windows.Point, b As Windows.Point, c As Windows.Point, ByRef p0 As Windows.Point, ByRef r As Double)
        ' Twice the determinant of the three points. It is 0 when they lie on one line, and the
        ' Double divisions below then give infinite or NaN centre coordinates rather than an
        ' exception.
        Dim div As Double = 2 * (a.X - c.X) * (c.Y - b.Y) + 2 * (b.X - c.X) * (a.Y - c.Y)
        Dim l1 As Double = a.X ^ 2 - c.X ^ 2 + a.Y ^ 2 - c.Y ^ 2
        Dim l2 As Double = c.X ^ 2 - b.X ^ 2 + c.Y ^ 2 - b.Y ^ 2
        Dim ly As Double = (l1 * (c.Y - b.Y) + l2 * (c.Y - a.Y))
        Dim lx As Double = (l1 * (b.X - c.X) + l2 * (a.X - c.X))
        ' Cramer's rule on the two perpendicular-bisector equations. For example, a = (1,0), b =
        ' (0,1) and c = (-1,0) give div = 4, ly = 0 and lx = 4, so the centre is (0,1)... wait,
        ' lx/div = 1 and ly/div = 0 give a centre of (0,0), and the radius is the distance to a,
        ' which is 1.
        Dim xc As Double = ly / div
        Dim yc As Double = lx / div
        Dim dx As Double = xc - a.X
        Dim dy As Double = yc - a.Y
        p0.X = xc
        p0.Y = yc
        r = Math.Sqrt(dx * dx + dy * dy)
    End Sub

    ''' <summary>
    ''' The angle is in degrees, measured from +X toward +Y. With centre (0,0), radius 10 and angle
    ''' 90, the result is (0, 10), up to rounding of the cosine.
    ''' </summary>
    Public Function getPointAtAngle(ptCenter As Windows.Point, dblRadius As Double, dblAtAngle As Double) As Windows.Point
        Dim dblX As Double, dblY As Double
        dblX = ptCenter.X + dblRadius * Math.Cos((dblAtAngle) / 180 * Math.PI)
        dblY = ptCenter.Y + dblRadius * Math.Sin((dblAtAngle) / 180 * Math.PI)
        Return New Windows.Point(dblX, dblY)
    End Function

    ''' <summary>
    ''' The rectangle of sides aw x ah rotated by angle (degrees) inscribed in a frame; ratio is the
    ''' product of the image's and the frame's ratio.
    ''' </summary>
    Public Function InscrivedRect(ByVal aw As Double, ByVal ah As Double, ByVal angle As Double, Optional ByVal ratio As Double = 1) As Size
        Dim tmpangle As Double = angle
        ' Folds the angle into 0..90 degrees and converts it to radians; 120 and -60 both become
        ' 60.
        If Math.Abs(angle) <= 90 Then
            angle = (Math.Abs(angle)) / CostantiGlobali.RADIANTE
        Else
            angle = (180 - Math.Abs(angle)) / CostantiGlobali.RADIANTE
        End If
        Dim lato1, lato2 As Double
        ' At 45 and 135 degrees cos² - sin² is 0, so the general formula cannot be used. With aw =
        ' 10 and ratio 2, lato1 = lato2 ≈ 7.07.
        If Math.Abs(tmpangle) = 45 OrElse Math.Abs(tmpangle) = 135 Then
            lato1 = aw * (Math.Sqrt(2) / ratio)
            lato2 = aw * Math.Sqrt(2) - lato1
        Else
            ' Solves W = w·cos + h·sin and H = w·sin + h·cos for w and h, so that the returned
            ' rectangle rotated by angle has an aw by ah bounding box. Format rounds each side to
            ' VSettings.FormatString. For example, 30 degrees with aw = 10 and ah = 8 gives about
            ' 9.32 by 3.86.
            lato1 = Format((aw * Math.Cos(angle) - (ah) * Math.Sin(angle)) / (Math.Cos(angle) ^ 2 - (Math.Sin(angle) ^ 2)), VSettings.FormatString)
            lato2 = Format(((ah) * Math.Cos(angle) - (aw) * Math.Sin(angle)) / (Math.Cos(angle) ^ 2 - (Math.Sin(angle) ^ 2)), VSettings.FormatString)
        End If
        ' Size rejects negative widths or heights, which steep angles on a narrow frame can
        ' produce, and 1 by 1 is returned instead.
        Try
            Return New Size(lato1, lato2)
        Catch ex As Exception
            Return New Size(1, 1)
        End Try
    End Function

    ''' <summary>
    ''' True for an open outline: a flat figure or one whose last point is not its start.
    ''' </summary>
    Public Function FiguraNonChiusa(ByVal f As PathFigure) As Boolean
        Dim g As New PathGeometry
        g.Figures.Add(f.Clone)
        ' A figure with no width or no height, such as a single horizontal line, counts as open
        ' whatever its end points.
        If g.Bounds.Width = 0 Or g.Bounds.Height = 0 Then
            Return True
        End If
        ' The last segment must be a LineSegment, or the cast throws. The figure is closed only
        ' when that segment ends exactly on StartPoint.
        If f.StartPoint = CType(f.Segments(f.Segments.Count - 1), LineSegment).Point Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reverses a closed polyline figure whose signed area says it runs clockwise.
    ''' </summary>
    Public Sub ConvertiRotazionePositiva(ByRef opf As PathFigure)
        Dim pg As New PathGeometry
        pg.Figures.Add(opf.Clone)
        ' Scaling by 100 before summing into the Int64 dt keeps fractional coordinates from being
        ' rounded away. Without it, a small figure could sum to 0 and never be reversed.
        Dim st As New ScaleTransform(100, 100)
        Dim pfig As PathFigure = _0_WPFLibrary.TrasformGeo.TrasformPathGeometry(pg, st).Figures(0)
        Dim bClock As Boolean = False
        Dim dt As Int64 = 0
        ' Sums (x2 - x1)(y2 + y1) over the edges to get a signed area. The closing edge back to
        ' the start is left out, which adds nothing for a closed figure because its last point
        ' equals the start. A negative sum marks the figure to be reversed.
        dt = (CType(pfig.Segments(0), LineSegment).Point.X - pfig.StartPoint.X) * (CType(pfig.Segments(0), LineSegment).Point.Y + pfig.StartPoint.Y)
        For i = 1 To pfig.Segments.Count - 1
            dt += (CType(pfig.Segments(i), LineSegment).Point.X - CType(pfig.Segments(i - 1), LineSegment).Point.X) * (CType(pfig.Segments(i), LineSegment).Point.Y + CType(pfig.Segments(i - 1), LineSegment).Point.Y)
        Next
        If dt >= 0 Then
            bClock = False
        Else
            bClock = True
        End If
        ' Open figures are never reversed, whatever the sign of the sum.
        If FiguraNonChiusa(opf) Then
            bClock = False
        End If
        If bClock Then
            Dim lp As New List(Of Windows.Point)
            ' Rebuilds the points in reverse order. For start A and segments B, C, A, it collects
            ' C, B, A, takes the last point (A) as the new start, and so gives A → C → B → A.
            ' Every segment must be a LineSegment.
            For i As Integer = opf.Segments.Count - 2 To 0 Step -1
                lp.Add(New Windows.Point(CType(opf.Segments(i), LineSegment).Point.X, CType(opf.Segments(i), LineSegment).Point.Y))
            Next
            lp.Add(New Windows.Point(opf.StartPoint.X, opf.StartPoint.Y))
            opf.StartPoint = New Windows.Point(CType(opf.Segments(opf.Segments.Count - 1), LineSegment).Point.X, CType(opf.Segments(opf.Segments.Count - 1), LineSegment).Point.Y)
            opf.Segments.Clear()
            For Each pnts As Windows.Point In lp
                opf.Segments.Add(New LineSegment(pnts, True))
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when a free-drawn (V000) geometry is one straight line: one geometry, one figure, one
    ''' line segment.
    ''' </summary>
    Public Function islinea(ByVal pathgeo As List(Of PathGeometry)) As Boolean
        If pathgeo Is Nothing OrElse pathgeo.Count <> 1 Then Return False
        If pathgeo(0).Figures.Count <> 1 Then Return False
        If pathgeo(0).Figures(0).Segments.Count <> 1 Then Return False
        Return TypeOf pathgeo(0).Figures(0).Segments(0) Is LineSegment
    End Function

End Module
