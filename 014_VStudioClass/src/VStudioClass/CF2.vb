' Parses a line-based CF2 drawing file into a main block and a list of named subroutines. The
' constructor reads every line, picks an action from its first two characters and fills the block
' that is open. Two flags hold the parser state: IsFirstSub is set between MA and EN, and IsSub
' between SU and EN. Arcs become polylines of PUNTIARCO points built by getPointAtAngle, and
' CF2Sub.Centro later derives a centre from the stored geometry. Fields are split on commas and
' read by position with Val.
Namespace VStudioClass
Public Class CF2

    Public Property Main As CF2Main
    Public Property Subs As List(Of CF2Sub)

    ''' <summary>
    ''' Number of points each arc is sampled into, both ends included, so every sweep is divided
    ''' into 99 equal steps.
    ''' </summary>
    Private Const PUNTIARCO As Integer = 100

    Public Sub New(nomefile As String)
        Main = New CF2Main
        Subs = New List(Of CF2Sub)

        Dim lstLines() As String = System.IO.File.ReadAllLines(nomefile)
        Dim IsSub As Boolean
        Dim IsFirstSub As Boolean
        Dim curSub As CF2Sub
        For i As Integer = 0 To lstLines.Count - 1
            ' Lines shorter than two characters and lines with an unknown prefix are skipped. A
            ' known prefix with too few comma fields raises an index error.
            If lstLines(i).Length > 1 Then
                Select Case lstLines(i).Substring(0, 2)
                    Case "LL" 'Lower left
                        Dim lstVar() As String = lstLines(i).Split(",")
                        Main.LL = New System.Windows.Point(Val(lstVar(1)), Val(lstVar(2)))
                    Case "UR" 'Upper right
                        Dim lstVar() As String = lstLines(i).Split(",")
                        Main.UR = New System.Windows.Point(Val(lstVar(1)), Val(lstVar(2)))
                    Case "L," 'Segmento
                        Dim lstVar() As String = lstLines(i).Split(",")
                        ' Fields 4 to 7 are start X, start Y, end X and end Y. The cut type is
                        ' "#", then the last two characters of "0" & field 2, then "DCBA", so
                        ' field 2 = "2" gives "#02DCBA".
                        Dim nuovoSegmento As New CF2Segment(New Windows.Point(Val(lstVar(4)), Val(lstVar(5))),
                                                            New Windows.Point(Val(lstVar(6)), Val(lstVar(7))),
                                                            "#" & Right("0" & lstVar(2), 2) & "DCBA")
                        ' Geometry outside any MA or SU block is dropped. The two Ifs are
                        ' independent, so an item read while both blocks are open lands in both.
                        If IsFirstSub Then
                            Main.lstSegment.Add(nuovoSegmento)
                        End If
                        If IsSub Then
                            curSub.lstSegment.Add(nuovoSegmento)
                        End If
                    Case "A," 'Arco
                        Dim lstVar() As String = lstLines(i).Split(",")
                        Dim ptStart As New System.Windows.Point(Val(lstVar(4)), Val(lstVar(5)))
                        Dim ptEnd As New System.Windows.Point(Val(lstVar(6)), Val(lstVar(7)))
                        Dim ptCenter As New System.Windows.Point(Val(lstVar(8)), Val(lstVar(9)))
                        ' Field 10 equal to -1 marks a clockwise arc, and any other value means
                        ' counterclockwise. The radius is taken from the start point alone.
                        Dim Cw As Boolean = IIf(Val(lstVar(10)) = -1, True, False)
                        Dim Raggio As Double = Distanza(ptStart, ptCenter)
                        Dim vecStart As New Windows.Vector(ptStart.X - ptCenter.X,
                                                           ptStart.Y - ptCenter.Y)
                        Dim vecEnd As New Windows.Vector(ptEnd.X - ptCenter.X,
                                                         ptEnd.Y - ptCenter.Y)
                        Dim vecX As New Windows.Vector(1, 0)
                        ' AngleBetween gives signed degrees from the X axis, in the range -180 to
                        ' 180.
                        Dim angStart As Double = Windows.Vector.AngleBetween(vecX, vecStart)
                        Dim angEnd As Double = Windows.Vector.AngleBetween(vecX, vecEnd)
                        ' Ends are unwrapped so the sweep runs in the arc's direction, and equal
                        ' start and end angles give a full circle. Clockwise from 0 to 90 gives
                        ' angEnd -270.
                        If Cw Then
                            If angEnd >= angStart Then
                                angEnd -= 360
                            End If
                        Else
                            If angEnd <= angStart Then
                                angEnd += 360
                            End If
                        End If
                        ' The step is positive here and is negated for counterclockwise arcs,
                        ' because the loop subtracts it. Counterclockwise 0 to 90 gives steps of
                        ' -0.909, so angles run 0, 0.909 … 90. Clockwise 0 to -270 gives steps of
                        ' 2.727 down to -270.
                        Dim deltaAngolo As Double = Math.Abs(Math.Abs(angEnd - angStart) / (PUNTIARCO - 1))
                        If Cw = False Then deltaAngolo *= -1
                        Dim lstPunti As New List(Of Windows.Point)
                        For j As Integer = 0 To PUNTIARCO - 1
                            lstPunti.Add(getPointAtAngle(ptCenter, Raggio, angStart - deltaAngolo * j))
                        Next
                        Dim nuovoArc As New CF2Arc(lstPunti, "#" & Right("0" & lstVar(2), 2) & "DCBA")
                        If IsFirstSub Then
                            Main.lstArc.Add(nuovoArc)
                        End If
                        If IsSub Then
                            curSub.lstArc.Add(nuovoArc)
                        End If
                    Case "C," 'Sub Call
                        Dim lstVar() As String = lstLines(i).Split(",")
                        ' Fields 1 to 6 are name, X offset, Y offset, rotation angle, X scale and
                        ' Y scale. Only calls read inside the main block are stored.
                        Dim callSub As New CF2SubCall
                        callSub.Name = lstVar(1)
                        callSub.Offset = New System.Windows.Point(Val(lstVar(2)), Val(lstVar(3)))
                        callSub.RotationAngle = Val(lstVar(4))
                        callSub.ScaleX = Val(lstVar(5))
                        callSub.ScaleY = Val(lstVar(6))
                        If IsFirstSub Then
                            Main.lstCall.Add(callSub)
                        End If
                        If IsSub Then
                        End If
                    Case "UI" 'Unità di misura inglesi
                        Main.UM = "inches"
                    Case "UM" 'Unità di misura metriche
                        Main.UM = "mm"
                    Case "MA" 'INIZIO PROGRAMMA
                        IsFirstSub = True
                    Case "SU" 'Start Sub. Parsing delle SubRoutine
                        Dim lstVar() As String = lstLines(i).Split(",")
                        curSub = New CF2Sub
                        curSub.Name = lstVar(1)
                        IsSub = True
                    ' EN closes whichever block is open. A subroutine is added to Subs only here,
                    ' on its EN line.
                    Case "EN" 'Fine Sub o Programma
                        If IsFirstSub Then
                            IsFirstSub = False
                        End If
                        If IsSub Then
                            Subs.Add(curSub)
                            IsSub = False
                            curSub = Nothing
                        End If
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Converts degrees to radians and returns the point at that angle on the circle, measured
    ''' counterclockwise from the positive X axis.
    ''' </summary>
    Private Function getPointAtAngle(ptCenter As Windows.Point, dblRadius As Double, dblAtAngle As Double) As Windows.Point
        Dim x As Double = ptCenter.X + dblRadius * Math.Cos(dblAtAngle / 180 * Math.PI)
        Dim y As Double = ptCenter.Y + dblRadius * Math.Sin(dblAtAngle / 180 * Math.PI)
        Return New System.Windows.Point(x, y)
    End Function

    ''' <summary>
    ''' Euclidean distance between the two points, returned as Single.
    ''' </summary>
    Private Function Distanza(p1 As Windows.Point, p2 As Windows.Point) As Single
        Return Math.Sqrt((p1.X - p2.X) ^ 2 + (p1.Y - p2.Y) ^ 2)
    End Function

End Class

''' <summary>
''' Holds the main program: the units, the LL and UR corners read from the file, and its segments,
''' arcs and subroutine calls.
''' </summary>
Public Class CF2Main

    Public Property UM() As String

    Public Property LL() As System.Windows.Point

    Public Property UR() As System.Windows.Point

    Public Property lstSegment() As List(Of CF2Segment)
    Public Property lstArc() As List(Of CF2Arc)
    Public Property lstCall() As List(Of CF2SubCall)

    Public Sub New()
        lstSegment = New List(Of CF2Segment)
        lstArc = New List(Of CF2Arc)
        lstCall = New List(Of CF2SubCall)
    End Sub
End Class

Public Class CF2Segment

    Public Property StartPoint() As System.Windows.Point
    Public Property EndPoint() As System.Windows.Point
    Public Property CutType() As String

    Public Sub New(startP As Windows.Point, endP As Windows.Point, cutT As String)
        StartPoint = startP
        EndPoint = endP
        CutType = cutT
    End Sub

End Class


''' <summary>
''' Keeps the caller's list itself as Points, so later changes to that list show through.
''' </summary>
Public Class CF2Arc

    Public Property Points() As List(Of System.Windows.Point)
    Public Property CutType() As String

    Public Sub New(lstP As List(Of Windows.Point), cutT As String)
        Points = New List(Of Windows.Point)
        Points = lstP
        CutType = cutT
    End Sub
End Class

Public Class CF2SubCall

    Public Property Name As String
    Public Property Offset As System.Windows.Point
    Public Property RotationAngle As Double
    Public Property ScaleX As Double
    Public Property ScaleY As Double

End Class

Public Class CF2Sub

    Public Property Name() As String

    Public Property lstSegment() As List(Of CF2Segment)
    Public Property lstArc() As List(Of CF2Arc)

    Public Sub New()
        lstSegment = New List(Of CF2Segment)
        lstArc = New List(Of CF2Arc)
    End Sub

    ''' <summary>
    ''' Returns the centre of the axis-aligned box around all segment ends and arc sample points. A
    ''' single segment from (0,0) to (10,4) gives (5,2). The starting limits are ±100000000, so with
    ''' no geometry the result is (0,0).
    ''' </summary>
    Public Function Centro() As Windows.Point
        'Trova il "centro" della Sub: prima trova i limiti del disegno
        Dim LL As New Windows.Point(100000000, 100000000)
        Dim UR As New Windows.Point(-100000000, -100000000)
        For Each seg In lstSegment
            LL.X = Math.Min(LL.X, seg.StartPoint.X)
            LL.X = Math.Min(LL.X, seg.EndPoint.X)
            UR.X = Math.Max(UR.X, seg.StartPoint.X)
            UR.X = Math.Max(UR.X, seg.EndPoint.X)
            LL.Y = Math.Min(LL.Y, seg.StartPoint.Y)
            LL.Y = Math.Min(LL.Y, seg.EndPoint.Y)
            UR.Y = Math.Max(UR.Y, seg.StartPoint.Y)
            UR.Y = Math.Max(UR.Y, seg.EndPoint.Y)
        Next
        For Each arc In lstArc
            For Each pnt In arc.Points
                LL.X = Math.Min(LL.X, pnt.X)
                UR.X = Math.Max(UR.X, pnt.X)
                LL.Y = Math.Min(LL.Y, pnt.Y)
                UR.Y = Math.Max(UR.Y, pnt.Y)
            Next
        Next
        'Poi semplicemente le medie dei due valori
        Return New System.Windows.Point((UR.X + LL.X) / 2, (UR.Y + LL.Y) / 2)
    End Function


End Class


End Namespace
