' Copy of 011_ImageCut/src/FunzioniGrafiche.vb for EasyBox, plus Hex2RGB and EllipsPointAt (as in 002 Utility) and moveToXYGroup (as in 002 TrasformGeo).
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Media.Effects
''' <summary>
''' Converts between real coordinates, which span RealXCanv by RealYCanv, and canvas pixels, and
''' offers helpers for drawing groups. YVideo and YReal flip the Y axis so that real Y grows upward
''' on screen, while the Top variants keep Y growing downward.
''' </summary>
Module FunzioniGrafiche

    ''' <summary>
    ''' While Zooming is True this returns Nothing, so an element that takes it as its effect shows
    ''' no bevel during a zoom.
    ''' </summary>
    Public Function Bevel(Optional Width As Double = 1.2, Optional Angle As Double = 250, Optional Relief As Double = 0.12, Optional Smooth As Double = 0.5) As BevelBitmapEffect
        If Zooming = True Then
            Return Nothing
        Else
            Return New BevelBitmapEffect With {.BevelWidth = Width, .LightAngle = Angle, .Relief = Relief, .Smoothness = Smooth, .EdgeProfile = EdgeProfile.Linear}
        End If
    End Function

    Public Function XVideo(ByVal x As Double, ByVal plotCanvas As Canvas, ByVal RealXCanv As Double) As Double
        ' Scales linearly, e.g. x 500 on a canvas 1000 wide with RealXCanv 2000 gives 250.
        XVideo = x * plotCanvas.Width / RealXCanv
    End Function

    Public Function YVideo(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYCanv As Double) As Double
        ' Real y 0 lands at the canvas bottom; e.g. with Height 400 and RealYCanv 800, y 200 gives
        ' 400 - 100 = 300.
        YVideo = plotCanvas.Height - y * plotCanvas.Height / RealYCanv 'Cambiato inversione Y su 12 agosto
    End Function

    Public Function YVideoTop(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYCanv As Double) As Double
        ' Same scale without the flip, so real y 0 stays at the canvas top.
        YVideoTop = y * plotCanvas.Height / RealYCanv
    End Function
    Public Function XReal(ByVal x As Double, ByVal plotCanvas As Canvas, ByVal RealXcanv As Double) As Double
        ' Inverse of XVideo; e.g. 250 on the canvas above gives 500.
        XReal = x * RealXcanv / plotCanvas.Width
    End Function

    Public Function YReal(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYcanv As Double) As Double
        ' Inverse of YVideo; with Height 400 and RealYCanv 800, canvas y 300 gives (400 - 300) * 2
        ' = 200.
        YReal = (plotCanvas.Height - y) * RealYcanv / plotCanvas.Height
    End Function
    Public Function YRealTop(ByVal y As Double, ByVal plotCanvas As Canvas, ByVal RealYcanv As Double) As Double
        YRealTop = y * RealYcanv / plotCanvas.Height
    End Function
    ''' <summary>
    ''' Builds a new geometry and leaves originalpg untouched. Arcs become straight lines to their
    ''' end point, Bezier segments keep their three mapped points, and segments of any other type
    ''' are dropped. New figures keep the PathFigure defaults for IsClosed and IsFilled.
    ''' </summary>
    Public Function PathGeometryToVideoCoord(ByVal originalpg As PathGeometry, ByVal plotCanvas As Canvas, ByVal RealXcanv As Double, ByVal RealYcanv As Double) As PathGeometry
        Dim pg As New PathGeometry
        For Each pf As PathFigure In originalpg.Figures
            Dim copiaPf As New PathFigure() With {.StartPoint = New Point(XVideo(pf.StartPoint.X, plotCanvas, RealXcanv), YVideo(pf.StartPoint.Y, plotCanvas, RealYcanv))}

            ' PS is an Object, so PS.point and PS.point1..3 are read by late binding after the
            ' TypeOf checks.
            For Each PS As Object In pf.Segments
                If TypeOf PS Is LineSegment Or TypeOf PS Is ArcSegment Then
                    Dim Pnt As New Point
                    Pnt = New Point(XVideo(PS.point.X, plotCanvas, RealXcanv), YVideo(PS.point.Y, plotCanvas, RealYcanv))
                    Dim LSG As New LineSegment(Pnt, True)
                    copiaPf.Segments.Add(LSG)
                End If

                If TypeOf PS Is BezierSegment Then
                    Dim P1 As New Point(XVideo(PS.point1.X, plotCanvas, RealXcanv), YVideo(PS.point1.Y, plotCanvas, RealYcanv))
                    Dim P2 As New Point(XVideo(PS.point2.X, plotCanvas, RealXcanv), YVideo(PS.point2.Y, plotCanvas, RealYcanv))
                    Dim P3 As New Point(XVideo(PS.point3.X, plotCanvas, RealXcanv), YVideo(PS.point3.Y, plotCanvas, RealYcanv))
                    copiaPf.Segments.Add(New BezierSegment(P1, P2, P3, True))
                End If
            Next

            pg.Figures.Add(copiaPf)
        Next

        PathGeometryToVideoCoord = pg
    End Function
    ''' <summary>
    ''' Mirror of PathGeometryToVideoCoord using XReal and YReal; a round trip through both turns
    ''' arcs into straight lines.
    ''' </summary>
    Public Function PathGeometryToRealCoord(ByVal originalpg As PathGeometry, ByVal plotCanvas As Canvas, ByVal RealXcanv As Double, ByVal RealYcanv As Double) As PathGeometry
        Dim pg As New PathGeometry
        For Each pf As PathFigure In originalpg.Figures
            Dim copiaPf As New PathFigure() With {.StartPoint = New Point(XReal(pf.StartPoint.X, plotCanvas, RealXcanv), YReal(pf.StartPoint.Y, plotCanvas, RealYcanv))}

            For Each PS As Object In pf.Segments
                If TypeOf PS Is LineSegment Or TypeOf PS Is ArcSegment Then
                    Dim Pnt As New Point
                    Pnt = New Point(XReal(PS.point.X, plotCanvas, RealXcanv), YReal(PS.point.Y, plotCanvas, RealYcanv))
                    Dim LSG As New LineSegment(Pnt, True)
                    copiaPf.Segments.Add(LSG)
                End If

                If TypeOf PS Is BezierSegment Then
                    Dim P1 As New Point(XReal(PS.point1.X, plotCanvas, RealXcanv), YReal(PS.point1.Y, plotCanvas, RealYcanv))
                    Dim P2 As New Point(XReal(PS.point2.X, plotCanvas, RealXcanv), YReal(PS.point2.Y, plotCanvas, RealYcanv))
                    Dim P3 As New Point(XReal(PS.point3.X, plotCanvas, RealXcanv), YReal(PS.point3.Y, plotCanvas, RealYcanv))
                    copiaPf.Segments.Add(New BezierSegment(P1, P2, P3, True))
                End If
            Next

            pg.Figures.Add(copiaPf)
        Next

        PathGeometryToRealCoord = pg
    End Function
    Public Function IndividuaPassElementInPassP(Gchild As DrawingGroup) As Integer

        For xmpc As Integer = 0 To MyPassP.PassElements.Count - 1
            ' Compares object identity with Is, so only the very Drawing instance stored as the
            ' first aperture's GeoDrawVideo matches; the result is the index in PassElements, or
            ' -1.
            If MyPassP.PassElements(xmpc).Apertures(0).GeoDrawVideo Is Gchild.Children(0) Then
                Return xmpc
            End If
        Next
        Return -1
    End Function
    Public Function DrGr(ByRef Uiel As UIElement) As DrawingGroup
        ' Uiel must be an Image whose Source is a DrawingImage, or a cast throws
        ' InvalidCastException.
        Return CType(CType(Uiel, Image).Source, DrawingImage).Drawing
    End Function

    Function Hex2RGB(hex As String) As Windows.Media.Color
        Dim col As New Windows.Media.ColorConverter
        ' ColorConverter accepts "#RRGGBB", "#AARRGGBB" and named colours, e.g. "#FF0000" gives
        ' opaque red; a string it cannot parse throws.
        Return col.ConvertFrom(hex)
    End Function

    Function EllipsPointAt(X As Double, Y As Double, angle As Double) As Windows.Point
        Return Varie.EllipsPointAt(X, Y, angle)
    End Function

    ''' <summary>
    ''' Moves every geometry in originalIm by (x,y) - pMin; pMin is the group's MinXYGroup taken
    ''' before the move. The real-unit geometry is rebuilt by the caller (PosizionaUiEl).
    ''' </summary>
    Public Sub moveToXYGroup(ByRef originalIm As DrawingGroup, ByVal x As Double, ByVal y As Double, ByVal pMin As Point)
        For Each child As Drawing In originalIm.Children
            If TypeOf (child) Is DrawingGroup Then
                ' Nested groups get the same offset and the same pMin, so all levels move
                ' together; e.g. x 100, y 50 and pMin (20,10) shift every point by (80,40).
                moveToXYGroup(child, x, y, pMin)
            Else
                CType(child, GeometryDrawing).Geometry = TrasformGeo.AddValToPoint(CType(child, GeometryDrawing).Geometry, x - pMin.X, y - pMin.Y)
            End If
        Next
    End Sub
End Module
