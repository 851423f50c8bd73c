' Resize handles for a Path on a Canvas whose PathGeometry holds two line figures: figure 0 is a
' horizontal line that gives the width, and figure 1 is a vertical line that gives the height.
' Yellow Thumbs sit on the line ends, and their drag handlers edit those endpoints in place and
' shift Canvas.Left or Canvas.Top so the shape grows about a fixed line. Each accepted step raises
' the Resize routed event, and the end of a drag raises ResizeCompleted. Mode 3 shows a base line
' with a perpendicular to an apex (apex below when Sotto is set); mode 4 adds a bottom handle and
' resizes symmetrically in both directions. After each drag step and layout pass, the handle
' positions are copied into P1 to P4 in canvas coordinates. The adorned element must be a Path
' with at least two figures, each starting with a LineSegment.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Namespace adorners
Public Class FanAdorner
    Inherits Adorner

    ''' <summary>
    ''' Canvas coordinates of the handle points (left, top or apex, right, bottom), recomputed by
    ''' UpdatePointsProperties after each drag step and arrange pass and public for outside code.
    ''' </summary>
    Public P1 As New Point
    Public P2 As New Point
    Public P3 As New Point
    Public P4 As New Point
    ''' <summary>
    ''' Set by any accepted drag step and checked at drag end to decide whether ResizeCompleted is
    ''' raised; nothing in this class clears it.
    ''' </summary>
    Public IsResized As Boolean = False
    Private Factor As Double = 100
    Private onLeft, onRight, onTop, onBottom As Thumb
    ''' <summary>
    ''' Layout selector: 3 gives three handles, while 4 also builds the bottom handle and switches
    ''' the top handle to symmetric vertical resizing.
    ''' </summary>
    Private _mode As Integer
    ''' <summary>
    ''' Only read in mode 3: when True the apex lies below the base, so the top handle's sign check
    ''' and P1 to P3 use the signed figure-1 coordinates.
    ''' </summary>
    Private _sotto As Boolean
    ''' <summary>
    ''' Holds the thumbs as this adorner's visual children; WPF reaches them through
    ''' VisualChildrenCount and GetVisualChild.
    ''' </summary>
    Private visualChildren As VisualCollection


    ' Initializes a new instance of the FanAdorner class.
    Public Sub New(ByVal adornedElement As UIElement, ByVal Mode As Integer, Optional ByVal Sotto As Boolean = False)
        MyBase.New(adornedElement)
        ' Must exist before BuildAdornerCorner runs, since each new thumb is added to it.
        visualChildren = New VisualCollection(Me)
        _mode = Mode
        _sotto = Sotto

        ' Call a helper method to initialize the Thumbs
        ' with a customized cursors.
        BuildAdornerCorner(onLeft, Cursors.SizeWE)
        BuildAdornerCorner(onRight, Cursors.SizeWE)
        BuildAdornerCorner(onTop, Cursors.SizeNS)
        ' The bottom thumb is created only in mode 4, so onBottom stays Nothing in any other mode.
        If _mode = 4 Then
            BuildAdornerCorner(onBottom, Cursors.SizeNS)
        End If


        ' Add handlers for resizing.
        AddHandler onTop.DragDelta, New DragDeltaEventHandler(AddressOf HandleonTop)
        AddHandler onLeft.DragDelta, New DragDeltaEventHandler(AddressOf HandleonLeft)
        AddHandler onRight.DragDelta, New DragDeltaEventHandler(AddressOf HandleonRight)

        ' Every thumb shares the same start and completion handlers; only the DragDelta handler
        ' differs per side.
        AddHandler onRight.DragStarted, New DragStartedEventHandler(AddressOf DragStarting)
        AddHandler onRight.DragCompleted, New DragCompletedEventHandler(AddressOf DragComleted)

        AddHandler onTop.DragStarted, New DragStartedEventHandler(AddressOf DragStarting)
        AddHandler onTop.DragCompleted, New DragCompletedEventHandler(AddressOf DragComleted)

        AddHandler onLeft.DragStarted, New DragStartedEventHandler(AddressOf DragStarting)
        AddHandler onLeft.DragCompleted, New DragCompletedEventHandler(AddressOf DragComleted)


        If _mode = 4 Then

            AddHandler onBottom.DragDelta, New DragDeltaEventHandler(AddressOf HandleonBottom)
            AddHandler onBottom.DragStarted, New DragStartedEventHandler(AddressOf DragStarting)
            AddHandler onBottom.DragCompleted, New DragCompletedEventHandler(AddressOf DragComleted)

        End If


    End Sub 'New

    ''' <summary>
    ''' Runs when any handle's drag begins and reads the bounds of the adorned path's geometry into
    ''' a local size.
    ''' </summary>
    Public Sub DragStarting(sender As Object, args As DragStartedEventArgs)

        Dim geo = New Object
        geo = CType(DirectCast(Me.AdornedElement, Path).Data, PathGeometry)
        Dim geoSize = New Size(geo.bounds.size.width, geo.bounds.size.height)

    End Sub

    Private Sub DragComleted(sender As Object, args As DragCompletedEventArgs)
        ' Fires only if some accepted drag delta has set IsResized.
        If IsResized Then RaiseEvent ResizeCompleted(Me, New RoutedEventArgs(Me.ResizeCompletedEvent))

    End Sub
    ' 
    'Handler for resizing from the bottom.
    Private Sub HandleonBottom(sender As Object, args As DragDeltaEventArgs)

        ' Only reachable in mode 4, because the bottom thumb is built only then.
        If _mode <> 3 Then


            ' Accepts the step only if the new height (figure 1 start Y plus twice the change,
            ' minus the segment end Y) stays positive. Example: with height 40, a drag of -25
            ' gives 40 - 50 = -10, so the step is dropped.
            If CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y + 2 * args.VerticalChange - CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y > 0 Then
                ' Figure 0 moves down by the change in local coordinates while Canvas.Top moves up
                ' by it, so the horizontal line keeps its screen place. Figure 1's start moves by
                ' twice the change, so its bottom end moves down by the change and its locally
                ' fixed top end moves up by it.
                CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point = New Point(CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X, CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y + args.VerticalChange)
                CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint = New Point(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint.X, CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint.Y + args.VerticalChange)

                CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint = New Point(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.X, CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y + 2.0 * args.VerticalChange)
                Canvas.SetTop(Me.AdornedElement, Canvas.GetTop(Me.AdornedElement) - args.VerticalChange)

                IsResized = True
                RaiseEvent Resize(Me, New RoutedEventArgs(Me.ResizeEvent))
            End If

        End If
        ' Runs even when the step was rejected, so P1 to P4 always match the current geometry and
        ' canvas position.
        UpdatePointsProperties()

    End Sub 'HandleonBottom

    ' 
    'Handler for resizing from the right.
    Private Sub HandleonRight(sender As Object, args As DragDeltaEventArgs)

        ' AumentoMax is twice the current height of figure 1. In mode 3 the width must stay above
        ' it, which keeps the height under half the width. Mode 4 sets it to zero, so only a
        ' positive width is required.
        Dim AumentoMax = Math.Abs(DirectCast(DirectCast(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y - DirectCast(DirectCast(DirectCast(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y) * 2
        If _mode = 4 Then

            AumentoMax = 0


        End If

        ' Dragging right by dx widens figure 0 by 2*dx. Example: in mode 3 with width 100 and
        ' height 30, dx = -25 gives 100 - 50 = 50, which is not above 60, so the step is ignored.
        If CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X - CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint.X + 2 * args.HorizontalChange > AumentoMax Then
            ' Figure 1 shifts by dx locally while Canvas.Left moves by -dx, so the vertical line
            ' stays put on screen and stays centred: the width grows by 2*dx and each end moves
            ' out by dx.
            CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point = New Point(CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.X + args.HorizontalChange, CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y)
            CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint = New Point(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.X + args.HorizontalChange, CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y)
            CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point = New Point(CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X + 2 * args.HorizontalChange, CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y)
            Canvas.SetLeft(Me.AdornedElement, Canvas.GetLeft(Me.AdornedElement) - args.HorizontalChange)

            IsResized = True
            RaiseEvent Resize(Me, New RoutedEventArgs(Me.ResizeEvent))
        End If
        UpdatePointsProperties()

    End Sub 'HandleonRight
    ' Handler for resizing from the left.
    Private Sub HandleonLeft(sender As Object, args As DragDeltaEventArgs)

        Dim AumentoMax = Math.Abs(DirectCast(DirectCast(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y - DirectCast(DirectCast(DirectCast(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y) * 2
        If _mode = 4 Then

            AumentoMax = 0


        End If
        ' Mirror of the right handle: a negative HorizontalChange (drag left) widens the shape, so
        ' the new width is the current width minus 2*dx, checked against the same limit.
        If CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X - CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint.X - 2 * args.HorizontalChange > AumentoMax Then
            CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point = New Point(CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.X - args.HorizontalChange, CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y)

            CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint = New Point(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.X - args.HorizontalChange, CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y)

            CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point = New Point(CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X - 2 * args.HorizontalChange, CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y)

            ' Canvas.Left follows the drag by dx while figure 1 moves by -dx locally, so the
            ' vertical line holds its screen position; figure 0's start is untouched and its end
            ' absorbs the doubled change.
            Canvas.SetLeft(Me.AdornedElement, Canvas.GetLeft(Me.AdornedElement) + args.HorizontalChange)
            IsResized = True
            RaiseEvent Resize(Me, New RoutedEventArgs(Me.ResizeEvent))
        End If


        UpdatePointsProperties()

    End Sub 'HandleonLeft
    ' Handler for resizing from the top.
    Private Sub HandleonTop(sender As Object, args As DragDeltaEventArgs)

        ' Half the current width; in mode 3 the height must stay below it, the counterpart of the
        ' width limit in the side handlers.
        Dim AumentoMax = Math.Abs(DirectCast(DirectCast(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint.X - DirectCast(DirectCast(DirectCast(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X) / 2


        If _mode = 3 Then
            ' The new height is figure 1 start Y minus the change minus the apex Y. Without Sotto
            ' it must stay positive, with Sotto negative, and in both cases its size must stay
            ' under half the width. Example: width 100 and height 40 with a drag up of 15 give 55,
            ' which is not under 50, so the step is dropped.
            If ((CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y - args.VerticalChange - CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y > 0 And Not _sotto) Or (CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y - args.VerticalChange - CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y < 0 And _sotto)) And Math.Abs(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y - args.VerticalChange - CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y) < AumentoMax Then
                ' Every local Y except the apex shifts by -dy while Canvas.Top shifts by +dy, so
                ' the base points stay fixed on screen and only the apex follows the pointer.
                CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point = New Point(CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X, CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y - args.VerticalChange)
                CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint = New Point(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint.X, CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint.Y - args.VerticalChange)
                CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint = New Point(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.X, CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y - args.VerticalChange)
                Canvas.SetTop(Me.AdornedElement, Canvas.GetTop(Me.AdornedElement) + args.VerticalChange)
                IsResized = True
                RaiseEvent Resize(Me, New RoutedEventArgs(Me.ResizeEvent))
            End If
        Else

            ' Mode-4 branch: the height changes by twice the drag and must stay positive, like the
            ' bottom handle's check with the sign reversed.
            If CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y - 2 * args.VerticalChange - CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y > 0 Then
                CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point = New Point(CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X, CType(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.Y - args.VerticalChange)
                CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint = New Point(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint.X, CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(0).StartPoint.Y - args.VerticalChange)
                ' Figure 1's start moves by -2*dy locally and Canvas.Top by +dy, so the bottom end
                ' moves by -dy on screen, opposite to the top, while figure 0 keeps its screen
                ' position as the horizontal midline.
                CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint = New Point(CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.X, CType(CType(Me.AdornedElement, Path).Data, PathGeometry).Figures(1).StartPoint.Y - 2.0 * args.VerticalChange)
                Canvas.SetTop(Me.AdornedElement, Canvas.GetTop(Me.AdornedElement) + args.VerticalChange)
                IsResized = True
                RaiseEvent Resize(Me, New RoutedEventArgs(Me.ResizeEvent))
            End If

        End If

        UpdatePointsProperties()

    End Sub 'HandleonTop

    ' Arrange the Adorners.
    Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
        ' IngombroRet is the width of figure 0 and IngombroSotto the absolute height of figure 1,
        ' both in the path's local coordinates, which the adorner shares.
        Dim myPath As Path = CType(AdornedElement, Path)
        Dim IngombroRet As Double = (CType(CType(myPath.Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X - CType(myPath.Data, PathGeometry).Figures(0).StartPoint.X)
        Dim IngombroSotto As Double = (Math.Abs(CType(CType(myPath.Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y - CType(myPath.Data, PathGeometry).Figures(1).StartPoint.Y))

        ' desiredWidth and desiredHeight are the same for all the adorners
        ' so we're just using the cornerAdorner top,left
        Dim desiredWidth As Double = DesiredSize.Width
        Dim desiredHeight As Double = DesiredSize.Height

        ' Mode 3 puts handles on the real line ends: left and right at figure 0's ends on figure
        ' 1's base Y, and top on the apex.
        If _mode = 3 Then
            ' Each Rect subtracts half the size so the thumb is centred on its point.
            onLeft.Arrange(New Rect(CType(myPath.Data, PathGeometry).Figures(0).StartPoint.X - (desiredWidth / 2), CType(myPath.Data, PathGeometry).Figures(1).StartPoint.Y - (desiredHeight / 2), desiredWidth, desiredHeight))

            onRight.Arrange(New Rect((CType(CType(myPath.Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X) - (desiredWidth / 2), CType(myPath.Data, PathGeometry).Figures(1).StartPoint.Y - (desiredHeight / 2), desiredWidth, desiredHeight))

            onTop.Arrange(New Rect((CType(myPath.Data, PathGeometry).Figures(1).StartPoint.X) - (desiredWidth / 2), (CType(CType(myPath.Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y) - (desiredHeight / 2), desiredWidth, desiredHeight))
        Else
            ' The four-handle layout assumes the shape spans local 0 to IngombroRet by 0 to
            ' IngombroSotto and puts one handle at the middle of each edge.
            onLeft.Arrange(New Rect(-desiredWidth / 2, IngombroSotto / 2 - desiredHeight / 2, desiredWidth, desiredHeight))
            onRight.Arrange(New Rect(IngombroRet - (desiredWidth / 2), IngombroSotto / 2 - (desiredHeight / 2), desiredWidth, desiredHeight))
            onTop.Arrange(New Rect(IngombroRet / 2 - (desiredWidth / 2), -desiredHeight / 2, desiredWidth, desiredHeight))
            onBottom.Arrange(New Rect(IngombroRet / 2 - (desiredWidth / 2), IngombroSotto - (desiredHeight / 2), desiredWidth, desiredHeight))
        End If
        ' Refreshing P1 to P4 here keeps them current after layout changes that no drag caused.
        UpdatePointsProperties()

        Return finalSize
    End Function

    ''' <summary>
    ''' ByRef lets the caller's field receive the new thumb; a thumb that already exists is left
    ''' alone and not added twice.
    ''' </summary>
    Private Sub BuildAdornerCorner(ByRef cornerThumb As Thumb, customizedCursor As Cursor)
        If cornerThumb IsNot Nothing Then

            Return

        End If

        cornerThumb = New Thumb()

        ' Set some arbitrary visual characteristics.
        cornerThumb.Cursor = customizedCursor
        ' Sets Width to 12 and passes the same value to Height, giving a 12 by 12 square.
        cornerThumb.Height = InlineAssignHelper(cornerThumb.Width, 12)
        cornerThumb.Opacity = 0.7
        cornerThumb.Background = New SolidColorBrush(Colors.Yellow)

        ' Joining visualChildren is what lets the thumb render and take input through the
        ' overrides below.
        visualChildren.Add(cornerThumb)
    End Sub 'BuildAdornerCorner

    Private Sub EnforceSize(element As FrameworkElement)
        ' Equals is used because NaN = NaN is False while Double.Equals treats two NaNs as equal,
        ' so an unset size is replaced with the measured one.
        If element.Width.Equals(Double.NaN) Then

            element.Width = element.DesiredSize.Width

        End If


        If element.Height.Equals(Double.NaN) Then

            element.Height = element.DesiredSize.Height

        End If


        ' Caps the element at its parent's current rendered size when the parent is a
        ' FrameworkElement.
        Dim parentElement = TryCast(element.Parent, FrameworkElement)
        If parentElement IsNot Nothing Then
            element.MaxHeight = parentElement.ActualHeight
            element.MaxWidth = parentElement.ActualWidth
        End If
    End Sub 'EnforceSize

    ' Override the VisualChildrenCount and GetVisualChild properties to interface with 
    ' the adorner's visual collection.
    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            ' The index runs from 0 to Count - 1 in the order the thumbs were added: left, right,
            ' top, then bottom in mode 4.
            Return visualChildren.Count
        End Get
    End Property
    Protected Overrides Function GetVisualChild(index As Integer) As Visual
        Return visualChildren(index)
    End Function

    ''' <summary>
    ''' Assigns and returns in one expression, so a chained assignment fits on one line.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
        target = value
        Return value
    End Function
    ''' <summary>
    ''' Converts the handle points from local to canvas coordinates by adding Canvas.Left and
    ''' Canvas.Top.
    ''' </summary>
    Private Sub UpdatePointsProperties()
        Dim myPath As Path = CType(AdornedElement, Path)
        Dim IngombroRet As Double = (CType(CType(myPath.Data, PathGeometry).Figures(0).Segments(0), LineSegment).Point.X - CType(myPath.Data, PathGeometry).Figures(0).StartPoint.X)
        Dim IngombroSotto As Double = (Math.Abs(CType(CType(myPath.Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y - CType(myPath.Data, PathGeometry).Figures(1).StartPoint.Y))

        If _mode = 3 Then
            If Not _sotto Then

                ' Base at the bottom of the bounds, apex at the top. Example: Left 10, Top 20,
                ' width 100 and height 40 give P1 (10, 60), P2 (60, 20) and P3 (110, 60).
                P1 = New Point(Canvas.GetLeft(AdornedElement), Canvas.GetTop(AdornedElement) + IngombroSotto)
                P2 = New Point(Canvas.GetLeft(AdornedElement) + IngombroRet / 2, Canvas.GetTop(AdornedElement))
                P3 = New Point(Canvas.GetLeft(AdornedElement) + IngombroRet, Canvas.GetTop(AdornedElement) + IngombroSotto)

            Else
                ' With Sotto the signed local Y values of figure 1 are used directly, since the
                ' apex lies below the base.
                P1 = New Point(Canvas.GetLeft(AdornedElement), Canvas.GetTop(AdornedElement) + CType(myPath.Data, PathGeometry).Figures(1).StartPoint.Y)
                P2 = New Point(Canvas.GetLeft(AdornedElement) + IngombroRet / 2, Canvas.GetTop(AdornedElement) + CType(CType(myPath.Data, PathGeometry).Figures(1).Segments(0), LineSegment).Point.Y)
                P3 = New Point(Canvas.GetLeft(AdornedElement) + IngombroRet, Canvas.GetTop(AdornedElement) + CType(myPath.Data, PathGeometry).Figures(1).StartPoint.Y)

            End If

            ' Mode 3 has no fourth handle, so P4 gets a fixed constant instead of a shape point.
            P4 = New Point(-100000, -100000)
        Else

            ' Mid-edge points (left, top, right, bottom) matching the four-handle layout in
            ' ArrangeOverride.
            P1 = New Point(Canvas.GetLeft(AdornedElement), Canvas.GetTop(AdornedElement) + IngombroSotto / 2)
            P2 = New Point(Canvas.GetLeft(AdornedElement) + IngombroRet / 2, Canvas.GetTop(AdornedElement))
            P3 = New Point(Canvas.GetLeft(AdornedElement) + IngombroRet, Canvas.GetTop(AdornedElement) + IngombroSotto / 2)
            P4 = New Point(Canvas.GetLeft(AdornedElement) + IngombroRet / 2, Canvas.GetTop(AdornedElement) + IngombroSotto)

        End If

    End Sub
    ''' <summary>
    ''' Bubbling routed event raised by DragComleted; handlers can be attached on this adorner or on
    ''' an element above it in the tree.
    ''' </summary>
    Public Shared ReadOnly ResizeCompletedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ResizeCompleted", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(FanAdorner))

    ''' <summary>
    ''' The custom event forwards add, remove and raise to the routed event system, so VB's
    ''' AddHandler and RaiseEvent work with it.
    ''' </summary>
    Public Custom Event ResizeCompleted As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(FanAdorner.ResizeCompletedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(FanAdorner.ResizeCompletedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised after each accepted drag step, so listeners see every intermediate size.
    ''' </summary>
    Public Shared ReadOnly ResizeEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Resize", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(FanAdorner))
    Public Custom Event Resize As RoutedEventHandler

        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(FanAdorner.ResizeEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(FanAdorner.ResizeEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent

    End Event

End Class
End Namespace
