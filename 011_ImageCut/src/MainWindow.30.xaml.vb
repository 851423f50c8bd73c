' Imports a CF2 cutting drawing onto the pass canvas, and keeps a named-pipe listener running for
' the camera. LoadCF2 works in three stages. It groups every main-body segment, arc and
' sub-routine call by cut colour code, turning each into a list of points. It then clears the
' current pass and sizes it from the drawing's upper-right corner. Finally it builds one
' PassElement per polyline on CanvasPP, with cut type and default tool taken from the group's
' colour. DoWorkCompletedCam re-arms the bwCam worker each time a pipe session ends.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Interop
Imports System.Runtime.InteropServices

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "DLL Import"

#End Region

#Region "Property"

#End Region

#Region "Sub Private generica"


    ''' <summary>
    ''' Runs as the RunWorkerCompleted handler of bwCam, so each finished pipe session handles its
    ''' data and then starts the next listen, which calls back here when it completes.
    ''' </summary>
    Private Sub DoWorkCompletedCam()
        ' The received data is handled before the worker is disposed and replaced, so this runs
        ' once for every completed session.
        RecivedFromPipeServer()
        bwCam.Dispose()

        ' Both handlers are wired onto a new worker, so DoWork again runs CreateNamedPipeServerCAM
        ' and completion re-enters this method, keeping the listen cycle going.
        bwCam = New BackgroundWorker
        AddHandler bwCam.DoWork, AddressOf CreateNamedPipeServerCAM
        AddHandler bwCam.RunWorkerCompleted, AddressOf DoWorkCompletedCam
        bwCam.RunWorkerAsync()

    End Sub

#End Region

    ''' <summary>
    ''' Shows the wait cursor while it works and replaces the whole pass content with the file's
    ''' geometry, so anything already on CanvasPP and in MyPassP.PassElements is lost.
    ''' </summary>
    Private Sub LoadCF2(ByVal nomefile As String)
        ' DoEvents lets the dispatcher repaint, so the wait cursor is visible before the file is
        ' parsed.
        Mouse.OverrideCursor = Cursors.Wait
        DoEvents(Me.Dispatcher)

        'Creazione oggetto ImportCF2
        Dim myCF2 As New VStudioClass.CF2(nomefile)

        ' lstNewFigure and lstColorCode are parallel: group k in lstNewFigure holds every polyline
        ' whose CutType equals lstColorCode(k), and each polyline is a list of points.
        Dim lstNewFigure As New List(Of List(Of List(Of Point)))
        Dim lstColorCode As New List(Of String)
        Dim indexColor As Int32

        'raggruppamento elementi diviso in tipi di taglio
        For i = 0 To myCF2.Main.lstSegment.Count - 1
            ' IndexOf returns -1 for a colour code not seen yet. In that case the code is appended
            ' and a new group is opened at the same index. For example, codes A, B, A give groups
            ' 0, 1, 0.
            indexColor = lstColorCode.IndexOf(myCF2.Main.lstSegment(i).CutType)

            If indexColor = -1 Then
                lstColorCode.Add(myCF2.Main.lstSegment(i).CutType)
                Dim NewPoints As New List(Of Point)
                NewPoints.Add(myCF2.Main.lstSegment(i).StartPoint)
                NewPoints.Add(myCF2.Main.lstSegment(i).EndPoint)

                Dim NewList3 As New List(Of List(Of Point))
                NewList3.Add(NewPoints)

                lstNewFigure.Add(NewList3)
            Else
                Dim NewPoints As New List(Of Point)
                NewPoints.Add(myCF2.Main.lstSegment(i).StartPoint)
                NewPoints.Add(myCF2.Main.lstSegment(i).EndPoint)
                lstNewFigure(indexColor).Add(NewPoints)
            End If
        Next

        ' Arcs go into the same colour groups as segments, using the arc's own Points list as one
        ' multi-point polyline.
        For i = 0 To myCF2.Main.lstArc.Count - 1
            indexColor = lstColorCode.IndexOf(myCF2.Main.lstArc(i).CutType)

            If indexColor = -1 Then
                lstColorCode.Add(myCF2.Main.lstArc(i).CutType)

                Dim NewList3 As New List(Of List(Of Point))
                NewList3.Add(myCF2.Main.lstArc(i).Points)

                lstNewFigure.Add(NewList3)
            Else
                lstNewFigure(indexColor).Add(myCF2.Main.lstArc(i).Points)
            End If
        Next

        'elaborazione subroutine
        For i = 0 To myCF2.Main.lstCall.Count - 1
            'Call Sub
            Dim subName As String = myCF2.Main.lstCall(i).Name
            ' Each call is matched to a sub-routine by exact name, and the first match is used. A
            ' call naming a sub that is not in Subs leaves subCF2 as Nothing.
            Dim subCF2 As VStudioClass.CF2Sub = myCF2.Subs.Find(Function(sub1) sub1.Name = subName)

            ' The call's offset is added to every sub point, so the sub's local origin (0,0) lands
            ' on (offsetX, offsetY).
            Dim offsetX As Double = myCF2.Main.lstCall(i).Offset.X
            Dim offsetY As Double = myCF2.Main.lstCall(i).Offset.Y

            For ii = 0 To subCF2.lstSegment.Count - 1
                indexColor = lstColorCode.IndexOf(subCF2.lstSegment(ii).CutType)

                If indexColor = -1 Then
                    lstColorCode.Add(subCF2.lstSegment(ii).CutType)
                    Dim NewPoints As New List(Of Point)

                    ' Only a non-zero angle or a scale other than 1 needs the geometry path.
                    ' Otherwise the points are just translated in the Else branch.
                    If myCF2.Main.lstCall(i).RotationAngle <> 0 Or myCF2.Main.lstCall(i).ScaleX <> 1 Or myCF2.Main.lstCall(i).ScaleY <> 1 Then
                        Dim PartPath As New PathGeometry
                        Dim pF As New PathFigure

                        pF.IsClosed = False
                        pF.StartPoint = New Point(subCF2.lstSegment(ii).StartPoint.X + offsetX, subCF2.lstSegment(ii).StartPoint.Y + offsetY)
                        pF.Segments.Add(New LineSegment(New Point(subCF2.lstSegment(ii).EndPoint.X + offsetX, subCF2.lstSegment(ii).EndPoint.Y + offsetY), False))
                        PartPath.Figures.Add(pF)

                        ' Rotation is applied before scaling, and both are centred on the offset
                        ' point, so the sub's origin stays fixed. A ScaleTransform of 2,1 centred
                        ' at (100,50) maps (110,50) to (120,50).
                        If myCF2.Main.lstCall(i).RotationAngle <> 0 Then
                            'rotate
                            PartPath = TrasformGeo.RotateGeometry(PartPath, New RotateTransform(myCF2.Main.lstCall(i).RotationAngle, offsetX, offsetY))
                        End If

                        If myCF2.Main.lstCall(i).ScaleX <> 1 Or myCF2.Main.lstCall(i).ScaleY <> 1 Then
                            'scale
                            PartPath = TrasformGeo.TrasformPathGeometry(PartPath, New ScaleTransform(myCF2.Main.lstCall(i).ScaleX, myCF2.Main.lstCall(i).ScaleY, offsetX, offsetY))
                        End If

                        ' The read-back casts the first segment of figure 0 to LineSegment, so the
                        ' transformed geometry must still hold the line as a LineSegment.
                        NewPoints.Add(New Point(PartPath.Figures(0).StartPoint.X, PartPath.Figures(0).StartPoint.Y))
                        Dim Pt1 As New Point(CType(PartPath.Figures(0).Segments(0), LineSegment).Point.X, CType(PartPath.Figures(0).Segments(0), LineSegment).Point.Y)
                        NewPoints.Add(Pt1)
                    Else
                        ' Plain translation: with offset (100,50), a sub segment (0,0)-(10,0)
                        ' becomes (100,50)-(110,50).
                        NewPoints.Add(New Point(subCF2.lstSegment(ii).StartPoint.X + offsetX, subCF2.lstSegment(ii).StartPoint.Y + offsetY))
                        NewPoints.Add(New Point(subCF2.lstSegment(ii).EndPoint.X + offsetX, subCF2.lstSegment(ii).EndPoint.Y + offsetY))
                    End If

                    Dim NewList3 As New List(Of List(Of Point))
                    NewList3.Add(NewPoints)

                    lstNewFigure.Add(NewList3)

                Else
                    Dim NewPoints As New List(Of Point)
                    ' Same transform-and-read-back as the new-colour branch above, but the
                    ' polyline is appended to the existing group for this colour.
                    If myCF2.Main.lstCall(i).RotationAngle <> 0 Or myCF2.Main.lstCall(i).ScaleX <> 1 Or myCF2.Main.lstCall(i).ScaleY <> 1 Then
                        Dim PartPath As New PathGeometry
                        Dim pF As New PathFigure

                        pF.IsClosed = False
                        pF.StartPoint = New Point(subCF2.lstSegment(ii).StartPoint.X + offsetX, subCF2.lstSegment(ii).StartPoint.Y + offsetY)
                        pF.Segments.Add(New LineSegment(New Point(subCF2.lstSegment(ii).EndPoint.X + offsetX, subCF2.lstSegment(ii).EndPoint.Y + offsetY), True))
                        PartPath.Figures.Add(pF)

                        If myCF2.Main.lstCall(i).RotationAngle <> 0 Then
                            'rotate
                            PartPath = TrasformGeo.RotateGeometry(PartPath, New RotateTransform(myCF2.Main.lstCall(i).RotationAngle, offsetX, offsetY))
                        End If

                        If myCF2.Main.lstCall(i).ScaleX <> 1 Or myCF2.Main.lstCall(i).ScaleY <> 1 Then
                            'scale
                            PartPath = TrasformGeo.TrasformPathGeometry(PartPath, New ScaleTransform(myCF2.Main.lstCall(i).ScaleX, myCF2.Main.lstCall(i).ScaleY, offsetX, offsetY))
                        End If

                        NewPoints.Add(New Point(PartPath.Figures(0).StartPoint.X, PartPath.Figures(0).StartPoint.Y))
                        Dim Pt1 As New Point(CType(PartPath.Figures(0).Segments(0), LineSegment).Point.X, CType(PartPath.Figures(0).Segments(0), LineSegment).Point.Y)
                        NewPoints.Add(Pt1)
                    Else
                        NewPoints.Add(New Point(subCF2.lstSegment(ii).StartPoint.X + offsetX, subCF2.lstSegment(ii).StartPoint.Y + offsetY))
                        NewPoints.Add(New Point(subCF2.lstSegment(ii).EndPoint.X + offsetX, subCF2.lstSegment(ii).EndPoint.Y + offsetY))
                    End If
                    lstNewFigure(indexColor).Add(NewPoints)
                End If
            Next

            ' Sub arcs follow the same rules as sub segments. Points(0) becomes the figure start
            ' and each later point becomes a LineSegment, so every arc needs at least one point.
            For ii = 0 To subCF2.lstArc.Count - 1
                indexColor = lstColorCode.IndexOf(subCF2.lstArc(ii).CutType)

                If indexColor = -1 Then
                    lstColorCode.Add(subCF2.lstArc(ii).CutType)
                    Dim NewPoints As New List(Of Point)

                    If myCF2.Main.lstCall(i).RotationAngle <> 0 Or myCF2.Main.lstCall(i).ScaleX <> 1 Or myCF2.Main.lstCall(i).ScaleY <> 1 Then
                        Dim PartPath As New PathGeometry
                        Dim pF As New PathFigure

                        pF.IsClosed = False
                        pF.StartPoint = New Point(subCF2.lstArc(ii).Points(0).X + offsetX, subCF2.lstArc(ii).Points(0).Y + offsetY)
                        For argIndex = 1 To subCF2.lstArc(ii).Points.Count - 1
                            pF.Segments.Add(New LineSegment(New Point(subCF2.lstArc(ii).Points(argIndex).X + offsetX, subCF2.lstArc(ii).Points(argIndex).Y + offsetY), True))
                        Next
                        PartPath.Figures.Add(pF)

                        If myCF2.Main.lstCall(i).RotationAngle <> 0 Then
                            'rotate
                            PartPath = TrasformGeo.RotateGeometry(PartPath, New RotateTransform(myCF2.Main.lstCall(i).RotationAngle, offsetX, offsetY))
                        End If

                        If myCF2.Main.lstCall(i).ScaleX <> 1 Or myCF2.Main.lstCall(i).ScaleY <> 1 Then
                            'scale
                            PartPath = TrasformGeo.TrasformPathGeometry(PartPath, New ScaleTransform(myCF2.Main.lstCall(i).ScaleX, myCF2.Main.lstCall(i).ScaleY, offsetX, offsetY))
                        End If

                        NewPoints.Add(New Point(PartPath.Figures(0).StartPoint.X, PartPath.Figures(0).StartPoint.Y))

                        ' Every transformed segment is read back in order after the start point,
                        ' so the polyline keeps one point per original arc point.
                        For argIndex = 0 To PartPath.Figures(0).Segments.Count - 1
                            Dim Pt1 As New Point(CType(PartPath.Figures(0).Segments(argIndex), LineSegment).Point.X, CType(PartPath.Figures(0).Segments(argIndex), LineSegment).Point.Y)
                            NewPoints.Add(Pt1)
                        Next

                    Else
                        For argIndex = 0 To subCF2.lstArc(ii).Points.Count - 1
                            NewPoints.Add(New Point(subCF2.lstArc(ii).Points(argIndex).X + offsetX, subCF2.lstArc(ii).Points(argIndex).Y + offsetY))
                        Next
                    End If


                    Dim NewList3 As New List(Of List(Of Point))
                    NewList3.Add(NewPoints)

                    lstNewFigure.Add(NewList3)
                Else
                    Dim NewPoints As New List(Of Point)
                    ' Same as the branch above, except the transformed arc points go into the
                    ' group already opened for this colour.
                    If myCF2.Main.lstCall(i).RotationAngle <> 0 Or myCF2.Main.lstCall(i).ScaleX <> 1 Or myCF2.Main.lstCall(i).ScaleY <> 1 Then
                        Dim PartPath As New PathGeometry
                        Dim pF As New PathFigure

                        pF.IsClosed = False
                        pF.StartPoint = New Point(subCF2.lstArc(ii).Points(0).X + offsetX, subCF2.lstArc(ii).Points(0).Y + offsetY)
                        For argIndex = 1 To subCF2.lstArc(ii).Points.Count - 1
                            pF.Segments.Add(New LineSegment(New Point(subCF2.lstArc(ii).Points(argIndex).X + offsetX, subCF2.lstArc(ii).Points(argIndex).Y + offsetY), True))
                        Next
                        PartPath.Figures.Add(pF)

                        If myCF2.Main.lstCall(i).RotationAngle <> 0 Then
                            'rotate
                            PartPath = TrasformGeo.RotateGeometry(PartPath, New RotateTransform(myCF2.Main.lstCall(i).RotationAngle, offsetX, offsetY))
                        End If

                        If myCF2.Main.lstCall(i).ScaleX <> 1 Or myCF2.Main.lstCall(i).ScaleY <> 1 Then
                            'scale
                            PartPath = TrasformGeo.TrasformPathGeometry(PartPath, New ScaleTransform(myCF2.Main.lstCall(i).ScaleX, myCF2.Main.lstCall(i).ScaleY, offsetX, offsetY))
                        End If

                        NewPoints.Add(New Point(PartPath.Figures(0).StartPoint.X, PartPath.Figures(0).StartPoint.Y))

                        For argIndex = 0 To PartPath.Figures(0).Segments.Count - 1
                            Dim Pt1 As New Point(CType(PartPath.Figures(0).Segments(argIndex), LineSegment).Point.X, CType(PartPath.Figures(0).Segments(argIndex), LineSegment).Point.Y)
                            NewPoints.Add(Pt1)
                        Next
                    Else
                        For argIndex = 0 To subCF2.lstArc(ii).Points.Count - 1
                            NewPoints.Add(New Point(subCF2.lstArc(ii).Points(argIndex).X + offsetX, subCF2.lstArc(ii).Points(argIndex).Y + offsetY))
                        Next
                    End If
                    lstNewFigure(indexColor).Add(NewPoints)
                End If
            Next
        Next

        ' Copies the group references in the same order, so PointLayerList(i) still matches
        ' lstColorCode(i).
        Dim PointLayerList As New List(Of List(Of List(Of Point)))
        For argIndex = 0 To lstNewFigure.Count - 1
            PointLayerList.Add(lstNewFigure(argIndex))
        Next

        ' All pass state is reset before new elements are added. Clearing ListaColoriSconosciuti
        ' restarts unknown-colour numbering for this file.
        VariabiliGlobali.listaPosTeoricheCrocini.Clear()
        DeselectAll()
        VariabiliGlobali.MyPassP.PassElements.Clear()
        CanvasPP.Children.Clear()
        VariabiliGlobali.ListaColoriSconosciuti.Clear()

        ' The pass is the drawing's upper-right X plus a 30 mm margin converted by ConvertUM. With
        ' UR.X = 500, Width is 500 plus that converted margin.
        VariabiliGlobali.MyPassP.Width = myCF2.Main.UR.X + FunzioniGeneriche.ConvertUM("mm", 30)
        ' Math.Abs means a negative UR.Y still gives a positive height with the same margin.
        VariabiliGlobali.MyPassP.Height = Math.Abs(myCF2.Main.UR.Y) + FunzioniGeneriche.ConvertUM("mm", 30)
        lblMatHValue.Content = Format(VariabiliGlobali.MyPassP.Height, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        lblMatWValue.Content = Format(VariabiliGlobali.MyPassP.Width, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        CalcolaCanvasSize()
        DoEvents(Me.Dispatcher)

        Dim myListPathGeometry As New List(Of PathGeometry)
        Dim myPartPath As PathGeometry
        Dim LineSeg As LineSegment
        Dim myfigure As PathFigure
        Dim myGeo As _0_WPFLibrary.V000
        Dim listlayer As New List(Of Short)
        Dim lstColore As New List(Of VStudioClass.EnumClass.TypeOfCut)
        Dim myTool As New List(Of String)
        Dim myElem As VStudioWDLL.PassElement
        Dim numLayer As Integer

        ' Every element created below shares this one listlayer list holding the value from
        ' GetMaxLayer.
        numLayer = FunzioniGeneriche.GetMaxLayer()
        listlayer.Add(numLayer)


        For i = 0 To PointLayerList.Count - 1
            ' The group's hex colour code is converted to RGB and mapped to a cut type. Colours
            ' with no mapping come back as NotFound.
            Dim myCut As VStudioClass.EnumClass.TypeOfCut = ConvertColorCodeInTypeOfCut(VStudioWDLL.FunzioniESub.Hex2RGB(lstColorCode(i)))

            ' With unknown cut types enabled, each distinct unmapped colour gets its own value.
            ' The first gets NotFoundUser + 0 and the next new colour NotFoundUser + 1. A colour
            ' seen again reuses its position in ListaColoriSconosciuti.
            If VariabiliGlobali.ICSetting.EnableUnknownCutType = True AndAlso myCut = VStudioClass.EnumClass.TypeOfCut.NotFound Then
                If VariabiliGlobali.ListaColoriSconosciuti.Contains(VStudioWDLL.FunzioniESub.Hex2RGB(lstColorCode(i)).ToString) Then
                    myCut = VStudioClass.EnumClass.TypeOfCut.NotFoundUser + VariabiliGlobali.ListaColoriSconosciuti.IndexOf(VStudioWDLL.FunzioniESub.Hex2RGB(lstColorCode(i)).ToString)
                Else
                    myCut = VStudioClass.EnumClass.TypeOfCut.NotFoundUser + VariabiliGlobali.ListaColoriSconosciuti.Count
                    VariabiliGlobali.ListaColoriSconosciuti.Add(VStudioWDLL.FunzioniESub.Hex2RGB(lstColorCode(i)).ToString)
                End If
            End If

            'LISTACOLORI
            lstColore = New List(Of VStudioClass.EnumClass.TypeOfCut)
            ' A fresh cut-type list and tool list are made for each colour group, and all elements
            ' of that group share them.
            lstColore.Add(myCut)

            'LISTATOOL
            myTool = New List(Of String)
            ' The tool is the default one for the group's cut type, including the NotFoundUser
            ' values made above.
            myTool.Add(FunzioniGeneriche.GetToolDefaultPerTipoTaglio(myCut))
            ' index counts elements within the current group only and restarts at 0 for the next
            ' colour.
            Dim index As Int32 = 0

            For ii = 0 To PointLayerList(i).Count - 1
                index += 1
                myfigure = New PathFigure
                myfigure.IsClosed = False
                ' Point 0 of each polyline is the figure start and the rest become LineSegments. A
                ' two-point cut segment yields one line, and an n-point arc yields n-1 lines.
                myfigure.StartPoint = New Point(PointLayerList(i)(ii)(0).X, PointLayerList(i)(ii)(0).Y)

                For iii = 1 To PointLayerList(i)(ii).Count - 1
                    LineSeg = New LineSegment(New Point(PointLayerList(i)(ii)(iii).X, PointLayerList(i)(ii)(iii).Y), True)
                    myfigure.Segments.Add(LineSeg)

                Next

                ' Each polyline gets its own single-figure PathGeometry in a new list, so every
                ' PassElement holds exactly one open figure.
                myPartPath = New PathGeometry
                myPartPath.Figures.Add(myfigure)
                myListPathGeometry = New List(Of PathGeometry)
                myListPathGeometry.Add(myPartPath)

                myGeo = New _0_WPFLibrary.V000(myListPathGeometry)
                myElem = New VStudioWDLL.PassElement(myGeo, listlayer, lstColore, myTool, True, Nothing)
                ' Draw receives the pass width and height set above, so those must be assigned
                ' before this loop.
                myElem.Draw(CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height, True)

                VariabiliGlobali.MyPassP.PassElements.Add(myElem)
                ' Selects the last child of CanvasPP, which relies on Draw having just appended
                ' this element's visual at the end of the children.
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False, True)

                ' DoEvents runs after every 50th element of a group, keeping the window responsive
                ' during large imports without repainting after each element.
                If index Mod 50 = 0 Then
                    DoEvents(Me.Dispatcher)
                End If
            Next
        Next
        ' The cut-type combo is rebuilt after all groups are processed, so it can include the
        ' NotFoundUser values created during this import.
        AggiornacboSelectCutType()
        AggiornaInterfaccia()
        ' Clearing the override restores the normal cursor, and the final DoEvents lets the
        ' dispatcher process pending updates.
        Mouse.OverrideCursor = Nothing

        DoEvents(Me.Dispatcher)
    End Sub

End Class
