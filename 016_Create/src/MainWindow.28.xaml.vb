' Writes the current plate's apertures to an FU2 text file, imports plotter files made of PU, PD
' and SP commands as new pass elements, and rotates the current selection. On import, each line
' goes through CaricaClipArt, which builds PathFigure objects and trims each one with
' EliminaPuntiIntermediLineeOrtogonali. The pen in force for each figure is then turned into a cut
' type by ConvertSPCodeInTypeOfCut. The resulting PassElements are drawn on CanvasPP and added to
' VariabiliGlobali.MyPassP, which ScriviFU2 and Ruota also read and change. HFanPoint and
' VFanPoint compute point sets along an arc or half ellipse.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Imports _0_WPFLibrary
Imports HPGLLib
Imports System.Windows.Media
Imports VStudioClass
Imports System.Windows.Media.Effects
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Data.OleDb
Imports System.IO.Ports
Imports System.Drawing.Text

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Rebuilds Nomefile from scratch. It writes marker lines, the unit, the plate width and
    ''' height, and the total figure count, then one block per figure with its extremes, codes and
    ''' edges. Any exception shows a message and leaves whatever was already written.
    ''' </summary>
    Private Sub ScriviFU2(ByVal Nomefile As String)
        Try
            ' Every later write appends, so the old content must go first.
            File.Delete(Nomefile)
            File.AppendAllText(Nomefile, """*DIRITTO""" + vbNewLine)
            File.AppendAllText(Nomefile, """RIGHE_INDICI=29""" + vbNewLine)
            ' With any unit other than inch or mm, a message is shown, the partial file is
            ' removed, and nothing more is written.
            If VariabiliGlobali.VSettings.UM = "inch" Then
                File.AppendAllText(Nomefile, """POLLICI""" + vbNewLine)
            ElseIf VariabiliGlobali.VSettings.UM = "mm" Then
                File.AppendAllText(Nomefile, """MILLIMETRI""" + vbNewLine)
            Else
                MsgBox("Measure Unit Cm not allowed saving FU2 file", MsgBoxStyle.Exclamation)
                File.Delete(Nomefile)
                Exit Sub
            End If


            ' Str always uses a period as decimal separator and puts a leading space before
            ' non-negative numbers, which Trim removes.
            File.AppendAllText(Nomefile, Str(VariabiliGlobali.MyPassP.Width).Trim() + vbNewLine)
            File.AppendAllText(Nomefile, Str(VariabiliGlobali.MyPassP.Height).Trim() + vbNewLine)

            ' The figure count goes before the blocks. Each aperture geometry must be a
            ' PathGeometry, or the cast throws and the Catch reports it.
            Dim i As Integer = 0
            For Each pel As PassElement In VariabiliGlobali.MyPassP.PassElements
                For Each pat As Apertura In pel.Apertures
                    i += CType(pat.GeoDraw.Geometry, PathGeometry).Figures.Count
                Next
            Next
            File.AppendAllText(Nomefile, i.ToString.Trim + vbNewLine)

            Dim stringa As String = ""
            For Each pel As PassElement In VariabiliGlobali.MyPassP.PassElements

                For k As Integer = 0 To pel.Apertures.Count - 1
                    Dim pth As Apertura = pel.Apertures(k)
                    For j As Integer = 0 To CType(pel.Apertures(k).GeoDraw.Geometry, PathGeometry).Figures.Count - 1
                        Dim f As PathFigure = CType(pel.Apertures(k).GeoDraw.Geometry, PathGeometry).Figures(j)
                        ' Called on each figure before its extremes and points are read, so all
                        ' written values come from the figure after this call.
                        FunzioniGrafiche.ConvertiRotazionePositiva(f)

                        Dim maxx As Double, maxy As Double, minx As Double, miny As Double
                        ' Indexes are 1-based point numbers: 1 is the start point, and segment n
                        ' is point n+2. For start (0,0) and segments to (10,0), (10,5), (0,5),
                        ' maxx=10 gets index 2 and maxy=5 gets index 3, while minx and miny stay
                        ' at the start with index 1. Strict comparisons keep the first point on
                        ' ties.
                        Dim indexminx As Integer = 1, indexminy As Integer = 1, indexmaxx As Integer = 1, indexmaxy As Integer = 1
                        maxx = f.StartPoint.X
                        minx = f.StartPoint.X
                        maxy = f.StartPoint.Y
                        miny = f.StartPoint.Y
                        ' Every segment is cast to LineSegment, so a figure holding arcs or curves
                        ' throws here.
                        For n As Integer = 0 To f.Segments.Count - 1
                            If CType(f.Segments(n), LineSegment).Point.X > maxx Then
                                maxx = CType(f.Segments(n), LineSegment).Point.X
                                indexmaxx = n + 2
                            End If
                            If CType(f.Segments(n), LineSegment).Point.X < minx Then
                                minx = CType(f.Segments(n), LineSegment).Point.X
                                indexminx = n + 2
                            End If
                            If CType(f.Segments(n), LineSegment).Point.Y > maxy Then
                                maxy = CType(f.Segments(n), LineSegment).Point.Y
                                indexmaxy = n + 2
                            End If
                            If CType(f.Segments(n), LineSegment).Point.Y < miny Then
                                miny = CType(f.Segments(n), LineSegment).Point.Y
                                indexminy = n + 2
                            End If
                        Next
                        stringa += Str(maxx).Trim + vbNewLine
                        stringa += indexmaxx.ToString.Trim + vbNewLine
                        stringa += Str(minx).Trim + vbNewLine
                        stringa += indexminx.ToString.Trim + vbNewLine
                        stringa += Str(maxy).Trim + vbNewLine
                        stringa += indexmaxy.ToString.Trim + vbNewLine
                        stringa += Str(miny).Trim + vbNewLine
                        stringa += indexminy.ToString.Trim + vbNewLine
                        ' Cut, Crease and Perforation are written as 0, 1 and 2.
                        Select Case pth.CutType
                            Case EnumClass.TypeOfCut.Cut
                                stringa += "0" + vbNewLine
                            Case EnumClass.TypeOfCut.Crease
                                stringa += "1" + vbNewLine
                            Case EnumClass.TypeOfCut.Perforation
                                stringa += "2" + vbNewLine
                        End Select
                        stringa += "0" + vbNewLine
                        stringa += f.Segments.Count.ToString.Trim + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0.004" + vbNewLine
                        stringa += "-0.004" + vbNewLine
                        stringa += "1000" + vbNewLine
                        ' The layer is written zero-based, so layer 1 becomes 0.
                        stringa += (pth.Layer - 1).ToString.Trim + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "1000" + vbNewLine
                        stringa += "1000" + vbNewLine
                        stringa += "1000" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        ' The first edge is written as start point, three zeros, first segment
                        ' point, then a zero. Segments(0) requires at least one segment; an empty
                        ' figure throws.
                        stringa += Str(f.StartPoint.X).Trim + vbNewLine
                        stringa += Str(f.StartPoint.Y).Trim + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += "0" + vbNewLine
                        stringa += Str(CType(f.Segments(0), LineSegment).Point.X).Trim + vbNewLine
                        stringa += Str(CType(f.Segments(0), LineSegment).Point.Y).Trim + vbNewLine
                        stringa += "0" + vbNewLine
                        ' Whatever is still in stringa from the previous figure's edges goes out
                        ' ahead of this figure's header, so file order stays figure by figure.
                        File.AppendAllText(Nomefile, stringa)
                        stringa = ""
                        ' Each remaining edge is written as the pair (previous point, current
                        ' point) in the same eight-line layout as the first edge. Consecutive
                        ' identical points are skipped. With points (10,0), (10,0), (10,5), only
                        ' the edge from (10,0) to (10,5) is written.
                        For t As Integer = 1 To f.Segments.Count - 1
                            If CType(f.Segments(t - 1), LineSegment).Point.X <> CType(f.Segments(t), LineSegment).Point.X Or CType(f.Segments(t - 1), LineSegment).Point.Y <> CType(f.Segments(t), LineSegment).Point.Y Then
                                stringa += Str(CType(f.Segments(t - 1), LineSegment).Point.X).Trim + vbNewLine
                                stringa += Str(CType(f.Segments(t - 1), LineSegment).Point.Y).Trim + vbNewLine
                                stringa += "0" + vbNewLine
                                stringa += "0" + vbNewLine
                                stringa += "0" + vbNewLine
                                stringa += Str(CType(f.Segments(t), LineSegment).Point.X).Trim + vbNewLine
                                stringa += Str(CType(f.Segments(t), LineSegment).Point.Y).Trim + vbNewLine
                                stringa += "0" + vbNewLine
                            End If
                        Next


                    Next
                    ' Writes the edges of the aperture's last figure, which no later header append
                    ' would flush.
                    File.AppendAllText(Nomefile, stringa)
                    stringa = ""
                Next
            Next


        Catch ex As Exception
            MsgBox(ex.Message + " saving FU2 file", MsgBoxStyle.Exclamation)
        End Try
    End Sub
    ''' <summary>
    ''' Invokes an empty handler synchronously at Background priority. The call returns only after
    ''' the dispatcher has handled queued work of higher priority, such as layout and rendering.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
    End Sub
    Private Shared Sub DoEventsHandler()
    End Sub

    ''' <summary>
    ''' Gets the centre and radius of the circle through p1, p2 and p3 from ArcoPer3Punti. It then
    ''' returns npel points on that circle, starting at p1's angle. Angles from AngleBetween are in
    ''' degrees. The step is the absolute angular gap from p1 to p3 divided by npel-1, and it is
    ''' subtracted, so points run in decreasing angle. With p1 at 90°, p3 at 0° and npel=4, the step
    ''' is 30 and the angles are 90, 60, 30, 0.
    ''' </summary>
    Private Function HFanPoint(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point, ByVal npel As Integer) As List(Of Point)
        Dim NPel1 As Integer = npel
        Dim PointList As New List(Of Point)
        Dim cent As New Point
        Dim Ray As Double

        FunzioniGrafiche.ArcoPer3Punti(p1, p2, p3, cent, Ray)

        Dim v1 As New Vector(p1.X - cent.X, p1.Y - cent.Y)
        Dim v2 As New Vector(p2.X - cent.X, p2.Y - cent.Y)
        Dim v3 As New Vector(p3.X - cent.X, p3.Y - cent.Y)
        Dim vect As New Vector(1, 0)
        Dim Aold As Double = CType(Vector.AngleBetween(vect, v1), Double)
        Dim dist As Double = Math.Abs(Math.Abs(CType(Vector.AngleBetween(vect, v3), Double) - Aold) / (NPel1 - 1))
        Dim i As Integer
        For i = 0 To NPel1 - 1
            PointList.Add(FunzioniGrafiche.getPointAtAngle(cent, Ray, Aold - (dist * i)))

        Next
        Return PointList
    End Function

    ''' <summary>
    ''' Returns NPel points on half an ellipse centred at the origin. Radius and Size swap roles:
    ''' the semi-axis along X is the original |Radius| and the semi-axis along Y is the original
    ''' Size/2.
    ''' </summary>
    Private Function VFanPoint(ByVal Size As Double, ByVal Radius As Double, ByVal NPel As Integer) As List(Of Point)
        Dim PointList As New List(Of Point)
        Dim rad As Double = Math.Abs(Radius)
        Dim An As Double
        Dim X As Double
        Dim Y As Double
        ' Radius keeps only its sign here and takes Size/2 as magnitude. Size becomes twice the
        ' original |Radius|.
        If Radius < 0 Then
            Radius = -Size / 2
        Else
            Radius = Size / 2
        End If
        Size = rad * 2
        ' Splits 180° into NPel+1 equal steps, so the two ends at 90° and 270° are never produced.
        ' With NPel=3 the angles are 225°, 180° and 135°.
        An = 180 / (NPel + 2 - 1)
        For i As Integer = 1 To NPel
            Dim grad As Double = (270 - An * i) * Math.PI / 180
            ' Polar form of the ellipse measured from its centre: r = a·b / sqrt(a² − (a² −
            ' b²)·cos²θ), with a the X semi-axis. For Size=20 and Radius=5, a=5 and b=10. At
            ' θ=180° this gives (-5,0), and at 225° about (-4.47,-4.47).
            Dim dist As Double = (Size / 2 * Math.Abs(Radius)) / Math.Sqrt((Size / 2) ^ 2 - ((Size / 2) ^ 2 - Math.Abs(Radius) ^ 2) * (Math.Cos(grad)) ^ 2)
            X = dist * Math.Cos(grad)
            Y = dist * Math.Sin(grad)
            ' Angles between 90° and 270° give points with X ≤ 0. A negative Radius mirrors them
            ' to the positive X side.
            If Radius > 0 Then
                PointList.Add(New Point(X, Y))
            Else
                PointList.Add(New Point(-X, Y))
            End If

        Next
        Return PointList
    End Function
    ''' <summary>
    ''' Reads a plot file one line at a time. PU starts a new open figure, PD adds a line segment
    ''' when the pen moves, and SP changes the pen. The first non-PD line after drawing closes the
    ''' figure and records the current pen for it. United puts all figures into one element;
    ''' otherwise each figure becomes its own element, and these are grouped. The result is centred
    ''' on the plate.
    ''' </summary>
    Private Sub CaricaClipArt(ByVal Path As String, ByVal United As Boolean)
        Dim filenum As Integer = FreeFile()
        Dim s As String
        Dim X As Single
        Dim Y As Single
        Dim Illustrator As Boolean
        Dim oldx As Single
        Dim oldy As Single
        Dim xi As Single
        Dim yi As Single
        Dim aptx As Single
        Dim apty As Single
        Dim sp As Integer

        Dim Segments As New PathSegmentCollection
        Dim mpfigure As New PathFigure
        Dim ListofPathFigure As New PathFigureCollection
        Dim ListSPPF As New List(Of Integer)
        Dim i As Integer


        Dim Obj As PassElement

        DeselectAll()

        FileOpen(filenum, Path, OpenMode.Input, OpenAccess.Default)
        Try
        ' Runs while lines remain or a figure is still open. At end of file s becomes "" for one
        ' more pass, which closes the pending figure and then ends the loop.
        Do Until EOF(filenum) = True And Illustrator = False
            s = If(EOF(filenum), "", LineInput(filenum).Trim)
            ' This must run before the SP and PU blocks below, because SP changes the pen and PU
            ' replaces mpfigure and Segments with new ones.
            If s.StartsWith("PD") = False And Illustrator = True Then
                mpfigure.Segments = Segments
                mpfigure = EliminaPuntiIntermediLineeOrtogonali(mpfigure)
                ' A figure left with one segment that ends at its start point, to three decimals,
                ' is dropped.
                If mpfigure.Segments.Count = 1 Then
                    If Format(mpfigure.StartPoint.X, "0.000") = Format(CType(mpfigure.Segments(0), LineSegment).Point.X, "0.000") AndAlso Format(mpfigure.StartPoint.Y, "0.000") = Format(CType(mpfigure.Segments(0), LineSegment).Point.Y, "0.000") Then
                        GoTo skipadd
                    End If
                End If
                ListofPathFigure.Add(mpfigure)
                ListSPPF.Add(i)
skipadd:        Illustrator = False
            End If
            ' SP0 keeps the previous pen, and the pen in force is stored with each figure as it
            ' closes, so a figure closed by an SP line keeps the pen it was drawn with.
            If s.StartsWith("SP") Then
                sp = i
                ' The pen number is the text after "SP" with semicolons removed; Val turns
                ' unreadable text into 0.
                i = CType(Val(Mid(s, 3).Replace(";", "")), Integer)
                If i = 0 Then
                    i = sp
                End If
            End If
            ' This expects the form "PUx y;". X is read up to the first space, and Y runs to the
            ' character before the last one. A bare PU with no space keeps the last coordinates.
            If s.StartsWith("PU") Then
                ' This expects the form "PUx y;". X is read up to the first space, and Y runs to
                ' the character before the last one. A bare PU with no space keeps the last
                ' coordinates.
                Dim c As Integer = InStr(s, " ")
                If c > 0 Then
                    X = Val(Mid$(s, 3, c - 2))
                    Y = Val(Mid$(s, c + 1, s.Length - c - 1))
                End If
                ' Treats 1000 + RatioPLTUI plotter units as one inch. With RatioPLTUI 16, X=1016
                ' gives 25.4 mm, which is then handed to ConvertUM with "mm".
                xi = FunzioniGeneriche.ConvertUM("mm", X * 25.4 / (1000 + VariabiliGlobali.VSettings.RatioPLTUI))
                yi = FunzioniGeneriche.ConvertUM("mm", Y * 25.4 / (1000 + VariabiliGlobali.VSettings.RatioPLTUI))
                oldx = xi
                oldy = yi
                mpfigure = New PathFigure
                mpfigure.IsClosed = False
                Segments = New PathSegmentCollection
                Segments.Clear()
                mpfigure.StartPoint = New Point(oldx, oldy)

                aptx = xi
                apty = yi
            End If

            If s.StartsWith("PD") = True Then
                Dim c As Integer = InStr(s, " ")
                ' PD needs a space. Without one, c is 0, Mid$ gets a negative length and throws,
                ' and the Catch below rethrows the error.
                X = Val(Mid$(s, 3, c - 2))
                Y = Val(Mid$(s, c + 1, s.Length - c - 1))

                xi = FunzioniGeneriche.ConvertUM("mm", X * 25.4 / (1000 + VariabiliGlobali.VSettings.RatioPLTUI))
                yi = FunzioniGeneriche.ConvertUM("mm", Y * 25.4 / (1000 + VariabiliGlobali.VSettings.RatioPLTUI))

                ' A PD to the current point adds nothing and does not mark the figure as drawn.
                If xi <> oldx Or yi <> oldy Then
                    Illustrator = True
                    Dim ls As New LineSegment
                    ls.Point = New Point(xi, yi)
                    aptx = Math.Min(aptx, xi)
                    apty = Math.Min(apty, yi)
                    Segments.Add(ls)


                    oldx = xi
                    oldy = yi

                End If

            End If

        Loop
        Catch
            ' Restores the cursor and rethrows the original error. Finally still closes the file.
            Cursor = Cursors.Arrow
            Throw
        Finally
            FileClose(filenum)
        End Try

        DoEvents(Me.Dispatcher)
        If United Then
            Dim MyGeo As New PathGeometry
            MyGeo.Figures = ListofPathFigure
            Dim gr As New List(Of PathGeometry)
            gr.Add(MyGeo)


            Dim OutPut As New V000(gr)
            Dim lay As Integer = FunzioniGeneriche.GetMaxLayer()
            Dim lays As New List(Of Short)
            lays.Add(CType(lay, Short))
            Dim TypeOfCutList As New List(Of EnumClass.TypeOfCut)
            Dim ToolList As New List(Of String)
            ' SPCode is fixed at 0 in this branch, so the combined element gets the default tool
            ' and Crease whatever pens the file used.
            Dim SPCode As Integer = 0

            If Not (SPCode = 0) Then
                TypeOfCutList.Add(ConvertSPCodeInTypeOfCut(SPCode))
                ToolList.Add(GetToolDefaultPerTipoTaglio(ConvertSPCodeInTypeOfCut(SPCode)))
            Else
                ToolList.Add(FunzioniGeneriche.GetDefautlToolCode)
                TypeOfCutList.Add(EnumClass.TypeOfCut.Crease)
            End If


            Obj = New PassElement(OutPut, lays, TypeOfCutList, ToolList)
            Obj.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
            VariabiliGlobali.MyPassP.PassElements.Add(Obj)
            ' The element just drawn is taken to be the last child of CanvasPP.
            SelectUIElement(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), False)
            ' Centres the element's real bounds on the plate. A 100-wide element on a 500-wide
            ' plate goes to x=200.
            Dim newx As Double = (VariabiliGlobali.MyPassP.Width - (Obj.TopBoundsreal.Width)) / 2
            Dim newy As Double = (VariabiliGlobali.MyPassP.Height - (Obj.TopBoundsreal.Height)) / 2
            PosizionaUiEl(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), New Point(newx, newy))
            AggiornaInterfaccia()
            AutoSize(False)
        Else
            ' i is reused as the figure index; the pen list ListSPPF runs parallel to
            ' ListofPathFigure.
            For i = 0 To ListofPathFigure.Count - 1
                Dim mypath As New PathGeometry
                mypath.Figures.Add(ListofPathFigure(i))
                Dim gr As New List(Of PathGeometry)
                gr.Add(mypath)


                Dim OutPut As New V000(gr)
                Dim lay As Integer = FunzioniGeneriche.GetMaxLayer()
                Dim lays As New List(Of Short)
                lays.Add(CType(lay, Short))
                Dim TypeOfCutList As New List(Of EnumClass.TypeOfCut)
                Dim ToolList As New List(Of String)
                Dim SPCode As Integer = ListSPPF(i)
                If Not (SPCode = 0) Then
                    TypeOfCutList.Add(ConvertSPCodeInTypeOfCut(SPCode))
                    ToolList.Add(GetToolDefaultPerTipoTaglio(ConvertSPCodeInTypeOfCut(SPCode)))
                Else
                    ToolList.Add(FunzioniGeneriche.GetDefautlToolCode)
                    TypeOfCutList.Add(EnumClass.TypeOfCut.Crease)
                End If


                Obj = New PassElement(OutPut, lays, TypeOfCutList, ToolList)
                Obj.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                VariabiliGlobali.MyPassP.PassElements.Add(Obj)
                SelectUIElement(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), False)
            Next
            ' Groups the elements just selected. The group is then taken as the last canvas child
            ' and centred using the bounds of the multi-selection.
            cmdGroup_Click(Me, Nothing)

            Dim newx As Double = (VariabiliGlobali.MyPassP.Width - (MultiSelectBottomBoundReal(False).Width)) / 2
            Dim newy As Double = (VariabiliGlobali.MyPassP.Height - (MultiSelectBottomBoundReal(False).Height)) / 2
            PosizionaUiEl(CanvasPP.Children.Item(CanvasPP.Children.Count - 1), New Point(newx, newy))
            AggiornaInterfaccia()
            AutoSize(False)
        End If

    End Sub
    ''' <summary>
    ''' Codes 6 and 9 both give MillRectangleG4. Any code outside 1 to 13 matches no case and
    ''' returns the enum's default value. The callers in this class pass only nonzero codes.
    ''' </summary>
    Public Function ConvertSPCodeInTypeOfCut(ByVal SPCode As Integer) As EnumClass.TypeOfCut
        Select Case SPCode
            Case 1
                Return EnumClass.TypeOfCut.Crease
            Case 2
                Return EnumClass.TypeOfCut.MillRectangleG42
            Case 3
                Return EnumClass.TypeOfCut.MillCircleG2
            Case 4
                Return EnumClass.TypeOfCut.MillCircleG3
            Case 5
                Return EnumClass.TypeOfCut.MillVLineG1
            Case 6
                Return EnumClass.TypeOfCut.MillRectangleG4
            Case 7
                Return EnumClass.TypeOfCut.VLine
            Case 8
                Return EnumClass.TypeOfCut.MillCircleG1
            Case 9
                Return EnumClass.TypeOfCut.MillRectangleG4
            Case 10
                Return EnumClass.TypeOfCut.MillHLineG41
            Case 11
                Return EnumClass.TypeOfCut.MillHLineG42
            Case 12
                Return EnumClass.TypeOfCut.HorizontalNoPow
            Case 13
                Return EnumClass.TypeOfCut.VerticalNoPow
        End Select
    End Function
    ''' <summary>
    ''' Returns a new figure without intermediate points on straight horizontal or vertical runs;
    ''' figures with at most one segment come back unchanged. A point p is dropped when Direzione
    ''' gives the same value for last-kept→p and p→next, and all three points share X or share Y to
    ''' four decimals. The last segment is always kept.
    ''' </summary>
    Private Function EliminaPuntiIntermediLineeOrtogonali(ByVal myPathFigure As PathFigure) As PathFigure
        If myPathFigure.Segments.Count <= 1 Then Return myPathFigure
        Dim retfigure As New PathFigure
        retfigure.StartPoint = myPathFigure.StartPoint
        Dim Last As New LineSegment(retfigure.StartPoint, True)
        Dim p As LineSegment
        Dim pnext As LineSegment
        Dim bPrint As Boolean = False
        For i = 0 To myPathFigure.Segments.Count - 2
            p = CType(myPathFigure.Segments(i), LineSegment)
            pnext = CType(myPathFigure.Segments(i + 1), LineSegment)
            ' With kept point (0,0), p=(5,0) and next (10,0), all Y values match. If Direzione
            ' also reports equal directions, (5,0) is removed.
            If FunzioniGeneriche.Direzione(Last.Point, p.Point) = FunzioniGeneriche.Direzione(p.Point, pnext.Point) Then
                If Format(Last.Point.X, "0.0000") <> Format(p.Point.X, "0.0000") Or Format(p.Point.X, "0.0000") <> Format(pnext.Point.X, "0.0000") Then
                    bPrint = True
                Else
                    bPrint = False
                End If
                If bPrint And (Format(Last.Point.Y, "0.0000") <> Format(p.Point.Y, "0.0000") Or Format(p.Point.Y, "0.0000") <> Format(pnext.Point.Y, "0.0000")) Then
                    bPrint = True
                Else
                    bPrint = False
                End If
            Else
                bPrint = True
            End If

            If bPrint Then
                retfigure.Segments.Add(p)
                Last = p
            End If
            bPrint = False

        Next

        retfigure.Segments.Add(myPathFigure.Segments(myPathFigure.Segments.Count - 1))
        Return retfigure
    End Function

    Private Sub Ruota(ByVal GR As Double, ByVal center As Point)
        ' The selection is copied first because DeselectAll below clears it, and the copy is used
        ' to restore it.
        Dim oldselected As New List(Of UIElement)
        For Each ui As UIElement In VariabiliGlobali.selectedElements
            oldselected.Add(ui)
        Next
        For Each sel As UIElement In VariabiliGlobali.selectedElements
            Dim gr2 As DrawingGroup = FunzioniGrafiche.DrGr(sel)
            ' Rotates the element's drawing, then moves it on the canvas to the new bounds of that
            ' drawing.
            RuotaGeo(gr2, GR, center, False)
            Canvas.SetLeft(sel, FunzioniGrafiche.DrGr(sel).Bounds.Left)
            Canvas.SetTop(sel, FunzioniGrafiche.DrGr(sel).Bounds.Top)
            For Each pe As PassElement In VariabiliGlobali.MyPassP.PassElements
                ' The drawing is read again for each pass element to test whether this UI element
                ' shows it.
                gr2 = FunzioniGrafiche.DrGr(sel)
                If UiElementContainsPassElement(pe, gr2) Then
                    For i As Integer = 0 To pe.Apertures.Count - 1
                        ' Real-plate coordinates are recomputed from the rotated on-screen
                        ' geometry. The template's path list is kept in step only for V000 and
                        ' TESTO elements.
                        pe.Apertures(i).GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(pe.Apertures(i).GeoDrawVideo.Geometry, CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height)

                        If pe.TemplateCode.ToUpper = "V000" Or pe.TemplateCode.ToUpper = "TESTO" Then
                            pe.ObjTemplate.pathgeo(i) = pe.Apertures(i).GeoDraw.Geometry

                        End If
                    Next
                    pe.UpdatePositionAndBounds()
                    PosizionaUiEl(sel, pe.Position)
                    ' With one element selected, GR is stored as the absolute angle. Otherwise the
                    ' change from PreviousRotation is added to each element's own angle.
                    If SelectedPassElements.Count = 1 Then
                        pe.RotationAngle = GR
                    Else
                        pe.RotationAngle += GR - PreviousRotation
                    End If

                End If
            Next

        Next
        ' Reselecting each saved element refreshes the selection around the rotated shapes.
        DeselectAll()
        For Each ui As UIElement In oldselected
            SelectUIElement(ui, False)
        Next
        AggiornaInterfaccia()
    End Sub



End Class
