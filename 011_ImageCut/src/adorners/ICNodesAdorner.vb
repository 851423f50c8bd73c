' Shows a single clickable Thumb marker centred on a point of the adorned element and turns
' presses on it into bubbling routed events. The constructor stores the label, colour and point,
' builds the Thumb and wires its left and right mouse-down handlers, which raise Click and
' MouseRightButton from the adorner. MeasureOverride and ArrangeOverride size the adorner to the
' Thumb and centre it on the stored point. UpdateNode and UpdateColor move or recolour the marker
' afterwards.
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Documents
Imports ZenviTroWDLL.LavorazioneShared

Namespace adorners
    Public Class ICNodesAdorner
        Inherits Adorner

        ''' <summary>
        ''' Label supplied by the owner; a value starting with DRAG selects the larger blue marker.
        ''' </summary>
        Public Info As String
        Private adorn As Primitives.Thumb
        ''' <summary>
        ''' Centre of the marker; ArrangeOverride centres the Thumb on it and UpdateNode replaces
        ''' it.
        ''' </summary>
        Private _ActualNode As Point
        Private _Colore As SolidColorBrush


        Public Shared ReadOnly ClickEvent As RoutedEvent = _
           EventManager.RegisterRoutedEvent("Click", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ICNodesAdorner))

        Public Shared ReadOnly MouseRightEvent As RoutedEvent = _
           EventManager.RegisterRoutedEvent("MouseRightButton", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ICNodesAdorner))

        Private visualChildren As Media.VisualCollection

        ''' <summary>
        ''' Info and _Colore must be set before BuildAdorner reads them, and visualChildren must
        ''' exist before the Thumb is added; the handlers can be attached only after adorn is built.
        ''' </summary>
        Sub New(ByVal adornedElement As UIElement, T As String, p As Point, colore As SolidColorBrush)
            MyBase.New(adornedElement)
            _Colore = colore
            Info = T

            visualChildren = New Media.VisualCollection(Me)
            _ActualNode = p
            BuildAdorner(adorn)
            AddHandler adorn.PreviewMouseLeftButtonDown, New MouseButtonEventHandler(AddressOf AdornerClick)
            AddHandler adorn.MouseRightButtonDown, New MouseButtonEventHandler(AddressOf MouseRightClick)
        End Sub

        Private Sub BuildAdorner(ByRef cornerThumb As Thumb)
            If cornerThumb Is Nothing Then
                cornerThumb = New Thumb
                cornerThumb.Cursor = Input.Cursors.Hand
                cornerThumb.Opacity = 0.6
                ' Throws if Info is Nothing, since StartsWith is called on it. DRAG markers are 12
                ' by 12 in blue; all others are 10 by 10 with the given brush for fill and border.
                If Info.StartsWith("DRAG") Then
                    cornerThumb.Height = InlineAssignHelper(cornerThumb.Width, 12.0)
                    cornerThumb.Background = New SolidColorBrush(Media.Colors.Blue)
                Else
                    cornerThumb.Height = InlineAssignHelper(cornerThumb.Width, 10.0)
                    cornerThumb.Background = _Colore
                    cornerThumb.BorderBrush = _Colore
                End If

                visualChildren.Add(cornerThumb)
            End If
        End Sub

        ''' <summary>
        ''' Reports the Thumb's measured size, for example 10 by 10, as the adorner's own desired
        ''' size.
        ''' </summary>
        Protected Overrides Function MeasureOverride(ByVal constraint As Size) As Size
            adorn.Measure(constraint)
            Return adorn.DesiredSize
        End Function

        Protected Overrides Function ArrangeOverride(ByVal finalSize As System.Windows.Size) As System.Windows.Size
            ' Shifts by half the size so the node is the centre: node (100, 50) with size 10 by 10
            ' gives a rectangle at (95, 45).
            Dim newpoint = New Point(_ActualNode.X - (finalSize.Width / 2.0), _ActualNode.Y - (finalSize.Height / 2.0))
            Dim rg = New Rect(newpoint, finalSize)
            adorn.Arrange(rg)

            Return finalSize
        End Function

        ''' <summary>
        ''' Places the Thumb with its top-left at p at once. InvalidateVisual also invalidates
        ''' arrange, so the next pass re-centres it on _ActualNode.
        ''' </summary>
        Private Sub UpdatePosition(p As Point)
            Dim newpoint = New Point(p.X, p.Y)
            Dim rg = New Rect(newpoint, Me.RenderSize)
            adorn.Arrange(rg)
            Me.InvalidateVisual()
        End Sub

        Public Sub UpdateNode(p As Point)
            _ActualNode = New Point(p.X, p.Y)
            UpdatePosition(p)
        End Sub

        Public Sub UpdateColor(c As SolidColorBrush)
            ' Only the fill changes; the border keeps whatever brush it already had.
            adorn.Background = c
        End Sub


        Private Sub EnforceSize(ByVal adornedElement As FrameworkElement)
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

        Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
            Get
                Return visualChildren.Count
            End Get
        End Property

        Protected Overrides Function GetVisualChild(ByVal index As Integer) As Media.Visual
            Return visualChildren(index)
        End Function

        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
            target = value
            Return value
        End Function

        ''' <summary>
        ''' Handlers are stored in the routed event system, so ancestors of the adorner also receive
        ''' Click as it bubbles. The sender given to RaiseEvent is ignored, and the routed source is
        ''' the adorner.
        ''' </summary>
        Public Custom Event Click As RoutedEventHandler
            AddHandler(value As RoutedEventHandler)
                Me.AddHandler(ClickEvent, value)
            End AddHandler

            RemoveHandler(value As RoutedEventHandler)
                Me.RemoveHandler(ClickEvent, value)
            End RemoveHandler

            RaiseEvent(sender As Object, e As RoutedEventArgs)
                Me.RaiseEvent(e)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Thumb marks the bubbling left-button-down as handled to start a drag, but this preview
        ''' handler still runs. As a result, Click fires on press, not on release.
        ''' </summary>
        Private Sub AdornerClick(sender As Object, e As MouseButtonEventArgs)
            RaiseEvent Click(Me, New RoutedEventArgs(ClickEvent))
        End Sub

        Public Custom Event MouseRightButton As RoutedEventHandler
            AddHandler(value As RoutedEventHandler)
                Me.AddHandler(MouseRightEvent, value)
            End AddHandler

            RemoveHandler(value As RoutedEventHandler)
                Me.RemoveHandler(MouseRightEvent, value)
            End RemoveHandler

            RaiseEvent(sender As Object, e As RoutedEventArgs)
                Me.RaiseEvent(e)
            End RaiseEvent
        End Event

        Private Sub MouseRightClick(sender As Object, e As MouseButtonEventArgs)
            RaiseEvent MouseRightButton(Me, New RoutedEventArgs(MouseRightEvent))
        End Sub
    End Class
End Namespace
