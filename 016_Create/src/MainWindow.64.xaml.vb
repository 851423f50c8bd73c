' Imports a CF2 drawing into the window's pass elements. It flattens the main block and every
' called sub into polylines, groups them by cut type, and replaces the current pass elements with
' one drawn element per resulting polyline. LoadCF2 first collects segments and arcs into
' per-cut-type lists whose order matches ColorList. It applies each call's offset, rotation and
' scale to the called sub's geometry, then passes each group through UnioneTracciati. It then
' resets the material size from the main block's upper-right corner, maps each group's colour to a
' TypeOfCut and default tool, and draws its PassElement objects on CanvasPP before storing them in
' VariabiliGlobali.MyPassP.PassElements.
Imports System.Collections.Generic


Imports SC = SharpVectors.Converters
Imports SR = SharpVectors.Renderers
Imports SW = SharpVectors.Renderers.Wpf
Imports VB = Microsoft.VisualBasic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports VStudioClass
Imports System.Linq

Partial Public Class MainWindow
    Inherits Window

#Region "Shapes"
    ''' <summary>
    ''' Reads the file named by nomefile and rebuilds the canvas from it. All the work runs on the
    ''' UI thread, and the dispatcher is pumped between the heavy steps so the window can repaint.
    ''' </summary>
    Private Sub LoadCF2(ByVal nomefile As String)

        ' The wait cursor is set and the dispatcher pumped so it appears before the blocking load.
        ' Both return paths clear the override again.
        Mouse.OverrideCursor = Cursors.Wait
        DoEvents(Dispatcher)

        ' The CF2 object holds a Main block with its own segments, arcs and calls, plus a Subs
        ' list of named blocks that those calls refer to.
        Dim MyCF2 As New CF2(nomefile)
        Dim WArea As Double = MyCF2.Main.UR.X
        Dim HArea As Double = Math.Abs(MyCF2.Main.UR.Y)
        Dim idxColor As Integer
        ' lstTracciati is indexed by cut type: lstTracciati(j) holds every polyline whose CutType
        ' equals ColorList(j). Both lists grow together, so their indices stay aligned for the
        ' rest of the method, including the later mapping of ColorList(j) to a TypeOfCut.
        Dim lstTracciati As New List(Of List(Of List(Of Point)))
        Dim ColorList As New List(Of String)
        For k As Integer = 0 To MyCF2.Main.lstSegment.Count - 1
            ' IndexOf returns -1 for a cut type not yet seen, and then a new group is appended to
            ' both lists; otherwise the segment joins the existing group. For example, cut types
            ' A, B, A give ColorList {A, B}, with two polylines in the first group and one in the
            ' second.
            idxColor = ColorList.IndexOf(MyCF2.Main.lstSegment(k).CutType)
            If idxColor = -1 Then
                ColorList.Add(MyCF2.Main.lstSegment(k).CutType)
                Dim MyTracciato As New List(Of Point)
                ' Each straight segment becomes a two-point polyline, and the groups are only
                ' passed to UnioneTracciati after all segments, arcs and calls are collected.
                MyTracciato.Add(MyCF2.Main.lstSegment(k).StartPoint)
                MyTracciato.Add(MyCF2.Main.lstSegment(k).EndPoint)
                Dim TracciatiColore As New List(Of List(Of Point))
                TracciatiColore.Add(MyTracciato)
                lstTracciati.Add(TracciatiColore)
            Else
                Dim MyTracciato As New List(Of Point)
                MyTracciato.Add(MyCF2.Main.lstSegment(k).StartPoint)
                MyTracciato.Add(MyCF2.Main.lstSegment(k).EndPoint)
                lstTracciati(idxColor).Add(MyTracciato)
            End If
        Next
        ' Arcs of the main block are already stored as point lists, so each one is added to its
        ' group as a polyline with no offset or transform.
        For k As Integer = 0 To MyCF2.Main.lstArc.Count - 1
            idxColor = ColorList.IndexOf(MyCF2.Main.lstArc(k).CutType)
            If idxColor = -1 Then
                ColorList.Add(MyCF2.Main.lstArc(k).CutType)
                Dim TracciatiColore As New List(Of List(Of Point))
                TracciatiColore.Add(MyCF2.Main.lstArc(k).Points)
                lstTracciati.Add(TracciatiColore)
            Else
                Dim MyTracciato As New List(Of Point)
                lstTracciati(idxColor).Add(MyCF2.Main.lstArc(k).Points)
            End If
        Next
        'Aggiungo le chiamate
        For idxcall As Integer = 0 To MyCF2.Main.lstCall.Count - 1
            Dim MyName As String = MyCF2.Main.lstCall(idxcall).Name
            ' The called sub is matched by name where CompareTo returns zero; if several subs
            ' share that name, Find returns the first one.
            Dim MySub As CF2Sub = MyCF2.Subs.Find(Function(e) e.Name.CompareTo(MyName) = 0)
            ' The call offset is where the sub's origin lands. Every sub point is shifted by it,
            ' and it is also the pivot for the rotation and scaling below.
            Dim OffsetX As Double = MyCF2.Main.lstCall(idxcall).Offset.X
            Dim OffsetY As Double = MyCF2.Main.lstCall(idxcall).Offset.Y
            WArea = Math.Max(WArea, OffsetX + MyCF2.Main.UR.X)
            HArea = Math.Max(HArea, OffsetY + Math.Abs(MyCF2.Main.UR.Y))

            For k As Integer = 0 To MySub.lstSegment.Count - 1
                idxColor = ColorList.IndexOf(MySub.lstSegment(k).CutType)
                If idxColor = -1 Then
                    'Nuovo tratto
                    ColorList.Add(MySub.lstSegment(k).CutType)
                    Dim MyTracciato As New List(Of Point)
                    ' The geometry path is taken only when the call rotates or scales; otherwise
                    ' the points are just offset. The tests are exact, so a rotation of exactly
                    ' 0.0 and scales of exactly 1.0 skip the transforms.
                    If (MyCF2.Main.lstCall(idxcall).RotationAngle <> 0.0) Or
                        (MyCF2.Main.lstCall(idxcall).ScaleX <> 1.0) Or
                        (MyCF2.Main.lstCall(idxcall).ScaleY <> 1.0) Then

                        ' The offset segment is wrapped in a one-figure PathGeometry so the
                        ' library helpers can transform it, and the result is read back from
                        ' Figures(0).
                        Dim MyRotGeo As New PathGeometry
                        Dim MyfData As New PathFigure
                        MyfData.IsClosed = False
                        MyfData.StartPoint = New Point(MySub.lstSegment(k).StartPoint.X + OffsetX,
                                                       MySub.lstSegment(k).StartPoint.Y + OffsetY)
                        MyfData.Segments.Add(New LineSegment(New Point(MySub.lstSegment(k).EndPoint.X + OffsetX,
                                                                       MySub.lstSegment(k).EndPoint.Y + OffsetY),
                                                             False))
                        MyRotGeo.Figures.Add(MyfData)
                        ' Rotation is applied before scaling, both about the offset point.
                        ' Example: sub segment (0,0)-(10,0) with offset (100,50) becomes
                        ' (100,50)-(110,50); a RotateTransform of 90 about (100,50) maps (110,50)
                        ' to (100,60), and a ScaleX of 2 about the same centre would then map
                        ' (100,60) to itself, since its X equals the centre.
                        If MyCF2.Main.lstCall(idxcall).RotationAngle <> 0.0 Then
                            MyRotGeo = _0_WPFLibrary.TrasformGeo.RotateGeometry(MyRotGeo,
                                                    New RotateTransform(MyCF2.Main.lstCall(idxcall).RotationAngle,
                                                                        OffsetX,
                                                                        OffsetY))
                        End If
                        If (MyCF2.Main.lstCall(idxcall).ScaleX <> 1.0) Or
                        (MyCF2.Main.lstCall(idxcall).ScaleY <> 1.0) Then
                            MyRotGeo = _0_WPFLibrary.TrasformGeo.TrasformPathGeometry(MyRotGeo,
                                                New ScaleTransform(MyCF2.Main.lstCall(idxcall).ScaleX,
                                                                    MyCF2.Main.lstCall(idxcall).ScaleY,
                                                                    OffsetX,
                                                                    OffsetY))
                        End If
                        ' Reading back assumes the helpers return a geometry whose first figure
                        ' still holds a LineSegment after its start point; the CType fails on any
                        ' other segment type.
                        Dim MyP As New Point(MyRotGeo.Figures(0).StartPoint.X,
                                             MyRotGeo.Figures(0).StartPoint.Y)
                        MyTracciato.Add(MyP)
                        Dim MyP1 As New Point(CType(MyRotGeo.Figures(0).Segments(0), LineSegment).Point.X,
                                              CType(MyRotGeo.Figures(0).Segments(0), LineSegment).Point.Y)
                        MyTracciato.Add(MyP1)
                    Else
                        MyTracciato.Add(New Point(MySub.lstSegment(k).StartPoint.X + OffsetX,
                                                  MySub.lstSegment(k).StartPoint.Y + OffsetY))
                        MyTracciato.Add(New Point(MySub.lstSegment(k).EndPoint.X + OffsetX,
                                                  MySub.lstSegment(k).EndPoint.Y + OffsetY))
                    End If
                    Dim TracciatiColore As New List(Of List(Of Point))
                    TracciatiColore.Add(MyTracciato)
                    lstTracciati.Add(TracciatiColore)
                Else
                    ' Same offset and transform steps as the new-group branch above; only the
                    ' destination differs, since this polyline joins the existing group at
                    ' idxColor.
                    Dim MyTracciato As New List(Of Point)
                    If (MyCF2.Main.lstCall(idxcall).RotationAngle <> 0.0) Or
                        (MyCF2.Main.lstCall(idxcall).ScaleX <> 1.0) Or
                        (MyCF2.Main.lstCall(idxcall).ScaleY <> 1.0) Then
                        Dim MyRotGeo As New PathGeometry
                        Dim MyfData As New PathFigure
                        MyfData.IsClosed = False
                        MyfData.StartPoint = New Point(MySub.lstSegment(k).StartPoint.X + OffsetX,
                                                       MySub.lstSegment(k).StartPoint.Y + OffsetY)
                        MyfData.Segments.Add(New LineSegment(New Point(MySub.lstSegment(k).EndPoint.X + OffsetX,
                                                                       MySub.lstSegment(k).EndPoint.Y + OffsetY),
                                                             True))
                        MyRotGeo.Figures.Add(MyfData)
                        If MyCF2.Main.lstCall(idxcall).RotationAngle <> 0.0 Then
                            MyRotGeo = _0_WPFLibrary.TrasformGeo.RotateGeometry(MyRotGeo,
                                                    New RotateTransform(MyCF2.Main.lstCall(idxcall).RotationAngle,
                                                                        OffsetX,
                                                                        OffsetY))
                        End If
                        If (MyCF2.Main.lstCall(idxcall).ScaleX <> 1.0) Or
                            (MyCF2.Main.lstCall(idxcall).ScaleY <> 1.0) Then

                            MyRotGeo = _0_WPFLibrary.TrasformGeo.TrasformPathGeometry(MyRotGeo,
                                                        New ScaleTransform(MyCF2.Main.lstCall(idxcall).ScaleX,
                                                                            MyCF2.Main.lstCall(idxcall).ScaleY,
                                                                            OffsetX,
                                                                            OffsetY))

                        End If
                        Dim MyP As New Point(MyRotGeo.Figures(0).StartPoint.X,
                                             MyRotGeo.Figures(0).StartPoint.Y)
                        MyTracciato.Add(MyP)
                        Dim MyP1 As New Point(CType(MyRotGeo.Figures(0).Segments(0), LineSegment).Point.X,
                                              CType(MyRotGeo.Figures(0).Segments(0), LineSegment).Point.Y)
                        MyTracciato.Add(MyP1)
                    Else
                        MyTracciato.Add(New Point(MySub.lstSegment(k).StartPoint.X + OffsetX,
                                                  MySub.lstSegment(k).StartPoint.Y + OffsetY))
                        MyTracciato.Add(New Point(MySub.lstSegment(k).EndPoint.X + OffsetX,
                                                  MySub.lstSegment(k).EndPoint.Y + OffsetY))
                    End If
                    lstTracciati(idxColor).Add(MyTracciato)
                End If
            Next
            ' Sub arcs go through the same offset, rotate and scale steps, but every point after
            ' the first becomes its own LineSegment, so the whole arc is transformed as one
            ' figure.
            For k As Integer = 0 To MySub.lstArc.Count - 1
                idxColor = ColorList.IndexOf(MySub.lstArc(k).CutType)
                If idxColor = -1 Then
                    'Nuovo tratto
                    ColorList.Add(MySub.lstArc(k).CutType)
                    Dim MyTracciato As New List(Of Point)
                    If (MyCF2.Main.lstCall(idxcall).RotationAngle <> 0.0) Or
                        (MyCF2.Main.lstCall(idxcall).ScaleX <> 1.0) Or
                        (MyCF2.Main.lstCall(idxcall).ScaleY <> 1.0) Then
                        Dim MyRotGeo As New PathGeometry

                        Dim MyfData As New PathFigure
                        MyfData.IsClosed = False
                        ' Points(0) is read unconditionally, so each arc reaching this branch must
                        ' have at least one point.
                        MyfData.StartPoint = New Point(MySub.lstArc(k).Points(0).X + OffsetX,
                                                       MySub.lstArc(k).Points(0).Y + OffsetY)
                        For tokenPoints As Integer = 1 To MySub.lstArc(k).Points.Count - 1
                            MyfData.Segments.Add(New LineSegment(New Point(MySub.lstArc(k).Points(tokenPoints).X + OffsetX,
                                                                           MySub.lstArc(k).Points(tokenPoints).Y + OffsetY),
                                                                 True))
                        Next
                        MyRotGeo.Figures.Add(MyfData)
                        If MyCF2.Main.lstCall(idxcall).RotationAngle <> 0.0 Then
                            MyRotGeo = _0_WPFLibrary.TrasformGeo.RotateGeometry(MyRotGeo,
                                                    New RotateTransform(MyCF2.Main.lstCall(idxcall).RotationAngle,
                                                                        OffsetX,
                                                                        OffsetY))
                        End If
                        If (MyCF2.Main.lstCall(idxcall).ScaleX <> 1.0) Or
                        (MyCF2.Main.lstCall(idxcall).ScaleY <> 1.0) Then
                            MyRotGeo = _0_WPFLibrary.TrasformGeo.TrasformPathGeometry(MyRotGeo,
                                                            New ScaleTransform(MyCF2.Main.lstCall(idxcall).ScaleX,
                                                                               MyCF2.Main.lstCall(idxcall).ScaleY,
                                                                               OffsetX,
                                                                               OffsetY))
                        End If

                        ' The transformed points are collected in order: the figure's start point,
                        ' then the end point of each LineSegment, which gives the same point count
                        ' as the source arc.
                        Dim MyP As New Point(MyRotGeo.Figures(0).StartPoint.X,
                                             MyRotGeo.Figures(0).StartPoint.Y)
                        MyTracciato.Add(MyP)
                        For j As Integer = 0 To MyRotGeo.Figures(0).Segments.Count - 1
                            Dim MyP1 As New Point(CType(MyRotGeo.Figures(0).Segments(j), LineSegment).Point.X,
                                                      CType(MyRotGeo.Figures(0).Segments(j), LineSegment).Point.Y)
                            MyTracciato.Add(MyP1)
                        Next


                    Else
                        ' Without rotation or scale, each arc point is only shifted by the call
                        ' offset.
                        For tokenPoints As Integer = 0 To MySub.lstArc(k).Points.Count - 1
                            MyTracciato.Add(New Point(MySub.lstArc(k).Points(tokenPoints).X + OffsetX, MySub.lstArc(k).Points(tokenPoints).Y + OffsetY))
                        Next
                    End If
                    Dim TracciatiColore As New List(Of List(Of Point))
                    TracciatiColore.Add(MyTracciato)
                    lstTracciati.Add(TracciatiColore)
                Else
                    Dim MyTracciato As New List(Of Point)
                    If (MyCF2.Main.lstCall(idxcall).RotationAngle <> 0.0) Or
                        (MyCF2.Main.lstCall(idxcall).ScaleX <> 1.0) Or
                        (MyCF2.Main.lstCall(idxcall).ScaleY <> 1.0) Then
                        Dim MyRotGeo As New PathGeometry
                        Dim MyfData As New PathFigure
                        MyfData.IsClosed = False
                        MyfData.StartPoint = New Point(MySub.lstArc(k).Points(0).X + OffsetX,
                                                       MySub.lstArc(k).Points(0).Y + OffsetY)
                        For tokenPoints As Integer = 1 To MySub.lstArc(k).Points.Count - 1
                            MyfData.Segments.Add(New LineSegment(New Point(MySub.lstArc(k).Points(tokenPoints).X + OffsetX, MySub.lstArc(k).Points(tokenPoints).Y + OffsetY), True))
                        Next
                        MyRotGeo.Figures.Add(MyfData)
                        If MyCF2.Main.lstCall(idxcall).RotationAngle <> 0.0 Then
                            MyRotGeo = _0_WPFLibrary.TrasformGeo.RotateGeometry(MyRotGeo, New RotateTransform(MyCF2.Main.lstCall(idxcall).RotationAngle, OffsetX, OffsetY))
                        End If
                        If (MyCF2.Main.lstCall(idxcall).ScaleX <> 1.0) Or
                            (MyCF2.Main.lstCall(idxcall).ScaleY <> 1.0) Then
                            MyRotGeo = _0_WPFLibrary.TrasformGeo.TrasformPathGeometry(MyRotGeo, New ScaleTransform(MyCF2.Main.lstCall(idxcall).ScaleX, MyCF2.Main.lstCall(idxcall).ScaleY, OffsetX, OffsetY))
                        End If

                        Dim MyP As New Point(MyRotGeo.Figures(0).StartPoint.X,
                                             MyRotGeo.Figures(0).StartPoint.Y)
                        MyTracciato.Add(MyP)
                        For j As Integer = 0 To MyRotGeo.Figures(0).Segments.Count - 1
                            Dim MyP1 As New Point(CType(MyRotGeo.Figures(0).Segments(j), LineSegment).Point.X,
                                                      CType(MyRotGeo.Figures(0).Segments(j), LineSegment).Point.Y)
                            MyTracciato.Add(MyP1)
                        Next
                    Else
                        For tokenPoints As Integer = 0 To MySub.lstArc(k).Points.Count - 1
                            MyTracciato.Add(New Point(MySub.lstArc(k).Points(tokenPoints).X + OffsetX, MySub.lstArc(k).Points(tokenPoints).Y + OffsetY))
                        Next
                    End If
                    lstTracciati(idxColor).Add(MyTracciato)
                End If
            Next
        Next
        Dim lstTemp As List(Of List(Of List(Of Point)))
        lstTemp = New List(Of List(Of List(Of Point)))
        ' lstTemp(j) holds UnioneTracciati's result for group j, so it keeps the same index as
        ' ColorList(j); the drawing loop below reads each entry as a list of point lists.
        For i As Integer = 0 To lstTracciati.Count - 1
            lstTemp.Add(UnioneTracciati(lstTracciati(i)))
        Next
        ' The selection, the pass elements and the canvas children are all cleared before anything
        ' new is drawn, so the import replaces the existing layout rather than adding to it.
        DeselectAll()
        VariabiliGlobali.MyPassP.PassElements.Clear()
        CanvasPP.Children.Clear()
        ' Material size comes from the main block's upper-right corner plus ConvertUM for 30 mm on
        ' each axis. Y is taken as an absolute value because UR.Y may be negative.
        VariabiliGlobali.MyPassP.Width = MyCF2.Main.UR.X + FunzioniGeneriche.ConvertUM("mm", 30)
        VariabiliGlobali.MyPassP.Height = Math.Abs(MyCF2.Main.UR.Y) + FunzioniGeneriche.ConvertUM("mm", 30)
        ' The size text boxes are refreshed using the configured format string, and isBox is set
        ' before CalcolaCanvasSize runs with the new dimensions.
        updMatH.Text = Format(VariabiliGlobali.MyPassP.Height, VariabiliGlobali.VSettings.FormatString)
        updMatW.Text = Format(VariabiliGlobali.MyPassP.Width, VariabiliGlobali.VSettings.FormatString)
        VariabiliGlobali.MyPassP.isBox = True
        CalcolaCanvasSize()
        DoEvents(Dispatcher)
        Dim myGeoL As New List(Of PathGeometry)
        ' myLayers is created once, and the same list instance is passed to every PassElement,
        ' holding only the value from GetMaxLayer.
        Dim myLayers As New List(Of Short)
        Dim myTType As New List(Of EnumClass.TypeOfCut)
        Dim myToolL As New List(Of String)
        Dim LayerMax As Integer = FunzioniGeneriche.GetMaxLayer()
        myLayers.Add(CShort(LayerMax))
        ' j walks the groups in ColorList order. The group's CutType string is read as a hex
        ' colour and converted to a TypeOfCut.
        For j As Integer = 0 To lstTemp.Count - 1
            'cerco il colore
            Dim TypeOfConv As EnumClass.TypeOfCut = ConvertColorCodeInTypeOfCut(
                FunzioniGrafiche.Hex2RGB(ColorList(j)))
            ' An unmapped colour stops the import: the cursor is restored and the method returns.
            ' Elements from groups handled earlier stay on the canvas and in PassElements, and
            ' AggiornaInterfaccia is not called.
            If TypeOfConv = TypeOfCut.NONE Then
                Mouse.OverrideCursor = Nothing
                DoEvents(Dispatcher)
                Return
            End If
            ' The type and tool lists are rebuilt for each group and shared by every element of
            ' that group; the tool is the default for the group's cut type.
            myTType = New List(Of EnumClass.TypeOfCut)
            myTType.Add(TypeOfConv)
            myToolL = New List(Of String)
            myToolL.Add(GetToolDefaultPerTipoTaglio(TypeOfConv))
            ' IDX counts elements within the current group only and restarts at zero for each
            ' group.
            Dim IDX As Integer = 0
            For k As Integer = 0 To lstTemp(j).Count - 1
                IDX += 1
                ' Each polyline becomes one open figure: its first point is the start and each
                ' later point a stroked LineSegment, so a polyline needs at least one point.
                Dim myPathFig As New PathFigure
                myPathFig.IsClosed = False
                myPathFig.StartPoint = New Point(lstTemp(j)(k)(0).X, lstTemp(j)(k)(0).Y)
                For i As Integer = 1 To lstTemp(j)(k).Count - 1

                    Dim myLine As New LineSegment(New Point(lstTemp(j)(k)(i).X, lstTemp(j)(k)(i).Y), True)
                    myPathFig.Segments.Add(myLine)

                Next

                Dim myPathGeometry As New PathGeometry
                myPathGeometry.Figures.Add(myPathFig)

                ' A fresh geometry list is made for each element, so each PassElement wraps
                ' exactly one PathGeometry in its V000 group.
                myGeoL = New List(Of PathGeometry)
                myGeoL.Add(myPathGeometry)
                Dim myGeoGroup As _0_WPFLibrary.V000 = New _0_WPFLibrary.V000(myGeoL)
                Dim myPassElement As New PassElement(myGeoGroup, myLayers, myTType, myToolL)
                ' Each element is drawn onto CanvasPP using the material size and the ShowPelLabel
                ' setting before it is added to PassElements.
                myPassElement.Draw(CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height, VariabiliGlobali.VSettings.ShowPelLabel,
                                   True)

                VariabiliGlobali.MyPassP.PassElements.Add(myPassElement)

                ' The dispatcher is pumped after every tenth element of a group, for example after
                ' elements 10, 20 and 30 of a 35-element group, so the canvas updates during long
                ' imports.
                If IDX Mod 10 = 0 Then
                    DoEvents(Dispatcher)
                End If
            Next
        Next
        DoEvents(Dispatcher)
        ' AggiornaInterfaccia runs only when every group has been mapped and drawn, after the
        ' final pump and before the cursor is cleared.
        AggiornaInterfaccia()
        Mouse.OverrideCursor = Nothing
        DoEvents(Dispatcher)
        Exit Sub
    End Sub

#End Region
End Class
