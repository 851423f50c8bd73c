' Saves a piece template into a one-row DataTable, reads the app settings file, and builds the
' closed outline of a rectangular piece with one geometry per layer. salvaCase first decides the
' columns from TemplateCode and adds any that are missing, then fills row 0 from late-bound
' members of the template object. C000 keeps four optional corners (C1 top-right, C2 bottom-right,
' C3 bottom-left, C4 top-left). Redraw joins each corner's segments with straight edges into one
' figure per layer, growing each layer by its distance, then recentres all layers on layer 0.
' Clone and the two offset functions read the layers Redraw leaves in PathGeo. Line2D is a
' separate helper for lines in Ax + By + C = 0 form and their intersections.
Imports System.Windows.Markup
Imports System.IO
Imports System.Windows.Media
Imports System.Windows
Imports System.Math

Partial Public Module CaricaESalva

    ''' <summary>
    ''' Writes Pel's template into dt (the "Template-PelID-" table) as CaricaCase reads it back:
    ''' the same columns for each TemplateCode, numbers as Str, Position and paths as XAML,
    ''' Distances joined by ";" (DBNull when there are none, which CaricaCase reads as an empty list).
    ''' </summary>
    Public Sub salvaCase(ByRef dt As DataTable, ByRef Pel As Object, ByVal PelID As Integer)
        ' OT and Pel are Object, so every member below is looked up at run time, and a template
        ' without a named property fails on that line.
        Dim OT As Object = Pel.ObjTemplate
        Dim code As String = Pel.TemplateCode
        ' Columns are collected first and the row is filled after; the two Select Case blocks must
        ' name the same codes, or a value is written to a column that was never added.
        Dim cols As New List(Of String)
        cols.AddRange({"PelID", "width", "height", "position"})
        ' nP is the count of generic numeric parameters P1..Pn; it stays 0 for codes that use
        ' named columns and for codes not listed.
        Dim nP As Integer = 0
        Select Case code
            Case "S001", "S002", "S003", "S004", "S005", "S006", "S007", "S008", "S009", "S010", "S011", "S999", "S998"
                cols.Add("LargeVG")
            Case "C000", "P014", "P015"
                ' Each corner gets a code, a layer count and ten parameters, so 4 × 12 = 48
                ' columns are added.
                For c As Integer = 1 To 4
                    cols.Add("C" & c & "Code")
                    cols.Add("C" & c & "Layer")
                    For k As Integer = 1 To 10
                        cols.Add("C" & c & "P" & k)
                    Next
                Next
            Case "X004", "X005", "X009", "X012", "X027"
                nP = 1
            Case "X013", "X014", "X015", "X016", "X017", "X018", "X019", "X020", "X021", "X022", "X026", "M008", "M009"
                nP = 2
            Case "X001", "X002", "X003", "X006", "X007", "X008", "X010", "X011", "X023", "M001", "M002", "M003", "M020"
                nP = 3
            Case "M004", "M013", "M014"
                nP = 4
            Case "M005", "M012", "X024"
                nP = 5
            Case "M015", "M016", "M017", "M019"
                nP = 6
            Case "M006", "M007", "M010", "M011"
                nP = 7
            Case "X025", "M018"
                nP = 8
            Case "M021"
                nP = 9
            Case "F000"
                ' F000 adds P1 and P2 itself while nP stays 0, so the loop below does not add them
                ' a second time.
                cols.AddRange({"P1", "P2", "OriginalCornerPath", "ActualCornerPath"})
            Case "Testo"
                cols.AddRange({"DimensioneFont", "InitialHeight", "InitialWidth", "NomeFont", "Testo", "InternalMode", "FontFamily"})
            Case "V000"
                cols.AddRange({"InitialHeight", "InitialWidth", "LargeVG"})
        End Select
        ' Example: X013 sets nP = 2, which adds P1 and P2.
        For k As Integer = 1 To nP
            cols.Add("P" & k)
        Next
        ' Distances is added for every code, unknown codes included.
        cols.Add("Distances")

        For Each c As String In cols
            ' Existing columns are kept as they are; columns made by Columns.Add(name) hold
            ' strings, so integers and booleans written below are stored as text.
            If Not dt.Columns.Contains(c) Then dt.Columns.Add(c)
        Next
        ' Only row 0 is used. If the table already has rows, row 0 is overwritten and the others
        ' are left alone.
        If dt.Rows.Count = 0 Then dt.Rows.Add()
        Dim r As DataRow = dt.Rows(0)

        r("PelID") = PelID
        ' Str always writes '.' as the decimal separator and puts a leading space before
        ' non-negative numbers, e.g. Str(12.5) gives " 12.5".
        r("width") = Str(OT.Width)
        r("height") = Str(OT.Height)
        r("position") = XamlWriter.Save(OT.Position)
        If OT.Distances Is Nothing OrElse OT.Distances.Count = 0 Then
            r("Distances") = DBNull.Value
        Else
            ' Trim drops the space Str adds. Example: {5, 10.5} is stored as "5;10.5". The cast
            ' needs a List(Of Double).
            r("Distances") = String.Join(";", CType(OT.Distances, List(Of Double)).ConvertAll(Of String)(Function(d) Str(d).Trim).ToArray)
        End If
        For k As Integer = 1 To nP
            ' CallByName reads P1, P2, … by name, so the template must expose one property for
            ' each index up to nP.
            r("P" & k) = Str(CallByName(OT, "P" & k, CallType.Get))
        Next
        Select Case code
            Case "S001", "S002", "S003", "S004", "S005", "S006", "S007", "S008", "S009", "S010", "S011", "S999", "S998"
                r("LargeVG") = OT.LargeVG
            Case "C000", "P014", "P015"
                ' Every corner property must hold a C999 or Nothing for this array to be built.
                Dim corners() As C999 = {OT.C1, OT.C2, OT.C3, OT.C4}
                For c As Integer = 1 To 4
                    Dim cn As C999 = corners(c - 1)
                    If cn Is Nothing Then
                        ' An absent corner is written as code "0", layer 0 and ten zero
                        ' parameters.
                        r("C" & c & "Code") = "0"
                        r("C" & c & "Layer") = 0
                        For k As Integer = 1 To 10
                            r("C" & c & "P" & k) = 0
                        Next
                    Else
                        r("C" & c & "Code") = cn.CornerCode
                        r("C" & c & "Layer") = cn.Layers
                        For k As Integer = 1 To 10
                            ' A present corner's ten parameters are read by name the same way as
                            ' the template's P1..Pn.
                            r("C" & c & "P" & k) = Str(CallByName(cn, "P" & k, CallType.Get))
                        Next
                    End If
                Next
            Case "F000"
                r("P1") = Str(OT.P1)
                r("P2") = Str(OT.P2)
                r("OriginalCornerPath") = XamlWriter.Save(OT.OriginalCornerPath)
                r("ActualCornerPath") = XamlWriter.Save(OT.ActualCornerPath)
            Case "Testo"
                r("DimensioneFont") = OT.DimensioneFont
                r("InitialHeight") = Str(OT.InitialHeight)
                r("InitialWidth") = Str(OT.InitialWidth)
                r("NomeFont") = OT.NomeFont
                ' The Testo column takes the value of OT.fv.
                r("Testo") = OT.fv
                r("InternalMode") = OT.InternalMode
                r("FontFamily") = OT.FontFamily
            Case "V000"
                r("InitialHeight") = Str(OT.InitialHeight)
                r("InitialWidth") = Str(OT.InitialWidth)
                r("LargeVG") = OT.LargeVG
        End Select
    End Sub

End Module

#Region "Classes"
#Region "Settings"
''' <summary>
''' Reads the first row of the "Settings" table in the XML file once, when constructed; the fields
''' are not reread afterward.
''' </summary>
Public Class PartialSetting
    Public pathV As String
    Public Language As String
    Public UM As String
    Public ConvertFactor As Double
    Public FormatString As String
    Sub New(ByRef path As String)
        pathV = path

        Dim ds As New DataSet

        ' ReadXml throws if the file cannot be read, and the lines below need a "Settings" table
        ' with at least one row.
        ds.ReadXml(path)
        Language = ds.Tables("Settings").Rows(0)("Language")
        UM = ds.Tables("Settings").Rows(0)("UM")
        ' Val reads the leading numeric part with '.' as the decimal separator and gives 0 when
        ' there is none.
        ConvertFactor = Val(ds.Tables("Settings").Rows(0)("ConvertFactor"))
        FormatString = ds.Tables("Settings").Rows(0)("FormatString")
    End Sub


End Class

#End Region
#Region "Pezzo"
''' <summary>
''' Holds a rectangular piece: its base width and height, up to four corners, and one closed
''' PathGeometry per layer in PathGeo, where index 0 is the smallest layer.
''' </summary>
<Serializable()>
Public Class C000


    Private _width As Double
    Private _height As Double
    Private _Position As Point
    ''' <summary>
    ''' Redraw clears and refills this list; it is empty until Redraw runs.
    ''' </summary>
    Private _PathGeo As List(Of PathGeometry) = New List(Of PathGeometry)
    Private _Distances As List(Of Double) = New List(Of Double)
    Private _C1 As C999
    Private _C2 As C999
    Private _C3 As C999
    Private _C4 As C999
    Private _WithParameters As Boolean = True
    Private _Cuttable As Boolean = True
    Private _LargeVG As Boolean = False
    ''' <summary>
    ''' Recomputed by each Redraw: true when any present corner has a non-zero Sporgenza.
    ''' </summary>
    Private _UseSeXSeY As Boolean = False

    ''' <summary>
    ''' Redraw asks C1 for its "TR" geometry, so C1 is the top-right corner; C2 is "BR", C3 "BL" and
    ''' C4 "TL".
    ''' </summary>
    Public Property C1 As C999
        Get
            Return _C1
        End Get
        Set(value As C999)
            _C1 = value
        End Set
    End Property

    Public Property C2 As C999
        Get
            Return _C2
        End Get
        Set(value As C999)
            _C2 = value
        End Set
    End Property

    Public Property C3 As C999
        Get
            Return _C3
        End Get
        Set(value As C999)
            _C3 = value
        End Set
    End Property

    Public Property C4 As C999
        Get
            Return _C4
        End Get
        Set(value As C999)
            _C4 = value
        End Set
    End Property

    Public Property WithParameters As Boolean
        Get
            Return _WithParameters
        End Get
        Set(value As Boolean)
            _WithParameters = value
        End Set
    End Property

    Public Property Cuttable As Boolean
        Get
            Return _Cuttable
        End Get
        Set(value As Boolean)
            _Cuttable = value
        End Set
    End Property
    Public Property LargeVG As Boolean
        Get
            Return _LargeVG
        End Get
        Set(value As Boolean)
            _LargeVG = value
        End Set
    End Property
    Public Property UseSeXSeY As Boolean
        Get
            Return _UseSeXSeY
        End Get
        Set(value As Boolean)
            _UseSeXSeY = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves PathGeo empty. clone and OffsetGlobalInternalSize index PathGeo, so Redraw must run
    ''' before they are called.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Corners are cloned before storing. Redraw writes Layers and Distances on the stored corners,
    ''' so those writes go to the clones and not to the arguments.
    ''' </summary>
    Sub New(ByVal W As Double,
            ByVal H As Double,
            ByVal NLayer As Integer,
            ByVal Distances As List(Of Double),
            ByVal co1 As C999,
            ByVal co2 As C999,
            ByVal co3 As C999,
            ByVal co4 As C999)
        _width = W
        _height = H
        If co1 IsNot Nothing Then
            C1 = co1.Clone
        End If
        If co2 IsNot Nothing Then
            C2 = co2.Clone
        End If
        If co3 IsNot Nothing Then
            C3 = co3.Clone
        End If
        If co4 IsNot Nothing Then
            C4 = co4.Clone
        End If
        Call Redraw(W, H, NLayer, Distances)

    End Sub

    ''' <summary>
    ''' Same as the constructor above, except the origin Ox, Oy is passed on to Redraw.
    ''' </summary>
    Sub New(ByVal W As Double,
            ByVal H As Double,
            ByVal NLayer As Integer,
            ByVal Distances As List(Of Double),
            ByVal Ox As Double,
            ByVal Oy As Double,
            ByVal co1 As C999,
            ByVal co2 As C999,
            ByVal co3 As C999,
            ByVal co4 As C999)
        _width = W
        _height = H
        If co1 IsNot Nothing Then
            C1 = co1.Clone
        End If
        If co2 IsNot Nothing Then
            C2 = co2.Clone
        End If
        If co3 IsNot Nothing Then
            C3 = co3.Clone
        End If
        If co4 IsNot Nothing Then
            C4 = co4.Clone
        End If
        Call Redraw(W, H, NLayer, Distances, Ox, Oy)

    End Sub

    Public Property Width() As Double
        Get
            Return _width
        End Get
        Set(ByVal value As Double)
            _width = value
        End Set
    End Property

    Public Property Height() As Double
        Get
            Return _height
        End Get
        Set(ByVal value As Double)
            _height = value
        End Set
    End Property

    Public Property Position As Point
        Get
            Return _Position
        End Get
        Set(ByVal value As Point)
            _Position = value
        End Set
    End Property

    Public Property PathGeo() As List(Of PathGeometry)
        Get
            Return _PathGeo
        End Get
        Set(ByVal value As List(Of PathGeometry))
            _PathGeo = value
        End Set
    End Property

    Public Property Distances As List(Of Double)
        Get
            Return _Distances
        End Get
        Set(value As List(Of Double))
            _Distances = value
        End Set
    End Property

    ''' <summary>
    ''' For each layer, builds one figure: each present corner's segments, joined by straight edges
    ''' sized so that the layer spans W + 2·roffset by H + 2·roffset. It then moves every layer so
    ''' all are centred on layer 0 and the whole set starts at (Ox, Oy).
    ''' </summary>
    Sub Redraw(ByVal W As Double,
               ByVal H As Double,
               ByVal NLayer As Integer,
               ByVal DistancesVal As List(Of Double),
               Optional ByVal Ox As Double = 0,
               Optional ByVal Oy As Double = 0)
        ' CreaPathSettings runs before pathsettings is read, and the settings file is read again
        ' on every Redraw.
        Call CreaPathSettings()

        Dim ds As String = String.Concat(pathsettings, "\settings\settings.xml")
        Dim pset As PartialSetting = New PartialSetting(ds)
        _width = W
        _height = H

        ' roffset is the sum of DistancesVal(0..i-1), so layer i grows by twice that amount in
        ' each direction.
        Dim roffset As Double = 0

        Dim sTR As Size = New Size(0, 0)
        Dim sBR As Size = New Size(0, 0)
        Dim sBL As Size = New Size(0, 0)
        Dim sTL As Size = New Size(0, 0)
        PathGeo.Clear()
        ' With NLayer = 0 no geometry is built, the recentring loop does not run, and Position
        ' keeps its old value.
        For i As Integer = 0 To NLayer - 1
            Dim tr As PathGeometry
            If C1 IsNot Nothing Then
                C1.Layers = NLayer
                C1.Distances = DistancesVal
                ' The corner's GetGeometries list must have at least NLayer entries, or index i
                ' fails.
                tr = C1.GetGeometries("TR")(i)
                sTR = C1.Sporgenza
            End If
            Dim br As PathGeometry
            If C2 IsNot Nothing Then
                C2.Layers = NLayer
                C2.Distances = DistancesVal
                br = C2.GetGeometries("BR")(i)
                sBR = C2.Sporgenza

            End If
            Dim bl As PathGeometry
            If C3 IsNot Nothing Then
                C3.Layers = NLayer
                C3.Distances = DistancesVal
                bl = C3.GetGeometries("BL")(i)
                sBL = C3.Sporgenza
            End If
            Dim tl As PathGeometry
            If C4 IsNot Nothing Then
                C4.Layers = NLayer
                C4.Distances = DistancesVal
                tl = C4.GetGeometries("TL")(i)
                sTL = C4.Sporgenza
            End If

            ' Set on every layer, so the value left after the loop comes from the last layer.
            If sTR.Width <> 0 Or sTR.Height <> 0 Or
                sBR.Width <> 0 Or sBR.Height <> 0 Or
                sBL.Width <> 0 Or sBL.Height <> 0 Or
                sTL.Width <> 0 Or sTL.Height <> 0 Then
                UseSeXSeY = True
            Else
                UseSeXSeY = False
            End If
            Dim pc As PathFigure = New PathFigure
            Dim lastX As Double
            Dim lastY As Double
            If C1 IsNot Nothing Then
                ' The figure starts at the TR corner's own start point. Without a top-right corner
                ' it starts at (0, 0).
                pc.StartPoint = tr.Figures(0).StartPoint
                For Each li As LineSegment In tr.Figures(0).Segments
                    pc.Segments.Add(li.Clone)
                Next
            Else
                pc.StartPoint = New Point(0, 0)
                lastY = 0
                lastX = 0
            End If
            Dim lasth As Double
            If C2 IsNot Nothing Then
                If C1 IsNot Nothing Then
                    ' The right edge is the layer height minus the part of each adjacent corner
                    ' that lies inside the edge (bounds minus overhang), plus both corners' start
                    ' offsets. Example: H = 100, roffset 0, both corners 10 high with no overhang
                    ' or offset, gives lasth = 80.
                    lasth = (H + 2 * roffset - (tr.Bounds.Height - sTR.Height) -
                                                              (br.Bounds.Height - sBR.Height)) +
                                                              C1.OffsetBoundsStartPoint.Height +
                                                              C2.OffsetBoundsStartPoint.Height
                    ' The current point is read from the last segment added. Corner segments must
                    ' all be LineSegment, or the For Each casts fail.
                    lastY = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.Y

                    lastX = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.X
                Else
                    lasth = (H + 2 * roffset - (br.Bounds.Height - sBR.Height)) + C2.OffsetBoundsStartPoint.Height
                End If

                pc.Segments.Add(New LineSegment(New Point(lastX, lastY - lasth), True))
                lastY = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.Y

                lastX = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.X

                ' Every BR segment is shifted by the vector from BR's start point to the current
                ' point, so the corner continues the edge without a gap.
                Dim startAtZero As Point = New Point(br.Figures(0).StartPoint.X,
                                                     br.Figures(0).StartPoint.Y)
                For Each li As LineSegment In br.Figures(0).Segments

                    Dim tmplin As LineSegment = li.Clone
                    tmplin.Point = Point.Add(tmplin.Point, New Vector(lastX - startAtZero.X, lastY - startAtZero.Y))
                    pc.Segments.Add(tmplin)


                Next
            Else
                If tr IsNot Nothing Then
                    lasth = (H + 2 * roffset - (tr.Bounds.Height - sTR.Height)) + C1.OffsetBoundsStartPoint.Height
                Else
                    lasth = H + 2 * roffset
                End If
                ' Without C1 the figure has no segments yet, so lastX and lastY keep the zeros set
                ' above.
                If pc.Segments.Count > 0 Then
                    lastY = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.Y
                    lastX = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.X
                End If
                pc.Segments.Add(New LineSegment(New Point(lastX, lastY - lasth), True))
            End If
            Dim lastw As Double
            If C3 IsNot Nothing Then
                If C2 IsNot Nothing Then
                    ' The bottom edge follows the same rule as the right edge, using widths and
                    ' moving left (−X) by lastw.
                    lastw = (W + 2 * roffset - (br.Bounds.Width - sBR.Width) -
                                                              (bl.Bounds.Width - sBL.Width)) +
                                                              C2.OffsetBoundsStartPoint.Width +
                                                              C3.OffsetBoundsStartPoint.Width
                Else
                    lastw = (W + 2 * roffset - (bl.Bounds.Width - sBL.Width)) + C3.OffsetBoundsStartPoint.Width
                End If
                lastY = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.Y
                lastX = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.X

                pc.Segments.Add(New LineSegment(New Point(lastX - lastw, lastY), True))

                lastY = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.Y
                lastX = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.X


                Dim startAtZero As Point = New Point(bl.Figures(0).StartPoint.X,
                                                     bl.Figures(0).StartPoint.Y)


                For Each li As LineSegment In bl.Figures(0).Segments

                    Dim tmplin As LineSegment = li.Clone
                    tmplin.Point = Point.Add(tmplin.Point, New Vector(lastX - startAtZero.X, lastY - startAtZero.Y))
                    pc.Segments.Add(tmplin)

                Next

            Else
                If C2 IsNot Nothing Then
                    lastw = (W + 2 * roffset - (br.Bounds.Width - sBR.Width)) + C2.OffsetBoundsStartPoint.Width
                Else
                    lastw = W + 2 * roffset
                End If
                lastY = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.Y
                lastX = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.X
                pc.Segments.Add(New LineSegment(New Point(lastX - lastw, lastY), True))
            End If
            Dim lastk As Double
            If C4 IsNot Nothing Then
                If C3 IsNot Nothing Then
                    ' The left edge follows the same rule again, moving by +lastk in Y; the TL
                    ' segments are then shifted onto its end.
                    lastk = (H + 2 * roffset - (bl.Bounds.Height - sBL.Height) -
                                                              (tl.Bounds.Height - sTL.Height)) +
                                                              C3.OffsetBoundsStartPoint.Height +
                                                              C4.OffsetBoundsStartPoint.Height
                Else
                    lastk = (H + 2 * roffset - (tl.Bounds.Height - sTL.Height)) + C4.OffsetBoundsStartPoint.Height
                End If
                lastY = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.Y
                lastX = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.X

                pc.Segments.Add(New LineSegment(New Point(lastX, lastY + lastk), True))

                lastY = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.Y
                lastX = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.X

                Dim startAtZero As Point = New Point(tl.Figures(0).StartPoint.X,
                                                     tl.Figures(0).StartPoint.Y)


                For Each li As LineSegment In tl.Figures(0).Segments

                    Dim tmplin As LineSegment = li.Clone
                    tmplin.Point = Point.Add(tmplin.Point, New Vector(lastX - startAtZero.X, lastY - startAtZero.Y))
                    pc.Segments.Add(tmplin)

                Next
            Else
                If C3 IsNot Nothing Then
                    lastk = (H + 2 * roffset - (bl.Bounds.Height - sBL.Height)) + C3.OffsetBoundsStartPoint.Height
                Else
                    lastk = H + 2 * roffset
                End If
                lastY = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.Y
                lastX = CType(pc.Segments(pc.Segments.Count - 1), LineSegment).Point.X
                pc.Segments.Add(New LineSegment(New Point(lastX, lastY + lastk), True))
            End If

            ' Closes the figure back to its start point.
            pc.Segments.Add(New LineSegment(New Point(pc.StartPoint.X, pc.StartPoint.Y), True))
            ' When DistancesVal has fewer entries than layers, or is Nothing, the error is
            ' swallowed and roffset stops growing, so later layers reuse the last offset.
            Try
                roffset += DistancesVal(i)
            Catch ex As Exception

            End Try


            Dim tmpg As PathGeometry = New PathGeometry
            tmpg.Figures.Add(pc)
            PathGeo.Add(tmpg)
        Next i

        ' Runs from the outermost layer down and moves layer 0 last, so every earlier step
        ' compares against layer 0 before it is moved.
        For i = NLayer - 1 To 0 Step -1
            Dim newx, newy As Double
            ' Example: Ox 0, layer 0 width 100, layer 2 width 130 gives newx = −15. FormatString
            ' from the settings file sets the rounding.
            newx = CDbl(Format(Ox + (PathGeo(0).Bounds.Width - PathGeo(i).Bounds.Width) / 2, pset.FormatString))
            newy = CDbl(Format(Oy + (PathGeo(0).Bounds.Height - PathGeo(i).Bounds.Height) / 2, pset.FormatString))
            PathGeo(i) = TrasformGeo.MoveToXY(PathGeo(i), newx, newy)
            If i = NLayer - 1 Then
                ' Position is the origin of the outermost layer.
                _Position = New Point(newx, newy)
            End If
        Next
        ' Stores the caller's list itself, the same list the corners received.
        _Distances = DistancesVal
    End Sub

    ''' <summary>
    ''' Copies the corners, flags, size and distances, then rebuilds the layers with Redraw.
    ''' UseSeXSeY is not copied because Redraw recomputes it.
    ''' </summary>
    Function clone() As C000
        Dim ctmp As New C000
        If C1 IsNot Nothing Then
            ctmp.C1 = C1.Clone
        End If

        If C2 IsNot Nothing Then
            ctmp.C2 = C2.Clone
        End If
        If C3 IsNot Nothing Then
            ctmp.C3 = C3.Clone
        End If
        If C4 IsNot Nothing Then
            ctmp.C4 = C4.Clone
        End If
        ctmp.WithParameters = Me.WithParameters
        ctmp.Cuttable = Me.Cuttable
        ctmp.LargeVG = Me.LargeVG
        ctmp.Width = Me.Width
        ctmp.Height = Me.Height
        ctmp.Position = Me.Position
        ' Clears the lists created by the new instance before copying into them.
        ctmp.PathGeo.Clear()
        ctmp.Distances.Clear()
        Dim offset As Double
        For Each ds As Double In Me.Distances
            ctmp.Distances.Add(ds)
        Next
        ' Sums the first min(layers − 1, distances) entries. Example: 3 layers and 4 distances sum
        ' only the first 2.
        For i As Integer = 0 To Math.Min(PathGeo.Count - 1, Me.Distances.Count) - 1
            offset += Me.Distances(i)
        Next

        ' Redraw subtracts half the growth of the outer layer from Ox, Oy. Adding back the
        ' distances the drawn layers used (all but the last layer's) restores the same origin
        ' when each layer grows by twice its distance.
        ' Example: three layers, Position -15, distances {5,10}: Ox = 0, giving -15 again.
        Call ctmp.Redraw(Width, Height, PathGeo.Count, ctmp.Distances, Position.X + offset, Position.Y + offset)
        Return ctmp
    End Function

    ''' <summary>
    ''' Returns how much larger the outermost layer is than the innermost, plus the corner overhangs
    ''' on each side, rounded to three decimals. PathGeo must hold at least one layer.
    ''' </summary>
    Function OffsetGlobalInternalSize() As Size
        Dim oh, ow As Double
        Dim size_1, Size_2, Size_3, Size_4 As Size
        size_1 = New Size(0, 0)
        Size_2 = New Size(0, 0)
        Size_3 = New Size(0, 0)
        Size_4 = New Size(0, 0)
        If C1 IsNot Nothing Then
            size_1 = C1.Sporgenza
        End If
        If C2 IsNot Nothing Then
            Size_2 = C2.Sporgenza
        End If
        If C3 IsNot Nothing Then
            Size_3 = C3.Sporgenza
        End If
        If C4 IsNot Nothing Then
            Size_4 = C4.Sporgenza
        End If
        ' Height adds the larger overhang of the two top corners (C1, C4) to the larger of the two
        ' bottom ones (C2, C3); width does the same with the left pair (C3, C4) and the right pair
        ' (C1, C2). Example: widths 100 and 130, C3 width 3, C1 width 2, gives 30 + 5 = 35.
        oh = Max(size_1.Height, Size_4.Height) +
             Max(Size_3.Height, Size_2.Height)
        ow = Max(Size_3.Width, Size_4.Width) +
             Max(size_1.Width, Size_2.Width)
        Return New Size(CDbl(Format(Abs(PathGeo(0).Bounds.Width - PathGeo(PathGeo.Count - 1).Bounds.Width) + ow, "0.000")),
                        CDbl(Format(Abs(PathGeo(0).Bounds.Height - PathGeo(PathGeo.Count - 1).Bounds.Height) + oh, "0.000")))
    End Function

    ''' <summary>
    ''' Returns the larger overhang of the two left corners (C3, C4) on each axis, or zero when both
    ''' are absent.
    ''' </summary>
    Function OffsetOriginPosition() As Size
        Dim size As Size
        If C3 Is Nothing And C4 Is Nothing Then
            size = New Size(0, 0)
        Else
            Dim size_3 As Size = New Size(0, 0)
            Dim size_4 As Size = New Size(0, 0)
            If C3 IsNot Nothing Then
                size_3 = C3.Sporgenza
            End If
            If C4 IsNot Nothing Then
                size_4 = C4.Sporgenza
            End If
            size = New Size(CDbl(Format(Max(size_3.Width, size_4.Width), "0.000")),
                            CDbl(Format(Max(size_3.Height, size_4.Height), "0.000")))
        End If

        Return size

    End Function

End Class
#End Region
#End Region

Namespace Petzold.Shapes
#Region "Graphics"
#Region "Line"
    ' Structure for a 2D line expressed in Ax + By + C = 0
    Public Structure Line2D
        Sub New(ByVal a__1 As Double, ByVal b__2 As Double, ByVal c__3 As Double)
            ' Zeros all three fields, chained through InlineAssignHelper, before the properties
            ' set the real coefficients.
            m_a = InlineAssignHelper(m_b, InlineAssignHelper(m_c, 0))
            A = a__1
            B = b__2
            C = c__3
        End Sub
        ''' <summary>
        ''' Both points satisfy the equation. Example: (0,0) and (1,1) give A = −1, B = 1, C = 0,
        ''' that is −x + y = 0.
        ''' </summary>
        Sub New(ByVal pt1 As Point, ByVal pt2 As Point)
            m_a = InlineAssignHelper(m_b, InlineAssignHelper(m_c, 0))
            A = pt1.Y - pt2.Y
            B = pt2.X - pt1.X
            C = pt1.X * pt2.Y - pt2.X * pt1.Y
        End Sub
        ''' <summary>
        ''' Moves the line by the vector: a point p on the old line becomes p + vect on the new one.
        ''' Example: y = 0 shifted by (0, 2) gives (0, 1, −2), that is y − 2 = 0.
        ''' </summary>
        Public Shared Operator +(ByVal line As Line2D, ByVal vect As Vector) As Line2D
            Return New Line2D(line.A, line.B, line.C - line.A * vect.X - line.B * vect.Y)
        End Operator
        ''' <summary>
        ''' Intersection by Cramer's rule. Example: x = 1 (1, 0, −1) and y = 2 (0, 1, −2) give denom
        ''' 1 and the point (1, 2). Parallel lines give denom 0, so the coordinates come out
        ''' infinite or NaN.
        ''' </summary>
        Public Shared Operator *(ByVal line1 As Line2D, ByVal line2 As Line2D) As Point
            Dim denom As Double = line1.A * line2.B - line2.A * line1.B
            Return New Point((line1.B * line2.C - line2.B * line1.C) / denom, (line2.A * line1.C - line1.A * line2.C) / denom)
        End Operator
        Private m_a, m_b, m_c As Double
        Public Property A() As Double
            Get
                Return m_a
            End Get
            Set(ByVal value As Double)
                m_a = value
            End Set
        End Property
        Public Property B() As Double
            Get
                Return m_b
            End Get
            Set(ByVal value As Double)
                m_b = value
            End Set
        End Property
        Public Property C() As Double
            Get
                Return m_c
            End Get
            Set(ByVal value As Double)
                m_c = value
            End Set
        End Property
        Public Overrides Function ToString() As String
            ' Signs are not folded in, so negative coefficients print as "+ -".
            Return String.Format("{0}x + {1}y + {2}", Me.A, Me.B, Me.C)
        End Function
        ''' <summary>
        ''' Assigns the value to target and returns it, which lets the constructors chain three
        ''' assignments on one line.
        ''' </summary>
        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
            target = value
            Return value
        End Function
    End Structure
#End Region
#End Region

End Namespace
