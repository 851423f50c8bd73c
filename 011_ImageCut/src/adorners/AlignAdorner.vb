' Draws one thin guide line over an Image whose Source is a DrawingImage, and a one-letter code
' chooses which edge or centre line it is. The constructor builds only the Thumb that matches the
' code and adds it to the visual collection, which WPF reads through VisualChildrenCount and
' GetVisualChild. On each layout pass, ArrangeOverride places that Thumb using the drawing bounds,
' the shared TranslateTransform and the given length. Codes other than R, L, T, B, X and Y build
' nothing, so the adorner stays empty.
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
    Public Class AlignAdorner
        Inherits Adorner

        Private LeftS As Thumb
        Private RightS As Thumb
        Private BottomS As Thumb
        Private TopS As Thumb
        Private Cx As Thumb
        Private Cy As Thumb

        ''' <summary>
        ''' Code chosen at construction: R, L, T or B for an edge, X or Y for a centre line;
        ''' ArrangeOverride switches on it again.
        ''' </summary>
        Private _Dove As String
        Private _Len As Double
        ''' <summary>
        ''' Held by reference and read on every arrange, so offsets the caller changes after
        ''' construction move the line on the next pass.
        ''' </summary>
        Private _t As Media.TranslateTransform

        Private visualChildren As Media.VisualCollection

        Sub New(ByVal adornedElement As UIElement, Dove As String, Len As Double, t As Media.TranslateTransform)
            MyBase.New(adornedElement)
            visualChildren = New Media.VisualCollection(Me)
            _Dove = Dove
            _Len = Len
            _t = t
            Select Case Dove
                Case "R"
                    BuildAdornerCorner(RightS, Input.Cursors.None)
                Case "L"
                    BuildAdornerCorner(LeftS, Input.Cursors.None)
                Case "T"
                    BuildAdornerCorner(TopS, Input.Cursors.None)
                Case "B"
                    BuildAdornerCorner(BottomS, Input.Cursors.None)
                Case "X"
                    BuildAdornerCorner(Cx, Input.Cursors.None)
                Case "Y"
                    BuildAdornerCorner(Cy, Input.Cursors.None)
            End Select
        End Sub

        Protected Overrides Function ArrangeOverride(ByVal finalSize As System.Windows.Size) As System.Windows.Size

            Dim dr As Object = New Object

            Dim p As Object = New Object
            ' Fails with an invalid cast unless the adorned element is an Image showing a
            ' DrawingImage; dr is typed Object, so Bounds below is resolved by late binding.
            dr = DirectCast(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing

            Dim currentTransform As Media.TranslateTransform = _t
            Dim w As Double = dr.Bounds.Width
            Dim h As Double = dr.Bounds.Height
            Dim b As Double = 1.0
            Dim l As Double = _Len
            Dim ToLeft As Double
            ' ToLeft is an inset from the edge. It is zero when the referenced layer is TOP in any
            ' letter case or the group's opacity differs from 0.99. Otherwise it is the distance
            ' between the left bounds of the group's first and last children, so lefts of 10 and
            ' 35 give 25.
            If VSettings.ReferencedLayer.ToUpper = "TOP" Or DrGr(AdornedElement).Opacity <> 0.99 Then
                ToLeft = 0.0
            Else
                ToLeft = Math.Abs(DrGr(AdornedElement).Children.Item(0).Bounds.Left - DrGr(AdornedElement).Children.Item(DrGr(AdornedElement).Children.Count - 1).Bounds.Left)
            End If
            ' Top-left of the drawing shifted by the transform: bounds at (10, 5) with offsets
            ' (20, 25) give (30, 30). Vertical lines then start at -r.Y and horizontal ones at
            ' -r.X.
            Dim r As Point = New Point(dr.bounds.left, dr.bounds.top)
            r = currentTransform.Transform(r)

            Select Case _Dove
                Case "R"
                    ' Each Thumb is arranged 1 unit thick and _Len long. With w = 200, ToLeft = 0
                    ' and r.Y = 30, the right line sits at x 200, starting at y -30. T and B use
                    ' ToLeft as a vertical inset.
                    RightS.Arrange(New Rect(w - ToLeft, -r.Y, b, l))
                Case "L"
                    LeftS.Arrange(New Rect(ToLeft, -r.Y, b, l))
                Case "T"
                    TopS.Arrange(New Rect(-r.X, h - ToLeft, l, b))
                Case "B"
                    BottomS.Arrange(New Rect(-r.X, ToLeft, l, b))
                Case "Y"
                    Cy.Arrange(New Rect(-r.X, h / 2.0, l, b))
                Case "X"
                    Cx.Arrange(New Rect(w / 2.0, -r.Y, b, l))
            End Select

            Return finalSize
        End Function

        ''' <summary>
        ''' ByRef lets the new Thumb land in the field passed in; an existing Thumb is left alone,
        ''' so each one is built and added to the visual collection at most once.
        ''' </summary>
        Private Sub BuildAdornerCorner(ByRef cornerThumb As Thumb, ByVal customizedCursor As Cursor)
            If cornerThumb Is Nothing Then
                cornerThumb = New Thumb()
                cornerThumb.Cursor = customizedCursor
                cornerThumb.Height = InlineAssignHelper(cornerThumb.Width, _Len)
                cornerThumb.Opacity = 0.9
                cornerThumb.Background = New SolidColorBrush(Media.Colors.MediumBlue)
                cornerThumb.BorderBrush = New SolidColorBrush(Media.Colors.Red)
                cornerThumb.BorderThickness = New Thickness(1)
                visualChildren.Add(cornerThumb)
            End If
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
    End Class
End Namespace
