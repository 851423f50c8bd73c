' Adds four corner thumbs to an Image whose Source is a DrawingImage, so the user can resize its
' drawing by dragging them. DragStarting takes the drawing's bounds, less PEN_SIZE, as the
' reference rectangle and zeroes the summed drag. Each corner's DragDelta handler then adds to
' that sum, builds a ScaleTransform as a ratio against the reference rectangle and sets it on the
' DrawingGroup. It also shifts the element on its Canvas when a top or left edge moves, records
' size, position and corner, and raises Resize. DragComleted raises ResizeCompleted once a drag
' has resized anything. With Proportional off, snapX and snapY pull the dragged corner onto a
' nearby coordinate in assix, assixc, assiy or assiyc, so those lists and canv must be set before
' such a drag.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports VStudioWDLL

Namespace adorners
    ' A simple custom adorner that allows to resize UIElements.
Public Class ResizingAdorner
    Inherits Adorner

    ' Resize thumbs
    Private topLeft As Thumb
    Private topRight As Thumb
    Private bottomLeft, bottomRight As Thumb

    ''' <summary>
    ''' Divisor for the drawing's opacity during a drag: an opacity of 1.0 becomes 0.01. Since the
    ''' result is below the 0.9 test, later deltas in the same drag don't divide it again.
    ''' </summary>
    Private Factor As Double = 100
    ''' <summary>
    ''' Reference rectangle captured at drag start; every scale factor is a ratio against its Width
    ''' or Height, so a zero width or height makes the ratio infinite or NaN.
    ''' </summary>
    Private _r As Rect = New Rect()


    ''' <summary>
    ''' MyBase.New runs first, and the visualChildren initializer follows it, so the collection
    ''' exists before BuildAdornerCorner adds thumbs to it.
    ''' </summary>
    Sub New(ByVal adornedElement As UIElement)
        MyBase.New(adornedElement)
        ' Each thumb must be built here, through the ByRef parameter, before its handlers are
        ' attached below; otherwise AddHandler would act on Nothing.
        BuildAdornerCorner(topLeft, Cursors.SizeNWSE)
        BuildAdornerCorner(topRight, Cursors.SizeNESW)
        BuildAdornerCorner(bottomLeft, Cursors.SizeNESW)
        BuildAdornerCorner(bottomRight, Cursors.SizeNWSE)
        AddHandler bottomLeft.DragDelta, AddressOf HandleBottomLeft
        AddHandler bottomRight.DragDelta, AddressOf HandleBottomRight
        AddHandler topLeft.DragDelta, AddressOf HandleTopLeft
        AddHandler topRight.DragDelta, AddressOf HandleTopRight

        ' All four thumbs share the same start and completion handlers; only the DragDelta
        ' handlers differ per corner.
        AddHandler bottomRight.DragStarted, AddressOf Me.DragStarting
        AddHandler bottomRight.DragCompleted, AddressOf Me.DragComleted
        AddHandler topRight.DragStarted, AddressOf Me.DragStarting
        AddHandler topRight.DragCompleted, AddressOf Me.DragComleted
        AddHandler bottomLeft.DragStarted, AddressOf Me.DragStarting
        AddHandler bottomLeft.DragCompleted, AddressOf Me.DragComleted
        AddHandler topLeft.DragStarted, AddressOf Me.DragStarting
        AddHandler topLeft.DragCompleted, AddressOf Me.DragComleted

        
    End Sub

    ''' <summary>
    ''' Resets the per-drag state so each drag scales from the drawing's size at the moment it
    ''' began, not from the size after earlier drags.
    ''' </summary>
    Public Sub DragStarting(ByVal sender As Object, ByVal args As DragStartedEventArgs)
        'NOT MOVE IF MORE THEN ONE ELEMENT IS SELECTED
        If selectedElements.Count > 1 Then
            Return
        End If
        Dim geo As New Object


        ' geo is an Object, so Bounds below is resolved by late binding at run time.
        geo = CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing


        ' Example: bounds of 200 by 100 give a reference of 200 - PEN_SIZE by 100 - PEN_SIZE.
        Dim si As New Size(geo.bounds.size.width - PEN_SIZE, geo.bounds.size.height - PEN_SIZE)
        _r = New Rect(si)
        ' The summed changes restart at zero, so the first delta's scale is relative to the size
        ' just captured.
        GlobalHChange = 0
        GlobalVChange = 0

        OriginalSize = _r
        ' PreviousSize starts equal to the starting size, so a handler reading it before any delta
        ' sees no change.
        PreviousSize = New Rect(_r.Size)
        ' Hoff and Voff hold where inside the thumb the mouse went down; the snap calls subtract
        ' them to turn the mouse position into the thumb's position.
        Hoff = args.HorizontalOffset
        Voff = args.VerticalOffset
    End Sub

    ''' <summary>
    ''' Drag totals summed over each DragDelta of the current drag, plus any snap corrections; the
    ''' handlers divide them by the reference size.
    ''' </summary>
    Dim GlobalHChange, GlobalVChange As Double
    Dim Hoff, Voff As Double

    ''' <summary>
    ''' Reference size at drag start, kept for handlers of the Resize events.
    ''' </summary>
    Public OriginalSize As Rect = New Rect()
    ''' <summary>
    ''' Drawing bounds after the last delta, including the current scale; PreviousSize takes its old
    ''' size first, but only once Actualsize has a nonzero width.
    ''' </summary>
    Public Actualsize As Rect = New Rect()
    Public PreviousSize As Rect = New Rect()
    ''' <summary>
    ''' "BR", "TR", "TL" or "BL", set by whichever corner handler ran last.
    ''' </summary>
    Public Corner As String
    ''' <summary>
    ''' X is the element's Canvas left and Y its top plus the drawing's height, that is, its bottom
    ''' edge.
    ''' </summary>
    Public ActualPosition As Point = New Point()
    ''' <summary>
    ''' Set to True by every delta handler; DragComleted raises ResizeCompleted only when it is
    ''' True.
    ''' </summary>
    Public IsResized As Boolean = False ' se l'oggetto in questione è stato ridimensionato
    Public Proportional As Boolean
    Public ActualScale As New ScaleTransform
    ''' <summary>
    ''' Guide coordinates for snapping: assix and assixc are searched by snapX, assiy and assiyc by
    ''' snapY. A For Each over Nothing throws, so they must be assigned before a non-proportional
    ''' drag.
    ''' </summary>
    Public assix, assixc, assiy, assiyc As List(Of Double)
    Public canv As Canvas
    ''' <summary>
    ''' Refreshes the size and position from the drawing's final bounds, then raises
    ''' ResizeCompleted.
    ''' </summary>
    Private Sub DragComleted(ByVal sender As Object, ByVal args As DragCompletedEventArgs)

        If selectedElements.Count > 1 Then
            Return
        End If

        If IsResized Then
            If Actualsize.Width <> 0 Then PreviousSize = New Rect(Actualsize.Size)

            Actualsize = CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

            ActualPosition.X = Canvas.GetLeft(AdornedElement)
            ' Top plus height gives the bottom edge, matching what the delta handlers store.
            ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

            Me.RaiseEvent(New RoutedEventArgs(ResizeCompletedEvent))


        End If

    End Sub
    ''' <summary>
    ''' The drawing's origin stays fixed under a ScaleTransform with no center, so dragging the
    ''' bottom-right corner needs no Canvas move.
    ''' </summary>
    Private Sub HandleBottomRight(ByVal sender As Object, ByVal args As DragDeltaEventArgs)
        'NOT MOVE IF MORE THEN ONE ELEMENT IS SELECTED
        If selectedElements.Count > 1 Then
            Return
        End If
        Dim horizontalChange, verticalChange As Double
        Dim scale As ScaleTransform
        ' Proportional mode drives both axes from the horizontal drag. Example: a width of 200 and
        ' a summed drag of +50 give a scale of 250 / 200 = 1.25 on both axes.
        If Proportional Then
            GlobalHChange = GlobalHChange + args.HorizontalChange
            GlobalVChange = GlobalHChange
            horizontalChange = (_r.Width + GlobalHChange) / _r.Width
            verticalChange = (horizontalChange)

            scale = New ScaleTransform(horizontalChange, verticalChange)
        Else
            ' The mouse position plus half the thumb, minus Hoff, is the corner's Canvas X.
            ' Example: mouse at 106 with Hoff 4 gives 108. If a guide lies at 110 within
            ' tolerance, snapX returns 2 and the corner jumps onto it.
            GlobalHChange = GlobalHChange + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + (bottomRight.Width / 2) - Hoff)
            GlobalVChange = GlobalVChange + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + (bottomRight.Height / 2) - Voff)
            horizontalChange = (_r.Width + GlobalHChange) / _r.Width
            ' Dragging down adds height, so the vertical total is added here.
            verticalChange = (_r.Height + GlobalVChange) / _r.Height

            scale = New ScaleTransform(horizontalChange, verticalChange)
        End If
        ActualScale = scale
        Dim geo As New GeometryDrawing
        Dim geoGroup As DrawingGroup = CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing

        TrasformGeo.PenThick(geoGroup, 0)
        ' Opacity is lowered only while above 0.9, so it falls once per drag, not on every delta.
        If CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
            CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
        End If


        ' The new transform replaces the previous one, so the scale is absolute against the
        ' reference size, not compounded delta by delta.
        CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = scale

        If Actualsize.Width <> 0 Then PreviousSize = New Rect(Actualsize.Size)

        ' Bounds here include the transform just set, so Actualsize is the scaled size.
        Actualsize = CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds()

        ActualPosition.X = Canvas.GetLeft(AdornedElement)
        ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

        Corner = "BR"
        IsResized = True
        Me.RaiseEvent(New RoutedEventArgs(ResizeEvent))
    End Sub

    ''' <summary>
    ''' For the top-right corner, dragging up gives a negative vertical change and must enlarge the
    ''' drawing, so the vertical total is subtracted.
    ''' </summary>
    Private Sub HandleTopRight(ByVal sender As Object, ByVal args As DragDeltaEventArgs)
        'NOT MOVE IF MORE THEN ONE ELEMENT IS SELECTED
        If selectedElements.Count > 1 Then
            Return
        End If
        Dim horizontalChange, verticalChange As Double
        Dim scale As ScaleTransform

        ' Proportional mode here follows the vertical drag. Example: a height of 100 and a total
        ' of -20 give (100 + 20) / 100 = 1.2 on both axes.
        If Proportional Then
            GlobalVChange = GlobalVChange + args.VerticalChange
            GlobalHChange = GlobalVChange
            verticalChange = (_r.Height - GlobalVChange) / _r.Height
            horizontalChange = (verticalChange)
            scale = New ScaleTransform(horizontalChange, verticalChange)
        Else
            ' All thumbs are 12 by 12, so bottomRight's size serves as the half-thumb offset for
            ' any corner.
            GlobalHChange = GlobalHChange + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + (bottomRight.Width / 2) - Hoff)
            GlobalVChange = GlobalVChange + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + (bottomRight.Height / 2) - Voff)
            horizontalChange = (_r.Width + GlobalHChange) / _r.Width
            verticalChange = (_r.Height - GlobalVChange) / _r.Height
            scale = New ScaleTransform(horizontalChange, verticalChange)
        End If
        ActualScale = scale
        Dim geoGroup As DrawingGroup = CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing

        TrasformGeo.PenThick(geoGroup, 0)
        If CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
            CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
        End If

        CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = scale

        ' The drawing grows down from its fixed origin, so the element's top is moved by the same
        ' vertical change, snap included, to keep the bottom edge in place.
        If Proportional Then
            Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange)
        Else
            Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + (bottomRight.Height / 2) - Voff))

        End If
        If Actualsize.Width <> 0 Then
            Me.PreviousSize = New Rect(Actualsize.Size)
        End If
        Me.Actualsize = CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds()
        Corner = "TR"

        Me.ActualPosition.X = Canvas.GetLeft(Me.AdornedElement)
        Me.ActualPosition.Y = Canvas.GetTop(Me.AdornedElement) + Actualsize.Height
        IsResized = True

        Me.RaiseEvent(New RoutedEventArgs(ResizeEvent))
    End Sub

    ''' <summary>
    ''' Both edges move at this corner, so both totals are subtracted: dragging up and left gives
    ''' negative changes and a scale above 1.
    ''' </summary>
    Private Sub HandleTopLeft(ByVal sender As Object, ByVal args As DragDeltaEventArgs)
        'NOT MOVE IF MORE THEN ONE ELEMENT IS SELECTED
        If selectedElements.Count > 1 Then
            Return
        End If
        Dim horizontalChange, verticalChange As Double
        Dim scale As ScaleTransform

        If Proportional Then
            GlobalVChange = GlobalVChange + args.VerticalChange
            GlobalHChange = GlobalVChange
            verticalChange = (_r.Height - GlobalVChange) / _r.Height
            horizontalChange = (verticalChange)
            ' Both axes take the vertical ratio; horizontalChange equals verticalChange here.
            scale = New ScaleTransform(horizontalChange, horizontalChange)

        Else
            GlobalHChange = GlobalHChange + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + (bottomRight.Width / 2) - Hoff)
            GlobalVChange = GlobalVChange + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + (bottomRight.Height / 2) - Voff)
            ' Example: a width of 200 and a horizontal total of -40 give (200 + 40) / 200 = 1.2.
            horizontalChange = (_r.Width - GlobalHChange) / _r.Width
            verticalChange = (_r.Height - GlobalVChange) / _r.Height
            scale = New ScaleTransform(horizontalChange, verticalChange)
        End If
        ActualScale = scale

        Dim geoGroup As DrawingGroup = CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing

        TrasformGeo.PenThick(geoGroup, 0)
        If CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
            CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
        End If
        CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = scale

        If Me.Proportional Then
            ' The left edge follows the vertical change, the same value that drives the scale,
            ' converted to a width change by the drawing's aspect ratio.
            Canvas.SetLeft(Me.AdornedElement, Canvas.GetLeft(Me.AdornedElement) + args.VerticalChange * _r.Width / _r.Height)
            Canvas.SetTop(Me.AdornedElement, Canvas.GetTop(Me.AdornedElement) + args.VerticalChange)
        Else
            ' The same snap corrections that went into the totals move the left and top edges, so
            ' the opposite corner stays in place.
            Canvas.SetLeft(Me.AdornedElement, Canvas.GetLeft(Me.AdornedElement) + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + (bottomRight.Width / 2) - Hoff))
            Canvas.SetTop(Me.AdornedElement, Canvas.GetTop(Me.AdornedElement) + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + (bottomRight.Height / 2) - Voff))

        End If
        If Actualsize.Width <> 0 Then PreviousSize = New Rect(Actualsize.Size)
        Me.Actualsize = CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds()
        Corner = "TL"
        Me.ActualPosition.X = Canvas.GetLeft(Me.AdornedElement)
        Me.ActualPosition.Y = Canvas.GetTop(Me.AdornedElement) + Actualsize.Height
        IsResized = True


        Me.RaiseEvent(New RoutedEventArgs(ResizeEvent))
    End Sub

    ''' <summary>
    ''' The bottom-left corner mirrors the top-right one: width is subtracted because the left edge
    ''' moves, and height is added because the bottom edge moves.
    ''' </summary>
    Private Sub HandleBottomLeft(ByVal sender As Object, ByVal args As DragDeltaEventArgs)
        'NOT MOVE IF MORE THEN ONE ELEMENT IS SELECTED
        If selectedElements.Count > 1 Then
            Return
        End If
        Dim horizontalChange, verticalChange As Double
        Dim scale As ScaleTransform
        ' Proportional mode follows the horizontal drag. Example: a width of 200 and a total of
        ' -50 give 250 / 200 = 1.25 on both axes.
        If Proportional Then
            GlobalHChange = GlobalHChange + args.HorizontalChange
            GlobalVChange = GlobalHChange
            horizontalChange = (_r.Width - GlobalHChange) / _r.Width
            verticalChange = (horizontalChange)
            scale = New ScaleTransform(horizontalChange, verticalChange)

        Else

            GlobalHChange = GlobalHChange + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + (bottomRight.Width / 2) - Hoff)
            GlobalVChange = GlobalVChange + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + (bottomRight.Height / 2) - Voff)
            horizontalChange = (_r.Width - GlobalHChange) / _r.Width
            verticalChange = (_r.Height + GlobalVChange) / _r.Height
            scale = New ScaleTransform(horizontalChange, verticalChange)
        End If
        ActualScale = scale
        Dim geoGroup As DrawingGroup = CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing

        TrasformGeo.PenThick(geoGroup, 0)
        If CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
            CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
        End If

        CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = scale
        ' Only the left edge moves here; the top stays, since the drawing grows downward from its
        ' origin.
        If Proportional Then
            Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.HorizontalChange)
        Else
            Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + (bottomRight.Width / 2) - Hoff))
        End If

        If Actualsize.Width <> 0 Then PreviousSize = New Rect(Actualsize.Size)
        Me.Actualsize = CType(CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds()
        Corner = "BL"
        Me.ActualPosition.X = Canvas.GetLeft(Me.AdornedElement)
        Me.ActualPosition.Y = Canvas.GetTop(Me.AdornedElement) + Actualsize.Height
        IsResized = True
        Me.RaiseEvent(New RoutedEventArgs(ResizeEvent))
    End Sub


    ' Arrange the Adorners.
    Protected Overrides Function ArrangeOverride(ByVal finalSize As Size) As Size
        Dim bodyGeo As New Object
        Dim geoGroup As Object = CType(DirectCast(AdornedElement, System.Windows.Controls.Image).Source, DrawingImage).Drawing
        Dim geoWidth As Double = geoGroup.Bounds.Width
        Dim geoHeight As Double = geoGroup.Bounds.Height

        ' desired size for the control 
        Dim desiredWidth As Double = Me.DesiredSize.Width
        Dim desiredHeight As Double = Me.DesiredSize.Height


        ' The adorner's DesiredSize serves as each thumb's size, and half of it as the offset that
        ' centers the thumb on the corner.
        Me.topLeft.Arrange(New Rect(-desiredWidth / 2, -desiredHeight / 2, desiredWidth, desiredHeight))
        Me.topRight.Arrange(New Rect(geoWidth - desiredWidth / 2, -desiredHeight / 2, desiredWidth, desiredHeight))
        Me.bottomLeft.Arrange(New Rect(-desiredWidth / 2, geoHeight - desiredHeight / 2, desiredWidth, desiredHeight))

        Me.bottomRight.Arrange(New Rect(geoWidth - desiredWidth / 2, geoHeight - desiredHeight / 2, desiredWidth, desiredHeight))

        Return finalSize
    End Function

    ''' <summary>
    ''' ByRef lets the new Thumb reach the caller's field. A thumb that already exists is left
    ''' unchanged, so no second copy is added to visualChildren.
    ''' </summary>
    Private Sub BuildAdornerCorner(ByRef cornerThumb As Thumb, ByVal customizedCursor As Cursor)
        If cornerThumb IsNot Nothing Then
            Return
        End If

        cornerThumb = New Thumb()

        ' Set some arbitrary visual characteristics.
        cornerThumb.Cursor = customizedCursor
        ' InlineAssignHelper sets Width to 12 and returns 12, so both sides become 12.
        cornerThumb.Height = InlineAssignHelper(cornerThumb.Width, 12)
        cornerThumb.Opacity = 0.4
        cornerThumb.Background = New SolidColorBrush(Colors.MediumBlue)
        ' Adding to visualChildren is what makes the thumb visible, through VisualChildrenCount
        ' and GetVisualChild.
        visualChildren.Add(cornerThumb)
    End Sub

    ''' <summary>
    ''' Gives an auto-sized element a fixed size and caps it at its parent's size.
    ''' </summary>
    Private Sub EnforceSize(ByVal adornedElement As FrameworkElement)
        ' Equals is used because Double.NaN.Equals(Double.NaN) is True, while = on NaN is always
        ' False.
        If adornedElement.Width.Equals(Double.NaN) Then
            adornedElement.Width = adornedElement.DesiredSize.Width
        End If
        If adornedElement.Height.Equals(Double.NaN) Then
            adornedElement.Height = adornedElement.DesiredSize.Height
        End If
        Dim parent As FrameworkElement = TryCast(adornedElement.Parent, FrameworkElement)
        ' Without a FrameworkElement parent the maximums stay unchanged.
        If parent IsNot Nothing Then
            adornedElement.MaxHeight = parent.ActualHeight
            adornedElement.MaxWidth = parent.ActualWidth
        End If
    End Sub

    ' Overrides.
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            ' Holds the four thumbs added by BuildAdornerCorner, in the order topLeft, topRight,
            ' bottomLeft, bottomRight.
            Return visualChildren.Count
        End Get
    End Property

    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        Return visualChildren(index)
    End Function

    ' Collections.
    Private visualChildren As VisualCollection = New VisualCollection(Me)


    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value
        Return value
    End Function


    ''' <summary>
    ''' Returns the offset from X to the first guide within TOLLERANZA_SNAP, checking assix before
    ''' assixc, or 0 when none is close. The caller adds this offset to its drag total.
    ''' </summary>
    Private Function snapX(ByVal X As Double) As Double
        Dim xvalue As Double = X
        'find in list
        For Each singlass As Double In assix
            If Math.Abs(singlass - xvalue) < TOLLERANZA_SNAP Then
                Return Format(singlass - xvalue, "")

            End If
        Next
        For Each singlass As Double In assixc
            If Math.Abs(singlass - xvalue) < TOLLERANZA_SNAP Then
                Return Format(singlass - xvalue, "")

            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Works like snapX for Y: assiy is searched before assiyc, the first match within
    ''' TOLLERANZA_SNAP wins, and 0 means no snap.
    ''' </summary>
    Private Function snapY(ByVal Y As Double) As Double
        Dim xvalue As Double = Y
        'find in list
        For Each singlass As Double In assiy
            If Math.Abs(singlass - xvalue) < TOLLERANZA_SNAP Then
                Return singlass - xvalue

            End If
        Next
        xvalue = Y
        For Each singlass As Double In assiyc
            If Math.Abs(singlass - xvalue) < TOLLERANZA_SNAP Then
                Return singlass - xvalue

            End If
        Next

        Return 0
    End Function


    ''' <summary>
    ''' Wraps the routed ResizeCompletedEvent so callers can use AddHandler and RemoveHandler on the
    ''' adorner.
    ''' </summary>
    Public Custom Event ResizeCompleted As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(ResizeCompletedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(ResizeCompletedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event
    ''' <summary>
    ''' Bubbling lets the adorner's ancestors handle the end of a resize.
    ''' </summary>
    Public Shared ReadOnly ResizeCompletedEvent As RoutedEvent = _
                System.Windows.EventManager.RegisterRoutedEvent( _
                "ResizeCompleted", RoutingStrategy.Bubble, _
                GetType(RoutedEventHandler), GetType(ResizingAdorner))


    ''' <summary>
    ''' Raised on every drag delta that changes the scale, so handlers must be cheap enough to run
    ''' during the drag.
    ''' </summary>
    Public Custom Event Resize As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(ResizeEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(ResizeEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event
    Public Shared ReadOnly ResizeEvent As RoutedEvent = _
                System.Windows.EventManager.RegisterRoutedEvent( _
                "Resize", RoutingStrategy.Bubble, _
                GetType(RoutedEventHandler), GetType(ResizingAdorner))


End Class
End Namespace
