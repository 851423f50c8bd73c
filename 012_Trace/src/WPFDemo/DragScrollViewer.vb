Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Namespace WPFDemo
''' <summary>
''' A ScrollViewer class that supports click and drag scrolling of its content.
''' </summary>
    Public Class DragScrollViewer
        Inherits ScrollViewer

#Region "FIELDS"
    ''' <summary>
    ''' This class reads it only when the left button goes down. Setting it does not halt a drag or
    ''' glide already under way.
    ''' </summary>
    Private _StopScroll As Boolean = False
    Public Property StopScroll As Boolean
        Get
            Return _StopScroll
        End Get
        Set(ByVal value As Boolean)
            _StopScroll = value
        End Set
    End Property
    ''' <summary>
    ''' Set from the XAML (CanMove="True"); when False a press never starts a drag.
    ''' </summary>
    Public Property CanMove As Boolean = True
    'The friction to apply to scroll motion
    Private _friction As Double = DEFAULT_FRICTION

        'Used to keep track of the user dragging the mouse
        Private _previousPreviousPoint As Point
        Private _previousPoint As Point
        Private _currentPoint As Point
        Private _mouseDown As Boolean = False
        Private _isDragging As Boolean = False

        'The scroll polling interval in milliseconds
        Private Const DRAG_POLLING_INTERVAL As Double = 10

        'Timer which starts when the use begins a drag, it then monitors the drag state
        Private _dragScrollTimer As DispatcherTimer = Nothing

        'We provide friction so that it optionally slows down as it pans.
        Private Const DEFAULT_FRICTION As Double = 0.2
        ''' <summary>
        ''' The Friction setter clamps values into this range.
        ''' </summary>
        Private Const MINIMUM_FRICTION As Double = 0.0
        Private Const MAXIMUM_FRICTION As Double = 1.0

        'Helper class to easily capture the scrollView's momentum.
        Private Class Vector
            Private m_X As Double
            Private m_Y As Double

            ''' <summary>
            ''' The Length of (3, 4) is 5. The glide continues while this is at least one pixel.
            ''' </summary>
            Public ReadOnly Property Length As Double
                Get
                    Return Math.Sqrt(Me.X * Me.X + Me.Y * Me.Y)
                End Get
            End Property
            Public Sub New(x__1 As Double, y__2 As Double)
                Me.X = x__1
                Me.Y = y__2
            End Sub
        ''' <summary>
        ''' Returns a new instance, so "Momentum *= k" replaces Momentum rather than changing it in
        ''' place.
        ''' </summary>
        Public Shared Operator *(ByVal vector As Vector, ByVal scalar As Double) As Vector
            Return New Vector(vector.X * scalar, vector.Y * scalar)
        End Operator

            Public Property X As Double
                Get
                    Return m_X
                End Get
                Set(ByVal value As Double)
                    m_X = value
                End Set
            End Property
            Public Property Y As Double
                Get
                    Return m_Y
                End Get
                Set(ByVal value As Double)
                    m_Y = value
                End Set
            End Property
        End Class
#End Region

#Region "PROPERTIES"

        ''' <summary>
        ''' The friction to apply to the scrolling to smooth it out. Set between 0->1, with 0 being
        ''' no friction at all and 1 being ... no momentum at all. The typical value for a ScrollViewer,
        ''' which the default is set to, is 0.2.
        ''' </summary>
        Public Property Friction As Double
        Get
            Return _friction
        End Get
        Set(ByVal value As Double)
            ' Out-of-range values are clamped: 1.5 becomes 1.0 and -0.3 becomes 0.0.
            _friction = Math.Min(Math.Max(value, MINIMUM_FRICTION), MAXIMUM_FRICTION)
        End Set
    End Property

        Private Property Momentum As Vector
            Get
                Return m_Momentum
            End Get
            Set(ByVal value As Vector)
                m_Momentum = value
            End Set
        End Property

        Private ReadOnly Property Velocity As Vector
            Get
                ' Pointer movement since the last tick.
                Return New Vector(_currentPoint.X - _previousPoint.X, _currentPoint.Y - _previousPoint.Y)
            End Get
        End Property

        Private ReadOnly Property PreviousVelocity As Vector
            Get
                ' Movement between the two previous ticks, one tick behind Velocity.
                Return New Vector(_previousPoint.X - _previousPreviousPoint.X, _previousPoint.Y - _previousPreviousPoint.Y)
            End Get
        End Property

#End Region

#Region "CLASS METHODS"

        ''' <summary>
        ''' Initializes a new instance of the DragScrollViewer class.
        ''' </summary>
        Public Sub New()
            MyBase.New()

        End Sub

#End Region

#Region "EVENT HANDLERS"

        ''' <summary>
        ''' Prepare to slide the scroll viewer when the mouse leaves it.
        ''' </summary>
        ''' <param name="e">The event that provides the mouse's position</param>
        ''' <remarks>When the mouse leaves, we:
        '''     End any drag that is currently being performed
        '''     Applies some _momentum_ to the scroll so that it continues
        ''' </remarks>
        Protected Overrides Sub OnMouseLeave(ByVal e As System.Windows.Input.MouseEventArgs)
            MyBase.OnMouseLeave(e)
            ' If a drag is active, the last movement becomes Momentum so the content keeps gliding
            ' after the pointer leaves.
            CancelDrag(PreviousVelocity)
        End Sub

        ''' <summary>
        ''' When the left mouse is pushed, we calculate the new drag.
        ''' </summary>
        ''' <param name="e">Describes the event that provides the mouse's location</param>
        Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As System.Windows.Input.MouseButtonEventArgs)
        ' Same as "CanMove And Not StopScroll And Zooming": a press starts a drag only when all conditions
        ' hold.
        If CanMove AndAlso Not (StopScroll Or Not Zooming) Then
            ' All three points take the press position, so both velocities are zero until the
            ' pointer moves.
            _currentPoint = InlineAssignHelper(_previousPoint, InlineAssignHelper(_previousPreviousPoint, e.GetPosition(Me)))

            ' Stops any glide left over from an earlier drag. It also ensures Momentum is set
            ' before the timer can first tick.
            Me.Momentum = New Vector(0, 0)
            BeginDrag()
        End If
        
        End Sub

        ''' <summary>
        ''' For the first mouse move after clicking (to begin the drag), start the polling process to move the 
        ''' scroll.
        ''' </summary>
        ''' <param name="e">Describes the event that provides mouse state information</param>
        Protected Overrides Sub OnPreviewMouseMove(e As System.Windows.Input.MouseEventArgs)

            ' Updated on every move, even with no button down, so the bounds check sees the latest
            ' position.
            _currentPoint = e.GetPosition(Me)

            'If we're the first move since the mouse button is first pressed, then start the drag
            If _mouseDown AndAlso Not _isDragging Then
                ' Only the first move after a press starts the timer; later moves just update
                ' _currentPoint.
                _isDragging = True
                DragScroll()
            End If

        End Sub

        ''' <summary>
        ''' At the end of the drag, reset the state so it stops scrolling.
        ''' </summary>
        ''' <param name="e">Describes the event that provides the mouse's release point</param>
        Protected Overrides Sub OnPreviewMouseUp(e As System.Windows.Input.MouseButtonEventArgs)

            ' Releasing any button ends the drag, not only the left one.
            CancelDrag(PreviousVelocity)

        End Sub

#End Region

#Region "METHODS"

        ''' <summary>
        ''' Marks the start of a drag and sets the cursor.
        ''' </summary>
        Private Sub BeginDrag()
            _mouseDown = True
        If Zooming Then
            Me.Cursor = Cursors.ScrollAll
        Else
            Me.Cursor = Cursors.Arrow
        End If
        
        End Sub

        ''' <summary>
        ''' Resets the state to indicate the drag has ended.
        ''' </summary>
        Private Sub CancelDrag(ByVal velocityToUse As Vector)

            ' Momentum changes only if a drag was under way, so a click with no movement leaves it
            ' at the zero set on press.
            If _isDragging Then
                Me.Momentum = velocityToUse
            End If

            _isDragging = False
            _mouseDown = False
            Me.Cursor = Cursors.Arrow
        End Sub

        ''' <summary>
        ''' Used to set the timer that executes the move operation asynchronously
        ''' </summary>
        Protected Sub DragScroll()
            'Create and start a timer at a given interval, to move the content, calculating the new position
            'based on friction and how far the pointer is away from start point.
            Dim timeInterval As Double = DRAG_POLLING_INTERVAL
            ' This guard keeps one timer and one Tick handler across drags. The timer keeps
            ' running after release until the glide dies out.
            If _dragScrollTimer Is Nothing Then
                _dragScrollTimer = New DispatcherTimer()
                AddHandler _dragScrollTimer.Tick, AddressOf TickDragScroll
                ' Ticks every 10 ms. DispatcherTimer raises Tick on the UI thread, so the handler
                ' can scroll the control directly.
                _dragScrollTimer.Interval = New TimeSpan(0, 0, 0, 0, CInt(timeInterval))
                _dragScrollTimer.Start()
            End If
        End Sub

    ''' <summary>
    ''' Checks the state and current distance from start to pointer, and performs the scrolling action based on that
    ''' information.
    ''' </summary>
    Private Sub TickDragScroll(ByVal sender As Object, ByVal e As EventArgs)
        'We ensure:
        '   Screen boundaries are taking into account for the elastic-band type of motion
        '   If the mouse moves _beyond_ the region of the scrollviewer that it stops scrolling.

        If _isDragging Then
            'Update _momentum based on the last few movements of the mouse.
            'Compare the current point to the last point to pan the display the right amount.
            Dim scrollViewerPoint As Point = Me.TransformToVisual(Me).Transform(New Point(0, 0))
            ' Transforming to itself gives (0, 0), so these bounds are the control's own area, in
            ' the same coordinates as e.GetPosition(Me).
            Dim scrollViewerBounds As Rect = New Rect(scrollViewerPoint, Me.RenderSize)

            'Perform the scroll if the current point is within the area of the scroll viewer. If not, then we
            'still need to end the drag, but we don't need to do a scroll
            If scrollViewerBounds.Contains(_currentPoint) Then
                'Mouse/cursor/point did not leave tracking area, so continue to scroll
                PerformScroll(PreviousVelocity)
            End If

            If Not _mouseDown Then
                CancelDrag(Velocity)
            End If

            'Now prepare for the next event in time (when the timer comes back around), shifting values
            'from most current to previous.
            _previousPreviousPoint = _previousPoint
            ' Shifting the points here makes the next tick scroll by the movement seen during this
            ' tick.
            _previousPoint = _currentPoint
        Else
            'We're no longer actively being dragged, but look for ongoing _momentum_ that is applied to 
            'the scrolled movement until the _momentum_ decays.
            If Me.Momentum.Length >= 1 Then
                'We're still in _momentum mode, so adjust and do another scroll
                'Adjust for decay based on friction.
                Me.Momentum *= (1 - _friction / 4)
                ' Each tick scales Momentum by 1 - Friction / 4. At the default 0.2 that is 0.95,
                ' so a 20-pixel push falls to about 12 after 10 ticks. With Friction 0 the factor
                ' is 1, and the glide ends only when a later press resets Momentum.
                PerformScroll(Me.Momentum)
            Else
                If _dragScrollTimer IsNot Nothing Then
                    'Relinquish any timer once the drag is complete.
                    RemoveHandler _dragScrollTimer.Tick, AddressOf TickDragScroll
                    _dragScrollTimer.Stop()
                    ' Cleared so that DragScroll creates and starts a new timer on the next drag.
                    _dragScrollTimer = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends a drag from outside (the window calls it when a click starts drawing or picks a node),
    ''' with no glide left over.
    ''' </summary>
    Public Sub ExternalCancelDrug()
        CancelDrag(New Vector(0, 0))
    End Sub

    ''' <summary>
    ''' Housekeeping method to shut down the drag scrolling process
    ''' </summary>
    Private Sub CancelDrag()
        _isDragging = False
        Me.Momentum = Me.Velocity
    End Sub

    ''' <summary>
    ''' Performns the actual scroll motion by moving a bit from where
    ''' the view currently is, based on the displacement  
    ''' </summary>
    ''' <param name="displacement">The distance the view is to be moved</param>
    ''' <remarks>
    ''' We need take into account any limitation on the movement of the
    ''' view - we shouldn't show slop beyond boundaries
    ''' </remarks>
    Private Sub PerformScroll(ByVal displacement As Vector)

        ' Subtracting the displacement makes the content follow the pointer. The low end is
        ' clamped at 0: an offset of 30 with displacement.Y of 50 scrolls to 0, not -20.
        Dim currentCalculatedVerticalOffset As Double = Math.Max(0, Me.VerticalOffset - displacement.Y)
        Me.ScrollToVerticalOffset(currentCalculatedVerticalOffset)

        Dim currentCalculatedHorizontalOffset As Double = Math.Max(0, Me.HorizontalOffset - displacement.X)
        Me.ScrollToHorizontalOffset(currentCalculatedHorizontalOffset)
    End Sub

#End Region

    ''' <summary>
    ''' Nothing until the first press. The timer only starts after a press, so Tick never reads it
    ''' unset.
    ''' </summary>
    Private m_Momentum As Vector

    ''' <summary>
    ''' Writes value into target by reference and returns it, so one statement can chain several
    ''' assignments.
    ''' </summary>
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function

End Class
    
End Namespace
