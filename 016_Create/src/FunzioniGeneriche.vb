' Shared helpers for unit conversion, cut-type name mapping, tool lookup, layer maxima and plane
' geometry on points and path figures. Most functions read global state in VariabiliGlobali.
' VSettings supplies the unit, the conversion factor, the format string and the tool code set for
' each cut type. ListaTool holds the tools searched by code, and MyPassP holds the current
' elements. Tool codes may carry a dash suffix, which the lookups strip before comparing.
Imports System
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VectorGraphics.Elements
Imports VectorGraphics.Tools
Imports VectorGraphics.Globals
Imports System.Windows
Imports System.Windows.Media

Module FunzioniGeneriche
    ''' <summary>
    ''' Scales Value by millimetres per unit (25.4 for inch, 1 for mm, 10 for cm), divides by
    ''' ConvertFactor and rounds through FormatString. For example, factor 1, Value 2 and "inch"
    ''' give 50.8. The name is lowered first, and any other unit returns 0.
    ''' </summary>
    Public Function ConvertUM(ByVal UnitToConvert As String, ByVal Value As Double) As Double
        Select Case UnitToConvert.ToLower
            Case "inch"
                ConvertUM = Format(((1 * 25.4) / VariabiliGlobali.VSettings.ConvertFactor) * Value, VariabiliGlobali.VSettings.FormatString)
            Case "mm"
                ConvertUM = Format((1 / VariabiliGlobali.VSettings.ConvertFactor) * Value, VariabiliGlobali.VSettings.FormatString)
            Case "cm", "Cm"
                ConvertUM = Format((10 / VariabiliGlobali.VSettings.ConvertFactor) * Value, VariabiliGlobali.VSettings.FormatString)
        End Select
    End Function

    ''' <summary>
    ''' Multiplies Value by ConvertFactor and rounds through FormatString. The three recognised
    ''' units compute the same result, and a UM matching none of the listed strings returns 0.
    ''' </summary>
    Public Function Millimetri(ByVal Value As Double) As Double
        Select Case VariabiliGlobali.VSettings.UM
            Case "inch"
                Millimetri = Format((VariabiliGlobali.VSettings.ConvertFactor * Value), VariabiliGlobali.VSettings.FormatString)
            Case "mm"
                Millimetri = Format((VariabiliGlobali.VSettings.ConvertFactor * Value), VariabiliGlobali.VSettings.FormatString)
            Case "cm", "Cm"
                Millimetri = Format((VariabiliGlobali.VSettings.ConvertFactor * Value), VariabiliGlobali.VSettings.FormatString)
        End Select
    End Function

    ''' <summary>
    ''' Each cut type accepts only the spellings listed here. A numeric string is returned as its
    ''' number, and any other text gives -1.
    ''' </summary>
    Function GeEnumtCode(ByVal name As String) As Integer
        Select Case name
            Case "NormalCut", "normalCut", "Normal Cut"
                Return TypeOfCut.Cut
            Case "ReverseCut", "Reverse Cut"
                Return TypeOfCut.ReverseCut
            Case "VGroove", "V-Groove"
                Return TypeOfCut.VGroove
            Case "Decor"
                Return TypeOfCut.Decor
            Case "Creasing"
                Return TypeOfCut.Creasing
            Case "Debossing"
                Return TypeOfCut.Debossing
            Case "InnerCut"
                Return TypeOfCut.InnerCut
            Case "HalfCut"
                Return TypeOfCut.HalfCut
            Case "PerforatingCut"
                Return TypeOfCut.PerforatingCut
            Case "VCut"
                Return TypeOfCut.VCut
            Case "OscillatingCut"
                Return TypeOfCut.OscillatingCut
            Case "BevelCut"
                Return TypeOfCut.BevelCut
            Case "KissCut"
                Return TypeOfCut.KissCut
            Case "Drop"
                Return TypeOfCut.Drop
            Case Else
                If IsNumeric(name) Then Return name
        End Select
        Return -1
    End Function

    ''' <summary>
    ''' Writes to FilePath when one is given, otherwise shows a message box; any exception, such as
    ''' an unwritable path, is swallowed.
    ''' </summary>
    Public Sub dbg(ByVal plotStr As String, Optional ByVal FilePath As String = "")
        Try
            If FilePath <> "" Then
                IO.File.AppendAllText(FilePath, plotStr)
            Else
                MsgBox(plotStr)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts at 1, so the result is never below 1, even with no elements or no apertures.
    ''' </summary>
    Public Function GetMaxLayer() As Integer
        Dim max As Integer = 1
        For Each pel As PassElement In VariabiliGlobali.MyPassP.PassElements
            For Each apertura As Apertura In pel.Apertures
                If apertura.Layer > max Then max = apertura.Layer
            Next
        Next
        Return max
    End Function

    Public Function GetMaxLayer(ByVal lstselected As List(Of PassElement)) As Integer
        Dim max As Integer = 1
        For Each pel As PassElement In lstselected
            For Each apertura As Apertura In pel.Apertures
                If apertura.Layer > max Then max = apertura.Layer
            Next
        Next
        Return max
    End Function

    ''' <summary>
    ''' Euclidean distance narrowed to Single; for example, (0,0) to (3,4) gives 5.
    ''' </summary>
    Function Distanza(ByVal p1 As System.Windows.Point, ByVal p2 As System.Windows.Point) As Single
        Distanza = Math.Sqrt((Math.Pow(p1.X - p2.X, 2) + (Math.Pow(p1.Y - p2.Y, 2))))
    End Function


    ''' <summary>
    ''' Angle of p2 as seen from p1, in degrees from 0 up to 360, counterclockwise with Y growing
    ''' downward. Straight down is 270, straight up is 90, and coincident points give 0.
    ''' </summary>
    Function Direzione(ByVal p1 As System.Windows.Point, ByVal p2 As System.Windows.Point) As Double
        'direzione P2 rispetto p1

        If p2.X = p1.X Then
            If p2.Y > p1.Y Then
                Direzione = 270
            End If
            If p2.Y < p1.Y Then
                Direzione = 90
            End If
        End If
        If p2.Y = p1.Y Then
            If p2.X >= p1.X Then
                Direzione = 0
            End If
            If p2.X < p1.X Then
                Direzione = 180
            End If
        End If
        If p2.X = p1.X And p2.Y = p1.Y Then
            Direzione = 0  'caso particolare
        End If

        'calcolo dell'angolo alfa retrimensione del triangolo
        Dim a As Double
        ' Atan is taken only when neither coordinate matches, which avoids division by zero. The
        ' quadrant branches below then move its -90..90 result into range. From (0,0), p2 (1,1)
        ' gives a = 45 degrees and 360 - 45 = 315, while p2 (-1,1) gives a = -45 and 180 + 45 =
        ' 225.
        If p1.X <> p2.X And p1.Y <> p2.Y Then
            a = Math.Atan((p2.Y - p1.Y) / (p2.X - p1.X))
        End If
        'caso delle 4 rette
        If p2.Y > p1.Y And p2.X > p1.X Then
            Direzione = 360 - a * 180 / Math.PI
        End If
        If p2.Y < p1.Y And p2.X > p1.X Then
            Direzione = -(a * 180 / Math.PI)
        End If
        If p2.Y < p1.Y And p2.X < p1.X Then
            Direzione = 180 - (a * 180 / Math.PI)
        End If
        If p2.Y > p1.Y And p2.X < p1.X Then
            Direzione = 180 - (a * 180 / Math.PI)
        End If

    End Function

    ''' <summary>
    ''' Keeps the part before the first dash and returns the Icon of the first matching tool; a
    ''' Nothing code or no match returns Nothing.
    ''' </summary>
    Public Function GetToolIconName(ByVal ToolCode As String) As String
        If Not ToolCode Is Nothing Then
            ToolCode = ToolCode.Split("-")(0)
            Dim tool As Tools
            For Each tool In VariabiliGlobali.ListaTool
                If tool.ToolCode = ToolCode Then
                    Return tool.Icon
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Picks the first tool flagged IsDefault, else the first enabled tool that can do a plain Cut,
    ''' else the fixed code "T40GREEN".
    ''' </summary>
    Public Function GetDefautlToolCode() As String
        For Each tool As Tools In VariabiliGlobali.ListaTool
            If tool.IsDefault Then Return tool.ToolCode
        Next

        For Each tool As Tools In VariabiliGlobali.ListaTool
            If VStudioClass.Utility.CanCut(tool, TypeOfCut.Cut) And tool.Enabled Then Return tool.ToolCode
        Next
        Return "T40GREEN"
    End Function

    ''' <summary>
    ''' True for four line segments that alternate horizontal and vertical edges, starting either
    ''' way, and end back at the start point. Comparisons are exact, and a segment that is not a
    ''' line makes the cast throw.
    ''' </summary>
    Public Function IsRettangolo(ByVal pf As PathFigure) As Boolean
        If pf.Segments.Count <> 4 Then Return False
        ' Handles a horizontal first edge, for example start (0,0) then (10,0), (10,5), (0,5),
        ' (0,0); the ElseIf covers a vertical first edge.
        If pf.StartPoint.Y = CType(pf.Segments(0), LineSegment).Point.Y And CType(pf.Segments(0), LineSegment).Point.X = CType(pf.Segments(1), LineSegment).Point.X _
            And CType(pf.Segments(1), LineSegment).Point.Y = CType(pf.Segments(2), LineSegment).Point.Y And CType(pf.Segments(2), LineSegment).Point.X = CType(pf.Segments(3), LineSegment).Point.X _
            And pf.StartPoint.X = CType(pf.Segments(3), LineSegment).Point.X And pf.StartPoint.Y = CType(pf.Segments(3), LineSegment).Point.Y Then
            Return True
        ElseIf pf.StartPoint.X = CType(pf.Segments(0), LineSegment).Point.X And CType(pf.Segments(0), LineSegment).Point.Y = CType(pf.Segments(1), LineSegment).Point.Y _
            And CType(pf.Segments(1), LineSegment).Point.X = CType(pf.Segments(2), LineSegment).Point.X And CType(pf.Segments(2), LineSegment).Point.Y = CType(pf.Segments(3), LineSegment).Point.Y _
            And pf.StartPoint.X = CType(pf.Segments(3), LineSegment).Point.X And pf.StartPoint.Y = CType(pf.Segments(3), LineSegment).Point.Y Then
            Return True
        Else
            Return False

        End If
    End Function

    ''' <summary>
    ''' Needs at least 20 segments. The bounding box then gives the centre (cx, cy) and semi-axes w
    ''' and h. Every segment end point must satisfy ((x-cx)/w)^2 + ((y-cy)/h)^2 within eps of 1.
    ''' Zero width or height is rejected before any division.
    ''' </summary>
    Public Function IsEllisseOCerchio(ByVal pf As PathFigure) As Boolean
        If pf.Segments.Count < 20 Then
            Return False
        Else
            Dim eps As Single
            Dim pg As New PathGeometry
            Dim left As Single, topBound As Single, right As Single, bottom As Single, w As Single, h As Single, cx As Single, cy As Single, d As Single
            pg.Figures.Add(pf)
            eps = 0.1
            left = pg.Bounds.Left
            topBound = Math.Min(pg.Bounds.Top, pg.Bounds.Bottom)
            right = pg.Bounds.Right
            bottom = Math.Max(pg.Bounds.Top, pg.Bounds.Bottom)
            w = (right - left) / 2
            h = (bottom - topBound) / 2
            If w = 0 Or h = 0 Then Return False
            cx = left + w
            cy = topBound + h
            For i As Integer = 0 To pf.Segments.Count - 1
                ' For example, a box of 0..10 by 0..4 gives centre (5,2), w 5 and h 2. Point
                ' (10,2) gives d = 1 and passes, while (7,3) gives 0.16 + 0.25 = 0.41 and fails.
                d = (Math.Pow(CType(pf.Segments(i), LineSegment).Point.X - cx, 2) / Math.Pow(w, 2) + Math.Pow(CType(pf.Segments(i), LineSegment).Point.Y - cy, 2) / Math.Pow(h, 2))
                If d < 1 - eps Or d > 1 + eps Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' True only when ReferencedLayer equals "Top".
    ''' </summary>
    Public Function Top() As Boolean
        If VariabiliGlobali.VSettings.ReferencedLayer = "Top" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Solves a x + b y + c = 0 and a1 x + b1 y + c1 = 0 by Cramer's rule; for example, x + y - 2 =
    ''' 0 and x - y = 0 give (1,1). The determinant is rounded to six decimals first, so nearly
    ''' parallel lines return the default point (0,0).
    ''' </summary>
    Function IntersezioneTraDueRette(ByVal a As Double, ByVal b As Double, ByVal c As Double, ByVal a1 As Double, ByVal b1 As Double, ByVal c1 As Double) As System.Windows.Point
        If CSng(Format(a * b1 - a1 * b, "0.000000")) <> 0 Then
            Dim x As Double
            Dim y As Double
            x = -(c * b1 - c1 * b) / (a * b1 - a1 * b)
            y = -(a * c1 - c * a1) / (a * b1 - a1 * b)
            Return New System.Windows.Point(x, y)
        Else
            Return New System.Windows.Point
        End If
    End Function

    ''' <summary>
    ''' Drops the text from the last dash unless the dash is the first character, so "ABC-1-2"
    ''' searches for "ABC-1". Returns Nothing when no tool matches.
    ''' </summary>
    Function GetToolByCode(ByVal ToolCode As String) As Tools
        Dim i As Integer = ToolCode.LastIndexOf("-")
        If i > 0 Then ToolCode = Left(ToolCode, i)
        For Each tool As Tools In VariabiliGlobali.ListaTool
            If tool.ToolCode = ToolCode Then
                Return tool
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The first tool with a matching code decides the result; an unknown code gives False.
    ''' </summary>
    Function IsCorrectTypeOfCut(ByVal ToolCode As String, ByVal TipoTaglio As TypeOfCut) As Boolean
        ToolCode = ToolCode.Split("-")(0)
        For Each tool As Tools In VariabiliGlobali.ListaTool
            If tool.ToolCode = ToolCode Then
                If Utility.CanCut(tool, TipoTaglio) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the VSettings tool code configured for the cut type; a value with no case here
    ''' returns Nothing.
    ''' </summary>
    Function ToolForTypeOfCut(ByVal TipoTaglio As TypeOfCut) As String
        Select Case TipoTaglio
            Case TypeOfCut.Cut
                Return VariabiliGlobali.VSettings.CutTool
            Case TypeOfCut.InnerCut
                Return VariabiliGlobali.VSettings.InnerCutTool
            Case TypeOfCut.Creasing
                Return VariabiliGlobali.VSettings.CreasingTool
            Case TypeOfCut.Decor
                Return VariabiliGlobali.VSettings.DecorTool
            Case TypeOfCut.OscillatingCut
                Return VariabiliGlobali.VSettings.OscillatingCutTool
            Case TypeOfCut.VCut
                Return VariabiliGlobali.VSettings.VCutTool
            Case TypeOfCut.PerforatingCut
                Return VariabiliGlobali.VSettings.PerforatingCutTool
            Case TypeOfCut.HalfCut
                Return VariabiliGlobali.VSettings.HalfCutTool
            Case TypeOfCut.Debossing
                Return VariabiliGlobali.VSettings.DebossingTool
            Case TypeOfCut.ReverseCut
                Return VariabiliGlobali.VSettings.ReverseCutTool
            Case TypeOfCut.VGroove
                Return VariabiliGlobali.VSettings.VGrooveTool
            Case TypeOfCut.BevelCut
                Return VariabiliGlobali.VSettings.BevelCutTool
            Case TypeOfCut.KissCut
                Return VariabiliGlobali.VSettings.KissCutTool
            Case TypeOfCut.Drop
                Return VariabiliGlobali.VSettings.DropTool
        End Select
    End Function

End Module
