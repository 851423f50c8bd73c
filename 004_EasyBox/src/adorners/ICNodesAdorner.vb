Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media


Namespace adorners
''' <summary>
''' Draws one Thumb handle centred on a node point over the adorned element. Its left and right
''' button presses become the routed events Click and MouseRightButton, which bubble from this
''' adorner.
''' </summary>
Public Class ICNodesAdorner
    Inherits Adorner
    ' Resources for the node handle
    Private adorn As Primitives.Thumb
    Private _ActualNode As Point
    Private _Colore As System.Windows.Media.SolidColorBrush
    Public Info As String
    ' To store and manage the adorner's visual children.
    Private visualChildren As VisualCollection


    Public Shared ReadOnly ClickEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("Click", RoutingStrategy.Bubble, _
        GetType(RoutedEventHandler), GetType(ICNodesAdorner))

    Public Shared ReadOnly MouseRightEvent As RoutedEvent = _
         EventManager.RegisterRoutedEvent("MouseRightButton", RoutingStrategy.Bubble, _
         GetType(RoutedEventHandler), GetType(ICNodesAdorner))
    ''' <summary>
    ''' Initialize the node adorner
    ''' </summary>
    ''' <param name="adornedElement">The element being adorned</param>
    ''' <param name="p">The point of the node</param>
    ''' <param name="colore">The RGB color</param>
    Sub New(adornedElement As UIElement, T As String, p As Point, colore As SolidColorBrush)
        ' Info must be set before BuildAdorner, which reads it. A Nothing value makes StartsWith
        ' throw.
        MyBase.New(adornedElement)
        _Colore = colore
        Info = T

        ' Must exist before BuildAdorner adds the thumb to it.
        visualChildren = New VisualCollection(Me)

        ' Initialize the various resources
        _ActualNode = p
        ' adorn is passed ByRef so BuildAdorner assigns the field. It is Nothing here, so the
        ' thumb is always built.
        BuildAdorner(adorn)
        ' The preview event is used because Thumb handles MouseLeftButtonDown itself to start a
        ' drag, which would hide a plain handler.
        AddHandler adorn.PreviewMouseLeftButtonDown, AddressOf AdornerClick
        AddHandler adorn.MouseRightButtonDown, AddressOf MouseRightClick
    End Sub

    Private Sub BuildAdorner(ByRef cornerThumb As Primitives.Thumb)
        ' Only build the adorner once.
        If cornerThumb Is Nothing Then
            cornerThumb = New Primitives.Thumb
            cornerThumb.Cursor = Cursors.Hand
            cornerThumb.Opacity = 0.6
            ' Handles whose Info begins with "DRAG" are 12 by 12 and blue, ignoring colore. All
            ' others are 10 by 10 in colore. The test is case-sensitive.
            If Info.StartsWith("DRAG") Then
                ' Sets Width and returns the same value for Height, keeping the handle square.
                cornerThumb.Height = InlineAssignHelper(cornerThumb.Width, 12)
                cornerThumb.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Blue)
            Else
                cornerThumb.Height = InlineAssignHelper(cornerThumb.Width, 10)
                cornerThumb.Background = _Colore
                cornerThumb.BorderBrush = _Colore
            End If
            ' Add the Thumb to the adorner's Visual Children Collection.
            visualChildren.Add(cornerThumb)
        End If
    End Sub

    Protected Overrides Function MeasureOverride(ByVal constraint As Size) As Size
        adorn.Measure(constraint)
        Return adorn.DesiredSize
    End Function

    ' Arrange the Adorners.
    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size
        ' Centres the thumb on the node: node (100, 50) with size 10 by 10 gives a rect starting
        ' at (95, 45).
        Dim adornerX As Double = _ActualNode.X - finalSize.Width / 2.0
        Dim adornerY As Double = _ActualNode.Y - finalSize.Height / 2.0
        Dim TempLocation As New Point(adornerX, adornerY)
        Dim TempRect As New Rect(TempLocation, finalSize)
        adorn.Arrange(TempRect)
        Return finalSize
    End Function
    Private Sub UpdatePosition(ByVal p As Point)
        ' Puts the thumb's top-left corner at p, not its centre, until the next arrange pass.
        Dim TempLocation As New Point(p.X, p.Y)
        Dim TempRect As New Rect(TempLocation, Me.RenderSize)
        adorn.Arrange(TempRect)
        Me.InvalidateVisual()
    End Sub
    Public Sub UpdateNode(ByVal p As Point)

        ' Stored first because InvalidateVisual forces a new layout pass, and ArrangeOverride then
        ' re-centres the thumb on this point.
        _ActualNode = New Point(p.X, p.Y)
        UpdatePosition(p)
    End Sub
    Public Sub UpdateColor(ByVal c As SolidColorBrush)
        ' Only Background changes. BorderBrush keeps the colour given at construction.
        adorn.Background = c
    End Sub
    '''' <summary>
    '''' This method ensures that the Widths and Heights are initialized.  Sizing to content produces
    '''' Width and Height values of Double.NaN.  Because this Adorner explicitly resizes, the Width and Height
    '''' need to be set first.  It also sets the maximum size of the adorned element.  
    '''' </summary>
    Private Sub EnforceSize(ByVal adornedElement As FrameworkElement)
        ' Equals is used because NaN = NaN is False.
        If adornedElement.Width.Equals(Double.NaN) Then
            adornedElement.Width = adornedElement.DesiredSize.Width
        End If
        If adornedElement.Height.Equals(Double.NaN) Then
            adornedElement.Height = adornedElement.DesiredSize.Height
        End If

        Dim parent As FrameworkElement = TryCast(adornedElement.Parent, FrameworkElement)
        If parent IsNot Nothing Then
            adornedElement.MaxHeight = parent.ActualHeight
            adornedElement.MaxWidth = parent.ActualWidth
        End If
    End Sub

    ''' <summary>
    ''' Must stay in step with GetVisualChild so WPF renders and hit-tests the thumb.
    ''' </summary>
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            Return visualChildren.Count
        End Get
    End Property

    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        Return visualChildren(index)
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
    ' Custom event that wraps the Click.
    Public Custom Event Click As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(ClickEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(ClickEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ' Handler for the Click of the adorner.  
    Private Sub AdornerClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' The raised event carries no mouse position and leaves the original press unhandled.
        Me.RaiseEvent(New RoutedEventArgs(ClickEvent))
    End Sub

    ' Custom event that wraps the right mouse button click.
    Public Custom Event MouseRightButton As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(MouseRightEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(MouseRightEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    ' Handler for the right mouse button click of the adorner.  
    Private Sub MouseRightClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Me.RaiseEvent(New RoutedEventArgs(MouseRightEvent))
    End Sub
End Class
End Namespace
