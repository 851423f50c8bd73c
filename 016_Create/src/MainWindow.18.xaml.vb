' Arranges the selected elements along a fan and refreshes the fan-size label. HFan places them
' along a circular arc through three points, and EllipticalFan places them around an ellipse. The
' resize handlers turn a sender's canvas points into real coordinates before calling these
' layouts, and ResizeFanCompleted runs AutoSize once the circular resize ends. Both layouts hold
' UNDO False while they move elements and set it back to True at the end.
Imports System.IO.Ports
Imports System.Drawing.Printing
Imports System.Linq
Imports System.Collections.Generic
Imports System.Windows.Resources
Imports System.Windows.Markup
Imports WPFLibrary
Imports System.Drawing.Imaging
Imports System.Security
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Security.Cryptography
Imports System.IO.Path
Imports System.Windows.Controls
Imports System.IO.Packaging
Imports System.Windows.Xps.Packaging
Imports System.Windows.Documents
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging.ImageFormat
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading.DispatcherTimer
Imports System.Security.Permissions
Imports System.Windows.Threading

Imports System.Printing
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Xps
Imports System.Runtime.InteropServices
Imports WPFLibrary.MyExtensions

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Sub HFan(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point)
        ' Both lists are sorted by left edge so that index i names the same element in each.
        ' ListaWPerFan, ListaHPerFan and ListaDeltaPerFan are also read by i, so they must follow
        ' this order.
        selectedElements.Sort(Function(ByVal ui1 As UIElement, ByVal ui2 As UIElement) DrGr(ui1).Bounds.Left.CompareTo(DrGr(ui2).Bounds.Left))
        SelectedPassElements.Sort(Function(ByVal pe1 As PassElement, ByVal pe2 As PassElement) pe1.TopBounds.Left.CompareTo(pe2.TopBounds.Left))
        Dim c As Integer = selectedElements.Count
        Dim listapuntaelementifan As New List(Of Point)

        UNDO = False
        Dim cp As New Point, r As Double
        'il fan non può che essere usato col testo alto
        Dim p1v As New Point, p2v As Point, p3v As Point
        ' When p2.Y is below p1.Y, the two end points are swapped and both lists are reversed. The
        ' first element then still sits at the end the walk starts from.
        If p2.Y >= p1.Y Then
            p1v = p1
            p2v = p2
            p3v = p3
        Else
            p1v = p3
            p2v = p2
            p3v = p1
            SelectedPassElements.Reverse()
            selectedElements.Reverse()
        End If

        ' ArcoPer3Punti fills cp and r, which are used below as the circle's centre and radius.
        ArcoPer3Punti(p1v, p2v, p3v, cp, r)

        Dim vc1 As New Vector(p1v.X - cp.X, p1v.Y - cp.Y)
        Dim vc2 As New Vector(p2v.X - cp.X, p2v.Y - cp.Y)
        Dim vc3 As New Vector(p3v.X - cp.X, p3v.Y - cp.Y)
        Dim vxplus As New Vector(1, 0)
        Dim vyplus As New Vector(0, 1)
        Dim angadd As Double = 0

        For i As Integer = 0 To selectedElements.Count - 1
            ' Each element of width w takes up the central angle 2·asin(w/2r) of its chord.
            ' RADIANTE brings this into the degree units that Vector.AngleBetween returns. For
            ' example, w = 10 and r = 10 gives 2·asin(0.5), which is 60°.
            angadd += 2 * Math.Asin(ListaWPerFan(i) / (2 * r)) * RADIANTE
        Next

        Dim angstart As Double = Vector.AngleBetween(vxplus, vc1)
        ' angend is the whole span of the arc, taken between the directions of the first and last
        ' points.
        Dim angend As Double = Math.Abs(Vector.AngleBetween(vxplus, vc3) - angstart)
        Dim pelement_ang As Double = Math.Abs(angend / (c - 1))
        ' The span left over after the chord angles is shared equally between the n-1 gaps. A 90°
        ' span with three elements of 20° each leaves (90-60)/2 = 15° per gap.
        Dim angfinal As Double = (angend - angadd) / (SelectedPassElements.Count - 1)

        ' For text-only selections, every rotation is cleared first, so that the radial rotation
        ' below starts from an upright element.
        If TuttoTesto Then
            For Each pe As PassElement In SelectedPassElements
                If pe.RotationAngle <> 0 Then
                    pe.Rotate(-pe.RotationAngle)
                    pe.RotationAngle = 0
                End If
            Next
        End If

        Dim pvector As New Point
        Dim angcur As Double = angstart
        '-----il raggio r è relativo alla base, il raggio h è basato sull'altezza
        Dim ang As Double, pos As Point
        '-----il raggio r è relativo alla base, il raggio h è basato sull'altezza
        Dim delta_pos_x As Double, delta_pos_y As Double

        For i As Integer = 0 To selectedElements.Count - 1
            ang = 2 * Math.Asin(ListaWPerFan(i) / (2 * r)) * RADIANTE
            ' The element is anchored at the middle of its own chord arc, half its angle past the
            ' current angle.
            pos = getPointAtAngle(cp, r, angcur - ang / 2)
            Dim v As New Vector(pos.X - cp.X, pos.Y - cp.Y)
            Dim angcirc As Double = Vector.AngleBetween(vxplus, v)
            ' For text, the placement uses the stored width, height and delta for the element. The
            ' delta is applied along the radius when Radial is checked, and straight down in Y
            ' otherwise.
            If TuttoTesto Then
                'una scorciatoia grossolana per contrastare l'ErrorStep di Exact-size
                If Me.chkRadial.IsChecked Then
                    delta_pos_x = ListaDeltaPerFan(i) * Math.Cos(angcirc / RADIANTE)
                    delta_pos_y = ListaDeltaPerFan(i) * Math.Sin(angcirc / RADIANTE)
                Else
                    delta_pos_x = 0
                    delta_pos_y = ListaDeltaPerFan(i)
                End If
                pos.X = pos.X - Me.ListaWPerFan(i) / 2 - delta_pos_x
                pos.Y = pos.Y - Me.ListaHPerFan(i) / 2 - delta_pos_y
            Else
                delta_pos_x = 0
                delta_pos_y = 0
                ' For other elements, half of the drawn bounds (less the pen) is converted to real
                ' units, so that the element is centred on the arc point.
                pos.X = pos.X - XReal((DrGr(selectedElements(i)).Bounds.Width - PEN_SIZE) / 2, CanvasPP, MyPassP.Width)
                pos.Y = pos.Y - YRealTop((DrGr(selectedElements(i)).Bounds.Height - PEN_SIZE) / 2, CanvasPP, MyPassP.Height)
            End If

            PosizionaUiEl(selectedElements(i), pos)

            If chkRadial.IsChecked Then
                If Me.rbFanDn.IsChecked Then
                    ' The element is turned perpendicular to the radius. Fan-down adds a further
                    ' 180° so that it faces the other way.
                    RuotaUiel(90 - angcirc - 180, selectedElements(i))
                Else
                    RuotaUiel(90 - angcirc, selectedElements(i))
                End If
            End If

            ' The walk moves to decreasing angles, by the chord angle of this element plus one
            ' gap.
            angcur = angcur - ang - angfinal
        Next

        With MultiSelectBound(False)
            lblFanSize.Content = Format(.Width, VSettings.FormatString) & " x " & Format(.Height, VSettings.FormatString)
        End With

        UNDO = True

    End Sub

    Private Sub EllipticalFan(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point, _
                ByVal p4 As Point, Optional ByVal ordina As Boolean = False)
        'il fan non può che essere usato col testo alto
        Dim wf As Double = p3.X - p1.X
        Dim hf As Double = p4.Y - p2.Y
        ' Exits without changes when the width is not positive or the height is zero.
        If wf <= 0 Or hf = 0 Then Exit Sub

        UNDO = False

        ' Sorting is optional here. The resize handler calls this method without it, so the order
        ' stays fixed while dragging.
        If ordina Then
            selectedElements.Sort(Function(ui1 As UIElement, ui2 As UIElement) DrGr(ui1).Bounds.Left.CompareTo(DrGr(ui2).Bounds.Left))
            SelectedPassElements.Sort(Function(pe1 As PassElement, pe2 As PassElement) pe1.TopBounds.Left.CompareTo(pe2.TopBounds.Left))
        End If

        Dim pe As New List(Of Point)
        ' EllipsPoint returns one point per element. p2.X and p1.Y are added to each point to
        ' place the ellipse on the canvas.
        pe = EllipsPoint(wf, hf, selectedElements.Count)

        Dim da As Double = 360 / selectedElements.Count
        Dim pp As New Point


        For i As Integer = 0 To selectedElements.Count - 1
            pp.X = pe(i).X - XReal((DrGr(selectedElements(i)).Bounds.Width - PEN_SIZE) / 2, _
            CanvasPP, MyPassP.Width) + p2.X
            pp.Y = pe(i).Y - YRealTop((DrGr(selectedElements(i)).Bounds.Height - PEN_SIZE) / 2, _
            CanvasPP, MyPassP.Height) + p1.Y
            PosizionaUiEl(selectedElements(i), pp)
            If chkRadial.IsChecked Then
                ' The rotation steps by 360/n. Steps past 180 are folded into the negative range,
                ' keeping it within (-180, 180]. With 8 elements, i = 5 gives 225, which becomes
                ' -135.
                If da * i > 180 Then
                    RuotaUiel(da * i - 360, selectedElements(i))
                Else
                    RuotaUiel(da * i, selectedElements(i))
                End If
            End If
        Next
        With MultiSelectBound(False)
            lblFanSize.Content = Format(.Width, VSettings.FormatString) & " x " & Format(.Height, VSettings.FormatString)
        End With

        UNDO = True

    End Sub

    Private Sub ResizeFan(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' sender is late-bound and must expose p1, p2 and p3. Each point is converted from canvas
        ' units to real units before the layout runs again.
        Dim p1 As Point = New Point(XReal(sender.p1.X, CanvasPP, MyPassP.Width), _
                    YReal(sender.p1.Y, CanvasPP, MyPassP.Height))
        Dim p2 As Point = New Point(XReal(sender.p2.X, CanvasPP, MyPassP.Width), _
                    YReal(sender.p2.Y, CanvasPP, MyPassP.Height))
        Dim p3 As Point = New Point(XReal(sender.p3.X, CanvasPP, MyPassP.Width), _
                    YReal(sender.p3.Y, CanvasPP, MyPassP.Height))

        HFan(p1, p2, p3)

    End Sub

    Private Sub ResizeFanCompleted(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Once the drag ends, AutoSize runs with False.
        AutoSize(False)
    End Sub

    Private Sub ResizeEllipticalFan(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ' This works like ResizeFan but reads four points, and it leaves out the sort because the
        ' ordina argument is left at its default.
        Dim p1 As Point = New Point(XReal(sender.p1.X, CanvasPP, MyPassP.Width), _
                    YReal(sender.p1.Y, CanvasPP, MyPassP.Height))
        Dim p2 As Point = New Point(XReal(sender.p2.X, CanvasPP, MyPassP.Width), _
                    YReal(sender.p2.Y, CanvasPP, MyPassP.Height))
        Dim p3 As Point = New Point(XReal(sender.p3.X, CanvasPP, MyPassP.Width), _
                    YReal(sender.p3.Y, CanvasPP, MyPassP.Height))
        Dim p4 As Point = New Point(XReal(sender.p4.X, CanvasPP, MyPassP.Width), _
                    YReal(sender.p4.Y, CanvasPP, MyPassP.Height))

        EllipticalFan(p1, p2, p3, p4)

    End Sub


End Class
