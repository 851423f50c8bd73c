' Draws three read-only text labels around an Image whose Source is a DrawingImage, showing a
' width, a height and the diagonal computed from them. The constructor styles the labels,
' registers them as visual and logical children, and wires their mouse events. ArrangeOverride
' then places the labels from the drawing's bounds, with the Mode string choosing the side for the
' height label. Clicks and double-clicks on any label are re-raised from the adorner as bubbling
' routed events, so a listener sees one adorner rather than three text boxes.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Collections
Namespace MeasureLabelAdorner
    Public Class MeasureLabelAdorner
        Inherits Adorner
        ''' <summary>
        ''' Filled lazily by LogicalChildren the first time it is enumerated.
        ''' </summary>
        Private _logicalChildren As ArrayList
        Private _labelW As New TextBox
        Private _labelH As New TextBox
        Private _labelD As New TextBox
        Private _Mode As String
        ''' <summary>
        ''' Owns the three labels for rendering and hit testing; VisualChildrenCount and
        ''' GetVisualChild expose it to WPF.
        ''' </summary>
        Private visualChildren As VisualCollection
        Public Uiel As UIElement
        ''' <summary>
        ''' Mode "R" puts the height label left of the drawing; any other value, Nothing included,
        ''' puts it on the right.
        ''' </summary>
        Sub New(ByVal adornedElement As UIElement, ByVal W As Double, ByVal H As Double, ByVal formatstr As String, ByVal Mode As String)
            MyBase.New(adornedElement)
            Me._Mode = Mode
            visualChildren = New VisualCollection(Me)

            ' Clearing Style stops application-wide TextBox styles from overriding the fixed look
            ' set below.
            Me._labelW.Style = Nothing
            Me._labelH.Style = Nothing
            Me._labelD.Style = Nothing
            Me._labelW.IsReadOnly = True
            Me._labelH.IsReadOnly = True
            Me._labelD.IsReadOnly = True
            Me._labelW.VerticalContentAlignment = VerticalAlignment.Center
            Me._labelH.VerticalContentAlignment = VerticalAlignment.Center
            Me._labelD.VerticalContentAlignment = VerticalAlignment.Center
            Me._labelW.HorizontalContentAlignment = HorizontalAlignment.Center
            Me._labelH.HorizontalContentAlignment = HorizontalAlignment.Center
            Me._labelD.HorizontalContentAlignment = HorizontalAlignment.Center
            Me._labelW.BorderBrush = New SolidColorBrush(Colors.Gray)
            Me._labelW.BorderThickness = New Thickness(1.5)
            Me._labelH.BorderBrush = New SolidColorBrush(Colors.Gray)
            Me._labelH.BorderThickness = New Thickness(1.5)
            Me._labelD.BorderBrush = New SolidColorBrush(Colors.Gray)
            Me._labelD.BorderThickness = New Thickness(1.5)
            ' All three labels share one fixed 60 by 22 size, which ArrangeOverride relies on when
            ' it takes the width label's size for every rectangle.
            Me._labelW.Width = 60
            Me._labelH.Width = 60
            Me._labelD.Width = 60
            Me._labelW.Height = 22
            Me._labelH.Height = 22
            Me._labelD.Height = 22
            Me._labelW.Background = New SolidColorBrush(Color.FromArgb(180, 220, 220, 220))
            Me._labelH.Background = New SolidColorBrush(Color.FromArgb(180, 220, 220, 220))
            Me._labelD.Background = New SolidColorBrush(Color.FromArgb(180, 220, 220, 220))
            Me._labelW.FontSize = 11
            Me._labelH.FontSize = 11
            Me._labelD.FontSize = 11
            Me._labelW.FontWeight = FontWeights.Bold
            Me._labelH.FontWeight = FontWeights.Bold
            Me._labelD.FontWeight = FontWeights.Bold
            ' Example: W=3, H=4 and format "0" give the labels 3, 4 and 5, the last being
            ' Sqrt(9+16).
            Me._labelW.Text = Format$(W, formatstr)
            Me._labelH.Text = Format$(H, formatstr)
            Me._labelD.Text = Format$(Math.Sqrt(W ^ 2 + H ^ 2), formatstr)
            Me.Uiel = adornedElement

            ' Each label must be both a logical child (for resources and event routing) and a
            ' visual child; without the visual add it would never be drawn.
            Me.AddLogicalChild(Me._labelW)
            visualChildren.Add(Me._labelW)
            Me.AddLogicalChild(Me._labelH)
            visualChildren.Add(Me._labelH)
            Me.AddLogicalChild(Me._labelD)
            visualChildren.Add(Me._labelD)

            ' The handlers take no parameters, using VB relaxed delegate conversion;
            ' PreviewMouseLeftButtonDown tunnels, so Click is raised before the TextBox itself
            ' handles the press.
            AddHandler Me._labelW.MouseDoubleClick, AddressOf DoppioClick
            AddHandler Me._labelW.PreviewMouseLeftButtonDown, AddressOf Clicche
            AddHandler Me._labelH.MouseDoubleClick, AddressOf DoppioClick
            AddHandler Me._labelH.PreviewMouseLeftButtonDown, AddressOf Clicche
            AddHandler Me._labelD.MouseDoubleClick, AddressOf DoppioClick
            AddHandler Me._labelD.PreviewMouseLeftButtonDown, AddressOf Clicche
        End Sub

        ''' <summary>
        ''' Only the width label is measured, and its size is reported as the adorner's desired
        ''' size.
        ''' </summary>
        Protected Overrides Function MeasureOverride(ByVal constraint As System.Windows.Size) As System.Windows.Size
            Me._labelW.Measure(constraint)
            Return Me._labelW.DesiredSize
        End Function
        Protected Overrides Function ArrangeOverride(ByVal finalSize As System.Windows.Size) As System.Windows.Size
            Dim VisualB As Object = New Object
            ' AdornedElement must be an Image with a DrawingImage Source or these casts throw
            ' InvalidCastException; Bounds is then read through late binding on an Object.
            VisualB = CType(CType(AdornedElement, Image).Source, DrawingImage).Drawing
            Dim Desidered As Size
            Desidered = New Size(Me._labelW.Width, Me._labelW.Height)
            ' Positions are relative to the adorned element. Example with 100 by 50 bounds and 60
            ' by 22 labels in mode "R": height at (-62, 14) left of the drawing, width at (20, 52)
            ' centred below, diagonal at (52, 3) just right of centre.
            If _Mode = "R" Then
                Dim P As New Point(-Desidered.Width - 2, VisualB.bounds.height / 2 - Desidered.Height / 2)
                Dim R As New Rect(P, Desidered)
                Me._labelH.Arrange(R)
                P = New Point(VisualB.bounds.width / 2 - Desidered.Width / 2, VisualB.bounds.height + 2)
                R = New Rect(P, Desidered)
                Me._labelW.Arrange(R)
                P = New Point(VisualB.bounds.width / 2 + 2, VisualB.bounds.height / 2 - Desidered.Height)
                R = New Rect(P, Desidered)
                Me._labelD.Arrange(R)
            Else
                ' Same example in any other mode: height at (102, 14) right of the drawing, width
                ' again at (20, 52), diagonal at (-12, 3) ending just left of centre.
                Dim P As New Point(VisualB.bounds.width + 2, VisualB.bounds.height / 2 - Desidered.Height / 2)
                Dim R As New Rect(P, Desidered)
                Me._labelH.Arrange(R)
                P = New Point(VisualB.bounds.width / 2 - Desidered.Width / 2, VisualB.bounds.height + 2)
                R = New Rect(P, Desidered)
                Me._labelW.Arrange(R)
                P = New Point(VisualB.bounds.width / 2 - 2 - Desidered.Width, VisualB.bounds.height / 2 - Desidered.Height)
                R = New Rect(P, Desidered)
                Me._labelD.Arrange(R)
            End If
            Return finalSize
        End Function
        Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
            Get
                ' Fixed at three to match the labels added to visualChildren, so GetVisualChild is
                ' only asked for indexes 0 to 2.
                Return 3
            End Get
        End Property
        Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
            Return visualChildren(index)
        End Function
        Protected Overrides ReadOnly Property LogicalChildren() As IEnumerator
            Get
                If Me._logicalChildren Is Nothing Then
                    Me._logicalChildren = New ArrayList
                    Me._logicalChildren.Add(Me._labelW)
                    Me._logicalChildren.Add(Me._labelH)
                    Me._logicalChildren.Add(Me._labelD)
                End If
                Return Me._logicalChildren.GetEnumerator
            End Get
        End Property

        ''' <summary>
        ''' Handlers for this bubbling event are kept in the element's routed-event store by the
        ''' custom event below, not in a delegate field.
        ''' </summary>
        Public Shared ReadOnly DoubleClickEvent As RoutedEvent = EventManager.RegisterRoutedEvent("DoubleClick", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(MeasureLabelAdorner))
        Private Sub DoppioClick()
            ' The RaiseEvent block ignores the sender passed here; the routed source is the
            ' adorner, so handlers cannot tell which of the three labels was double-clicked.
            RaiseEvent DoubleClick(Me, New RoutedEventArgs(MeasureLabelAdorner.DoubleClickEvent))
        End Sub
        Public Custom Event DoubleClick As RoutedEventHandler
            AddHandler(ByVal value As RoutedEventHandler)
                [AddHandler](MeasureLabelAdorner.DoubleClickEvent, value)
            End AddHandler
            RemoveHandler(ByVal value As RoutedEventHandler)
                [RemoveHandler](MeasureLabelAdorner.DoubleClickEvent, value)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
                MyBase.RaiseEvent(e)
            End RaiseEvent
        End Event
        ''' <summary>
        ''' Same pattern as DoubleClick, raised by the preview left-button press on any label.
        ''' </summary>
        Public Shared ReadOnly ClickEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Click", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(MeasureLabelAdorner))
        Private Sub Clicche()
            RaiseEvent Click(Me, New RoutedEventArgs(MeasureLabelAdorner.ClickEvent))
        End Sub
        Public Custom Event Click As RoutedEventHandler
            AddHandler(ByVal value As RoutedEventHandler)
                [AddHandler](MeasureLabelAdorner.ClickEvent, value)
            End AddHandler
            RemoveHandler(ByVal value As RoutedEventHandler)
                [RemoveHandler](MeasureLabelAdorner.ClickEvent, value)
            End RemoveHandler
            RaiseEvent(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
                MyBase.RaiseEvent(e)
            End RaiseEvent
        End Event
    End Class
End Namespace
