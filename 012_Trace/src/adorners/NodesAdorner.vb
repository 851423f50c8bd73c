' Shows one small draggable square, a WPF Thumb, over an adorned element at a given point, and
' turns its mouse actions into routed events on the adorner. The constructor creates the thumb,
' hosts it as the only visual child, and wires its click, right-click and drag notifications to
' handlers. Those handlers raise Click, MouseRightButton, Drag and ResizeCompleted. During a drag
' the adorner moves the thumb itself and stores the last step in OChange and VChange. _ActualNode
' holds the node's centre, which UpdateNode and dragging keep current for later layout passes.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Input
Namespace adorners
Public Class NodesAdorner
    Inherits Adorner
    ''' <summary>
    ''' Must not be Nothing, because BuildAdorner calls StartsWith on it. A value beginning with
    ''' "DRAG" gives a 12-unit blue thumb, and anything else a 7-unit thumb in the passed colour.
    ''' </summary>
    Public Info As String
    ''' <summary>
    ''' Assigned only through BuildAdorner's ByRef parameter, and every later member expects it to
    ''' be set.
    ''' </summary>
    Private adorn As Primitives.Thumb
    ''' <summary>
    ''' Centre of the thumb in adorner coordinates, which ArrangeOverride centres on.
    ''' </summary>
    Private _ActualNode As Point
    ''' <summary>
    ''' Horizontal and vertical step from the most recent DragDelta, so Drag handlers can follow the
    ''' move.
    ''' </summary>
    Public OChange As Double
    Public VChange As Double
    Private _Colore As SolidColorBrush
    Dim visualChildren As VisualCollection
    ''' <summary>
    ''' Registered once per type with bubbling, so handlers on elements above the adorner also
    ''' receive these events.
    ''' </summary>
    Public Shared ReadOnly ClickEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Click", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(NodesAdorner))
    Public Shared ReadOnly MouseRightEvent As RoutedEvent = EventManager.RegisterRoutedEvent("MouseRightButton", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(NodesAdorner))
    Public Shared ReadOnly ResizeCompletedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ResizeCompleted", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(NodesAdorner))
    Public Shared ReadOnly ResizeEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Resize", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(NodesAdorner))
    Public Shared ReadOnly DragEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Drag", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(NodesAdorner))
    Public Shared ReadOnly AKeyDownEvent As RoutedEvent = EventManager.RegisterRoutedEvent("KeyDN", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(NodesAdorner))
    Public Sub New(ByVal adornedElement As UIElement, ByVal T As String, ByVal p As Point, ByVal colore As SolidColorBrush)
        MyBase.New(adornedElement)
        _Colore = colore
        Info = T
        visualChildren = New VisualCollection(Me)
        _ActualNode = p
        ' Call a helper method to initialize the Thumbs
        ' with a customized cursors.
        BuildAdorner(adorn)
        ' Wired after BuildAdorner because adorn is Nothing until then. The preview event is used
        ' since Thumb marks the bubbling left-button-down handled when it begins a drag.
        AddHandler adorn.PreviewMouseLeftButtonDown, AddressOf AdornerClick
        AddHandler adorn.DragStarted, AddressOf DragStarting
        AddHandler adorn.DragCompleted, AddressOf DragComleted
        AddHandler adorn.DragDelta, AddressOf DragDelta
        AddHandler adorn.MouseRightButtonDown, AddressOf MouseRightClick
    End Sub
    ''' <summary>
    ''' Creates the thumb only when the reference is Nothing, so a repeated call does nothing.
    ''' </summary>
    Private Sub BuildAdorner(ByRef cornerThumb As Thumb)
        If cornerThumb Is Nothing Then
            cornerThumb = New Thumb
            cornerThumb.Cursor = Input.Cursors.Hand
            cornerThumb.Opacity = 0.8
            If Info.StartsWith("DRAG") Then
                ' InlineAssignHelper sets Width and returns the same value for Height, which makes
                ' the thumb square.
                cornerThumb.Height = InlineAssignHelper(cornerThumb.Width, 12)
                cornerThumb.Background = New SolidColorBrush(Colors.Blue)
            Else
                cornerThumb.Height = InlineAssignHelper(cornerThumb.Width, 7)
                cornerThumb.Background = _Colore
            End If
            ' Add the Thumb to the VisualTree.
            Me.visualChildren.Add(cornerThumb)
        End If
    End Sub
    ' Provide a default layout for the adorner.
    Protected Overrides Function MeasureOverride(ByVal constraint As Size) As Size
        ' The adorner asks for exactly the thumb's size, so ArrangeOverride receives a thumb-sized
        ' finalSize.
        adorn.Measure(constraint)
        Return adorn.DesiredSize
    End Function
    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size
        ' Centres the thumb on the node: a node at (50,30) with a 12×12 thumb gives a rectangle
        ' starting at (44,24).
        Dim desPoint As New Point((_ActualNode.X - finalSize.Width / 2), (_ActualNode.Y - (finalSize.Height / 2)))
        Dim desRect As New Rect(desPoint, finalSize)
        adorn.Arrange(desRect)
        Return finalSize
    End Function
    ''' <summary>
    ''' Puts the thumb's top-left corner at p, keeping its current size, and then requests a redraw.
    ''' </summary>
    Private Sub UpdatePosition(ByVal p As Point)
        Dim desPoint As New Point(p.X, p.Y)
        Dim desRect As New Rect(desPoint, RenderSize)
        adorn.Arrange(desRect)
        InvalidateVisual()
    End Sub
    ''' <summary>
    ''' Stores the new centre first so later arrange passes use it, then moves the thumb at once.
    ''' </summary>
    Public Sub UpdateNode(ByVal p As Point)
        _ActualNode = New Point(p.X, p.Y)
        UpdatePosition(p)
    End Sub
    ''' <summary>
    ''' Changes only the fill, so the thumb keeps the size chosen at construction.
    ''' </summary>
    Public Sub UpdateColor(ByVal c As SolidColorBrush)
        adorn.Background = c
    End Sub
    Private Sub EnforceSize(ByVal adornedElement As FrameworkElement)
        ' Double.Equals treats NaN as equal to itself, unlike =, so this detects an unset size and
        ' fills it from DesiredSize.
        If adornedElement.Width.Equals(Double.NaN) Then
            adornedElement.Width = adornedElement.DesiredSize.Width
        End If
        If adornedElement.Height.Equals(Double.NaN) Then
            adornedElement.Height = adornedElement.DesiredSize.Height
        End If
        ' When the parent is a FrameworkElement, the element's maximum size is capped to the
        ' parent's actual size.
        Dim parent As FrameworkElement = TryCast(adornedElement.Parent, FrameworkElement)
        If parent IsNot Nothing Then
            adornedElement.MaxHeight = parent.ActualHeight
            adornedElement.MaxWidth = parent.ActualWidth
        End If
    End Sub
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            Return Me.visualChildren.Count
        End Get
    End Property
    ''' <summary>
    ''' The collection holds the thumb as its only child, so index 0 is the only valid value.
    ''' </summary>
    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        Return visualChildren.Item(index)
    End Function
    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
    ''' <summary>
    ''' Routes add and remove to the routed-event store, so attaching through this event or through
    ''' AddHandler with ClickEvent is equivalent.
    ''' </summary>
    Public Custom Event Click As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(ClickEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(ClickEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Private Sub AdornerClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        MyBase.RaiseEvent(New RoutedEventArgs(NodesAdorner.ClickEvent))
    End Sub
    Public Custom Event MouseRightButton As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(MouseRightEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(MouseRightEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Private Sub MouseRightClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        MyBase.RaiseEvent(New RoutedEventArgs(NodesAdorner.MouseRightEvent))
    End Sub
    Public Custom Event ResizeCompleted As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(ResizeCompletedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(ResizeCompletedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Custom Event Resize As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(ResizeEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(ResizeEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Custom Event Drag As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(DragEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(DragEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Any finished drag raises ResizeCompleted, whatever the thumb's size or colour.
    ''' </summary>
    Private Sub DragComleted(ByVal sender As Object, ByVal args As DragCompletedEventArgs)
        MyBase.RaiseEvent(New RoutedEventArgs(NodesAdorner.ResizeCompletedEvent))
    End Sub
    Private Sub DragStarting(ByVal sender As Object, ByVal e As DragStartedEventArgs)
    End Sub
    Private Sub DragDelta(ByVal sender As Object, ByVal e As DragDeltaEventArgs)
        OChange = e.HorizontalChange
        VChange = e.VerticalChange
        ' Each delta is added to the stored centre. With the node at (50,30) and a change of
        ' (+4,−2), both the thumb and _ActualNode move to (54,28).
        UpdatePosition(New Point((_ActualNode.X + e.HorizontalChange), (_ActualNode.Y + e.VerticalChange)))
        _ActualNode = New Point((_ActualNode.X + e.HorizontalChange), (_ActualNode.Y + e.VerticalChange))
        ' Raised last, so handlers see the updated OChange, VChange and node position.
        MyBase.RaiseEvent(New RoutedEventArgs(NodesAdorner.DragEvent))
    End Sub
End Class
End Namespace
