' Overlays one Label on an adorned Image and centres it over the image's drawing bounds. The label
' is the adorner's only logical and visual child, so layout, rendering and input all go through
' it. Its left-button-down and double-click are re-raised as the adorner's own bubbling Click and
' DoubleClick routed events, which callers attach to through the custom CLR events.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Namespace LabelAdorner
Public Class LAbelAdorner
  Inherits Adorner

  Dim _logicalChildren As ArrayList
  Dim _textBlock As Label
  Public Uiel As UIElement

  Public Sub New(ByVal adornedElement As UIElement, ByVal textBlock As Label)
    MyBase.New(adornedElement)
    _textBlock = textBlock
    Uiel = adornedElement
    AddLogicalChild(_textBlock)
    AddVisualChild(_textBlock)
    AddHandler _textBlock.MouseDoubleClick, AddressOf DoppioClick
    AddHandler _textBlock.MouseLeftButtonDown, AddressOf Clicche
  End Sub

  ''' <summary>
  ''' The adorner takes exactly the size the label asks for within the constraint.
  ''' </summary>
  Protected Overrides Function MeasureOverride(ByVal constraint As System.Windows.Size) As System.Windows.Size
    _textBlock.Measure(constraint)
    Return _textBlock.DesiredSize
  End Function

  Protected Overrides Function ArrangeOverride(ByVal finalSize As System.Windows.Size) As System.Windows.Size
    Dim myImageDrawing = New Object

    myImageDrawing = CType(CType(AdornedElement, Image).Source, DrawingImage).Drawing
    ' Centres the label on the drawing: bounds of 200 by 100 and a final size of 60 by 20 give a
    ' location of (70, 40). The casts throw unless the adorned element is an Image whose Source is
    ' a DrawingImage.
    Dim location As Point = New Point((myImageDrawing.bounds.width / 2) - (finalSize.Width / 2), (myImageDrawing.bounds.height / 2) - (finalSize.Height / 2))

    ' Create a rect that represents the desired position and size of the 
    ' single textblock child.
    Dim rect As New Rect(location, finalSize)

    ' Arrange the child in the desired location
    _textBlock.Arrange(rect)
    Return finalSize
  End Function

  Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
    Get
      Return 1
    End Get
  End Property

  Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
    ' Only index 0 is valid, matching VisualChildrenCount of 1.
    If index <> 0 Then
      Throw New ArgumentOutOfRangeException("index")
    End If
    Return _textBlock
  End Function

  Protected Overrides ReadOnly Property LogicalChildren() As IEnumerator
    Get
      ' Built on first enumeration and reused afterwards.
      If (_logicalChildren Is Nothing) Then
        _logicalChildren = New ArrayList
        _logicalChildren.Add(_textBlock)
      End If
      Return _logicalChildren.GetEnumerator()
    End Get
  End Property

  Private Sub DoppioClick()
    ' Raised from the adorner itself, so the event's Source is the adorner rather than the label.
    Me.RaiseEvent(New RoutedEventArgs(LAbelAdorner.DoubleClickEvent))
  End Sub

  Private Sub Clicche()
    Me.RaiseEvent(New RoutedEventArgs(LAbelAdorner.ClickEvent))
  End Sub

  ' Provide a CLR accessor for the event 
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

  ' Provide a CLR accessor for the event 
  Public Custom Event DoubleClick As RoutedEventHandler
    AddHandler(value As RoutedEventHandler)
      Me.AddHandler(DoubleClickEvent, value)
    End AddHandler

    RemoveHandler(value As RoutedEventHandler)
      Me.RemoveHandler(DoubleClickEvent, value)
    End RemoveHandler

    RaiseEvent(sender As Object, e As RoutedEventArgs)
      Me.RaiseEvent(e)
    End RaiseEvent
  End Event

  Public Shared ReadOnly DoubleClickEvent As RoutedEvent = _
EventManager.RegisterRoutedEvent("DoubleClick", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(LAbelAdorner))

  Public Shared ReadOnly ClickEvent As RoutedEvent = _
EventManager.RegisterRoutedEvent("Click", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(LAbelAdorner))

End Class
End Namespace
