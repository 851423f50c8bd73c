' Generates and measures 2D geometry in degrees and plain doubles. It finds a circle through three
' points and samples arcs on it, samples ellipses, builds and intersects line equations, computes
' azimuths, offsets polyline vertices and offsets outlines through ClipperLib. It also converts
' units using a settings file. GeneraPuntiArcoPerTrePunti uses ArcoPer3Punti for the centre and
' getPointAtAngle for each sample. RettaPerDuePunti produces the coefficients and slopes the
' intersection functions take. ConvertUM and Millimetri call CreaPathSettings first, because the
' settings file path lives in the shared pathsettings field.
Imports System
Imports System.Collections.Generic
Imports System.Windows
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports _0_WPFLibrary.Petzold.Shapes
Public Module Varie
  Public pathsettings As String
  Public Const PUNTIARCO = 100
  Public Const ELLIPSE_POINT = 360
  Public PEN_SIZE = 1.3
  Public RADIANTE = 57.29577
  ''' <summary>
  ''' Solves for the circumcentre of a, b and c and returns it in p0, with the radius in r. Example:
  ''' a=(1,0), b=(0,1), c=(-1,0) give A_1=-4 and B_1=C_1=0, so the centre is (0,0) and r=1.
  ''' </summary>
  Public Sub ArcoPer3Punti(ByVal a As Point, ByVal b As Point, ByVal c As Point, ByRef p0 As Point, ByRef r As Double)
    ' A_1 is zero when the three points are collinear, and then the centre divides by zero.
    Dim A_1 As Double = 2 * (a.X - c.X) * (c.Y - b.Y) + 2 * (b.X - c.X) * (a.Y - c.Y)
    Dim B_1 As Double = Math.Pow(a.X, 2) - Math.Pow(c.X, 2) + _
                        Math.Pow(a.Y, 2) - Math.Pow(c.Y, 2)
    Dim C_1 As Double = Math.Pow(c.X, 2) - Math.Pow(b.X, 2) + _
                      Math.Pow(c.Y, 2) - Math.Pow(b.Y, 2)

    Dim Numx As Double = B_1 * (c.Y - b.Y) + C_1 * (c.Y - a.Y)
    Dim Numy As Double = B_1 * (b.X - c.X) + C_1 * (a.X - c.X)
    Dim X0 As Double = Numx / A_1
    Dim Y0 As Double = Numy / A_1

    ' The radius is measured to a, but any of the three points lies at the same distance.
    Dim dx As Double = X0 - a.X
    Dim dy As Double = Y0 - a.Y
    p0.X = X0
    p0.Y = Y0
    r = Math.Sqrt(dx * dx + dy * dy)
  End Sub

  ''' <summary>
  ''' Takes the angle in degrees from the +X axis. Because WPF's Y axis points down, 90 lands below
  ''' the centre: centre (0,0), radius 100 and angle 90 give about (0,100).
  ''' </summary>
  Function getPointAtAngle(ByVal ptCenter As Point, ByVal dblRadius As Double, ByVal dblAtAngle As Double) As Point
    Dim dblPointX As Double = ptCenter.X + dblRadius * Math.Cos(dblAtAngle / 180 * Math.PI)
    Dim dblPointY As Double = ptCenter.Y + dblRadius * Math.Sin(dblAtAngle / 180 * Math.PI)
    Return New Point(dblPointX, dblPointY)
  End Function
  ''' <summary>
  ''' Returns npel points on the circle through p1, p2 and p3, going from p1 to p3 through the side
  ''' that contains p2.
  ''' </summary>
  Public Function GeneraPuntiArcoPerTrePunti(ByVal p1 As System.Windows.Point, _
                                       ByVal p2 As System.Windows.Point, _
                                       ByVal p3 As System.Windows.Point, _
                                       ByVal npel As Integer) As List(Of System.Windows.Point)
    'scrive in mm

    Dim n As Integer = npel
    Dim l As List(Of System.Windows.Point) = New List(Of System.Windows.Point)
    Dim cont As Integer
    Dim c As New System.Windows.Point
    Dim r As Double
    Dim a, b, d As Windows.Point
    a = p1 : b = p2 : d = p3
    ArcoPer3Punti(a, b, d, c, r)
    Dim v1 As New Vector(a.X - c.X, a.Y - c.Y)
    Dim v2 As New Vector(b.X - c.X, b.Y - c.Y)
    Dim v3 As New Vector(d.X - c.X, d.Y - c.Y)
    Dim vXpos As New Vector(1, 0)
    Dim senso As Boolean
    ' The sign of the cross product of (b-a) and (d-b) gives the turning sense; a positive value
    ' makes senso False, so the angle increases along the arc.
    senso = IIf((b.X - a.X) * (d.Y - b.Y) - (b.Y - a.Y) * (d.X - b.X) > 0, False, True)

    ' ThetaEnd is the angle of a, and the samples start there despite the name.
    Dim ThetaEnd As Double = Vector.AngleBetween(vXpos, v1)
    Dim ThetaBegin As Double = Vector.AngleBetween(vXpos, v3)

    ' AngleBetween returns -180..180, so ThetaBegin is shifted a full turn to make the sweep from
    ' ThetaEnd run in the turning sense of a, b, d.
    If senso = True Then
      If ThetaBegin > ThetaEnd Then
        ThetaBegin -= 360
      End If
    Else
      If ThetaBegin < ThetaEnd Then
        ThetaBegin += 360
      End If
    End If

    ' npel must be at least 2, or the step divides by zero. For a=(1,0), b=(0,1), d=(-1,0) with
    ' npel=3, senso is False, the angles are 0 and 180, and the step is -90.
    Dim steptheta As Double = Math.Abs(Math.Abs(ThetaBegin - ThetaEnd) / (n - 1))
    If senso = False Then
      steptheta = steptheta * -1
    End If

    ' With the example above, the angles 0, 90 and 180 yield (1,0), (0,1) and (-1,0).
    For cont = 0 To n - 1
      l.Add(getPointAtAngle(c, r, ThetaEnd - (steptheta * cont)))
    Next
    Return l
  End Function

  ''' <summary>
  ''' Returns vertex index shifted by offset along the edge normals. When isClosed is set, the
  ''' neighbours wrap around the list ends.
  ''' </summary>
  Public Function GetParallelPoint(ByVal points As List(Of System.Windows.Point), _
                                  ByVal index As Integer, _
                                  ByVal offset As Double, _
                                  ByVal isClosed As Boolean) As System.Windows.Point
    Dim point_0 As New Point()
    ' On an open polyline the first vertex has no previous point, so point_0 stays (0,0) and is
    ' not used for it.
    If index <> 0 Then
      point_0 = points(index - 1)
    ElseIf (isClosed) Then
      point_0 = points(points.Count - 1)
    End If

    Dim point_1 As Point = points(index)
    Dim point_2 As New Point()
    If index < (points.Count - 1) Then
      point_2 = points(index + 1)
    ElseIf (isClosed) Then
      point_2 = points(0)
    End If

    ' Compute normal on each edge
    Dim dir01 As Vector = point_1 - point_0 : dir01.Normalize()
    Dim norm0 As New Vector(-dir01.Y, dir01.X)
    Dim dir02 As Vector = point_2 - point_1 : dir02.Normalize()
    Dim norm1 As New Vector(-dir02.Y, dir02.X)

    Dim point_3 As Point
    ' Open end points move straight along their single edge normal. With points (0,0),(10,0),
    ' index 0 and offset 2, the result is (0,2).
    If index = 0 AndAlso isClosed = False Then
      point_3 = point_1 + offset * norm1
    ElseIf index = (points.Count - 1) AndAlso isClosed = False Then
      point_3 = point_1 + offset * norm0
    Else
      ' Interior or closed vertices take the result of Line2D's * operator on the two edge lines,
      ' each combined with its scaled normal.
      Dim border0 As Line2D = New Line2D(point_1, point_0)
      Dim border1 As Line2D = New Line2D(point_1, point_2)
      Dim line1 As Line2D = border0 + offset * norm0
      Dim line2 As Line2D = border1 + offset * norm1
      point_3 = line1 * line2
    End If

    Return point_3
  End Function

  ''' <summary>
  ''' Rereads settings.xml on every call and divides by ConvertFactor after turning inch or cm into
  ''' millimetres. Format yields a string that is converted back to Double, so the result is rounded
  ''' to FormatString.
  ''' </summary>
  Function ConvertUM(ByVal UnitToConvert As String, ByVal Value As Double) As Double
    Dim ps As PartialSetting
    Dim ValFormat As Double
    Varie.CreaPathSettings()
    ps = New PartialSetting(pathsettings & "\settings\settings.xml")
    ' The match is on the lowercased unit. Any other unit leaves ValFormat at 0.
    Select Case UnitToConvert.ToLower
      Case "inch"

        ValFormat = Format(25.4 / ps.ConvertFactor * Value, ps.FormatString)
      Case "mm"
        ValFormat = Format(1 / ps.ConvertFactor * Value, ps.FormatString)
      Case "cm", "Cm"
        ValFormat = Format(10 / ps.ConvertFactor * Value, ps.FormatString)
    End Select

    Return ValFormat

  End Function
  ''' <summary>
  ''' Multiplies Value by ConvertFactor whatever the stored unit is. If UM is not one of the listed
  ''' strings, the result is 0.
  ''' </summary>
  Function Millimetri(ByVal Value As Double) As Double
    Varie.CreaPathSettings()
    Dim ps As New PartialSetting(pathsettings & "\settings\settings.xml")
    Dim ValFormat As Double
    Select Case ps.UM
      Case "inch"
        ValFormat = Format(ps.ConvertFactor * Value, ps.FormatString)
      Case "mm"
        ValFormat = Format(ps.ConvertFactor * Value, ps.FormatString)
      Case "cm", "Cm"
        ValFormat = Format(ps.ConvertFactor * Value, ps.FormatString)
    End Select

    Return ValFormat
  End Function
  ''' <summary>
  ''' The Euclidean distance is narrowed to Single on return.
  ''' </summary>
  Function Distanza(ByVal p1 As Point, ByVal p2 As Point) As Single
    Return Math.Sqrt(Math.Pow(p1.X - p2.X, 2) + Math.Pow(p1.Y - p2.Y, 2))
  End Function
  ''' <summary>
  ''' Samples NPel points on an ellipse centred at the origin, with full axes X and Y spaced
  ''' 360/NPel degrees apart, going clockwise in angle.
  ''' </summary>
  Function EllipsPoint(ByVal X As Double, ByVal Y As Double, ByVal NPel As Integer) As List(Of System.Windows.Point)
    Dim cont As Integer
    Dim Ef1, Ce1, Ce As Double
    Dim NPoint As New List(Of System.Windows.Point)
    Dim xx, yy As Double

    Ef1 = ELLIPSE_POINT / NPel

    ' When X is greater than Y, the first sample is at 90 degrees. Otherwise it is at 360, which
    ' is the +X axis.
    If X > Y Then
      For cont = 0 To NPel - 1
        Ce1 = 90 - Ef1 * cont
        ' Negative angles are wrapped into 0..360. Cos and Sin give the same point either way.
        If Ce1 < 0 Then
          Ce1 = Ce1 + ELLIPSE_POINT
        End If
        Ce = Ce1 * Math.PI / 180
        Dim Lt As Double
        ' Lt is the polar radius ab/sqrt(a²-(a²-b²)cos²) with half-axes a and b. For X=4 and Y=2,
        ' angle 0 gives Lt=2, so (2,0), and 90 gives Lt=1, so (0,1).
        Lt = ((X / 2) * Math.Abs(Y / 2)) / Math.Sqrt(Math.Pow(X / 2, 2) - (Math.Pow(X / 2, 2) - Math.Pow(Math.Abs(Y / 2), 2)) * Math.Pow(Math.Cos(Ce), 2))
        xx = Lt * Math.Cos(Ce)
        yy = Lt * Math.Sin(Ce)
        NPoint.Add(New System.Windows.Point(xx, yy))
      Next
    Else
      For cont = 0 To NPel - 1
        Ce1 = 360 - Ef1 * cont
        Ce = Ce1 * Math.PI / 180
        Dim Lt As Double
        Lt = ((X / 2) * Math.Abs(Y / 2)) / Math.Sqrt(Math.Pow(X / 2, 2) - (Math.Pow(X / 2, 2) - Math.Pow(Math.Abs(Y / 2), 2)) * Math.Pow(Math.Cos(Ce), 2))
        xx = Lt * Math.Cos(Ce)
        yy = Lt * Math.Sin(Ce)
        NPoint.Add(New System.Windows.Point(xx, yy))
      Next
    End If
    Return NPoint
  End Function
  ''' <summary>
  ''' Returns the single ellipse point at angle degrees, using the same polar radius as EllipsPoint.
  ''' </summary>
  Function EllipsPointAt(ByVal X As Double, ByVal Y As Double, ByVal angle As Double) As System.Windows.Point
    Dim Ce As Double
    Ce = angle * Math.PI / 180.0R
    Dim Lt As Double
    Lt = CDbl((X / 2) * Math.Abs(Y / 2)) / Math.Sqrt(Math.Pow(X / 2, 2) - (Math.Pow(X / 2, 2) - Math.Pow(Math.Abs(Y / 2), 2)) * Math.Pow(Math.Cos(Ce), 2))
    Dim xx As Double
    Dim yy As Double
    xx = Lt * Math.Cos(Ce)
    yy = Lt * Math.Sin(Ce)
    Return New System.Windows.Point(xx, yy)
  End Function


  ''' <summary>
  ''' Under a debugger the path is four directory levels above the assembly file, with
  ''' VirtualApplicationPath appended. Otherwise it is the folder of the running executable.
  ''' </summary>
  Sub CreaPathSettings()
    If Debugger.IsAttached Then
      pathsettings = IO.Directory.GetParent( _
                                              IO.Directory.GetParent( _
                                              IO.Directory.GetParent( _
                                              IO.Directory.GetParent( _
                                              System.Reflection.Assembly.GetExecutingAssembly.Location _
                                                                     ).FullName).FullName).FullName).FullName

      pathsettings = pathsettings & "\VirtualApplicationPath"
    Else
      pathsettings = IO.Path.GetDirectoryName(Process.GetCurrentProcess.MainModule.FileName)
    End If

  End Sub

  ''' <summary>
  ''' Returns {a, b, c, m, q} for the line ax+by+c=0 and y=mx+q through p1 and p2. Example: (0,0)
  ''' and (2,4) give {-4, 2, 0, 2, 0}.
  ''' </summary>
  Function RettaPerDuePunti(ByVal p1 As Point, ByVal p2 As Point) As Double()
    'usare a*x + b*y +c = 0 perche m infinita
    'm=-a/b
    'q=-c/b
    Dim X1, X2, Y1, Y2 As Double
    X1 = p1.X : X2 = p2.X : Y1 = p1.Y : Y2 = p2.Y
    ' A vertical pair is nudged by 0.001 in X, so the slope stays finite and b never becomes zero.
    If X2 = X1 Then X2 = X1 - 0.001

    Dim a_2, b_2, c_2, m_2, q_2 As Double
    a_2 = Y1 - Y2
    b_2 = -(X1 - X2)
    c_2 = Y1 * (X1 - X2) + X1 * (Y2 - Y1)
    m_2 = (Y2 - Y1) / (X2 - X1)
    q_2 = Y1 - (((Y2 - Y1) / (X2 - X1)) * X1)


    ' Infinities are replaced with a large finite value, so later arithmetic keeps working.
    If Double.IsInfinity(a_2) Then a_2 = 1.7976931348623158E+304
    If Double.IsInfinity(b_2) Then b_2 = 1.7976931348623158E+304
    If Double.IsInfinity(c_2) Then c_2 = 1.7976931348623158E+304
    If Double.IsPositiveInfinity(m_2) Then m_2 = 1.7976931348623158E+304
    If Double.IsNegativeInfinity(m_2) Then m_2 = -1.7976931348623158E+304
    If Double.IsPositiveInfinity(q_2) Then q_2 = 1.7976931348623158E+304
    If Double.IsNegativeInfinity(q_2) Then q_2 = -1.7976931348623158E+304
    Return New Double() {a_2, b_2, c_2, m_2, q_2}
  End Function

  ''' <summary>
  ''' Solves r1's ax+by+c=0 for y at the given x. It uses indices 0, 1 and 2 of a RettaPerDuePunti
  ''' result.
  ''' </summary>
  Function IntersezioneTraDueRetteUnaVerticale(ByVal r1 As Double(), ByVal Xrettavert As Double) As Point
    'r1= rettanen a_2, b_2, c_2, Ha indice= 0 1 2

    Return New Point(Xrettavert, (-r1(0) * Xrettavert - r1(2)) / r1(1))

    End Function

  ''' <summary>
  ''' Intersects two lines in slope form. Example: y=x and y=-x+2 meet at (1,1). Equal slopes divide
  ''' by zero.
  ''' </summary>
  Function IntersezioneTraDueRette(ByVal m1 As Double, ByVal q1 As Double, ByVal m2 As Double, ByVal q2 As Double) As Point
    If Double.IsInfinity(m1) Then m1 = 1.7976931348623158E+304
    If Double.IsInfinity(m2) Then m2 = 1.7976931348623158E+304

    Dim X As Double = (q1 - q2) / (m2 - m1)
    Dim Y As Double = m1 * ((q1 - q2) / (m2 - m1)) + q1
    Return New Point(X, Y)

  End Function
  ''' <summary>
  ''' Intersects ax+by+c=0 and a1x+b1y+c1=0 by Cramer's rule. Example: x-y=0 and x+y-2=0 give a
  ''' determinant of 2 and the point (1,1).
  ''' </summary>
  Function IntersezioneTraDueRette(ByVal a As Double, ByVal b As Double, ByVal c As Double, _
                                   ByVal a1 As Double, ByVal b1 As Double, ByVal c1 As Double) As Point
    ' A determinant that rounds to zero at six decimals counts as parallel, and the function
    ' returns (0,0).
    If CSng(Format(a * b1 - a1 * b, "0.000000")) = 0 Then
      Return New Point()
    End If

    Dim xpiede As Double = -(c * b1 - c1 * b) / (a * b1 - a1 * b)
    Dim ypiede As Double = -(a * c1 - c * a1) / (a * b1 - a1 * b)
    Return New Point(xpiede, ypiede)

  End Function

  ''' <summary>
  ''' Returns the intercept q of the line with slope m through p.
  ''' </summary>
  Function RettaParallela(ByVal m As Double, ByVal p As Point) As Double
    If Double.IsInfinity(m) Then m = 1.7976931348623158E+304
    Return -(m) * (p.X) + p.Y
  End Function

  ''' <summary>
  ''' Returns the direction from p1 to p2 in degrees, counterclockwise as seen on screen with Y
  ''' pointing down. The result is 0 for coincident points.
  ''' </summary>
  Function Direzione(ByVal p1 As Point, ByVal p2 As Point) As Double
    Dim azim As Double
    If p2.X = p1.X Then
      If p2.Y > p1.Y Then azim = 270
      If p2.Y < p1.Y Then azim = 90
    End If
    If p2.Y = p1.Y Then
      If p2.X >= p1.X Then azim = 0
      If p2.X < p1.X Then azim = 180
    End If

    If p2.X = p1.X And p2.Y = p1.Y Then
      azim = 0
    End If
    Dim angr As Double
    If Not p1.X = p2.X And Not p1.Y = p2.Y Then
      angr = Math.Atan((p2.Y - p1.Y) / (p2.X - p1.X))
    End If
    ' For p1 at the origin, (1,1) gives 315, (1,-1) gives 45, (-1,-1) gives 135 and (-1,1) gives
    ' 225.
    If p2.Y > p1.Y And p2.X > p1.X Then azim = 360 - angr * 180 / Math.PI
    If p2.Y < p1.Y And p2.X > p1.X Then azim = -(angr * 180 / Math.PI)
    If p2.Y < p1.Y And p2.X < p1.X Then azim = 180 - angr * 180 / Math.PI
    If p2.Y > p1.Y And p2.X < p1.X Then azim = 180 - angr * 180 / Math.PI

    Return azim

  End Function

  ''' <summary>
  ''' Returns True when A.X lies inside the X span of A1 and A2, both ends included. Y is not
  ''' examined.
  ''' </summary>
  Function PuntoSuSegmento(ByVal A As Point, ByVal A1 As Point, ByVal A2 As Point) As Boolean
    If Math.Min(A1.X, A2.X) <= A.X And A.X <= Math.Max(A1.X, A2.X) Then
      Return True ' "Si Appartiene Muoviti"
    Else
      Return False
    End If

  End Function
  ''' <summary>
  ''' Offsets the first figure of OrgPg by Distanza with mitred joins and returns every resulting
  ''' polygon as a closed figure.
  ''' </summary>
  Public Function OutLine(ByVal OrgPg As PathGeometry, ByVal Distanza As Double) As PathGeometry

    Dim joinType As ClipperLib.JoinType = ClipperLib.JoinType.jtMiter
    Dim cpr As PathGeometry = OrgPg
    Dim pt1 As New List(Of ClipperLib.IntPoint)
    Dim sbj As New List(Of List(Of ClipperLib.IntPoint))
    Dim endType As ClipperLib.EndType = ClipperLib.EndType.etClosedPolygon
    ' Coordinates are scaled by 10000 into ClipperLib's integer points and divided by the same
    ' factor on the way back.
    pt1.Add(New ClipperLib.IntPoint(cpr.Figures(0).StartPoint.X * 10000, cpr.Figures(0).StartPoint.Y * 10000))
    Dim sgg As LineSegment

    ' Every segment is read as a LineSegment.
    For Each sgg In cpr.Figures(0).Segments
      pt1.Add(New ClipperLib.IntPoint(sgg.Point.X * 10000, sgg.Point.Y * 10000))
    Next
    sbj.Add(pt1)

    Dim c11 As ClipperLib.Clipper = New ClipperLib.Clipper(0)
    c11.AddPaths(sbj, ClipperLib.PolyType.ptSubject, True)
    sbj.Clear()
    ' A NonZero union of the single path normalises its orientation and self-overlaps before the
    ' offset.
    c11.Execute(ClipperLib.ClipType.ctUnion, sbj, ClipperLib.PolyFillType.pftNonZero, ClipperLib.PolyFillType.pftNonZero)

    Dim co As New List(Of List(Of ClipperLib.IntPoint))
    Dim co1 As ClipperLib.ClipperOffset = New ClipperLib.ClipperOffset(10, 300 / F000.ConvertFact) 'min angle e min edge
    co1.AddPaths(sbj, joinType, endType)
    Dim dtemp As Double = Distanza

    ' The distance uses the same 10000 scale as the points.
    co1.Execute(co, dtemp * 10000)

    Dim lineari As New List(Of Point)
    Dim perinosegmento As New List(Of PathGeometry)
    Dim direzioni As New List(Of Short)

    Dim ii As Integer
    Dim Pgeo As PathGeometry
    Dim Pfig As PathFigure

    Pgeo = New PathGeometry
    'aggiungo l'outside caluclation alla coda
    For ii = 0 To co.Count - 1
      lineari.Clear()
      For Each ip As ClipperLib.IntPoint In co(ii)
        lineari.Add(New Point(ip.X / 10000, ip.Y / 10000))
      Next
      'crea pathgeometry
      Pfig = New PathFigure()
      Pfig.StartPoint = lineari(0)
      For k = 1 To lineari.Count - 1
        Pfig.Segments.Add(New LineSegment(lineari(k), True))
      Next
      ' The last point is joined back to the first, closing each figure.
      Pfig.Segments.Add(New LineSegment(lineari(0), True)) 'chiudo
      Pgeo.Figures.Add(Pfig)

    Next
    Return Pgeo
  End Function
End Module
