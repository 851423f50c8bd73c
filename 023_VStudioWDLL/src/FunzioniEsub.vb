' Shared helpers for a WPF drawing module. They recognise rectangles, ellipses and circles in
' PathFigures made of LineSegments, generate points on an ellipse or circle, size a rectangle
' inside a rotated frame, and compute circles through three points and offset points. They also
' convert between Polygon and PathFigure and scale coordinates between real units and canvas
' pixels. The XVideo/YVideo and XReal/YReal pairs undo each other, and the two PathGeometry
' copiers send every point through one pair. Some helpers read the shared VSettings object for a
' unit factor and a rounding format, and Millimetri loads it from the settings file if it is still
' Nothing.
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows
Imports System
Imports VStudioWDLL.Petzold.Media2D.ArcSegment
Imports System.Threading
Imports System.Collections.Generic
Imports VStudioClass

Public Class FunzioniESub


#Region "COMCNC.DLL"

    ''' <summary>
    ''' Calls go through platform invoke into comcnc.dll. For TxCnc the Risposta StringBuilder is
    ''' the buffer the native side writes its reply into, so the caller must give it enough capacity
    ''' before the call.
    ''' </summary>
    Declare Function OpenCnc Lib "comcnc.dll" (ByVal Com As Integer, ByVal CncType As Integer, ByVal mode As Integer, ByVal Debug1 As Integer) As Integer
    Declare Function CloseCnc Lib "comcnc.dll" () As Integer
    Declare Function TxCnc Lib "comcnc.dll" (ByVal Comando As String, ByVal Risposta As Text.StringBuilder) As Integer
    Declare Function TimeoutCnc Lib "comcnc.dll" (ByVal n As Integer) As Integer
#End Region


#Region "Geometry Tools"
    ''' <summary>
    ''' Recognises an axis-aligned rectangle of exactly four segments whose last point returns to
    ''' StartPoint. Every segment is cast to LineSegment, so any other segment type throws. Because
    ''' And does not short-circuit, every condition is evaluated even after one fails.
    ''' </summary>
    Public Shared Function IsRettangolo(ByVal pf As PathFigure) As Boolean
        If pf.Segments.Count <> 4 Then
            Return False
        ElseIf pf.StartPoint.Y = CType(pf.Segments(0), LineSegment).Point.Y And CType(pf.Segments(0), LineSegment).Point.X = CType(pf.Segments(1), LineSegment).Point.X And CType(pf.Segments(1), LineSegment).Point.Y = CType(pf.Segments(2), LineSegment).Point.Y And CType(pf.Segments(2), LineSegment).Point.X = CType(pf.Segments(3), LineSegment).Point.X And pf.StartPoint.X = CType(pf.Segments(3), LineSegment).Point.X And pf.StartPoint.Y = CType(pf.Segments(3), LineSegment).Point.Y Then
            Return True
        ElseIf pf.StartPoint.X = CType(pf.Segments(0), LineSegment).Point.X And CType(pf.Segments(0), LineSegment).Point.Y = CType(pf.Segments(1), LineSegment).Point.Y And CType(pf.Segments(1), LineSegment).Point.X = CType(pf.Segments(2), LineSegment).Point.X And CType(pf.Segments(2), LineSegment).Point.Y = CType(pf.Segments(3), LineSegment).Point.Y And pf.StartPoint.X = CType(pf.Segments(3), LineSegment).Point.X And pf.StartPoint.Y = CType(pf.Segments(3), LineSegment).Point.Y Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Accepts a figure when every segment endpoint lies on the ellipse inscribed in the figure's
    ''' bounding box, within a tolerance of 10 percent. The ellipse test is (x−cx)²/w² + (y−cy)²/h²
    ''' ≈ 1. StartPoint itself is not tested.
    ''' </summary>
    Public Shared Function IsEllisseOCerchio(ByVal pf As PathFigure) As Boolean

        ' Fewer than 20 points is treated as a polygon, not a sampled curve.
        If pf.Segments.Count < 20 Then Return False

        Dim i As Integer
        Dim XLeft, YTop, w, h, CenterX, CenterY As Single
        Dim Prec As Single
        Dim value As Single
        Dim pg1 As New PathGeometry
        pg1.Figures.Add(pf)

        Prec = 0.1
        XLeft = pg1.Bounds.Left
        YTop = Math.Min(pg1.Bounds.Top, pg1.Bounds.Bottom)
        w = pg1.Bounds.Right
        h = Math.Max(pg1.Bounds.Top, pg1.Bounds.Bottom)

        ' w and h become half-widths, the semi-axes of the candidate ellipse.
        w = (w - XLeft) / 2
        h = (h - YTop) / 2
        ' A flat bounding box would put zero in the denominators below.
        If w = 0 Or h = 0 Then Return False
        CenterX = XLeft + w
        CenterY = YTop + h

        For i = 0 To pf.Segments.Count - 1
            value = (((CType(pf.Segments(i), LineSegment).Point.X - CenterX) ^ 2) / (w ^ 2)) + (((CType(pf.Segments(i), LineSegment).Point.Y - CenterY) ^ 2) / (h ^ 2))
            ' Example: w=10, h=5, centre (0,0). Point (9.5,0) gives 0.9025, which passes. Point
            ' (8,0) gives 0.64, which rejects the figure.
            If value < (1 - Prec) Or value > (1 + Prec) Then Return False
        Next

        Return True

    End Function
    ''' <summary>
    ''' Same ellipse-equation test as IsEllisseOCerchio, but it needs only 10 points. It also
    ''' requires the two semi-axes to agree to three decimals, so only a circle passes.
    ''' </summary>
    Public Shared Function IsCerchio(ByVal pf As PathFigure) As Boolean

        If pf.Segments.Count < 10 Then Return False

        Dim i As Integer
        Dim XLeft, YTop, w, h, CenterX, CenterY As Single
        Dim Prec As Single
        Dim value As Single
        Dim pg1 As New PathGeometry
        pg1.Figures.Add(pf)

        Prec = 0.1
        XLeft = pg1.Bounds.Left
        YTop = Math.Min(pg1.Bounds.Top, pg1.Bounds.Bottom)
        w = pg1.Bounds.Right
        h = Math.Max(pg1.Bounds.Top, pg1.Bounds.Bottom)

        w = (w - XLeft) / 2
        h = (h - YTop) / 2

        If Math.Round(w, 3) <> Math.Round(h, 3) Then Return False

        CenterX = XLeft + w
        CenterY = YTop + h

        For i = 0 To pf.Segments.Count - 1
            value = (((CType(pf.Segments(i), LineSegment).Point.X - CenterX) ^ 2) / (w ^ 2)) + (((CType(pf.Segments(i), LineSegment).Point.Y - CenterY) ^ 2) / (h ^ 2))
            If value < (1 - Prec) Or value > (1 + Prec) Then Return False
        Next
        Return True

    End Function
    ''' <summary>
    ''' Parses any string ColorConverter accepts, such as "#FF0000" or a named colour. A string it
    ''' cannot parse lets the converter's exception propagate. In VB, Nothing compares equal to "",
    ''' so Nothing also yields Transparent.
    ''' </summary>
    Public Shared Function Hex2RGB(ByVal hex As String) As Color

        If hex = "" Then
            Return Colors.Transparent
        Else
            Dim conv As New ColorConverter
            Return CType(conv.ConvertFrom(hex), Color)
        End If

    End Function

    ''' <summary>
    ''' Drops points that lie in the middle of a straight horizontal or vertical run and keeps every
    ''' corner. Each candidate p1 is compared with the last kept point (ptInizio) and the next point
    ''' p2. Segments are cast to LineSegment, so other segment types throw. A single-segment figure
    ''' is returned as the same object.
    ''' </summary>
    Public Shared Function EliminaPuntiIntermediLineeOrtogonali(ByVal myPathFigure As PathFigure) As PathFigure
        If myPathFigure.Segments.Count = 1 Then Return myPathFigure
        Dim pf2 As New PathFigure
        pf2.StartPoint = myPathFigure.StartPoint
        Dim ptInizio As LineSegment = New LineSegment(pf2.StartPoint, True)
        Dim p1, p2 As LineSegment
        Dim elimina As Boolean = False
        For i = 0 To myPathFigure.Segments.Count - 2
            p1 = CType(myPathFigure.Segments(i), LineSegment)
            p2 = CType(myPathFigure.Segments(i + 1), LineSegment)
            ' If Utility.Direzione reports a change of direction between the two legs, p1 is a
            ' corner and is kept. Despite its name, elimina = True means "keep".
            If Utility.Direzione(ptInizio.Point, p1.Point) <> Utility.Direzione(p1.Point, p2.Point) Then
                elimina = True
            Else
                ' With the same direction, p1 is kept only if the three X values differ and the
                ' three Y values also differ (compared at four decimals). Sharing X or sharing Y
                ' marks p1 as an intermediate point on an orthogonal line.
                If Format(ptInizio.Point.X, "0.0000") <> Format(p1.Point.X, "0.0000") Or _
                Format(p1.Point.X, "0.0000") <> Format(p2.Point.X, "0.0000") Then
                    elimina = True
                Else
                    elimina = False
                End If
                If elimina = True And _
                    (Format(ptInizio.Point.Y, "0.0000") <> Format(p1.Point.Y, "0.0000") Or _
                    Format(p1.Point.Y, "0.0000") <> Format(p2.Point.Y, "0.0000")) Then
                    elimina = True
                Else
                    elimina = False
                End If
            End If
            ' Example: start (0,0), points (5,0), (10,0), (10,5). (5,0) shares Y=0 with its
            ' neighbours, so it is dropped. (10,0) is kept because Y changes to 5. The result is
            ' (10,0), (10,5).
            If elimina = True Then
                pf2.Segments.Add(p1)
                ptInizio = p1
            End If
            elimina = False
        Next
        ' The loop never looks at the final segment, so it is always appended to close the run.
        pf2.Segments.Add(myPathFigure.Segments(myPathFigure.Segments.Count - 1))
        Return pf2
    End Function

    ''' <summary>
    ''' Returns NPel points on an ellipse of full width X and full height Y, centred on the origin.
    ''' Each point uses the polar radius R = ab / √(a² − (a²−b²)cos²θ) with a = X/2 and b = |Y/2|.
    ''' Angles step down by 360/NPel degrees. If NPel is 0, the Double division gives Infinity, the
    ''' loop does not run, and the list is empty.
    ''' </summary>
    Public Shared Function EllipsPoint(ByVal X As Double, ByVal Y As Double, ByVal NPel As Integer) As List(Of Point)

        Dim Passo, Beta, Teta, RX, RY, R As Double
        Dim Points As New List(Of Point)

        Passo = 360 / NPel
        ' A wide ellipse starts at 90°, with negative angles wrapped by +360. Otherwise the sweep
        ' starts at 360°. Example: X=20, Y=10, NPel=4 visits 90, 0, 270 and 180, giving about
        ' (0,5), (10,0), (0,−5), (−10,0).
        If X > Y Then ''da h/2 a w/2
            For i = 0 To NPel - 1

                Beta = 90 - Passo * i
                If Beta < 0 Then Beta += 360
                Teta = Beta * Math.PI / 180
                R = (X / 2 * (Math.Abs(Y / 2))) / (Math.Sqrt((X / 2) ^ 2 - ((((X / 2) ^ 2) - (Math.Abs(Y / 2)) ^ 2) * ((Math.Cos(Teta)) ^ 2))))
                RX = R * Math.Cos(Teta)
                RY = R * Math.Sin(Teta)
                Points.Add(New Point(RX, RY))

            Next
        Else ''Da -w/2 a w/2


            For i = 0 To NPel - 1

                Beta = 360 - Passo * i
                Teta = Beta * Math.PI / 180
                R = ((X / 2) * (Math.Abs(Y / 2))) / (Math.Sqrt((X / 2) ^ 2 - ((((X / 2) ^ 2) - (Math.Abs(Y / 2)) ^ 2) * ((Math.Cos(Teta)) ^ 2))))
                RX = R * Math.Cos(Teta)
                RY = R * Math.Sin(Teta)
                Points.Add(New Point(RX, RY))


            Next

        End If

        Return Points

    End Function

    ''' <summary>
    ''' Single-point form of EllipsPoint, using the same polar radius at an angle given in degrees
    ''' and measured from the positive X axis.
    ''' </summary>
    Public Shared Function EllipsPointAt(ByVal X As Double, ByVal Y As Double, ByVal angle As Double) As Point

        Dim Teta As Double
        Dim RX, RY, R As Double


        Teta = (angle) * Math.PI / 180
        R = ((X / 2) * (Math.Abs(Y / 2))) / (Math.Sqrt((X / 2) ^ 2 - ((((X / 2) ^ 2) - (Math.Abs(Y / 2)) ^ 2) * ((Math.Cos(Teta)) ^ 2))))
        RX = R * Math.Cos(Teta)
        RY = R * Math.Sin(Teta)

        Return New Point(RX, RY)


    End Function

#End Region


#Region "Utility"

    ''' <summary>
    ''' Restituisce il rettangolo inscritto a partire dall'Angolo specificato in una cornice avente area definita dai due lati
    ''' </summary>
    ''' <param name="aw">lato più lungo della cornice</param>
    ''' <param name="ah">lato più corto della cornice</param>
    ''' <param name="angle">Angolo di inscrizione del rettangolo</param>
    ''' <param name="ratio">Prodoto tra ratio dell'immagine e ratio della cornice</param>
    ''' <returns>rettangolo inscritto</returns>
    Public Shared Function InscrivedRect(ByVal aw As Double, ByVal ah As Double, ByVal angle As Double, Optional ByVal ratio As Double = 1) As Size

        ' The unfolded angle is kept so the 45°/135° test below sees the caller's value. The
        ' working angle is folded into 0–90 and divided by Costanti.RADIANTE before the
        ' trigonometry.
        Dim tmpangle As Double = angle
        If Math.Abs(angle) <= 90 Then
            angle = (Math.Abs(angle)) / Costanti.RADIANTE
        Else
            angle = (180 - Math.Abs(angle)) / Costanti.RADIANTE
        End If

        Dim lato1, lato2 As Double

        ' At ±45° and ±135° the denominator cos² − sin² is zero, so this branch keeps the general
        ' formula from dividing by it.
        If Math.Abs(tmpangle) = 45 OrElse Math.Abs(tmpangle) = 135 Then
            lato1 = aw * (Math.Sqrt(2) / ratio)
            lato2 = aw * Math.Sqrt(2) - lato1
        Else
            ' Solves lato1·cos + lato2·sin = aw and lato1·sin + lato2·cos = ah. These are the
            ' sides of a rectangle rotated by angle whose bounding box is aw × ah. Format rounds
            ' to VSettings.FormatString and the string converts back to Double. At 0°, the result
            ' is simply aw × ah. The ratio argument only affects the 45° branch.
            lato1 = Format((aw * Math.Cos(angle) - (ah) * Math.Sin(angle)) / (Math.Cos(angle) ^ 2 - (Math.Sin(angle) ^ 2)), VSettings.FormatString)
            lato2 = Format(((ah) * Math.Cos(angle) - (aw) * Math.Sin(angle)) / (Math.Cos(angle) ^ 2 - (Math.Sin(angle) ^ 2)), VSettings.FormatString)
        End If


        ' A negative side makes the Size constructor throw, and that case falls back to 1×1.
        ' Example: aw=10, ah=20 at 30° gives lato1 ≈ −2.68.
        Try
            Return New Size(lato1, lato2)
        Catch ex As Exception
            Return New Size(1, 1)
        End Try

    End Function

#End Region


#Region "Geometry utility"

    ''' <summary>
    ''' Restituisce un arco di circonfernezz passante per tre punti, compreso?
    ''' </summary>
    ''' <param name="a">Primo punto.</param>
    ''' <param name="b">Secondo punto</param>
    ''' <param name="c">Terzo punto</param>
    ''' <param name="p0">Centro dell circonferenza</param>
    ''' <param name="r">Raggio della circonferenza</param>
    ''' <remarks>This site explains it and provides the formulae.
    '''   (http://www.geometrictools.com/Documentation/CircleFrom3Points.pdf)</remarks>
    Public Shared Sub ArcoPer3Punti(ByVal a As Point, ByVal b As Point, ByVal c As Point, ByRef p0 As Point, ByRef r As Double)
        ' D is twice the signed area term of the triangle. It is zero when the three points are
        ' collinear, and the Double divisions then produce Infinity or NaN instead of throwing.
        Dim D As Double

        D = 2 * (a.X - c.X) * (c.Y - b.Y) + 2 * (b.X - c.X) * (a.Y - c.Y)
        Dim NUMx As Double = ((a.X ^ 2 - c.X ^ 2) + (a.Y ^ 2 - c.Y ^ 2)) * (c.Y - b.Y) + ((c.X ^ 2 - b.X ^ 2) + (c.Y ^ 2 - b.Y ^ 2)) * (c.Y - a.Y)
        Dim NUMy As Double = ((a.X ^ 2 - c.X ^ 2) + (a.Y ^ 2 - c.Y ^ 2)) * (b.X - c.X) + ((c.X ^ 2 - b.X ^ 2) + (c.Y ^ 2 - b.Y ^ 2)) * (a.X - c.X)


        Dim x As Double = NUMx / D
        Dim y As Double = NUMy / D


        ' The radius is measured from the computed centre to a. By construction b and c lie at the
        ' same distance.
        Dim dx As Double = x - a.X
        Dim dy As Double = y - a.Y

        p0.X = x
        p0.Y = y
        r = Math.Sqrt(dx * dx + dy * dy)

    End Sub

    ''' <summary>
    ''' Restituisce il punto preso sul perimetro di un cerchio ad una data angolazione
    ''' </summary>
    ''' <param name="ptCenter">Punto centro del cerchio</param>
    ''' <param name="dblRadius">Raggio del cerchio</param>
    ''' <param name="dblAtAngle">Angolazione</param>
    ''' <returns>Punto preso sul perimetro del cerchio</returns>
    Public Shared Function getPointAtAngle(ByVal ptCenter As Point, ByVal dblRadius As Double, ByVal dblAtAngle As Double) As Point
        ' The angle is in degrees and measured from the positive X axis. For example, a centre of
        ' (0,0), radius 10 and 90° give about (0,10).
        Dim ptReturn As New Point
        ptReturn.X = ptCenter.X + dblRadius * Math.Cos(dblAtAngle / 180 * Math.PI)
        ptReturn.Y = ptCenter.Y + dblRadius * Math.Sin(dblAtAngle / 180 * Math.PI)
        Return ptReturn
    End Function

    ''' <summary>
    ''' Return the point that represents the line through the specified point of the line joining the points which
    ''' precedes it and follows it offset to the normal by the desired amount
    ''' </summary>
    ''' <param name="points">The collecion of the points in the geometry</param>
    ''' <param name="index">Zero based index of the point to work with</param>
    ''' <param name="offset">Ammount of perpendicular offset</param>
    ''' <param name="isClosed">shapel is closed or open ?</param>
    ''' <returns>The point which is offset normal to the specified point</returns>
    Public Shared Function GetParallelPoint(ByVal points As List(Of Point), ByVal index As Integer, ByVal offset As Double, ByVal isClosed As Boolean) As Point
        ' prev and nxt start as (0,0). They are only used in the branch where both neighbours
        ' exist.
        Dim cur As Point
        Dim prev As Point = Nothing
        Dim nxt As Point = Nothing

        If index <> 0 Then
            prev = points(index - 1)
        ElseIf isClosed Then
            prev = points(points.Count - 2)
        End If

        cur = points(index)

        If index < (points.Count - 1) Then
            nxt = points(index + 1)
        ElseIf isClosed Then
            nxt = points(1)
        End If

        Dim seg1, seg2 As Vector

        seg1 = cur - prev
        seg1.Normalize()
        ' (−y, x) is the segment direction turned by 90°. offset multiplies this unit normal, so
        ' its sign chooses the side.
        Dim seg1Normal As New Vector(-seg1.Y, seg1.X)

        seg2 = nxt - cur
        seg2.Normalize()
        Dim seg2Normal As New Vector(-seg2.Y, seg2.X)

        ' An open end has only one neighbouring segment, so the point is pushed straight along
        ' that segment's normal.
        If (index = 0) AndAlso Not isClosed Then
            Return cur + offset * seg2Normal
        ElseIf (index = (points.Count - 1)) AndAlso Not isClosed Then
            Return cur + offset * seg1Normal
        Else
            ' Each neighbouring segment becomes a Line2D through cur and is shifted by the offset
            ' along its own normal. The two shifted lines combined with Line2D's * operator give
            ' the returned point.
            Dim line1 As New _0_WPFLibrary.Petzold.Shapes.Line2D(cur, prev)
            Dim line2 As New _0_WPFLibrary.Petzold.Shapes.Line2D(cur, nxt)

            Dim line1Up As _0_WPFLibrary.Petzold.Shapes.Line2D = line1 + (offset * seg1Normal)
            Dim line2Up As _0_WPFLibrary.Petzold.Shapes.Line2D = line2 + (offset * seg2Normal)

            Return line1Up * line2Up
        End If
    End Function

#End Region


#Region "Polygon utility"

    ''' <summary>
    ''' Produces StartPoint followed by each segment endpoint. No closing point is added. The For
    ''' Each cast throws if a segment is not a LineSegment.
    ''' </summary>
    Public Shared Function fromPfigureToPolygon(ByVal pf As PathFigure) As Polygon
        Dim newpoly As New Polygon

        newpoly.Points.Add(New Point(pf.StartPoint.X, pf.StartPoint.Y))
        For Each seg As LineSegment In pf.Segments
            newpoly.Points.Add(New Point(seg.Point.X, seg.Point.Y))
        Next

        Return newpoly
    End Function

    ''' <summary>
    ''' Inverse of fromPfigureToPolygon. The first point becomes StartPoint. An empty polygon throws
    ''' on Points(0). The new figure keeps PathFigure's default IsClosed.
    ''' </summary>
    Public Shared Function fromPolygonToPathfigure(ByVal p As Polygon) As PathFigure
        Dim newpf As New PathFigure
        newpf.StartPoint = New Point(p.Points(0).X, p.Points(0).Y)
        For i = 1 To p.Points.Count - 1
            newpf.Segments.Add(New LineSegment(New Point(p.Points(i).X, p.Points(i).Y), True))
        Next
        Return newpf
    End Function

#End Region


#Region "Coordinate Convertion"

    ''' <summary>
    ''' Scales real units to canvas pixels. A zero real extent yields Infinity or NaN.
    ''' </summary>
    Public Shared Function XVideo(ByVal x As Double, ByVal plotCanvas As Canvas, ByVal RealXCanv As Double) As Double
        Return x * plotCanvas.Width / (RealXCanv)
    End Function

    ''' <summary>
    ''' Flips Y so real Y grows upward from the canvas bottom. Example: height 500, real height
    ''' 1000, y=250 gives 500 − 125 = 375.
    ''' </summary>
    Public Shared Function YVideo(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYCanv As Double) As Double
        Return plotCanvas.Height - y * plotCanvas.Height / (RealYCanv)
    End Function

    ''' <summary>
    ''' Same scale as YVideo without the flip, for callers whose origin is at the top.
    ''' </summary>
    Public Shared Function YVideoTop(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYCanv As Double) As Double
        Return y * plotCanvas.Height / (RealYCanv)
    End Function

    Public Shared Function XReal(ByVal x As Double, ByVal plotCanvas As Canvas, ByVal RealXcanv As Double) As Double
        Return x * (RealXcanv) / plotCanvas.Width
    End Function

    ''' <summary>
    ''' Inverse of YVideo. 375 on a 500-pixel canvas with real height 1000 gives (500−375)·2 = 250.
    ''' </summary>
    Public Shared Function YReal(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYcanv As Double) As Double
        Return (plotCanvas.Height - y) * (RealYcanv) / plotCanvas.Height
    End Function

    Public Shared Function YRealTop(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYcanv As Double) As Double
        Return y * (RealYcanv) / plotCanvas.Height
    End Function

#End Region


#Region "PathGeometry utility"

    ''' <summary>
    ''' Copies every figure with each point mapped into canvas pixels. An ArcSegment becomes a
    ''' straight LineSegment to its endpoint, so its curvature is lost. Segment types other than
    ''' line, arc and Bezier are left out. StartPoint is mapped, but IsClosed and IsFilled are not
    ''' carried over.
    ''' </summary>
    Public Shared Function PathGeometryToVideoCoord(ByVal originalpg As PathGeometry, ByVal plotCanvas As Canvas, ByVal RealXcanv As Double, ByVal RealYcanv As Double) As PathGeometry

        Dim pg As New PathGeometry

        For Each pf As PathFigure In originalpg.Figures
            Dim newpf As New PathFigure
            newpf.StartPoint = New Point(XVideo(pf.StartPoint.X, plotCanvas, RealXcanv), YVideo(pf.StartPoint.Y, plotCanvas, RealYcanv))
            ' seg is declared as Object, so .point and .point1–.point3 are resolved by late
            ' binding at run time.
            For Each seg As Object In pf.Segments
                If TypeOf seg Is LineSegment Or TypeOf seg Is ArcSegment Then
                    Dim p As New Point
                    p = New Point(XVideo(seg.point.X, plotCanvas, RealXcanv), YVideo(seg.point.Y, plotCanvas, RealYcanv))
                    Dim newseg As New LineSegment(p, True)
                    newpf.Segments.Add(newseg)
                End If
                If TypeOf seg Is BezierSegment Then
                    Dim P1 As New Point(XVideo(seg.point1.X, plotCanvas, RealXcanv), YVideo(seg.point1.Y, plotCanvas, RealYcanv))
                    Dim P2 As New Point(XVideo(seg.point2.X, plotCanvas, RealXcanv), YVideo(seg.point2.Y, plotCanvas, RealYcanv))
                    Dim P3 As New Point(XVideo(seg.point3.X, plotCanvas, RealXcanv), YVideo(seg.point3.Y, plotCanvas, RealYcanv))
                    newpf.Segments.Add(New BezierSegment(P1, P2, P3, True))
                End If
            Next
            pg.Figures.Add(newpf)
        Next
        Return pg
    End Function


    ''' <summary>
    ''' Mirror of PathGeometryToVideoCoord through XReal and YReal, with the same treatment of arc
    ''' and Bezier segments.
    ''' </summary>
    Public Shared Function PathGeometryToRealCoord(ByVal originalpg As PathGeometry, ByVal plotCanvas As Canvas, ByVal RealXcanv As Double, ByVal RealYcanv As Double) As PathGeometry

        Dim pg As New PathGeometry

        For Each pf As PathFigure In originalpg.Figures
            Dim newpf As New PathFigure
            newpf.StartPoint = New Point(XReal(pf.StartPoint.X, plotCanvas, RealXcanv), YReal(pf.StartPoint.Y, plotCanvas, RealYcanv))
            For Each seg As Object In pf.Segments
                If TypeOf seg Is LineSegment Or TypeOf seg Is ArcSegment Then
                    Dim p As New Point
                    p = New Point(XReal(seg.point.X, plotCanvas, RealXcanv), YReal(seg.point.Y, plotCanvas, RealYcanv))
                    Dim newseg As New LineSegment(p, True)
                    newpf.Segments.Add(newseg)
                End If
                If TypeOf seg Is BezierSegment Then
                    Dim P1 As New Point(XReal(seg.point1.X, plotCanvas, RealXcanv), YReal(seg.point1.Y, plotCanvas, RealYcanv))
                    Dim P2 As New Point(XReal(seg.point2.X, plotCanvas, RealXcanv), YReal(seg.point2.Y, plotCanvas, RealYcanv))
                    Dim P3 As New Point(XReal(seg.point3.X, plotCanvas, RealXcanv), YReal(seg.point3.Y, plotCanvas, RealYcanv))
                    newpf.Segments.Add(New BezierSegment(P1, P2, P3, True))
                End If
            Next
            pg.Figures.Add(newpf)
        Next
        Return pg
    End Function


    ''' <summary>
    ''' Expects an Image whose Source is a DrawingImage holding a DrawingGroup. Any other
    ''' arrangement throws InvalidCastException.
    ''' </summary>
    Public Shared Function DrGr(ByRef Uiel As UIElement) As DrawingGroup
        Return CType(CType(CType(Uiel, Controls.Image).Source, DrawingImage).Drawing, DrawingGroup)

    End Function

#End Region


    ''' <summary>
    ''' Blocks the caller until sec seconds have elapsed, and calls CallDoEvents on every pass,
    ''' with a short sleep between passes. A value of zero or less returns at once.
    ''' </summary>
    Public Shared Sub Delay(ByVal sec As Double)
        ' Stopwatch measures elapsed time independently of wall-clock changes.
        Dim ora As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        Do While ora.Elapsed.TotalSeconds < sec
            CallDoEvents()
            System.Threading.Thread.Sleep(1)
        Loop
    End Sub

    Public Shared Function Millimetri(ByVal Value As Double) As Double
        ' VSettings is loaded lazily from the settings folder the first time it is needed. Later
        ' calls reuse it.
        If VSettings Is Nothing Then
            Dim pathsetting As String = PathSettings & "\settings\settings.xml"
            VSettings = New VStudioClass.Setting(pathsetting)
        End If
        ' Every listed unit applies the same factor and rounding. Any other UM value leaves the
        ' function without a Return, so it gives 0.
        Select Case VSettings.UM
            Case "inch"
                Return Format(CDbl(VSettings.ConvertFactor * Value), VSettings.FormatString)
            Case "mm"
                Return Format(CDbl(VSettings.ConvertFactor * Value), VSettings.FormatString)
            Case "cm", "Cm"
                Return Format(CDbl(VSettings.ConvertFactor * Value), VSettings.FormatString)
        End Select
    End Function

    ''' <summary>
    ''' Returns the direction from p1 to p2 in degrees within [0, 360), with Y pointing down as on a
    ''' canvas. Straight up is 90 and straight down is 270. Equal points give 0.
    ''' </summary>
    Public Shared Function AngleBetween(ByVal p1 As Point, ByVal p2 As Point) As Double
        Dim angoloIniziale As Double

        If p2.X = p1.X Then
            If p2.Y > p1.Y Then
                angoloIniziale = 270
            End If
            If p2.Y < p1.Y Then
                angoloIniziale = 90
            End If
        End If
        If p2.Y = p1.Y Then
            If p2.X >= p1.X Then
                angoloIniziale = 0
            End If
            If p2.X < p1.X Then
                angoloIniziale = 180
            End If
        End If
        If p2.X = p1.X And p2.Y = p1.Y Then
            angoloIniziale = 0
        End If
        Dim tan As Double
        Dim arctan As Double
        ' arctan is only computed off the axes. The axis cases were already settled above.
        If Not (p1.X = p2.X) And Not (p1.Y = p2.Y) Then
            tan = (p2.Y - p1.Y) / (p2.X - p1.X)
            arctan = Math.Atan(tan)
        End If
        ' Examples with p1 at the origin: (1,1) gives 360 − 45 = 315. (1,−1) gives 45. (−1,−1)
        ' gives 135. (−1,1) gives 180 + 45 = 225.
        If p2.Y > p1.Y And p2.X > p1.X Then
            angoloIniziale = 360 - arctan * 180 / Math.PI
        End If
        If p2.Y < p1.Y And p2.X > p1.X Then
            angoloIniziale = -(arctan * 180 / Math.PI)
        End If
        If p2.Y < p1.Y And p2.X < p1.X Then
            angoloIniziale = 180 - (arctan * 180 / Math.PI)
        End If
        If p2.Y > p1.Y And p2.X < p1.X Then
            angoloIniziale = 180 - (arctan * 180 / Math.PI)
        End If
        Return angoloIniziale
    End Function

End Class
