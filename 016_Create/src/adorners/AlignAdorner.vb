' Draws a single alignment guide over an image whose source is a DrawingImage, and a one-letter
' code picks which guide. The constructor creates only the Thumb that matches the code and adds it
' to the adorner's own visual collection. ArrangeOverride then places that same Thumb on every
' layout pass, using the drawing's bounds, the supplied TranslateTransform and an inset. The
' VisualChildrenCount and GetVisualChild overrides expose that collection so WPF renders the
' Thumb.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Namespace adorners
Public Class AlignAdorner

    Inherits Adorner
    ' Resizing adorner uses Thumbs for visual elements.  
    ' The Thumbs have built-in mouse input handling.
    Private LeftS As Primitives.Thumb
    Private RightS As Primitives.Thumb
    Private BottomS As Primitives.Thumb
    Private TopS As Primitives.Thumb
    Private Cx As Primitives.Thumb
    Private Cy As Primitives.Thumb

    ''' <summary>
    ''' _Dove holds the code ("R", "L", "T", "B", "X" or "Y"). Both the constructor and
    ''' ArrangeOverride switch on it, so the Thumb that gets created is the same one that gets
    ''' arranged.
    ''' </summary>
    Private _Dove As String
    Private _Len As Double
    Private _t As TranslateTransform
    Private _ForceTop As Boolean

    ''' <summary>
    ''' The VisualCollection field initializer runs right after MyBase.New and before the Select
    ''' below, so BuildAdornerCorner can already add to it. A code other than the six letters
    ''' creates no Thumb and leaves the adorner empty.
    ''' </summary>
    Public Sub New(ByVal adornedElement As UIElement, ByVal Dove As String, ByVal Len As Double, ByVal t As TranslateTransform, ByVal ForceTop As Boolean)
        MyBase.New(adornedElement)
        _Dove = Dove : _Len = Len : _t = t : _ForceTop = ForceTop

        Select Case Dove
            Case "R"
                BuildAdornerCorner(RightS, Cursors.None)
            Case "L"
                BuildAdornerCorner(LeftS, Cursors.None)
            Case "T"
                BuildAdornerCorner(TopS, Cursors.None)
            Case "B"
                BuildAdornerCorner(BottomS, Cursors.None)
            Case "X"
                BuildAdornerCorner(Cx, Cursors.None)
            Case "Y"
                BuildAdornerCorner(Cy, Cursors.None)
        End Select
    End Sub


    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size

        ' Typing this as Object makes the Bounds accesses below late-bound.
        Dim aDrawing As New Object

        ' Throws InvalidCastException unless the adorned element is an Image whose Source is a
        ' DrawingImage.
        aDrawing = CType(CType(AdornedElement, Image).Source, DrawingImage).Drawing

        ' Arrange the thumb.
        Dim myTT As TranslateTransform = _t

        Dim w As Double = aDrawing.Bounds.Width
        Dim h As Double = aDrawing.Bounds.Height

        Dim x1 As Double = 1
        Dim y1 As Double = 1

        Dim EH As Double = _Len

        Dim OffsetTop As Double
        ' Or evaluates every operand, so the DrGr calls run even when the setting is "TOP".
        ' Otherwise the inset is the horizontal distance between the left edges of the first and
        ' last children.
        If VariabiliGlobali.VSettings.ReferencedLayer.ToUpper = "TOP" Or Not DrGr(AdornedElement).Opacity = 0.99 Or _ForceTop Then
            OffsetTop = 0
        Else
            OffsetTop = Math.Abs(DrGr(AdornedElement).Children(0).Bounds.Left - DrGr(AdornedElement).Children(DrGr(AdornedElement).Children.Count - 1).Bounds.Left)
        End If

        Dim h1 As Point = New Point(aDrawing.bounds.left, aDrawing.bounds.top)

        ' The drawing's top-left corner is moved by the transform, and its negated coordinates are
        ' used below. For example, bounds top-left (5, 20) with a transform of (30, 40) gives h1 =
        ' (35, 60), so a vertical guide is arranged at y = -60.
        h1 = myTT.Transform(h1)

        ' Vertical guides get a slot 1 unit wide and _Len tall, and horizontal guides get one 1
        ' unit tall and _Len wide. With w = 200 and an inset of 10, "R" sits at x = 190 and "L" at
        ' x = 10, while "X" and "Y" sit at half the width or height.
        Select Case _Dove
            Case "R"
                RightS.Arrange(New Rect(w - OffsetTop, -h1.Y, x1, EH))
            Case "L"
                LeftS.Arrange(New Rect(OffsetTop, -h1.Y, x1, EH))
            Case "T"
                TopS.Arrange(New Rect(-h1.X, h - OffsetTop, EH, y1))
            Case "B"
                BottomS.Arrange(New Rect(-h1.X, OffsetTop, EH, y1))
            Case "Y"
                Cy.Arrange(New Rect(-h1.X, h / 2, EH, y1))
            Case "X"
                Cx.Arrange(New Rect(w / 2, -h1.Y, x1, EH))
        End Select


        Return finalSize
    End Function

    ' Helper method to instantiate the corner Thumbs, set the Cursor property, 
    ' set some appearance properties, and add the elements to the visual tree.
    Private Sub BuildAdornerCorner(ByRef cornerThumb As Primitives.Thumb, ByVal customizedCursor As Cursor)
        ' Because cornerThumb is passed ByRef, the assignment below writes the caller's field, and
        ' a Thumb that already exists is kept rather than added twice.
        If cornerThumb IsNot Nothing Then Return

        cornerThumb = New Primitives.Thumb()

        ' Set some arbitrary visual characteristics.
        cornerThumb.Cursor = customizedCursor
        ' Sets Width and Height both to _Len.
        cornerThumb.Height = InlineAssignHelper(cornerThumb.Width, _Len)
        cornerThumb.Opacity = 0.9
        cornerThumb.Background = New SolidColorBrush(Colors.MediumBlue)
        cornerThumb.BorderBrush = New SolidColorBrush(Colors.Red)
        cornerThumb.BorderThickness = New Thickness(1)

        visualChildren.Add(cornerThumb)
    End Sub

    Private Sub EnforceSize(ByVal adornedElement As FrameworkElement)
        ' Equals is used because NaN = NaN is False while Double.NaN.Equals(Double.NaN) is True.
        ' Here NaN means no explicit size was set.
        If adornedElement.Width.Equals(Double.NaN) Then
            adornedElement.Width = adornedElement.DesiredSize.Width
        End If
        If adornedElement.Height.Equals(Double.NaN) Then
            adornedElement.Height = adornedElement.DesiredSize.Height
        End If

        ' Caps the element at its parent's current rendered size. This step is skipped when the
        ' parent isn't a FrameworkElement.
        Dim parent As FrameworkElement = TryCast(adornedElement.Parent, FrameworkElement)
        If parent IsNot Nothing Then
            adornedElement.MaxHeight = parent.ActualHeight
            adornedElement.MaxWidth = parent.ActualWidth
        End If
    End Sub

#Region "Overrides"
    ' Override the VisualChildrenCount and GetVisualChild properties to interface with 
    ' the adorner's visual collection.
    ' Collection of visual children.
    Private visualChildren As New VisualCollection(Me)
    ' The number of visual children in the adorner's visual tree.
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            Return visualChildren.Count
        End Get
    End Property

    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        ' WPF passes an index from 0 to VisualChildrenCount - 1.
        Return visualChildren(index)
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function
  
#End Region
End Class
End Namespace
