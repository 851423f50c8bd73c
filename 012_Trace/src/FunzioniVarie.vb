' Geometry helpers for drawing on a WPF canvas: distances, circle and ellipse points, arc centres,
' point-order orientation, mapping to canvas coordinates and unit conversion. The two arc builders
' produce point lists at 0.5° steps. ListaPuntiArcoPer3Punti finds the circle with ArcoPer3Punti,
' picks the step sign with RotazioneOraria and samples it with getPointAtAngle.
' ListaPuntiArco90Gradi samples a quarter ellipse with EllipsPointAt. All angles are in degrees,
' and the unit functions share VSettings.ConvertFactor and VSettings.FormatString.
Imports System.Windows
Imports System.Windows.Controls
Imports VStudioClass
Imports VStudioClass.EnumClass

Module FunzioniVarie

    Function Distanza(ByVal p1 As Point, ByVal p2 As Point) As Single
        Distanza = Math.Sqrt((Math.Pow(p1.X - p2.X, 2)) + (Math.Pow(p1.Y - p2.Y, 2)))
    End Function

    ' Punto di un ellissi su un dato angolo in gradi
    Function EllipsPointAtV(ByVal X As Double, ByVal Y As Double, ByVal angle As Double) As Point
        Dim rad As Double = angle * Math.PI / 180.0
        ' Polar radius of an ellipse with semi-axes X/2 and |Y|/2: rho = ab / sqrt(a² −
        ' (a²−b²)cos²θ). With X=4 and Y=2 it gives 2 at 0° and 1 at 90°, so 90° maps to (0,−1)
        ' here because the Y sign is flipped on return.
        Dim rho As Double = (X / 2 * Math.Abs(Y / 2)) / Math.Sqrt((Math.Pow((X / 2), 2)) _
                            - (Math.Pow(X / 2, 2) - Math.Pow(Math.Abs(Y / 2), 2)) * Math.Pow(Math.Cos(rad), 2))
        Dim x1 As Double = rho * Math.Cos(rad)
        Dim y1 As Double = rho * Math.Sin(rad)
        Return New Point(x1, -y1)
    End Function

    Function EllipsPointAt(ByVal X As Double, ByVal Y As Double, ByVal angle As Double) As Point
        Dim rad As Double = angle * Math.PI / 180.0
        ' Same radius formula as EllipsPointAtV, but Y keeps its sign: X=4, Y=2 at 90° gives
        ' (0,1). X and Y are full axis lengths, not semi-axes.
        Dim rho As Double = (X / 2 * Math.Abs(Y / 2)) / Math.Sqrt((Math.Pow((X / 2), 2)) _
                            - (Math.Pow(X / 2, 2) - Math.Pow(Math.Abs(Y / 2), 2)) * Math.Pow(Math.Cos(rad), 2))
        Dim xx As Double = rho * Math.Cos(rad)
        Dim yy As Double = rho * Math.Sin(rad)
        Return New Point(xx, yy)
    End Function

    ' Invio come parametri 3 punti di un arco e ricevo come risultati: centro e raggio
    Sub ArcoPer3Punti(ByVal a As Point, ByVal b As Point, ByVal c As Point, ByRef p0 As Point, ByRef r As Double)
        ' Twice the signed triangle area; it is zero for collinear points, and the Double
        ' divisions below then give an infinite or NaN centre.
        Dim area As Double = 2 * (a.X - c.X) * (c.Y - b.Y) + 2 * (b.X - c.X) * (a.Y - c.Y)
        Dim ma As Double = Math.Pow(a.X, 2) - Math.Pow(c.X, 2) + Math.Pow(a.Y, 2) - Math.Pow(c.Y, 2)                  'S_A-S_C
        Dim mb As Double = Math.Pow(c.X, 2) - Math.Pow(b.X, 2) + Math.Pow(c.Y, 2) - Math.Pow(b.Y, 2)
        Dim cdx As Double = ma * (c.Y - b.Y) + mb * (c.Y - a.Y)
        Dim cdy As Double = ma * (b.X - c.X) + mb * (a.X - c.X)
        ' Circumcentre. Example a=(1,0), b=(0,1), c=(−1,0): area=−4, ma=0, mb=0, so the centre is
        ' (0,0) and r=1.
        Dim c_x As Double = cdx / area
        Dim c_y As Double = cdy / area
        Dim dx As Double = c_x - a.X
        Dim dy As Double = c_y - a.Y
        p0.X = c_x : p0.Y = c_y
        r = Math.Sqrt(dx * dx + dy * dy)
    End Sub

    Function getPointAtAngle(ByVal ptCenter As Point, ByVal dblRadius As Double, ByVal dblAtAngle As Double) As Point
        ' Standard cos/sin placement, with the angle converted from degrees to radians.
        Dim x As Double = ptCenter.X + dblRadius * Math.Cos(dblAtAngle / 180 * Math.PI)
        Dim y As Double = ptCenter.Y + dblRadius * Math.Sin(dblAtAngle / 180 * Math.PI)
        Return New Point(x, y)
    End Function

    Function RotazioneOraria(ByVal lst As List(Of Point)) As Boolean
        Dim sum As Double = 0.0
        For i = 1 To lst.Count - 1
            ' Shoelace-style sum over consecutive pairs; callers pass a closed list with the first
            ' point repeated. For (0,0),(0,1),(1,0),(0,0) the sum is 1, so the result is True. A
            ' zero sum, including lists with fewer than two points, also returns True.
            sum += (lst(i).X - lst(i - 1).X) * (lst(i).Y + lst(i - 1).Y)
        Next
        If sum >= 0 Then Return True Else Return False
    End Function

    Function XVideo(ByVal x As Double, ByVal plotCanvas As Canvas, ByVal RealXCanv As Double) As Double
        ' Scales a real X to canvas pixels proportionally to the canvas Width.
        Return x * plotCanvas.Width / RealXCanv
    End Function

    Function YVideo(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYCanv As Double) As Double
        ' Flips Y so real Y grows upward. Canvas Height 500, RealYCanv 1000, y=200 gives 400,
        ' while YVideoTop gives 100.
        Return plotCanvas.Height - (y * plotCanvas.Height) / RealYCanv
    End Function

    Function YVideoTop(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYCanv As Double) As Double
        Return (y * plotCanvas.Height) / RealYCanv
    End Function

    Function Pollici(ByVal v As Double) As Double
        ' Inverse of the "inch" case of ConvertUM, both built from ConvertFactor and 25.4.
        v = v * VSettings.ConvertFactor / 25.4
        Return v
    End Function

    Function ConvertUM(ByVal UnitToConvert As String, ByVal Value As Double) As Double
        Dim ConvertedValue As Double
        ' Unrecognised units leave ConvertedValue at 0. Results are rounded through Format with
        ' FormatString and then converted back to Double.
        Select Case UnitToConvert.ToLower
            Case "inch"
                ConvertedValue = Format(25.4 / VSettings.ConvertFactor * Value, VSettings.FormatString)
            Case "mm"
                ConvertedValue = Format(1 / VSettings.ConvertFactor * Value, VSettings.FormatString)
            Case "cm", "Cm"
                ConvertedValue = Format(10 / VSettings.ConvertFactor * Value, VSettings.FormatString)
        End Select
        Return ConvertedValue
    End Function

    ' Trova la circonferenza per 3 punti e ritorna la lista dei punti dell'arco
    Function ListaPuntiArcoPer3Punti(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point) As List(Of Point)
        Dim Axis As New Vector(1, 0)
        Dim startAngle, endAngle, angleStep As Double
        Dim center As Point
        Dim radius As Double
        Dim vPoint As New List(Of Point)
        ArcoPer3Punti(p1, p2, p3, center, radius)
        ' Orientation of p1→p2→p3 decides whether angles decrease or increase, so the arc runs
        ' from p1 to p3 on the side through p2.
        If RotazioneOraria(New List(Of Point) From {p1, p2, p3, p1}) Then
            angleStep = -0.5
        Else
            angleStep = 0.5
        End If
        Dim v1, v2 As Vector
        Dim ang As Double
        v1 = New Vector(p1.X - center.X, p1.Y - center.Y)
        ang = Vector.AngleBetween(Axis, v1)
        ' AngleBetween returns (−180,180]; this normalises it to [0,360).
        If ang < 0 Then ang += 360
        startAngle = ang
        v2 = New Vector(p3.X - center.X, p3.Y - center.Y)
        ang = Vector.AngleBetween(Axis, v2)
        If ang < 0 Then ang += 360
        endAngle = ang
        ' Unwraps one angle so the loop moves monotonically. Example: start 350, end 10, step +0.5
        ' becomes start −10, and the loop adds points up to exactly 10.
        If angleStep > 0 And endAngle < startAngle Then startAngle -= 360
        If angleStep < 0 And endAngle > startAngle Then endAngle -= 360
        vPoint.Add(getPointAtAngle(center, radius, startAngle))
        Dim i As Integer = 1
        ' The loop stops one step short of endAngle; the last point is computed from i, so the
        ' final computed point lands on endAngle.
        For angle As Double = startAngle To endAngle - angleStep Step angleStep
            vPoint.Add(getPointAtAngle(center, radius, startAngle + angleStep * i))
            i += 1
        Next
        ' Aggiungo come passaggio obbligato il punto p3
        vPoint.Add(p3)
        Return vPoint
    End Function

    Function ListaPuntiArco90Gradi(ByVal p1 As Point, ByVal p2 As Point, ByVal Verso As ArcDirection) As List(Of Point)
        ' The direction of p1→p2 selects the quadrant; the corner point c is the ellipse centre
        ' and must lie at p1's X or Y and p2's other coordinate.
        Dim v As New Vector(p2.X - p1.X, p2.Y - p1.Y)
        Dim Axis As New Vector(1, 0)
        Dim angle As Double = Vector.AngleBetween(Axis, v)
        If angle < 0 Then angle += 360
        Dim angleStep As Double
        Dim startAngle, endAngle As Double
        Dim vPoint As New List(Of Point)
        Dim c As Point
        Select Case angle
            Case 0.0001 To 89.9999
                If Verso = ArcDirection.Clockwise Then
                    angleStep = -0.5
                    ' Example: p1=(0,0), p2=(10,5), Clockwise gives c=(10,0). Angle 180 yields p1
                    ' and 90 yields p2, using semi-axes 10 and 5.
                    startAngle = 180 : endAngle = 90
                    c = New Point(p2.X, p1.Y)
                Else
                    angleStep = 0.5
                    startAngle = 270 : endAngle = 360
                    c = New Point(p1.X, p2.Y)
                End If
            Case 90.0001 To 179.9999
                If Verso = ArcDirection.Clockwise Then
                    angleStep = -0.5
                    startAngle = 270 : endAngle = 180
                    c = New Point(p1.X, p2.Y)
                Else
                    angleStep = 0.5
                    startAngle = 0 : endAngle = 90
                    c = New Point(p2.X, p1.Y)
                End If
            Case 180.0001 To 269.9999
                If Verso = ArcDirection.Clockwise Then
                    angleStep = -0.5
                    startAngle = 360 : endAngle = 270
                    c = New Point(p2.X, p1.Y)
                Else
                    angleStep = 0.5
                    startAngle = 90 : endAngle = 180
                    c = New Point(p1.X, p2.Y)
                End If
            Case 270.0001 To 359.9999
                If Verso = ArcDirection.Clockwise Then
                    angleStep = -0.5
                    startAngle = 90 : endAngle = 0
                    c = New Point(p1.X, p2.Y)
                Else
                    angleStep = 0.5
                    startAngle = 180 : endAngle = 270
                    c = New Point(p2.X, p1.Y)
                End If
            ' Horizontal or vertical directions, and angles in the tiny gaps around 0/90/180/270,
            ' take the −1000 sentinel and return an empty list.
            Case 0, 90, 180, 270, 360
                startAngle = 0 : endAngle = -1000
            Case Else
                startAngle = 0 : endAngle = -1000
        End Select
        Dim RaggioX, RaggioY As Double
        If endAngle <> -1000 Then
            ' Doubled because EllipsPointAt halves its axis arguments.
            RaggioX = 2 * Math.Abs(p1.X - p2.X)
            RaggioY = 2 * Math.Abs(p1.Y - p2.Y)
            vPoint.Add([Point].Add(c, EllipsPointAt(RaggioX, RaggioY, startAngle)))
            Dim i As Integer = 1
            For ang As Double = startAngle To endAngle - angleStep Step angleStep
                vPoint.Add([Point].Add(c, EllipsPointAt(RaggioX, RaggioY, startAngle + angleStep * i)))
                i += 1
            Next
        End If
        Return vPoint
    End Function

    ' Controlla se 3 punti sono su una stessa retta
    Function PuntiSuStessaRetta(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point) As Boolean
        ' Any coincident pair counts as collinear, before the angle test, which needs non-zero
        ' vectors.
        If (p1.X = p2.X And p1.Y = p2.Y) Or (p1.X = p3.X And p1.Y = p3.Y) Or (p3.X = p2.X And p3.Y = p2.Y) Then Return True
        Dim v1, v2 As Vector
        v1 = New Vector(p3.X - p2.X, p3.Y - p2.Y)
        v2 = New Vector(p2.X - p1.X, p2.Y - p1.Y)
        Dim Axis As New Vector(1, 0)
        Dim ang1, ang2 As Double
        ang1 = Vector.AngleBetween(Axis, v1)
        If ang1 < 0 Then ang1 += 360
        ang2 = Vector.AngleBetween(Axis, v2)
        If ang2 < 0 Then ang2 += 360
        ' Same or opposite direction, within 0.0001°. A p3 lying back towards p1 differs
        ' by 180° and also returns True.
        Dim diff As Double = Math.Abs(ang1 - ang2) Mod 180
        If diff < 0.0001 Or diff > 180 - 0.0001 Then Return True Else Return False
    End Function

    Function EquivalentPoint(ByVal p1 As Point, ByVal p2 As Point, ByVal Rounded As Integer) As Boolean
        ' Compares after rounding to Rounded decimals, so nearness is not enough. With 2 decimals,
        ' 1.004 and 1.001 match, but 1.004 and 1.006 do not. Math.Round also uses
        ' round-half-to-even by default.
        If Math.Round(p1.X, Rounded) = Math.Round(p2.X, Rounded) And Math.Round(p1.Y, Rounded) = Math.Round(p2.Y, Rounded) Then Return True
        Return False
    End Function


End Module
