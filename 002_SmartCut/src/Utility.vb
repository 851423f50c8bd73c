' Shared helpers for a cutting program, kept in one module. They convert between real work
' coordinates and canvas pixels, convert units through the loaded settings, and build or recognise
' geometry: ellipse points, circles through three points, offset points, rectangles and circles.
' They also merge touching tool paths into new pass elements and send named-pipe messages. The
' coordinate helpers feed PathGeometryToVideoCoord and PathGeometryToRealCoord, and
' UnioneTracciatiAutomatica drives UnioneTracciati, which calls StessaRettaStessaDirezione.
' RichiediFotoAWebCam and AspettaFoto share the FotoPronta flag, so a request must come before the
' wait. Several helpers read program-wide state such as VSettings, EBSetting, MyPassP, ListaTools
' and PathSettings.
Imports VStudioClass
Imports VStudioWDLL
Imports VStudioClassFW4
Imports _0_WPFLibrary
Imports _0_WPFLibrary.Petzold.Shapes
Module Utility
    ''' <summary>
    ''' One SOAP client instance, created with the module and shared by every caller.
    ''' </summary>
    Public Servizio As New WSGetKey.Service1SoapClient
    Public Const PUNTIARCO = 100
    Public Const ELLIPSE_POINT = 400

    ''' <summary>
    ''' Degrees per radian: multiplying an angle in radians by it gives degrees, so Math.PI / 2 *
    ''' RADIANTE gives 90. It is declared without As, so the field is typed Object holding a Double.
    ''' </summary>
    Public RADIANTE = 180 / Math.PI
    ''' <summary>
    ''' Scales a real X onto the canvas width. With Width 800 and RealXCanv 400, x = 100 maps to
    ''' 200. Canvas.Width must be set, because an unset WPF Width is NaN, and RealXCanv must not be
    ''' zero.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Function XVideo(x As Double, plotCanvas As Windows.Controls.Canvas, RealXCanv As Double) As Double
        Return x * plotCanvas.Width / RealXCanv
    End Function

    ''' <summary>
    ''' Scales a real Y and flips it, because real Y grows upward while canvas Y grows downward.
    ''' With Height 600 and RealYCanv 300, y = 50 gives 600 - 100 = 500.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Function YVideo(y As Double, plotCanvas As Windows.Controls.Canvas, RealYCanv As Double) As Double
        Return plotCanvas.Height - y * plotCanvas.Height / RealYCanv
    End Function

    ''' <summary>
    ''' Same scaling as YVideo without the flip, for values measured from the top, such as heights
    ''' or offsets. With Height 600 and RealYCanv 300, y = 50 gives 100.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Function YVideoTop(y As Double, plotCanvas As Windows.Controls.Canvas, RealYCanv As Double) As Double
        Return y * plotCanvas.Height / RealYCanv
    End Function
    ''' <summary>
    ''' Inverse of XVideo. With Width 800 and RealXcanv 400, pixel 200 returns 100.
    ''' </summary>
    Function XReal(x As Double, plotCanvas As Windows.Controls.Canvas, RealXcanv As Double) As Double
        Return x * RealXcanv / plotCanvas.Width
    End Function
    ''' <summary>
    ''' Inverse of YVideo, undoing the flip first. With Height 600 and RealYcanv 300, pixel 500
    ''' gives (600 - 500) * 300 / 600 = 50.
    ''' </summary>
    Function YReal(y As Double, plotCanvas As Windows.Controls.Canvas, RealYcanv As Double) As Double
        Return (plotCanvas.Height - y) * RealYcanv / plotCanvas.Height
    End Function

    ''' <summary>
    ''' Inverse of YVideoTop, with no flip. It is used for distances measured from the top edge.
    ''' </summary>
    Function YRealTop(y As Double, plotCanvas As Windows.Controls.Canvas, RealYcanv As Double) As Double
        Return y * RealYcanv / plotCanvas.Height
    End Function


    ''' <summary>
    ''' ColorConverter accepts strings such as "#FF0000", "#80FF0000" or named colours and throws on
    ''' text it cannot parse. The returned Object is converted to Color implicitly.
    ''' </summary>
    Function Hex2RGB(hex As String) As Windows.Media.Color
        Dim col As New Windows.Media.ColorConverter
        Return col.ConvertFrom(hex)
    End Function

    ''' <summary>
    ''' Maps both the internal names and the display names of cut types to 0..13, and returns -1 for
    ''' any other text. Only the first three types have a spaced display form. The numbering starts
    ''' at 0 for a normal cut, unlike ConvertSPCodeInTypeOfCut, where code 1 is NormalCut.
    ''' </summary>
    Public Function GeEnumtCode(name As String) As Integer
        Select Case name

            Case "normalCut", "Normal Cut"
                Return 0
            Case "ReverseCut", "Reverse Cut"
                Return 1
            Case "VGroove", "V-Groove"
                Return 2
            Case "Decor"
                Return 3
            Case "Creasing"
                Return 4
            Case "Debossing"
                Return 5
            Case "InnerCut"
                Return 6
            Case "HalfCut"
                Return 7
            Case "PerforatingCut"
                Return 8
            Case "VCut"
                Return 9
            Case "OscillatingCut"
                Return 10
            Case "BevelCut"
                Return 11
            Case "KissCut"
                Return 12
            Case "Drop"
                Return 13
        End Select

        Return -1
    End Function



    ''' <summary>
    ''' Builds a new geometry with every point mapped through XVideo and YVideo, so the result is
    ''' flipped vertically into canvas space. The original geometry is left untouched, and IsClosed
    ''' and IsFilled are not copied, so the new figures keep the PathFigure defaults.
    ''' </summary>
    Public Function PathGeometryToVideoCoord(ByVal originalpg As Windows.Media.PathGeometry, ByVal plotCanvas As Windows.Controls.Canvas, RealXcanv As Double, RealYcanv As Double) As Windows.Media.PathGeometry
        Dim pg As New Windows.Media.PathGeometry
        For Each pf As Windows.Media.PathFigure In originalpg.Figures
            Dim newpf As New Windows.Media.PathFigure
            newpf.StartPoint = New Windows.Point(XVideo(pf.StartPoint.X, plotCanvas, RealXcanv), YVideo(pf.StartPoint.Y, plotCanvas, RealYcanv))
            For Each PathSeg As Object In pf.Segments
                ' An ArcSegment becomes a straight LineSegment to its mapped end point, which
                ' drops the curvature. Segment types other than line, arc and Bezier are skipped
                ' entirely. PathSeg is Object, so .point is resolved by late binding at run time.
                If TypeOf (PathSeg) Is Windows.Media.LineSegment Or TypeOf (PathSeg) Is Windows.Media.ArcSegment Then
                    Dim p As New Windows.Point
                    p = New Windows.Point(XVideo(PathSeg.point.x, plotCanvas, RealXcanv), YVideo(PathSeg.point.y, plotCanvas, RealYcanv))
                    Dim ls As New Windows.Media.LineSegment(p, True)
                    newpf.Segments.Add(ls)
                End If
                ' All three Bezier control points go through the same mapping, so the curve's
                ' shape scales with the canvas.
                If TypeOf (PathSeg) Is Windows.Media.BezierSegment Then
                    Dim P1 As New Windows.Point(XVideo(PathSeg.point1.x, plotCanvas, RealXcanv), YVideo(PathSeg.point1.y, plotCanvas, RealYcanv))
                    Dim P2 As New Windows.Point(XVideo(PathSeg.point2.x, plotCanvas, RealXcanv), YVideo(PathSeg.point2.y, plotCanvas, RealYcanv))
                    Dim P3 As New Windows.Point(XVideo(PathSeg.point3.x, plotCanvas, RealXcanv), YVideo(PathSeg.point3.y, plotCanvas, RealYcanv))
                    newpf.Segments.Add(New Windows.Media.BezierSegment(P1, P2, P3, True))

                End If
            Next
            pg.Figures.Add(newpf)
        Next
        Return pg
    End Function


    ''' <summary>
    ''' MUTA PATHGEOMETRY IN COORDINATE VIDEO IN COORDINATE REALI
    ''' </summary>
    Public Function PathGeometryToRealCoord(ByVal originalpg As Windows.Media.PathGeometry, ByVal plotCanvas As Windows.Controls.Canvas, RealXcanv As Double, RealYcanv As Double) As Windows.Media.PathGeometry
        ' Mirror of PathGeometryToVideoCoord using XReal and YReal. Arcs again become lines to
        ' their end points, and unsupported segment types are dropped.
        Dim pg As New Windows.Media.PathGeometry

        For Each pf As Windows.Media.PathFigure In originalpg.Figures
            Dim newpf As New Windows.Media.PathFigure
            newpf.StartPoint = New Windows.Point(XReal(pf.StartPoint.X, plotCanvas, RealXcanv), YReal(pf.StartPoint.Y, plotCanvas, RealYcanv))
            For Each PathSeg As Object In pf.Segments
                If TypeOf (PathSeg) Is Windows.Media.LineSegment Or TypeOf (PathSeg) Is Windows.Media.ArcSegment Then
                    Dim p As New Windows.Point
                    p = New Windows.Point(XReal(PathSeg.point.x, plotCanvas, RealXcanv), YReal(PathSeg.point.y, plotCanvas, RealYcanv))
                    Dim ls As New Windows.Media.LineSegment(p, True)
                    newpf.Segments.Add(ls)
                End If
                If TypeOf (PathSeg) Is Windows.Media.BezierSegment Then
                    Dim P1 As New Windows.Point(XReal(PathSeg.point1.x, plotCanvas, RealXcanv), YReal(PathSeg.point1.y, plotCanvas, RealYcanv))
                    Dim P2 As New Windows.Point(XReal(PathSeg.point2.x, plotCanvas, RealXcanv), YReal(PathSeg.point2.y, plotCanvas, RealYcanv))
                    Dim P3 As New Windows.Point(XReal(PathSeg.point3.x, plotCanvas, RealXcanv), YReal(PathSeg.point3.y, plotCanvas, RealYcanv))
                    newpf.Segments.Add(New Windows.Media.BezierSegment(P1, P2, P3, True))

                End If
            Next
            pg.Figures.Add(newpf)
        Next
        Return pg
    End Function


    ''' <summary>
    ''' TROVA L'INDICE DI UN PASSELEMENT DALLA DRAWINGGROUP DELL'APERTURA relativa
    ''' </summary>
    Public Function IndividuaPassElementInPassP(Gchild As System.Windows.Media.DrawingGroup) As Integer
        ' Compares references, not geometry. The match is the element whose first aperture's
        ' GeoDrawVideo is the very object held as Gchild's first child. Gchild needs at least one
        ' child and every element at least one aperture, or indexing throws. The method returns -1
        ' when nothing matches.
        For cc As Integer = 0 To MyPassP.PassElements.Count - 1
            If MyPassP.PassElements(cc).Apertures(0).GeoDrawVideo Is Gchild.Children(0) Then
                Return cc
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Unwraps an Image whose Source is a DrawingImage holding a DrawingGroup. If any layer is of
    ''' another type, CType throws InvalidCastException.
    ''' </summary>
    Public Function DrGr(ByRef Uiel As System.Windows.UIElement) As Windows.Media.DrawingGroup
        Return CType(CType(CType(Uiel, Windows.Controls.Image).Source, Windows.Media.DrawingImage).Drawing(), Windows.Media.DrawingGroup)

    End Function

    ''' <summary>
    ''' Returns NPel points of an ellipse centred on the origin, with full axes X and Y. It uses the
    ''' polar radius r = ab / sqrt(a² - (a² - b²)cos²θ), where a = X/2 and b = |Y/2|. For NPel = 0
    ''' the loops do not run and the list is empty.
    ''' </summary>
    Function EllipsPoint(X As Double, Y As Double, NPel As Integer) As List(Of Windows.Point)
        Dim ellipsePoints As New List(Of Windows.Point)
        Dim dblDegreeIncrement As Double = 360 / NPel
        Dim a As Double, b As Double, c As Double, x0 As Double, y0 As Double, r As Double
        ' A wide ellipse starts at 90° and steps clockwise, wrapping negative angles by +360. With
        ' X = 4, Y = 2 and NPel = 4, the angles are 90, 0, 270 and 180, and the points are (0,1),
        ' (2,0), (0,-1) and (-2,0).
        If (X > Y) Then
            For i As Integer = 0 To NPel - 1
                a = 90 - dblDegreeIncrement * i
                If a < 0 Then
                    a = a + 360
                End If
                b = a * Math.PI / 180
                ' Checked at 0°: the formula gives 2 * 1 / sqrt(4 - 3) = 2, the semi-axis along X.
                ' At 90° it gives 2 * 1 / sqrt(4) = 1, the semi-axis along Y.
                r = (X / 2 * Math.Abs(Y / 2)) / Math.Sqrt((X / 2) ^ 2 - ((X / 2) ^ 2 - Math.Abs(Y / 2) ^ 2) * Math.Cos(b) ^ 2)

                x0 = r * Math.Cos(b)
                y0 = r * Math.Sin(b)
                ellipsePoints.Add(New Windows.Point(x0, y0))
            Next
        Else
            ' When X is not greater than Y, the sequence starts at 360°, the same direction as 0°,
            ' and also steps clockwise, so the first point lies on the positive X axis instead of
            ' the top.
            For i As Integer = 0 To NPel - 1
                a = 360 - dblDegreeIncrement * i
                b = a * Math.PI / 180
                r = (X / 2 * Math.Abs(Y / 2)) / Math.Sqrt((X / 2) ^ 2 - ((X / 2) ^ 2 - Math.Abs(Y / 2) ^ 2) * Math.Cos(b) ^ 2)

                x0 = r * Math.Cos(b)
                y0 = r * Math.Sin(b)
                ellipsePoints.Add(New Windows.Point(x0, y0))
            Next
        End If
        Return ellipsePoints
    End Function

    ''' <summary>
    ''' Applies the settings' ConvertFactor to Value for the named unit, then rounds through Format
    ''' with FormatString and converts back to a number. With ConvertFactor 25.4, "inch" with Value
    ''' 2 gives 2. Any other unit string reaches End Function and returns 0.
    ''' </summary>
    Function ConvertUM(UnitToConvert As String, Value As Double) As Double
        ' Loads the settings on first use, so callers need not initialise VSettings first.
        If VSettings Is Nothing Then
            VSettings = New Setting(PathSettings & "\settings\settings.xml")
        End If

        Select Case UnitToConvert

            Case "inch"
                ' The factors 25.4, 1 and 10 are millimetres per inch, millimetre and centimetre,
                ' divided by ConvertFactor.
                Return CDbl(Format((25.4 / VSettings.ConvertFactor * Value), VSettings.FormatString))
            Case "mm"
                Return Format((1 / VSettings.ConvertFactor * Value), VSettings.FormatString)
            Case "cm", "Cm"
                Return Format((10 / VSettings.ConvertFactor * Value), VSettings.FormatString)
        End Select
    End Function



    ''' <summary>
    ''' Multiplies by ConvertFactor and rounds with FormatString; all three unit cases do the same
    ''' thing. Unlike ConvertUM it does not create VSettings, so VSettings must already be loaded. A
    ''' UM outside the three cases returns 0.
    ''' </summary>
    Function Millimetri(Value As Double) As Double
        Select Case VSettings.UM
            Case "inch"
                Return Format((VSettings.ConvertFactor * Value), VSettings.FormatString)
            Case "mm"
                Return Format((VSettings.ConvertFactor * Value), VSettings.FormatString)
            Case "cm", "Cm"
                Return Format((VSettings.ConvertFactor * Value), VSettings.FormatString)
        End Select
    End Function

    ''' <summary>
    ''' Matches only the part before the first "-", so "T12-A3" looks up "T12". It returns the first
    ''' tool in ListaTools with that code, or an empty string when none matches. A Nothing ToolCode
    ''' reaches End Function and returns Nothing.
    ''' </summary>
    Function GetToolIconName(ToolCode As String) As String
        If ToolCode IsNot Nothing Then
            ToolCode = ToolCode.Split("-")(0)
            For Each ts As Tools In ListaTools
                If ts.ToolCode = ToolCode Then
                    Return ts.Icon
                End If
            Next
            Return ""
        End If
        'Always Return Something Instead OF vbNullString Because XmlSerialization Doesn't Work
    End Function


    ''' <summary>
    ''' Finds the circle through three points and returns its centre in p0 and its radius in r. For
    ''' a = (2,0), b = (0,2) and c = (0,0): div = -8, ly = -8 and lx = -8, so the centre is (1,1)
    ''' and r = √2. Collinear points make div zero, and the Double division then yields infinite or
    ''' NaN values.
    ''' </summary>
    Sub ArcoPer3Punti(a As Windows.Point, b As Windows.Point, c As Windows.Point, ByRef p0 As Windows.Point, ByRef r As Double)
        ' div is twice the signed area term of the triangle; l1 and l2 are differences of squared
        ' distances from the origin, which are used to solve the two perpendicular-bisector
        ' equations.
        Dim div As Double = 2 * (a.X - c.X) * (c.Y - b.Y) + 2 * (b.X - c.X) * (a.Y - c.Y)
        Dim l1 As Double = a.X ^ 2 - c.X ^ 2 + a.Y ^ 2 - c.Y ^ 2
        Dim l2 As Double = c.X ^ 2 - b.X ^ 2 + c.Y ^ 2 - b.Y ^ 2
        Dim ly As Double = (l1 * (c.Y - b.Y) + l2 * (c.Y - a.Y))
        Dim lx As Double = (l1 * (b.X - c.X) + l2 * (a.X - c.X))
        Dim xc As Double = ly / div
        Dim yc As Double = lx / div
        Dim dx As Double = xc - a.X
        Dim dy As Double = yc - a.Y
        p0.X = xc
        p0.Y = yc
        r = Math.Sqrt(dx * dx + dy * dy)
    End Sub

    ''' <summary>
    ''' Angle is in degrees and counted counter-clockwise from +X in math axes. Centre (0,0), radius
    ''' 10 and 90° give about (0,10).
    ''' </summary>
    Public Function getPointAtAngle(ptCenter As Windows.Point, dblRadius As Double, dblAtAngle As Double) As Windows.Point
        Dim dblX As Double, dblY As Double
        dblX = ptCenter.X + dblRadius * Math.Cos((dblAtAngle) / 180 * Math.PI)
        dblY = ptCenter.Y + dblRadius * Math.Sin((dblAtAngle) / 180 * Math.PI)
        Return New Windows.Point(dblX, dblY)
    End Function
    ''' <summary>
    ''' With a path, the text is appended to that file, which File.AppendAllText creates if needed,
    ''' and no newline is added. Without a path, a modal message box is shown.
    ''' </summary>
    Public Sub dbg(plotStr As String, Optional FilePath As String = "")
        If FilePath <> "" Then
            IO.File.AppendAllText(FilePath, plotStr)
        Else
            MsgBox(plotStr)
        End If
    End Sub

    ''' <summary>
    ''' Same polar ellipse formula as EllipsPoint for a single angle in degrees, centred on the
    ''' origin. X = 4, Y = 2 and angle 0 give (2,0).
    ''' </summary>
    Function EllipsPointAt(X As Double, Y As Double, angle As Double) As Windows.Point

        Dim a As Double, b As Double, x0 As Double, y0 As Double, r As Double

        b = angle * Math.PI / 180
        r = (X / 2 * Math.Abs(Y / 2)) / Math.Sqrt((X / 2) ^ 2 - ((X / 2) ^ 2 - Math.Abs(Y / 2) ^ 2) * Math.Cos(b) ^ 2)

        x0 = r * Math.Cos(b)
        y0 = r * Math.Sin(b)
        Return (New Windows.Point(x0, y0))

    End Function

    ''' <summary>
    ''' Returns the vertex at index shifted by offset along the left-hand normal (-dy, dx) of the
    ''' path direction, so that consecutive results trace a parallel polyline. Open paths use a
    ''' single segment's normal at the ends. Interior and closed-path vertices use the corner of the
    ''' two shifted neighbouring lines.
    ''' </summary>
    Function GetParallelPoint(points As List(Of Windows.Point), index As Integer, offset As Double, isClosed As Boolean) As Windows.Point


        Dim previousPoint As New Windows.Point
        Dim followingPoint As New Windows.Point


        ' On a closed path the neighbours wrap around: index 0 takes the last point as previous,
        ' and the last index takes point 0 as following.
        If index <> 0 Then
            previousPoint = points(index - 1)
        ElseIf isClosed Then
            previousPoint = points(points.Count - 1)
        End If

        Dim currentPoint As Windows.Point = points(index)

        If index < points.Count - 1 Then
            followingPoint = points(index + 1)
        ElseIf isClosed Then
            followingPoint = points(0)
        End If

        ' Both directions are normalised, so offset is an absolute distance regardless of segment
        ' length.
        Dim directionPrevious As Windows.Vector = currentPoint - previousPoint
        directionPrevious.Normalize()
        Dim normalPrevious As New Windows.Vector(-directionPrevious.Y, directionPrevious.X)

        Dim directionFollowing As Windows.Vector = followingPoint - currentPoint
        directionFollowing.Normalize()
        Dim normalFollowing As New Windows.Vector(-directionFollowing.Y, directionFollowing.X)


        ' Open ends use one segment only. For points (0,0),(10,0) and offset 2, index 0 gives
        ' direction (1,0), normal (0,1) and result (0,2).
        If index = 0 And Not isClosed Then
            Return currentPoint + offset * normalFollowing
        ElseIf index = points.Count - 1 And Not isClosed Then
            Return currentPoint + offset * normalPrevious
        End If

        ' The line variables are named the other way round from their contents: lineFollowing runs
        ' through the previous point, and it is shifted by normalPrevious, so each line moves
        ' along its own normal.
        Dim lineFollowing As Line2D = New Line2D(currentPoint, previousPoint)
        Dim linePrevious As Line2D = New Line2D(currentPoint, followingPoint)


        Dim parallelLinePrevious As Line2D = lineFollowing + offset * normalPrevious
        Dim parallelLineFollowing As Line2D = linePrevious + offset * normalFollowing

        ' When both shifted lines have the same coefficient magnitudes, the vertex lies on a
        ' straight run and the lines coincide. No corner exists, so the point is simply pushed
        ' along the normal.
        If Math.Abs(parallelLinePrevious.A) = Math.Abs(parallelLineFollowing.A) And Math.Abs(parallelLinePrevious.B) = Math.Abs(parallelLineFollowing.B) And Math.Abs(parallelLinePrevious.C) = Math.Abs(parallelLineFollowing.C) Then
            Return currentPoint + offset * normalPrevious

        End If


        ' The Line2D * operator combines the two shifted lines into the returned corner point.
        Return parallelLinePrevious * parallelLineFollowing


    End Function


    ''' <summary>
    ''' Component-wise sum of two points, returned as a point rather than a vector.
    ''' </summary>
    Function pointSum(p1 As Windows.Point, p2 As Windows.Point) As Windows.Point
        Return New Windows.Point(p1.X + p2.X, p1.Y + p2.Y)
    End Function

    Function pointSubtract(p1 As Windows.Point, p2 As Windows.Point) As Windows.Point
        Return New Windows.Point(p1.X - p2.X, p1.Y - p2.Y)
    End Function

    ''' <summary>
    ''' Drops interior vertices of straight horizontal or vertical runs and keeps every corner.
    ''' Every segment must be a LineSegment, because CType throws otherwise, and the figure needs at
    ''' least one segment. The kept segment objects are added as they are, not copied.
    ''' </summary>
    Function EliminaPuntiIntermediLineeOrtogonali(myPathFigure As Windows.Media.PathFigure) As Windows.Media.PathFigure
        ' A single segment has no interior vertex, so the same figure object is returned, not a
        ' new one.
        If myPathFigure.Segments.Count = 1 Then
            Return myPathFigure
        End If
        Dim myPathFigureOpt As New Windows.Media.PathFigure
        myPathFigureOpt.StartPoint = myPathFigure.StartPoint
        ' The start point acts as the first "previous" vertex, so the first segment is tested
        ' against it.
        Dim previousSegment As New Windows.Media.LineSegment(myPathFigureOpt.StartPoint, True)
        Dim b As Boolean = False


        ' Each vertex is judged against the last kept vertex and the next one. For start (0,0) and
        ' points (5,0),(10,0),(10,5), if Varie.Direzione agrees on both steps at (5,0), that point
        ' shares Y = 0 with both neighbours and is dropped, leaving (0,0),(10,0),(10,5).
        For i As Integer = 0 To myPathFigure.Segments.Count - 2
            Dim segment1 As Windows.Media.LineSegment = CType(myPathFigure.Segments(i), Windows.Media.LineSegment)
            Dim segment2 As Windows.Media.LineSegment = CType(myPathFigure.Segments(i + 1), Windows.Media.LineSegment)
            If Varie.Direzione(previousSegment.Point, segment1.Point) <> Varie.Direzione(segment1.Point, segment2.Point) Then
                b = True
            Else
                ' Coordinates are compared as text at four decimals, so differences under 0.00005
                ' count as equal. A vertex is kept only if both its X and its Y differ from a
                ' neighbour, which means it is not on an axis-aligned line.
                If Format(previousSegment.Point.X, "0.0000") <> Format(segment1.Point.X, "0.0000") Or Format(segment1.Point.X, "0.0000") <> Format(segment2.Point.X, "0.0000") Then b = True Else b = False
                If b = True And (Format(previousSegment.Point.Y, "0.0000") <> Format(segment1.Point.Y, "0.0000") Or Format(segment1.Point.Y, "0.0000") <> Format(segment2.Point.Y, "0.0000")) Then b = True Else b = False
            End If
            If b = True Then
                myPathFigureOpt.Segments.Add(segment1)
                previousSegment = segment1
            End If
            b = False
        Next
        ' The last segment is always kept, so the figure still ends at its original end point.
        myPathFigureOpt.Segments.Add(myPathFigure.Segments(myPathFigure.Segments.Count - 1))
        Return myPathFigureOpt
    End Function

    ''' <summary>
    ''' Loads the chosen settings file from disk on every call, choosing it by source name without
    ''' regard to case, and reads the tool property by late binding. Cut types without a case, such
    ''' as BevelCut, KissCut or Drop, leave ToolCode as Nothing.
    ''' </summary>
    Function GetToolDefaultPerTipoTaglio(tipoTaglio As EnumClass.TypeOfCut, DaSettings As String) As String

        Dim myEbSett As Object
        Dim ToolCode As String
        ' Any source name other than the two listed falls back to the general Settings.xml.
        Select Case DaSettings.ToUpper
            Case "EASYBOX"
                myEbSett = New EBSettings(PathSettings & "\settings\Ebsettings.xml")
            Case "IMAGECUT"
                myEbSett = New ICSettings(PathSettings & "\settings\ICsettings.xml")
            Case Else
                myEbSett = New Setting(PathSettings & "\settings\Settings.xml")
        End Select

        Select Case tipoTaglio
            Case EnumClass.TypeOfCut.NormalCut
                ToolCode = myEbSett.CutTool
            Case EnumClass.TypeOfCut.InnerCut
                ToolCode = myEbSett.InnerCutTool
            Case EnumClass.TypeOfCut.Creasing
                ToolCode = myEbSett.CreasingTool
            Case EnumClass.TypeOfCut.Decor
                ToolCode = myEbSett.DecorTool
            Case EnumClass.TypeOfCut.OscillatingCut
                ToolCode = myEbSett.OscillatingCutTool
            Case EnumClass.TypeOfCut.VCut
                ToolCode = myEbSett.VCutTool
            Case EnumClass.TypeOfCut.PerforatingCut
                ToolCode = myEbSett.PerforatingCutTool
            Case EnumClass.TypeOfCut.HalfCut
                ToolCode = myEbSett.HalfCutTool
            Case EnumClass.TypeOfCut.ReverseCut
                ToolCode = myEbSett.ReverseCutTool
            Case EnumClass.TypeOfCut.Debossing
                ToolCode = myEbSett.DebossingTool

        End Select
        Return ToolCode
    End Function

    ''' <summary>
    ''' Same mapping as the overload above, but it reads the already-loaded EBSetting object instead
    ''' of opening a file. Unlisted cut types reach End Function and return Nothing.
    ''' </summary>
    Function GetToolDefaultPerTipoTaglio(tipoTaglio As EnumClass.TypeOfCut) As String

        Select Case tipoTaglio
            Case EnumClass.TypeOfCut.NormalCut
                Return EBSetting.CutTool
            Case EnumClass.TypeOfCut.InnerCut
                Return EBSetting.InnerCutTool
            Case EnumClass.TypeOfCut.Creasing
                Return EBSetting.CreasingTool
            Case EnumClass.TypeOfCut.Decor
                Return EBSetting.DecorTool
            Case EnumClass.TypeOfCut.OscillatingCut
                Return EBSetting.OscillatingCutTool
            Case EnumClass.TypeOfCut.VCut
                Return EBSetting.VCutTool
            Case EnumClass.TypeOfCut.PerforatingCut
                Return EBSetting.PerforatingCutTool
            Case EnumClass.TypeOfCut.HalfCut
                Return EBSetting.HalfCutTool
            Case EnumClass.TypeOfCut.ReverseCut
                Return EBSetting.ReverseCutTool
            Case EnumClass.TypeOfCut.Debossing
                Return EBSetting.DebossingTool

        End Select

    End Function

    ''' <summary>
    ''' Translates numeric codes 1 to 13 into cut types. Both 6 and 9 yield HalfCut. Any other code
    ''' reaches End Function and returns the enum's zero value.
    ''' </summary>
    Function ConvertSPCodeInTypeOfCut(SPCode As Integer) As EnumClass.TypeOfCut
        Select Case SPCode
            Case 1
                Return EnumClass.TypeOfCut.NormalCut
            Case 2
                Return EnumClass.TypeOfCut.InnerCut
            Case 3
                Return EnumClass.TypeOfCut.Creasing
            Case 4
                Return EnumClass.TypeOfCut.Decor
            Case 5
                Return EnumClass.TypeOfCut.PerforatingCut
            Case 6
                Return EnumClass.TypeOfCut.HalfCut
            Case 7
                Return EnumClass.TypeOfCut.BevelCut
            Case 8
                Return EnumClass.TypeOfCut.Debossing
            Case 9
                Return EnumClass.TypeOfCut.HalfCut
            Case 10
                Return EnumClass.TypeOfCut.OscillatingCut
            Case 11
                Return EnumClass.TypeOfCut.VCut
            Case 12
                Return EnumClass.TypeOfCut.KissCut
            Case 13
                Return EnumClass.TypeOfCut.Drop

        End Select
    End Function
    ''' <summary>
    ''' Computes one rectangle in real coordinates enclosing the GeoDraw geometry of every aperture
    ''' in every pass element.
    ''' </summary>
    Function PassBoundReal(PassP As WPassepartout) As Windows.Rect
        ' The ±10^8 sentinels are replaced by the first aperture's bounds. VB gives ^ precedence
        ' over unary minus, so -10 ^ 8 is -100000000.
        Dim MinX As Double = 10 ^ 8
        Dim MinY As Double = 10 ^ 8
        Dim MaxX As Double = -10 ^ 8
        Dim MaxY As Double = -10 ^ 8
        For Each PassE In PassP.PassElements
            For Each Ap As Apertura In PassE.Apertures
                If Ap.GeoDraw.Geometry.Bounds.Left < MinX Then
                    MinX = Ap.GeoDraw.Geometry.Bounds.Left
                End If
                If Ap.GeoDraw.Geometry.Bounds.Right > MaxX Then
                    MaxX = Ap.GeoDraw.Geometry.Bounds.Right
                End If
                If Ap.GeoDraw.Geometry.Bounds.Top < MinY Then
                    MinY = Ap.GeoDraw.Geometry.Bounds.Top
                End If
                If Ap.GeoDraw.Geometry.Bounds.Bottom > MaxY Then
                    MaxY = Ap.GeoDraw.Geometry.Bounds.Bottom
                End If

            Next

        Next
        Dim p0 = New Windows.Point(MinX, MinY)
        Dim p1 = New Windows.Point(MaxX, MaxY)
        ' The Rect(Point, Point) constructor builds the smallest rectangle containing both points.
        ' With no apertures, the sentinels remain and the result is a square 2·10^8 wide, not an
        ' empty Rect.
        Return New Windows.Rect(p0, p1)
    End Function

    ''' <summary>
    ''' Accepts a closed four-segment axis-aligned figure whose first edge is either horizontal or
    ''' vertical, and whose fourth point returns exactly to the start. Start (0,0) with
    ''' (10,0),(10,5),(0,5),(0,0) passes the first branch. Comparisons are exact, with no tolerance,
    ''' and each segment must be a LineSegment.
    ''' </summary>
    Function IsRettangolo(pf As Windows.Media.PathFigure) As Boolean
        ' Both And chains evaluate every CType, because And does not short-circuit, so a non-line
        ' segment throws even if an earlier test already failed.
        If pf.Segments.Count <> 4 Then
            Return False
        ElseIf pf.StartPoint.Y = CType(pf.Segments(0), Windows.Media.LineSegment).Point.Y And
            CType(pf.Segments(0), Windows.Media.LineSegment).Point.X = CType(pf.Segments(1), Windows.Media.LineSegment).Point.X And
            CType(pf.Segments(1), Windows.Media.LineSegment).Point.Y = CType(pf.Segments(2), Windows.Media.LineSegment).Point.Y And
            CType(pf.Segments(2), Windows.Media.LineSegment).Point.X = CType(pf.Segments(3), Windows.Media.LineSegment).Point.X And
             pf.StartPoint.X = CType(pf.Segments(3), Windows.Media.LineSegment).Point.X And
             pf.StartPoint.Y = CType(pf.Segments(3), Windows.Media.LineSegment).Point.Y Then
            Return True
        ElseIf pf.StartPoint.X = CType(pf.Segments(0), Windows.Media.LineSegment).Point.X And
            CType(pf.Segments(0), Windows.Media.LineSegment).Point.Y = CType(pf.Segments(1), Windows.Media.LineSegment).Point.Y And
            CType(pf.Segments(1), Windows.Media.LineSegment).Point.X = CType(pf.Segments(2), Windows.Media.LineSegment).Point.X And
            CType(pf.Segments(2), Windows.Media.LineSegment).Point.Y = CType(pf.Segments(3), Windows.Media.LineSegment).Point.Y And
             pf.StartPoint.X = CType(pf.Segments(3), Windows.Media.LineSegment).Point.X And
             pf.StartPoint.Y = CType(pf.Segments(3), Windows.Media.LineSegment).Point.Y Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Fits an ellipse to the figure's bounding box and requires every segment end point to satisfy
    ''' ((x - cx)/rx)² + ((y - cy)/ry)² within 0.1 of 1. Figures with fewer than 20 segments are
    ''' rejected at once. The start point itself is not tested.
    ''' </summary>
    Function IsEllisseOCerchio(pf As Windows.Media.PathFigure) As Boolean
        If pf.Segments.Count < 20 Then
            Return False
        End If
        Dim pg As New Windows.Media.PathGeometry
        pg.Figures.Add(pf)
        ' The 0.1 applies to the normalised squared sum, so the band 0.9 to 1.1 allows radial
        ' deviations of about ±5%. A point at (cx + rx, cy) gives exactly 1.
        Dim tolleranceMMPerCento As Single = 0.1
        Dim xMin As Single = CSng(pg.Bounds.Left)
        Dim YMin As Single = CSng(Math.Min(pg.Bounds.Top, pg.Bounds.Bottom))
        Dim xMax As Single = CSng(pg.Bounds.Right)
        Dim YMax As Single = CSng(Math.Max(pg.Bounds.Top, pg.Bounds.Bottom))
        Dim raggioX As Single = (xMax - xMin) / 2
        Dim raggioY As Single = (YMax - YMin) / 2
        Dim xCenter As Single = xMin + raggioX
        Dim yCenter As Single = YMin + raggioY
        For i As Integer = 0 To pf.Segments.Count - 1
            ' Values are computed in Single, so the test works at single precision, and every
            ' segment must be a LineSegment.
            Dim valore As Single = CSng((((CType(pf.Segments(i), Windows.Media.LineSegment).Point.X - xCenter) ^ 2) / (raggioX ^ 2)) + ((CType(pf.Segments(i), Windows.Media.LineSegment).Point.Y - yCenter) ^ 2) / raggioY ^ 2)
            If (valore < (1 - tolleranceMMPerCento) Or valore > (1 + tolleranceMMPerCento)) Then
                Return False

            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same ellipse test as IsEllisseOCerchio, with a lower minimum of 10 segments and the extra
    ''' demand that both semi-axes match to three decimals.
    ''' </summary>
    Function IsCerchio(pf As Windows.Media.PathFigure) As Boolean
        If pf.Segments.Count < 10 Then
            Return False
        End If
        Dim pg As New Windows.Media.PathGeometry
        pg.Figures.Add(pf)
        Dim tolleranceMMPerCento As Single = 0.1
        Dim xMin As Single = CSng(pg.Bounds.Left)
        Dim YMin As Single = CSng(Math.Min(pg.Bounds.Top, pg.Bounds.Bottom))
        Dim xMax As Single = CSng(pg.Bounds.Right)
        Dim YMax As Single = CSng(Math.Max(pg.Bounds.Top, pg.Bounds.Bottom))
        Dim raggioX As Single = (xMax - xMin) / 2
        Dim raggioY As Single = (YMax - YMin) / 2
        ' For a 10 by 10.0004 box, the radii 5 and 5.0002 round to different values, so the figure
        ' is not treated as a circle.
        If Math.Round(raggioX, 3) <> Math.Round(raggioY, 3) Then Return False
        Dim xCenter As Single = xMin + raggioX
        Dim yCenter As Single = YMin + raggioY
        For i As Integer = 0 To pf.Segments.Count - 1
            Dim valore As Single = CSng((((CType(pf.Segments(i), Windows.Media.LineSegment).Point.X - xCenter) ^ 2) / (raggioX ^ 2)) + ((CType(pf.Segments(i), Windows.Media.LineSegment).Point.Y - yCenter) ^ 2) / raggioY ^ 2)
            If (valore < (1 - tolleranceMMPerCento) Or valore > (1 + tolleranceMMPerCento)) Then
                Return False

            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Uses the default pipe name, so any caller sending without a name reaches the same server.
    ''' </summary>
    Sub PipeMessageToServer(mess As String)
        PipeMessageToServer("PipeServerIC", mess)
    End Sub

    ''' <summary>
    ''' Sends mess to ImageCut (PipeServerIC); SmartCut's Lavorazione messages come here.
    ''' </summary>
    Sub MessaggioAImageCut(mess As String)
        PipeMessageToServer(mess)
    End Sub

    ''' <summary>
    ''' Set when the webcam answers "GO": the photo asked by RichiediFotoAWebCam is in cam\click.bmp.
    ''' </summary>
    Public FotoPronta As Boolean = False

    ''' <summary>
    ''' Asks the webcam (PipeServerCAM) for a photo of resX x resY pixels; it answers "GO" to PipeServerSC.
    ''' </summary>
    Sub RichiediFotoAWebCam(resX As Integer, resY As Integer)
        ' The flag is cleared before sending, so a "GO" left over from an earlier request cannot
        ' satisfy the next AspettaFoto.
        FotoPronta = False
        ' The message is semicolon-separated, for example "CAPTURE;640;480;PipeServerSC"; the last
        ' field names the pipe the reply goes to.
        PipeMessageToServer("PipeServerCAM", "CAPTURE;" & resX.ToString & ";" & resY.ToString & ";PipeServerSC")
    End Sub

    ''' <summary>
    ''' Waits up to 8 seconds, pumping the window's messages, for the webcam's "GO".
    ''' </summary>
    Sub AspettaFoto()
        ' Returns after 8 seconds even without a photo and raises no error, so the caller must
        ' check FotoPronta itself.
        Dim startT As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        ' Polls every 0.05 seconds through Delay; the wait ends as soon as FotoPronta becomes
        ' True.
        Do While Not FotoPronta And startT.Elapsed.TotalSeconds < 8
            Delay(0.05)
        Loop
    End Sub

    ''' <summary>
    ''' Opens a pipe on the local machine ("."), waits for the server's greeting and writes mess
    ''' only if the greeting matches the expected text. A different greeting closes the pipe
    ''' silently.
    ''' </summary>
    Sub PipeMessageToServer(pipe As String, mess As String)
        Try

            ' Using disposes the client stream, which closes the connection after the single
            ' exchange.
            Using pipeClient As New System.IO.Pipes.NamedPipeClientStream(".", pipe,
                                                    System.IO.Pipes.PipeDirection.InOut,
                                                    System.IO.Pipes.PipeOptions.None,
                                                    Security.Principal.TokenImpersonationLevel.Impersonation)
                ' Connect with a timeout throws TimeoutException when no server answers within 500
                ' ms; the outer Catch handles that case.
                pipeClient.Connect(500)   'Connect the pipe
                If Not pipeClient.IsConnected Then
                    Exit Sub
                End If
                Dim piper As New StreamReadWriteToString(pipeClient)
                ' The read blocks until the server sends a string, and nothing is written unless
                ' it equals this exact text.
                If piper.ReadString() = "SelnoVel" Then
                    piper.WriteString(mess)
                End If
            End Using
        Catch ex As Exception
            ' Any failure becomes a CNCException with code 20000, which is thrown and caught at
            ' once. No exception leaves the method, and the caller cannot tell whether the message
            ' was delivered.
            Try
                Throw New CNCException(20000, "PIPE Emergency :" & ex.Message, "")
            Catch ex1 As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Tool codes take the form base-accessory: "T12-A3" yields accessory code "A3". The accessory
    ''' list for the base code is read from toolaccessories.xml on every call. Nothing is returned
    ''' when there is no "-" or no match, and ToolCode must not be Nothing.
    ''' </summary>
    Function GetAccessoryByToolCode(ByVal ToolCode As String) As ToolAccessories
        If Not ToolCode.Contains("-") Then Return Nothing
        ' Only the first "-" separates the parts, so "T1-A-B" gives "A-B".
        Dim AccessoryCode As String = ToolCode.Substring(ToolCode.IndexOf("-") + 1)
        Return ToolAccessories.LoadFromFile(PathSettings & "\settings\toolaccessories.xml", ToolCodeBase(ToolCode)).Find(Function(p) p.Code = AccessoryCode)

    End Function
    ''' <summary>
    ''' Same split as GetAccessoryByToolCode without loading anything. It returns an empty string
    ''' when no "-" is present.
    ''' </summary>
    Function GetAccessoryCodeByToolCode(ByVal ToolCode As String) As String
        If Not ToolCode.Contains("-") Then Return ""
        Return ToolCode.Substring(ToolCode.IndexOf("-") + 1)
    End Function

    ''' <summary>
    ''' Closes nearly-closed figures: when the last point of a figure lies within 0.5 mm of its
    ''' start but not exactly on it, the last segment is replaced by one ending exactly at the
    ''' start. The figures change in place, so their geometries must not be frozen.
    ''' </summary>
    Sub JoinPath(MyPass As WPassepartout)
        Dim slist As New List(Of PassElement)
        ' A separate list is iterated, so the loop does not depend on the live PassElements
        ' collection.
        slist.InsertRange(0, MyPass.PassElements)
        Dim Distanza As Double
        For Each pe In slist
            For Each Ap As Apertura In pe.Apertures
                For Each pf As Windows.Media.PathFigure In CType(Ap.GeoDraw.Geometry, Windows.Media.PathGeometry).Figures
                    ' The end-to-start gap is measured before the segment count is checked, so
                    ' every figure needs at least one segment, and its last one must be a
                    ' LineSegment.
                    Distanza = Varie.Distanza(pf.StartPoint, CType(pf.Segments(pf.Segments.Count - 1), Windows.Media.LineSegment).Point)
                    ' The tolerance goes through ConvertUM, so 0.5 mm is expressed in the
                    ' settings' working unit.
                    If pf.Segments.Count > 1 AndAlso Distanza > 0 And Distanza < Utility.ConvertUM("mm", 0.5) Then
                        pf.Segments(pf.Segments.Count - 1) = New Windows.Media.LineSegment(New Windows.Point(pf.StartPoint.X, pf.StartPoint.Y), True)
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Merges paths that can be cut as one. It picks pass elements of five cut types whose
    ''' apertures agree, groups them by cut type, tool, cutting group and CutIndex, joins their
    ''' touching point chains with UnioneTracciati, and replaces each group with one new pass
    ''' element per resulting chain.
    ''' </summary>
    Sub UnioneTracciatiAutomatica(WPass As WPassepartout)
        Dim slist As New List(Of PassElement)
        Dim PiniFisicamenteUguali As Boolean
        Dim CutTypes As New List(Of EnumClass.TypeOfCut)
        CutTypes.Add(EnumClass.TypeOfCut.Creasing)
        CutTypes.Add(EnumClass.TypeOfCut.NormalCut)
        CutTypes.Add(EnumClass.TypeOfCut.InnerCut)
        CutTypes.Add(EnumClass.TypeOfCut.OscillatingCut)
        CutTypes.Add(EnumClass.TypeOfCut.Decor)
        Dim lPassElemPiniFisicamenteUguali As New List(Of PassElement)
        ' An element qualifies only if every aperture after the first has the same tool code, cut
        ' type and cutting group as the first, and Layer 1; the first aperture's layer is not
        ' checked.
        For Each pe As PassElement In WPass.PassElements
            If CutTypes.Contains(pe.Apertures(0).CutType) Then
                PiniFisicamenteUguali = True
                For i As Integer = 1 To pe.Apertures.Count - 1
                    ' Elements with a single aperture pass automatically, because this loop does
                    ' not run.
                    If pe.Apertures(i).UtensileCode <> pe.Apertures(0).UtensileCode Or pe.Apertures(i).CutType <> pe.Apertures(0).CutType Or pe.Apertures(i).Layer <> 1 Or pe.Apertures(i).CuttingGroup <> pe.Apertures(0).CuttingGroup Then
                        PiniFisicamenteUguali = False
                    End If
                    If Not PiniFisicamenteUguali Then Exit For

                Next

                If PiniFisicamenteUguali Then
                    lPassElemPiniFisicamenteUguali.Add(pe)
                End If
            End If

        Next
        ' The group keys are unique, because a new group is only created when no existing one
        ' matches, so at most one group takes each element.
        Dim GruppoPiniFisicamenteUguali As New List(Of List(Of PassElement))
        Dim b As Boolean
        For Each PE As PassElement In lPassElemPiniFisicamenteUguali
            b = False
            For i As Integer = 0 To GruppoPiniFisicamenteUguali.Count - 1
                ' The key is taken from the group's first member and the candidate's first
                ' aperture, plus the element's CutIndex.
                If GruppoPiniFisicamenteUguali(i)(0).Apertures(0).CutType = PE.Apertures(0).CutType And
                        GruppoPiniFisicamenteUguali(i)(0).Apertures(0).UtensileCode = PE.Apertures(0).UtensileCode And
                        GruppoPiniFisicamenteUguali(i)(0).Apertures(0).CuttingGroup = PE.Apertures(0).CuttingGroup And
                        GruppoPiniFisicamenteUguali(i)(0).CutIndex = PE.CutIndex Then
                    GruppoPiniFisicamenteUguali(i).Add(PE)
                    b = True
                End If
            Next
            If Not b Then
                Dim ls As New List(Of PassElement)
                ls.Add(PE)
                GruppoPiniFisicamenteUguali.Add(ls)
            End If
        Next
        Dim newPassE As PassElement
        Dim piname As String
        Dim indexcut As String
        ' Every group is rebuilt, even one with a single element. Its element is removed and
        ' re-added as a new element, which moves it to the end of PassElements.
        For Each ls In GruppoPiniFisicamenteUguali
            Dim lspin As New List(Of PassElement)
            piname = ls(0).Apertures(0).CuttingGroup
            indexcut = ls(0).CutIndex
            For z As Integer = 0 To ls.Count - 1
                lspin.Add(ls(z))
            Next

            Dim lspinTuttiPunti As New List(Of List(Of Windows.Point))
            Dim lspinSingolaPinopunti As New List(Of List(Of Windows.Point))
            Dim lPoints As New List(Of Windows.Point)


            ' Each figure becomes a point list: the start point followed by each segment's end
            ' point. All segments must be LineSegments.
            For Each spin As PassElement In lspin
                For Each Ap As Apertura In spin.Apertures

                    For Each pf As Windows.Media.PathFigure In CType(Ap.GeoDraw.Geometry, Windows.Media.PathGeometry).Figures
                        lPoints = New List(Of Windows.Point)
                        lPoints.Add(pf.StartPoint)
                        For i As Integer = 0 To pf.Segments.Count - 1
                            lPoints.Add(CType(pf.Segments(i), Windows.Media.LineSegment).Point)
                        Next
                        lspinSingolaPinopunti.Add(lPoints)
                    Next
                Next
            Next

            ' UnioneTracciati empties lspinSingolaPinopunti as it works, so the list cannot be
            ' reused afterwards.
            lspinTuttiPunti = UnioneTracciati(lspinSingolaPinopunti)
            ' The originals are removed only after their points have been copied, so their
            ' geometry is no longer needed.
            For Each spin In lspin
                WPass.PassElements.Remove(spin)
            Next

            ' Layer, cut type and tool for every new element come from the group's first element,
            ' which the grouping rules show all members share.
            Dim newpg As New Windows.Media.PathGeometry
            Dim newPf As Windows.Media.PathFigure
            Dim layers As New List(Of Short)
            Dim tytocut As New List(Of EnumClass.TypeOfCut)
            Dim utens As New List(Of String)
            layers.Add(CType(lspin(0).Apertures(0).Layer, Short))
            tytocut.Add(lspin(0).Apertures(0).CutType)
            utens.Add(lspin(0).Apertures(0).UtensileCode)

            ' One new pass element is created per merged chain. Its figure uses the chain's first
            ' point as start and line segments to the rest, and it keeps the PathFigure default of
            ' not closed.
            For j As Integer = 0 To lspinTuttiPunti.Count - 1
                newpg = New Windows.Media.PathGeometry
                newPf = New Windows.Media.PathFigure

                newPf.StartPoint = New Windows.Point(lspinTuttiPunti(j)(0).X, lspinTuttiPunti(j)(0).Y)
                For i As Integer = 1 To lspinTuttiPunti(j).Count - 1
                    newPf.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(lspinTuttiPunti(j)(i).X, lspinTuttiPunti(j)(i).Y), True))
                Next
                newpg.Figures.Add(newPf)

                'nuovo pinput da inserire
                Dim newHolder As New V000(New List(Of Windows.Media.PathGeometry) From {newpg})
                ' The new element is added and then tagged with the group's cutting group and cut
                ' index on itself and on each of its apertures, so it would fall into the same
                ' group again on a later run.
                newPassE = New PassElement(newHolder, layers, tytocut, utens, False, Nothing)
                newPassE.CutIndex = indexcut

                WPass.PassElements.Add(newPassE)
                For Each Ap In newPassE.Apertures
                    Ap.CuttingGroup = piname
                    Ap.CutIndex = indexcut
                Next
            Next


        Next
    End Sub

    ''' <summary>
    ''' Greedily joins point chains whose ends lie within 0.3 mm. The first remaining chain grows at
    ''' either end until no other chain touches it, and is then output. The input list is consumed
    ''' and left empty. Every chain needs at least two points. With A = [(0,0),(5,0)] and B =
    ''' [(5,0),(10,0)], and (0,0),(5,0),(10,0) counted as collinear in the same direction, the
    ''' result is [(0,0),(10,0)].
    ''' </summary>
    Function UnioneTracciati(TracciatiIn As List(Of List(Of Windows.Point))) As List(Of List(Of Windows.Point))
        Dim newList As New List(Of List(Of Windows.Point))
        Dim lspunti As List(Of Windows.Point)
        Dim indice As Integer
        ' This ConvertUM belongs to VStudioClass.Utility, not this module, and receives "MM" in
        ' capitals.
        Dim TolleranzaUniouneTracciati As Double = VStudioClass.Utility.ConvertUM("MM", 0.3)
        ' Each outer pass builds one chain from TracciatiIn(0), which stays in the list as the
        ' seed until the end of the pass.
        While TracciatiIn.Count > 0
            indice = 0  '' indice dell'elemento da unire ad indice 0
            lspunti = New List(Of Windows.Point)
            lspunti.InsertRange(0, TracciatiIn(0))
            ' indice reset to -1 means no join has happened yet; the loop repeats while the
            ' previous scan joined a chain.
            While indice <> -1
                indice = -1
                ' Starts at 1, so the seed is never joined to itself, even when its own ends
                ' touch.
                For i As Integer = 1 To TracciatiIn.Count - 1
                    If Varie.Distanza(lspunti(0), TracciatiIn(i)(0)) <= TolleranzaUniouneTracciati Then
                        ' listatemp.reverse  punto 0 diventa punto finale
                        Dim listatemp As New List(Of Windows.Point)
                        listatemp.InsertRange(0, TracciatiIn(i))
                        listatemp.RemoveAt(0)
                        ' Chain i's start touches the seed's start. Its duplicate first point is
                        ' dropped and the rest is reversed and prepended. If the seed's start lies
                        ' on a straight run with its neighbours, it is dropped too, leaving no
                        ' middle vertex.
                        If StessaRettaStessaDirezione(listatemp(0), lspunti(0), lspunti(1)) Then lspunti.RemoveAt(0)
                        listatemp.Reverse()
                        lspunti.InsertRange(0, listatemp)
                        indice = i
                        Exit For
                    ElseIf Varie.Distanza(lspunti(0), TracciatiIn(i)(TracciatiIn(i).Count - 1)) <= TolleranzaUniouneTracciati Then
                        Dim listatemp As New List(Of Windows.Point)
                        listatemp.InsertRange(0, TracciatiIn(i))
                        listatemp.RemoveAt(listatemp.Count - 1)
                        If StessaRettaStessaDirezione(listatemp(listatemp.Count - 1), lspunti(0), lspunti(1)) Then lspunti.RemoveAt(0)
                        lspunti.InsertRange(0, listatemp)
                        indice = i
                        Exit For
                    ElseIf Varie.Distanza(lspunti(lspunti.Count - 1), TracciatiIn(i)(0)) <= TolleranzaUniouneTracciati Then
                        Dim listatemp As New List(Of Windows.Point)
                        listatemp.InsertRange(0, TracciatiIn(i))
                        listatemp.RemoveAt(0)
                        If StessaRettaStessaDirezione(lspunti(lspunti.Count - 2), lspunti(lspunti.Count - 1), listatemp(0)) Then lspunti.RemoveAt(lspunti.Count - 1)
                        lspunti.InsertRange(lspunti.Count, listatemp)
                        indice = i
                        Exit For
                    ElseIf Varie.Distanza(lspunti(lspunti.Count - 1), TracciatiIn(i)(TracciatiIn(i).Count - 1)) <= TolleranzaUniouneTracciati Then
                        Dim listatemp As New List(Of Windows.Point)
                        listatemp.InsertRange(0, TracciatiIn(i))
                        listatemp.RemoveAt(listatemp.Count - 1)
                        If StessaRettaStessaDirezione(lspunti(lspunti.Count - 2), lspunti(lspunti.Count - 1), listatemp(listatemp.Count - 1)) Then lspunti.RemoveAt(lspunti.Count - 1)
                        listatemp.Reverse()
                        lspunti.InsertRange(lspunti.Count, listatemp)
                        indice = i
                        Exit For
                    End If
                Next
                ' The joined chain is removed at once, so the next scan cannot pick it up again.
                ' Its index is always at least 1, so the seed at index 0 stays in place.
                If indice <> -1 Then
                    TracciatiIn.RemoveAt(indice)
                End If
            End While
            ' The finished seed leaves the input and goes to the output, and the next chain
            ' becomes the seed.
            TracciatiIn.RemoveAt(0)
            newList.Add(lspunti)
        End While

        Return newList
    End Function
    ''' <summary>
    ''' True when p1, p2 and p3 lie on one line and Varie.Direzione reports the same value for p1→p2
    ''' and p2→p3. Slopes and intercepts are rounded to four decimals before comparing.
    ''' </summary>
    Function StessaRettaStessaDirezione(p1 As Windows.Point, p2 As Windows.Point, p3 As Windows.Point) As Boolean
        ' Vertical lines are handled first, because their slope would be an infinite value.
        If p1.X = p2.X And p2.X = p3.X Then
            If Varie.Direzione(p1, p2) = Varie.Direzione(p2, p3) Then
                Return True
            Else
                Return False
            End If
        End If
        ' If only p1 and p2 share X, the Double division gives an infinite or NaN slope. That
        ' cannot equal m2, so the method returns False with no exception.
        Dim m1 As Double = Math.Round((p2.Y - p1.Y) / (p2.X - p1.X), 4)
        Dim m2 As Double = Math.Round((p3.Y - p2.Y) / (p3.X - p2.X), 4)

        ' For (0,0),(5,0),(10,0) both slopes and all three intercepts are 0, so the result depends
        ' on the direction check.
        If m1 = m2 Then
            Dim q1 As Double = Math.Round(p1.Y - (m1 * p1.X), 4)
            Dim q2 As Double = Math.Round(p2.Y - (m1 * p2.X), 4)
            Dim q3 As Double = Math.Round(p3.Y - (m1 * p3.X), 4)

            If q1 = q2 And q2 = q3 Then
                If Varie.Direzione(p1, p2) = Varie.Direzione(p2, p3) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Checks the "/"-separated fields of a QR code string. The function has no As clause, so the
    ''' Boolean result comes back as Object.
    ''' </summary>
    Function IsValidQRcode(ByVal qr As String)    '' String Each Code/n -> Layer -> CutType-> Utensile -> Fprimario -> Fsecondari-> NPass-> passo Passata-> cutdirection -> nome QR code (MHxxxxxx)
        Dim formatoQrCode As String = "S001S002S003S004S005S006S007S008S009S010"
        ' Only strings with exactly 13 or 15 fields are examined; any other count falls through to
        ' False.
        Dim T As String() = qr.Split("/")
        If T.Count = 13 Or T.Count = 15 Then
            Dim NummberOfPass As Integer
            ' Field 8 is the number of passes and must be an integer from 1 to 9.
            If IsNumeric(T(8)) AndAlso CInt(T(8)) > 0 AndAlso CInt(T(8)) < 10 Then
                NummberOfPass = CInt(T(8))
            Else
                Return False
            End If
            Dim utensili As Boolean = True
            ' Shorter cut-type and tool lists are padded with their last entry up to the number of
            ' passes. T(8) = "3" with T(6) = "T1" gives tools ["T1","T1","T1"].
            Dim cuttypes As List(Of String) = T(7).Split(";").ToList

            If cuttypes.Count() < NummberOfPass Then
                Dim LastCutypeInList = cuttypes.Last
                For i As Integer = cuttypes.Count To NummberOfPass - 1
                    cuttypes.Add(LastCutypeInList)

                Next
            End If
            Dim ut As List(Of String) = T(6).Split(";").ToList
            If ut.Count() < NummberOfPass Then
                Dim LastUtensilecode = ut.Last
                For i As Integer = ut.Count To NummberOfPass - 1
                    ut.Add(LastUtensilecode)

                Next
            End If

            ' Every tool must exist through GetToolByCode and be able to cut the paired cut type.
            ' The first failure returns False.
            For i As Integer = 0 To ut.Count - 1
                utensili = utensili And GetToolByCode(ut(i)) IsNot Nothing AndAlso VStudioClass.Utility.CanCut(GetToolByCode(ut(i)), CInt(cuttypes(i)))
                If utensili = False Then
                    Return False
                End If
            Next
            ' Each ";"-separated entry of field 9 must be numeric.
            Dim nrpassate As List(Of String) = T(9).Split(";").ToList
            For i As Integer = 0 To nrpassate.Count - 1
                If Not IsNumeric(nrpassate(i)) Then
                    Return False
                End If
            Next

            ' Fields 0 to 5 must be numeric, and field 7 must be numeric once the ";" separators
            ' are removed. Field 10 must be four characters long and appear inside formatoQrCode,
            ' which lists S001 to S010.
            If IsNumeric(T(0)) And IsNumeric(T(1)) And IsNumeric(T(2)) And IsNumeric(T(3)) And IsNumeric(T(4)) And IsNumeric(T(5)) And IsNumeric(T(7).Replace(";", "")) And utensili And formatoQrCode.Contains(T(10)) And T(10).Length = 4 Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function


End Module
