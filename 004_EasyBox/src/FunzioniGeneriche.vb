' Shared helpers for the EasyBox code, mostly reading global state such as VSettings, ListaTool,
' EBSetting, PathSettings and MyPassP. They convert values between measurement units, translate
' between cut-type names, numeric codes and TypeOfCut values, and look up tools, accessories and
' default tools. Other functions classify WPF path figures as rectangles or ellipses and join
' point traces whose ends touch into longer traces. UnioneTracciati relies on Distanza and
' StessaRettaStessaDirezione, and GetAccessoryByToolCode relies on ToolCodeBase, since tool codes
' take the form "base-accessory".
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.IO
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows

Module FunzioniGeneriche
    ''' <summary>
    ''' Scales Value by a per-unit factor divided by VSettings.ConvertFactor and rounds it through
    ''' VSettings.FormatString. For example, "inch" with ConvertFactor 1 turns 2 into 50.8. The unit
    ''' is lower-cased first, and a unit outside the listed ones falls through and returns 0.
    ''' </summary>
    Public Function ConvertUM(ByVal UnitToConvert As String, ByVal Value As Double) As Double
        Select Case UnitToConvert.ToLower
            Case "inch"
                Return CDbl(Format((25.4 / VSettings.ConvertFactor) * Value, VSettings.FormatString))
            Case "mm"
                Return CDbl(Format((1 / VSettings.ConvertFactor) * Value, VSettings.FormatString))
            Case "cm", "Cm"
                Return CDbl(Format((10 / VSettings.ConvertFactor) * Value, VSettings.FormatString))
        End Select
    End Function
    ''' <summary>
    ''' Every recognised unit gives the same result, Value times VSettings.ConvertFactor rounded
    ''' through FormatString. The match is case-sensitive, and any other VSettings.UM returns 0.
    ''' </summary>
    Public Function Millimetri(ByVal Value As Double) As Double
        Select Case VSettings.UM
            Case "inch"
                Return CDbl(Format((VSettings.ConvertFactor) * Value, VSettings.FormatString))
            Case "mm"
                Return CDbl(Format((VSettings.ConvertFactor) * Value, VSettings.FormatString))
            Case "cm", "Cm"
                Return CDbl(Format((VSettings.ConvertFactor) * Value, VSettings.FormatString))
        End Select
    End Function
    ''' <summary>
    ''' Maps a cut-type name to its numeric code, accepting the spaced spellings that GetCutTypeName
    ''' produces ("Normal Cut", "Reverse Cut", "V-Groove"). Any unknown name gives -1.
    ''' </summary>
    Public Function GeEnumtCode(ByVal name As String) As Integer
        Select Case name
            Case "NormalCut", "normalCut", "Normal Cut"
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
            Case Else
                Return -1
        End Select
    End Function
    ''' <summary>
    ''' With a path, the text is appended to that file without adding a newline. Otherwise it is
    ''' shown in a message box. Any exception is swallowed, so a failed write is silent.
    ''' </summary>
    Public Sub dbg(ByVal plotStr As String, Optional ByVal FilePath As String = "")
        Try
            If Not FilePath = "" Then
                File.AppendAllText(FilePath, plotStr)
            Else
                MsgBox(plotStr, )
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Starts from 1, so it returns 1 when there are no apertures or when every layer is 1 or
    ''' lower.
    ''' </summary>
    Public Function GetMaxLayer() As Integer
        Dim max As Integer = 1
        For Each Pe As PassElement In MyPassP.PassElements
            For Each ap As Apertura In Pe.Apertures

                If ap.Layer > max Then
                    max = ap.Layer
                End If
            Next
        Next
        Return max
    End Function
    ''' <summary>
    ''' Euclidean distance narrowed to Single. For example, (0,0) and (3,4) give 5.
    ''' </summary>
    Public Function Distanza(ByVal p1 As Point, ByVal p2 As Point) As Single
        Return CSng(Math.Sqrt(Math.Pow(p1.X - p2.X, 2) + Math.Pow(p1.Y - p2.Y, 2)))
    End Function
    ''' <summary>
    ''' Only the part before the first '-' is matched, so "T1-A" looks up tool "T1". It returns
    ''' Nothing for a null code or when no tool matches.
    ''' </summary>
    Public Function GetToolIconName(ByVal ToolCode As String) As String
        If Not ToolCode Is Nothing Then
            ToolCode = ToolCode.Split("-"c)(0)
            For Each t As VStudioClass.Tools In ListaTool
                If t.ToolCode = ToolCode Then
                    Return t.Icon
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Returns the code of the first tool flagged as default in ListaTool, or Nothing if none is.
    ''' </summary>
    Public Function GetDefautlToolCode() As String
        For Each t As VStudioClass.Tools In ListaTool
            If t.IsDefault Then
                Return t.ToolCode
            End If
        Next
    End Function
    ''' <summary>
    ''' Needs exactly four segments, each cast to LineSegment, so any other segment type throws.
    ''' Coordinates are compared exactly, with no tolerance. The first branch accepts a horizontal
    ''' first edge: (0,0)→(10,0)→(10,5)→(0,5)→(0,0) passes, because the Y, X, Y and X values
    ''' alternate and the last point returns to the start.
    ''' </summary>
    Public Function IsRettangolo(ByVal pf As PathFigure) As Boolean
        If pf.Segments.Count <> 4 Then
            Return False
        ElseIf pf.StartPoint.Y = CType(pf.Segments(0), LineSegment).Point.Y And
               CType(pf.Segments(0), LineSegment).Point.X = CType(pf.Segments(1), LineSegment).Point.X And
               CType(pf.Segments(1), LineSegment).Point.Y = CType(pf.Segments(2), LineSegment).Point.Y And
               CType(pf.Segments(2), LineSegment).Point.X = CType(pf.Segments(3), LineSegment).Point.X And
               pf.StartPoint.X = CType(pf.Segments(3), LineSegment).Point.X And
               pf.StartPoint.Y = CType(pf.Segments(3), LineSegment).Point.Y Then
            Return True
        ElseIf pf.StartPoint.X = CType(pf.Segments(0), LineSegment).Point.X And
               CType(pf.Segments(0), LineSegment).Point.Y = CType(pf.Segments(1), LineSegment).Point.Y And
               CType(pf.Segments(1), LineSegment).Point.X = CType(pf.Segments(2), LineSegment).Point.X And
               CType(pf.Segments(2), LineSegment).Point.Y = CType(pf.Segments(3), LineSegment).Point.Y And
               pf.StartPoint.X = CType(pf.Segments(3), LineSegment).Point.X And
               pf.StartPoint.Y = CType(pf.Segments(3), LineSegment).Point.Y Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Figures with fewer than 20 segments are rejected at once, so coarse polygons never count as
    ''' ellipses.
    ''' </summary>
    Public Function IsEllisseOCerchio(ByVal pf As PathFigure) As Boolean
        If pf.Segments.Count < 20 Then
            Return False
        End If

        Dim ellspgeometry As New PathGeometry
        ellspgeometry.Figures.Add(pf)
        Dim tollerance As Single
        Dim fLeft As Single
        Dim fTop As Single
        Dim fRight As Single
        Dim fBottom As Single
        Dim fClcWidth As Single
        Dim fClcHeight As Single
        Dim ClcritCenterX As Single
        Dim ClcCenterY As Single
        ' Allowed deviation of the normalised ellipse value from 1, in either direction.
        tollerance = 0.1

        ' Top and bottom go through Min and Max so that the half-height stays positive.
        fLeft = CType(ellspgeometry.Bounds.Left, Single)
        fTop = CType(Math.Min(ellspgeometry.Bounds.Top, ellspgeometry.Bounds.Bottom), Single)
        fRight = CType(ellspgeometry.Bounds.Right, Single)
        fBottom = CType(Math.Max(ellspgeometry.Bounds.Top, ellspgeometry.Bounds.Bottom), Single)
        fClcWidth = (fRight - fLeft) / 2
        fClcHeight = (fBottom - fTop) / 2
        ClcritCenterX = fLeft + fClcWidth
        ClcCenterY = fTop + fClcHeight

        Dim ris As Single

        For i As Integer = 0 To pf.Segments.Count - 1

            ' Puts each segment end point into the ellipse equation ((x-cx)/a)^2 + ((y-cy)/b)^2.
            ' For a circle of radius 10 centred at the origin, (10,0) gives 1 and passes, while
            ' (9,0) gives 0.81 and fails. Every segment must be a LineSegment.
            ris = CType((((CType(pf.Segments(i), LineSegment).Point.X - ClcritCenterX) ^ 2) / ((fClcWidth) ^ 2) + ((CType(pf.Segments(i), LineSegment).Point.Y - ClcCenterY) ^ 2) / ((fClcHeight) ^ 2)), Single)
            If (ris < 1 - tollerance Or ris > 1 + tollerance) Then
                Return False
            End If

        Next
        Return True
    End Function
    ''' <summary>
    ''' Exact match on the whole code, suffix included. It returns Nothing when no tool matches.
    ''' </summary>
    Public Function GetToolByCode(ByVal ToolCode As String) As VStudioClass.Tools
        For Each t As VStudioClass.Tools In ListaTool
            If t.ToolCode = ToolCode Then
                Return t
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' For "T1-A2" it loads the accessory list of base tool "T1" and returns the entry whose Code
    ''' is "A2". The XML file is re-read on every call. A code without '-' returns Nothing, and so
    ''' does an accessory that is not found.
    ''' </summary>
    Public Function GetAccessoryByToolCode(ByVal ToolCode As String) As VStudioClass.ToolAccessories
        If ToolCode.Contains("-") Then
            Dim cd = ToolCode.Substring(ToolCode.IndexOf("-") + 1)
            Dim ToolList As List(Of VStudioClass.ToolAccessories) = VStudioClass.ToolAccessories.LoadFromFile(PathSettings & "\settings\toolaccessories.xml", ToolCodeBase(ToolCode))
            Return ToolList.Find(Function(p) p.Code = cd)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the EBSetting default tool for the cut type. Types not listed here (VGroove,
    ''' BevelCut, KissCut, Drop) return Nothing.
    ''' </summary>
    Public Function GetToolDefaultPerTipoTaglio(ByVal tipoTaglio As VStudioClass.EnumClass.TypeOfCut) As String
        Select Case tipoTaglio
            Case TypeOfCut.NormalCut
                Return EBSetting.CutTool
            Case TypeOfCut.InnerCut
                Return EBSetting.InnerCutTool
            Case TypeOfCut.Creasing
                Return EBSetting.CreasingTool
            Case TypeOfCut.Decor
                Return EBSetting.DecorTool
            Case TypeOfCut.OscillatingCut
                Return EBSetting.OscillatingCutTool
            Case TypeOfCut.VCut
                Return EBSetting.VCutTool
            Case TypeOfCut.PerforatingCut
                Return EBSetting.PerforatingCutTool
            Case TypeOfCut.HalfCut
                Return EBSetting.HalfCutTool
            Case TypeOfCut.ReverseCut
                Return EBSetting.ReverseCutTool
            Case TypeOfCut.Debossing
                Return EBSetting.DebossingTool
        End Select
    End Function
    ''' <summary>
    ''' Codes 6 and 9 both map to HalfCut. Any code outside 1 to 13 falls through and yields the
    ''' enum's zero value.
    ''' </summary>
    Public Function ConvertSPCodeInTypeOfCut(ByVal SPCode As Integer) As VStudioClass.EnumClass.TypeOfCut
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
    ''' Display names, three of them with spaces or hyphens, that GeEnumtCode maps back to codes.
    ''' Unlisted values return Nothing.
    ''' </summary>
    Public Function GetCutTypeName(ByVal ToC As VStudioClass.EnumClass.TypeOfCut) As String
        Select Case ToC
            Case TypeOfCut.NormalCut
                Return "Normal Cut"
            Case TypeOfCut.ReverseCut
                Return "Reverse Cut"
            Case TypeOfCut.VGroove
                Return "V-Groove"
            Case TypeOfCut.Decor
                Return "Decor"
            Case TypeOfCut.Creasing
                Return "Creasing"
            Case TypeOfCut.Debossing
                Return "Debossing"
            Case TypeOfCut.InnerCut
                Return "InnerCut"
            Case TypeOfCut.HalfCut
                Return "HalfCut"
            Case TypeOfCut.PerforatingCut
                Return "PerforatingCut"
            Case TypeOfCut.VCut
                Return "VCut"
            Case TypeOfCut.OscillatingCut
                Return "OscillatingCut"
            Case TypeOfCut.BevelCut
                Return "BevelCut"
            Case TypeOfCut.KissCut
                Return "KissCut"
            Case TypeOfCut.Drop
                Return "Drop"
        End Select
    End Function
    ''' <summary>
    ''' Returns the text before the first '-', or the whole string when there is none.
    ''' </summary>
    Public Function ToolCodeBase(ByVal tc As String) As String
        Return Split(tc, "-")(0)
    End Function
    ''' <summary>
    ''' Joins traces whose ends lie within 0.3 mm of each other into single polylines. The input
    ''' list is consumed and ends up empty. Each trace must have at least two points, because the
    ''' end checks index the second and second-to-last points.
    ''' </summary>
    Public Function UnioneTracciati(ByVal TracciatiIn As List(Of List(Of Point))) As List(Of List(Of Point))
        Dim TracciatiOut As New List(Of List(Of Point))
        Dim TracciatoWork As List(Of Point)
        Dim HasFound As Integer
        Dim tollerance As Double = VStudioClass.Utility.ConvertUM("MM", 0.3)
        Dim Tr1 As List(Of Point)
        ' The first remaining trace is the seed. It grows until no other trace touches either of
        ' its ends, and then it is moved to the output.
        Do Until TracciatiIn.Count = 0
            HasFound = 0
            TracciatoWork = New List(Of Point)
            TracciatoWork.InsertRange(0, TracciatiIn(0))
            Do Until HasFound = -1
                HasFound = -1
                ' Starts at 1 so the seed itself is never matched. HasFound is therefore at least
                ' 1, and removing it does not shift the seed at index 0.
                For i As Integer = 1 To TracciatiIn.Count - 1
                    ' Seed start touches the other trace's start. The shared point is dropped, and
                    ' the rest is reversed and prepended. For example, seed [(5,0),(10,0)] and
                    ' trace [(5,0),(0,0)] give [(0,0),(10,0)], because the collinear point (5,0)
                    ' is also removed.
                    If Distanza(TracciatoWork(0), TracciatiIn(i)(0)) <= tollerance Then
                        Tr1 = New List(Of Point)
                        Tr1.InsertRange(0, TracciatiIn(i))
                        Tr1.RemoveAt(0)
                        ' When the joint lies on a straight run in one direction, the seed's end
                        ' point is removed as well, so collinear pieces become one segment.
                        If StessaRettaStessaDirezione(Tr1(0), TracciatoWork(0), TracciatoWork(1)) Then
                            TracciatoWork.RemoveAt(0)
                        End If
                        Tr1.Reverse()
                        TracciatoWork.InsertRange(0, Tr1)
                        HasFound = i
                        Exit For
                    ElseIf Distanza(TracciatoWork(0), TracciatiIn(i)(TracciatiIn(i).Count - 1)) <= tollerance Then
                        Tr1 = New List(Of Point)
                        Tr1.InsertRange(0, TracciatiIn(i))
                        Tr1.RemoveAt(Tr1.Count - 1)
                        If StessaRettaStessaDirezione(Tr1(Tr1.Count - 1), TracciatoWork(0), TracciatoWork(1)) Then
                            TracciatoWork.RemoveAt(0)
                        End If
                        TracciatoWork.InsertRange(0, Tr1)
                        HasFound = i
                        Exit For
                    ElseIf Distanza(TracciatoWork(TracciatoWork.Count - 1), TracciatiIn(i)(0)) <= tollerance Then
                        Tr1 = New List(Of Point)
                        Tr1.InsertRange(0, TracciatiIn(i))
                        Tr1.RemoveAt(0)
                        If StessaRettaStessaDirezione(TracciatoWork(TracciatoWork.Count - 2), TracciatoWork(TracciatoWork.Count - 1), Tr1(0)) Then
                            TracciatoWork.RemoveAt(TracciatoWork.Count - 1)
                        End If
                        TracciatoWork.InsertRange(TracciatoWork.Count, Tr1)
                        HasFound = i
                        Exit For
                    ElseIf Distanza(TracciatoWork(TracciatoWork.Count - 1), TracciatiIn(i)(TracciatiIn(i).Count - 1)) <= tollerance Then
                        Tr1 = New List(Of Point)
                        Tr1.InsertRange(0, TracciatiIn(i))
                        Tr1.RemoveAt(Tr1.Count - 1)
                        If StessaRettaStessaDirezione(TracciatoWork(TracciatoWork.Count - 2), TracciatoWork(TracciatoWork.Count - 1), Tr1(Tr1.Count - 1)) Then
                            TracciatoWork.RemoveAt(TracciatoWork.Count - 1)
                        End If
                        Tr1.Reverse()
                        TracciatoWork.InsertRange(TracciatoWork.Count, Tr1)
                        HasFound = i
                        Exit For
                    End If
                Next
                If HasFound <> -1 Then
                    TracciatiIn.RemoveAt(HasFound)
                End If
            Loop
            TracciatiIn.RemoveAt(0)
            TracciatiOut.Add(TracciatoWork)
        Loop

        Return TracciatiOut
    End Function
    ''' <summary>
    ''' True when p1, p2 and p3 lie on one line and both steps have the same Direzione. A vertical
    ''' line is handled first, because its slope cannot be compared.
    ''' </summary>
    Public Function StessaRettaStessaDirezione(ByVal p1 As Windows.Point, ByVal p2 As Windows.Point, ByVal p3 As Windows.Point) As Boolean
        If p1.X = p2.X And p2.X = p3.X Then
            If Direzione(p1, p2) <> Direzione(p2, p3) Then
                Return False
            End If
            Return True
        End If
        Dim m1, m2, q1, q2, q3 As Double
        ' Slopes and intercepts are rounded to 4 decimals so that small float noise still counts
        ' as collinear. Division by a zero X difference gives an infinite value, which does not
        ' equal the other finite slope, so the result is False.
        m1 = Math.Round((p2.Y - p1.Y) / (p2.X - p1.X), 4)
        m2 = Math.Round((p3.Y - p2.Y) / (p3.X - p2.X), 4)
        If m1 = m2 Then
            q1 = Math.Round(p1.Y - m1 * p1.X, 4)
            q2 = Math.Round(p2.Y - m1 * p2.X, 4)
            q3 = Math.Round(p3.Y - m1 * p3.X, 4)
            If q1 = q2 And q2 = q3 Then
                If Direzione(p1, p2) <> Direzione(p2, p3) Then
                    Return False
                End If
                Return True
            End If

        End If
        Return False
    End Function
    ''' <summary>
    ''' Synchronously queues an empty handler at Background priority. The call returns only after
    ''' the dispatcher has processed pending work of higher priority, such as rendering and input,
    ''' which lets the UI refresh during long loops.
    ''' </summary>
    Public Sub DoEvents(ByVal dispatch As Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background, New Object() {})
    End Sub
    Private Sub DoEventsHandler()
    End Sub

End Module
