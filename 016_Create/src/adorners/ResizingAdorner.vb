Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Documents
Imports _0_WPFLibrary
Imports pco
Imports Create.constants

Namespace adorners
''' <summary>
''' Adorner that draws eight Thumb grips over an Image whose Source is a DrawingImage wrapping a
''' DrawingGroup; every handler and ArrangeOverride cast AdornedElement that way, so any other
''' element raises InvalidCastException on the first layout or drag.
''' </summary>
Public Class ResizingAdorner
    Inherits Adorner

    ' ADORNER CUSTOMIZZATO PER GRUPPI

    ' For Resize
    Public Shared ReadOnly ResizeCompletedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ResizeCompleted", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ResizingAdorner))
    ''' <summary>
    ''' Routed event raised by DragComleted on the adorner itself, with bubbling strategy, after
    ''' Actualsize and ActualPosition have been refreshed, so listeners read final values; the
    ''' custom accessors route add, remove and raise through the WPF routed event system instead of
    ''' a delegate field.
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
    ''' Routed event raised on the adorned image, not on the adorner, after each applied drag delta,
    ''' so it bubbles up from the image; at that point ActualScale, Actualsize, ActualPosition and
    ''' Corner already hold the values for that delta.
    ''' </summary>
    Public Shared ReadOnly ResizeEvent As RoutedEvent = EventManager.RegisterRoutedEvent("Resize", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(ResizingAdorner))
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

    ''' <summary>
    ''' Unscaled drawing size captured by DragStarting at the start of each drag; for a line the
    ''' zero dimension is replaced by 0.00001 so the rectangle never has a zero side.
    ''' </summary>
    Public OriginalSize As New Rect
    ''' <summary>
    ''' Bounds of the scaled drawing group after the latest delta, or at drag end; for a line it is
    ''' rebuilt with 0.00001 on the degenerate axis, which also keeps the nonzero checks that guard
    ''' PreviousSize true from the second delta onward.
    ''' </summary>
    Public Actualsize As New Rect
    ''' <summary>
    ''' Size held by Actualsize just before its last update; DragStarting seeds it with the unscaled
    ''' size and each handler copies Actualsize into it only when Actualsize is nonzero, so until
    ''' the first delta of this adorner's life it keeps the seeded value.
    ''' </summary>
    Public PreviousSize As New Rect
    ''' <summary>
    ''' Code of the grip that produced the last delta: "BB" bottom, "TT" top, "RR" right, "BR",
    ''' "TR", "BL" for those corners, and "TL" written by both the top-left corner and the left edge
    ''' handler.
    ''' </summary>
    Public Corner As String


    ''' <summary>
    ''' Canvas point at the bottom-left of the scaled bounds, computed as Canvas.Left and Canvas.Top
    ''' plus Actualsize.Height; for a horizontal line DragComleted and the bottom-left handler use
    ''' Canvas.Top alone.
    ''' </summary>
    Public ActualPosition As New Point

    ''' <summary>
    ''' Set True by every handler that applies a delta and only ever set True inside this class;
    ''' DragComleted raises ResizeCompleted only while it is True.
    ''' </summary>
    Public IsResized As Boolean = False

    ''' <summary>
    ''' Chooses the uniform-scale branch in each handler, where scalex equals scaley and snapping is
    ''' skipped; it is only read here, so its value must be set from outside before a drag.
    ''' </summary>
    Public Proportional As Boolean
    ''' <summary>
    ''' ScaleTransform built by the latest delta and also assigned to the drawing group, kept public
    ''' so other code can read the scale currently in effect.
    ''' </summary>
    Public ActualScale As New ScaleTransform
    ' Assi
    'Lista con assi assoluti per orizz (x) e verticali (y)
    Public assix As List(Of Double)
    ''' <summary>
    ''' Axis coordinate lists searched by snapX (assix, then assixc) and snapY (assiy, then assiyc);
    ''' For Each over Nothing throws, so they must be assigned before any non-proportional drag.
    ''' </summary>
    Public assixc As List(Of Double)
    Public assiy As List(Of Double)
    Public assiyc As List(Of Double)
    'Canvas globale
    Public canv As Canvas

    ''' <summary>
    ''' Divisor applied to the drawing group's opacity while dragging; an opacity of 1.0 becomes
    ''' 0.01, which is below the 0.9 test, so later deltas leave it as it is.
    ''' </summary>
    Dim Factor As Double = 100.0
    ''' <summary>
    ''' Grip thumbs created once in the constructor through BuildAdornerCorner and kept as the only
    ''' visual children; which of them get arranged depends on the line flags set in
    ''' ArrangeOverride.
    ''' </summary>
    Private topLeft As Thumb
    Private topRight As Thumb
    Private bottomLeft As Thumb
    Private bottomRight As Thumb
    Private bottom As Thumb
    Private top As Thumb
    Private left As Thumb
    Private right As Thumb

    ''' <summary>
    ''' Unscaled drawing size with origin at 0,0, set in DragStarting from the drawing bounds minus
    ''' CostantiGlobali.PEN_SIZE; every scale factor divides by its Width or Height, so a zero side
    ''' on the axis being scaled gives an infinite or NaN factor.
    ''' </summary>
    Dim _r As New Rect

    'Delta totale dall'inizio dell'evento
    Dim GlobalHChange As Double
    ''' <summary>
    ''' Running totals of the drag since DragStarting, including any snap offsets; each handler
    ''' rebuilds the whole scale from these totals rather than multiplying the previous transform,
    ''' so rounding does not accumulate.
    ''' </summary>
    Dim GlobalVChange As Double
    ''' <summary>
    ''' Mouse offset inside the grabbed thumb at drag start, taken from DragStartedEventArgs; snap
    ''' queries subtract it so they test the dragged corner's position instead of the raw pointer.
    ''' </summary>
    Dim Hoff As Double
    Dim Voff As Double


    ''' <summary>
    ''' Holds the eight thumbs; VisualChildrenCount and GetVisualChild expose it so WPF renders and
    ''' hit-tests the grips, and ReColor walks it.
    ''' </summary>
    Private visualChildren As VisualCollection

    ''' <summary>
    ''' Set by ArrangeOverride when the drawing's width minus PEN_SIZE rounds to zero or less (and
    ''' cleared in its normal branch); handlers then hold the horizontal scale at 1 and keep
    ''' Actualsize width at 0.00001.
    ''' </summary>
    Dim LineaVerticale As Boolean = False
    Dim LineaOrizzontale As Boolean = False
    ''' <summary>
    ''' Thumb fill colour chosen in the constructor; BuildAdornerCorner reads it, so it must be set
    ''' before the thumbs are built.
    ''' </summary>
    Private adornercolor As System.Windows.Media.Color

    ''' <summary>
    ''' Distance in canvas units around the fixed edge inside which a drag of an element tagged
    ''' "MISURINO" is ignored, so its dragged edge cannot reach or pass the opposite edge.
    ''' </summary>
    Private ToleranceResizeMisurino As Double = 2.0

    ''' <summary>
    ''' The colour has to be assigned before the BuildAdornerCorner calls, since each new thumb
    ''' copies adornercolor into its brush when it is created.
    ''' </summary>
    Public Sub New(ByVal adornedElement As UIElement, ByVal Optional reversedColor As Boolean = False)
        MyBase.New(adornedElement)


        ' reversedColor selects red grips, otherwise medium blue; ReColor applies the same rule
        ' later to thumbs already built.
        If reversedColor Then
            adornercolor = Colors.Red
        Else
            adornercolor = Colors.MediumBlue
        End If


        ' These Thumb will be the corner grips of the designer at design time (off course)
        visualChildren = New VisualCollection(Me)

        ' Call a helper method to initialize the Thumbs with a customized cursors
        ' Subscribe to the Thumb.DragDelta event so that the Thumb can handle the
        ' dragging of the Thumb.
        BuildAdornerCorner(topLeft, Cursors.SizeNWSE)
        BuildAdornerCorner(topRight, Cursors.SizeNESW)
        BuildAdornerCorner(bottomLeft, Cursors.SizeNESW)
        BuildAdornerCorner(bottomRight, Cursors.SizeNWSE)

        ' Thumbs enter visualChildren in call order: the four corners first, then top, bottom,
        ' left and right, which fixes the indices returned by GetVisualChild.
        BuildAdornerCorner(top, Cursors.SizeNS)
        BuildAdornerCorner(bottom, Cursors.SizeNS)
        BuildAdornerCorner(left, Cursors.SizeWE)
        BuildAdornerCorner(right, Cursors.SizeWE)

        ' Called when the mouse button is released
        If Not (SettingCutIndex OrElse frmM.TabStrumenti.SelectedItem Is frmM.TabItemCutIndex) Then

            ' Handlers are attached only when neither SettingCutIndex is set nor the cut-index tab
            ' is selected; otherwise the thumbs are still created, coloured and arranged but
            ' dragging them changes nothing.
            AddHandler bottomLeft.DragDelta, AddressOf HandleBottomLeft
            AddHandler bottomRight.DragDelta, AddressOf HandleBottomRight
            AddHandler topLeft.DragDelta, AddressOf HandleTopLeft
            AddHandler topRight.DragDelta, AddressOf HandleTopRight
            AddHandler bottomRight.DragStarted, AddressOf DragStarting
            AddHandler bottomRight.DragCompleted, AddressOf DragComleted
            AddHandler topRight.DragStarted, AddressOf DragStarting
            AddHandler topRight.DragCompleted, AddressOf DragComleted
            AddHandler bottomLeft.DragStarted, AddressOf DragStarting
            AddHandler bottomLeft.DragCompleted, AddressOf DragComleted
            AddHandler topLeft.DragStarted, AddressOf DragStarting
            AddHandler topLeft.DragCompleted, AddressOf DragComleted

            ' The four edge grips share DragStarting and DragComleted with the corners, so every
            ' drag, whatever grip starts it, begins with the same reset of _r and the global
            ' totals.
            AddHandler left.DragDelta, AddressOf HandleLeft
            AddHandler right.DragDelta, AddressOf HandleRight
            AddHandler top.DragDelta, AddressOf HandleTop
            AddHandler bottom.DragDelta, AddressOf HandleBottom

            AddHandler left.DragStarted, AddressOf DragStarting
            AddHandler left.DragCompleted, AddressOf DragComleted
            AddHandler right.DragStarted, AddressOf DragStarting
            AddHandler right.DragCompleted, AddressOf DragComleted
            AddHandler top.DragStarted, AddressOf DragStarting
            AddHandler top.DragCompleted, AddressOf DragComleted
            AddHandler bottom.DragStarted, AddressOf DragStarting
            AddHandler bottom.DragCompleted, AddressOf DragComleted


        End If

    End Sub

    ''' <summary>
    ''' Runs when any grip starts a drag; records the unscaled size and pointer offset that every
    ''' later DragDelta of the same drag divides by, and does nothing when more than one element is
    ''' selected.
    ''' </summary>
    Public Sub DragStarting(ByVal sender As Object, ByVal args As System.Windows.Controls.Primitives.DragStartedEventArgs)
        ' With more than one selected element this method, DragComleted and every handler skip all
        ' work, so a drag leaves the drawing untouched.
        If selectedElements.Count <= 1 Then
            Dim line As System.Windows.Size
            Dim d As New Object
            ' d is typed Object, so the Bounds and Size access below is resolved late at run time;
            ' the cast still requires an Image whose Source is a DrawingImage.
            d = CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing
            ' Subtracting PEN_SIZE from each side gives the size used as the scaling base; for a
            ' vertical line the width is forced to 0 and for a horizontal line the height, so only
            ' the line's length is used.
            If LineaVerticale Then
                line = New System.Windows.Size(0, d.bounds.size.height - CostantiGlobali.PEN_SIZE)
            ElseIf LineaOrizzontale Then
                line = New System.Windows.Size(d.bounds.size.width - CostantiGlobali.PEN_SIZE, 0)
            Else
                line = New System.Windows.Size(d.bounds.size.width - CostantiGlobali.PEN_SIZE, d.bounds.size.height - CostantiGlobali.PEN_SIZE)

            End If

            ' Store the Extent
            ' Store the original size of the element design-time
            _r = New Rect(line)

            ' Reset the value for the global change made by Handlers...
            GlobalHChange = 0
            ' Totals are cleared here, so a new drag always starts from scale 1 relative to _r
            ' even if the previous drag left a different transform on the drawing.
            GlobalVChange = 0
            ' Set the Size of the element
            ' + 0.00001 sulla dimensione consente di selezionare un vettore orizzontale/verticale

            If LineaVerticale Then
                ' A line gets 0.00001 on its zero axis, so OriginalSize and PreviousSize never
                ' carry a zero width or height for code that reads them.
                OriginalSize = New Rect(New Size(0.00001, _r.Height))
                PreviousSize = New Rect(New Size(0.00001, _r.Height))

            ElseIf LineaOrizzontale Then
                OriginalSize = New Rect(New Size(_r.Width, 0.00001))
                PreviousSize = New Rect(New Size(_r.Width, 0.00001))


            Else
                ' OriginalSize takes _r as it is, while PreviousSize is built from its Size alone;
                ' both end up with origin 0,0 because _r was built from a Size.
                OriginalSize = _r
                PreviousSize = New Rect(_r.Size)
            End If

            ' Example: the corner sits at canvas x 200 with its 12-wide thumb spanning 194 to 206;
            ' pressing at x 197 gives HorizontalOffset 3, and later a pointer at 217 is tested for
            ' snapping as 217 + 6 - 3 = 220, the corner's new x.
            Hoff = args.HorizontalOffset
            Voff = args.VerticalOffset
        End If

    End Sub
    ''' <summary>
    ''' Runs when a grip is released; if a delta was applied it re-reads the drawing bounds and
    ''' ResizeCompleted tells listeners the final size and position.
    ''' </summary>
    Private Sub DragComleted(ByVal sender As Object, ByVal args As System.Windows.Controls.Primitives.DragCompletedEventArgs)
        If selectedElements.Count <= 1 Then
            If IsResized Then
                ' The size from the last delta moves into PreviousSize before Actualsize is
                ' overwritten; a zero width means no delta has run since construction, so the
                ' value from DragStarting is kept.
                If Actualsize.Width <> 0 Then
                    PreviousSize = New Rect(Actualsize.Size)
                End If

                ' Unlike the handlers, this takes the raw bounds even for a line, so a line's zero
                ' side is not replaced by 0.00001 here.
                Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                ActualPosition.X = Canvas.GetLeft(AdornedElement)

                ' For a horizontal line ActualPosition.Y is the top itself; for every other shape
                ' it is the bottom edge, Canvas.Top plus the scaled height.
                If LineaOrizzontale Then
                    ActualPosition.Y = Canvas.GetTop(AdornedElement)
                Else
                    ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height
                End If

                ' Raised on the adorner, so handlers must be attached to it or an ancestor of it.
                Me.RaiseEvent(New RoutedEventArgs(ResizeCompletedEvent))


            End If
        End If
    End Sub

    ''' <summary>
    ''' Bottom edge grip: in non-proportional mode it stretches the drawing downward with the top
    ''' edge fixed; in proportional mode it scales uniformly from the horizontal pointer movement,
    ''' since the top-left stays in place either way no position change is needed.
    ''' </summary>
    Private Sub HandleBottom(ByVal sender As Object, ByVal args As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        ' For an element tagged "MISURINO" a delta with the pointer at or above its top plus the
        ' tolerance falls into the first, empty branch: e.g. top 100, pointer at 101, 101 <= 102,
        ' so nothing changes.
        If selectedElements.Count <= 1 Then

            ' Limita il ridimensionamento al misurino
            If DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).Y <= Canvas.GetTop(AdornedElement) + ToleranceResizeMisurino Then

            ElseIf Proportional And Not LineaVerticale Then

                ' Update the value for the global change made by Handlers

                GlobalHChange += args.HorizontalChange
                ' Only horizontal movement drives the proportional bottom drag; the vertical total
                ' is copied from it so both totals stay equal for code that reads them.
                GlobalVChange = GlobalHChange

                ' Create the new ScaleTransform
                Dim scaleVertical As Double = (_r.Width + GlobalHChange) / _r.Width
                ' Example: _r.Width 100 and a total horizontal change of +25 give 125 / 100 = 1.25
                ' on both axes, and dragging left by 25 gives 0.75.
                Dim scalex As Double = scaleVertical
                Dim scaley As Double = scaleVertical
                Dim newTransform As New ScaleTransform(scalex, scaley)

                ' FUNZIONE NORMALE PER RIDIMENSIONAMENTO PROPORZIONALE
                ActualScale = newTransform

                'Rimette lo spessore originale
                'O. la proporzionale classica

                'LineaVerticale  (larghezza <misurinoSize ad esempio)
                If LineaVerticale Then

                Else
                    Dim g As New GeometryDrawing

                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)

                End If


                ' Opacity above 0.9 is divided by Factor while the drawing is being scaled; the
                ' same test and division appear in every handler.
                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                ' Linea verticale
                If LineaVerticale Then
                    ' A vertical line keeps width 0.00001 and takes its height from the scaled
                    ' bounds; the nonzero test on Height protects PreviousSize the same way the
                    ' Width test does for other shapes.
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)

                    End If


                    Actualsize = New Rect(New Size(0.00001, CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height))

                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)

                    End If

                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds
                End If


                ' Left and top are unchanged by a bottom drag, so the bottom-left anchor moves
                ' only by the new scaled height.
                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                Corner = "BB"

                IsResized = True
                ' Skipped for a vertical line; the state fields are still updated above, so code
                ' that polls them still sees the new values.
                If Not LineaVerticale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            Else


                ' Non-proportional bottom drag: the horizontal total is cleared and the horizontal
                ' scale is 1 in both line and shape branches, so only the height changes.
                GlobalHChange = 0
                ' The snap offset is added on each delta: if the bottom edge tests at y 220 and
                ' assiy holds 223 with a tolerance above 3, snapY returns 3 and the total grows by
                ' the pointer change plus 3.
                GlobalVChange += args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff)

                Dim scaleHorizontal As Double
                If LineaVerticale Then
                    scaleHorizontal = 1.0
                    GlobalHChange = 0
                Else
                    scaleHorizontal = 1.0
                End If

                ' Example: _r.Height 50 and a total vertical change of +10 give 60 / 50 = 1.2, so
                ' the drawing grows downward by 10 about its origin while its top stays put.
                Dim scaleVertical As Double = (_r.Height + GlobalVChange) / _r.Height


                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleVertical
                Dim newTransform As New ScaleTransform(scalex, scaley)
                ActualScale = newTransform 'nuova proprietà che mette il nuovo scale transform nel global variables, al fine di produrre il movimento
                'delle gemme che il per il sistema originale era unicamente dedotto


                'Rimette lo spessore originale

                Dim g As New GeometryDrawing

                If Not LineaVerticale Then TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)

                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                If LineaVerticale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)

                    End If


                    Actualsize = New Rect(New Size(0.00001, CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)

                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If


                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ' Recomputed from the new bounds so ActualPosition.Y follows the moved bottom
                ' edge.
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height


                Corner = "BB"

                IsResized = True
                If Not LineaVerticale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            End If

        End If

    End Sub

    ''' <summary>
    ''' Top edge grip: it scales the height from the vertical total with the sign reversed and
    ''' shifts Canvas.Top by each change, so the bottom edge stays where it was while the top
    ''' follows the pointer.
    ''' </summary>
    Private Sub HandleTop(ByVal sender As Object, ByVal args As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        ' For an element tagged "MISURINO" a pointer at or below its bottom edge minus the
        ' tolerance is ignored, where the bottom is Canvas.Top plus the current bounds height.
        If selectedElements.Count <= 1 Then
            ' Dimensiona con cursore su misurino
            If DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).Y >= Canvas.GetTop(AdornedElement) + CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height - ToleranceResizeMisurino Then

            ElseIf Proportional And Not LineaOrizzontale Then
                ' Update the value for the global change made by Handlers

                GlobalVChange += args.VerticalChange
                ' Proportional top drag is driven by vertical movement alone; the horizontal total
                ' is cleared because the uniform scale comes only from the height.
                GlobalHChange = 0

                ' Example: _r.Height 50 and a drag up by 10 (total -10) give (50 + 10) / 50 = 1.2;
                ' both axes scale by 1.2, so the width grows to the right as well.
                Dim scaleVertical As Double = (_r.Height - GlobalVChange) / _r.Height
                Dim scalex As Double = scaleVertical
                Dim scaley As Double = scaleVertical
                Dim newTransform As New ScaleTransform(scalex, scaley)


                ActualScale = newTransform 'nuova proprietà che mette il nuovo scale transform nel global variables, al fine di produrre il movimento
                'delle gemme che il per il sistema originale era unicamente dedotto

                'Rimette lo spessore originale
                ' Update the trasform post scalig

                If Not LineaOrizzontale Then TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)

                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform


                '   'modifica del top viene effettuata spostando l'adounto
                If Not LineaOrizzontale Then
                    If Proportional Then
                        ' In this branch Proportional is always true, so this line runs: each
                        ' delta moves the top by the same amount the height grows, e.g. -10 in
                        ' total against +10 of height, keeping the bottom edge fixed.
                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange)

                    Else
                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff))

                    End If

                End If


                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica

                If LineaOrizzontale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If

                    ' A horizontal line keeps height 0.00001 and takes only its width from the
                    ' scaled bounds.
                    Actualsize = New Rect(New Size(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width, 0.00001))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If

                Corner = "TT"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ' ActualPosition.Y is Canvas.Top plus the new height, which keeps it on the bottom
                ' edge that this drag holds fixed.
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                IsResized = True
                If Not LineaOrizzontale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            Else ' NON Prominale, non Proportional

                ' Non-proportional top drag: the horizontal scale stays 1, and the vertical total
                ' includes the snap offset of the dragged top edge.
                GlobalHChange = 0
                GlobalVChange += args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff)
                Dim scaleHorizontal As Double = 1.0


                ' For a horizontal line the total is cleared and the vertical scale forced back to
                ' 1, so the top grip cannot give a line thickness.
                Dim scaleVertical As Double = (_r.Height - GlobalVChange) / _r.Height
                If LineaOrizzontale Then
                    GlobalVChange = 0
                    scaleVertical = 1.0
                End If

                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleVertical
                Dim newTransform As New ScaleTransform(scalex, scaley)
                ActualScale = newTransform 'nuova proprietà che mette il nuovo scale transform nel global variables, al fine di produrre il movimento
                'delle gemme che il per il sistema originale era unicamente dedotto

                'Rimette lo spessore originale
                ' Update the trasform post scalig

                If Not LineaOrizzontale Then TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)

                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform


                '   'modifica del top viene effettuata spostando l'adounto
                If Not LineaOrizzontale Then
                    If Proportional Then
                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange)

                    Else
                        ' The top moves by the same pointer change plus snap offset that went into
                        ' the total, so the bottom edge stays fixed while the top snaps.
                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff))

                    End If

                End If


                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica

                If LineaOrizzontale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If

                    Actualsize = New Rect(New Size(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width, 0.00001))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If

                Corner = "TT"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                IsResized = True
                If Not LineaOrizzontale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            End If

        End If

    End Sub

    ''' <summary>
    ''' Left edge grip: non-proportional mode shrinks or grows the width from the horizontal total
    ''' and shifts Canvas.Left by each change so the right edge stays fixed; proportional mode takes
    ''' its scale from the vertical movement and shifts both left and top.
    ''' </summary>
    Private Sub HandleLeft(ByVal sender As Object, ByVal args As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        ' For an element tagged "MISURINO" a pointer at or right of its right edge minus the
        ' tolerance is ignored, the right edge being Canvas.Left plus the current bounds width.
        If selectedElements.Count <= 1 Then
            ' Limita il ridimensionamento dei misurini
            If DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).X >= Canvas.GetLeft(AdornedElement) + CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width - ToleranceResizeMisurino Then

            ElseIf Proportional And Not LineaVerticale Then
                'Update the value for the global change made by Handlers

                'Rimette lo spessore originale

                ' Update the trasform post scalig

                GlobalVChange += args.VerticalChange
                ' Proportional left drag reads vertical movement only; the horizontal total is
                ' copied from the vertical one so both stay equal.
                GlobalHChange = GlobalVChange
                ' Example: _r 100 by 50 and a drag up by 10 (vertical total -10) give (50 + 10) /
                ' 50 = 1.2, so the drawing becomes 120 by 60.
                Dim scaleHorizontal As Double = (_r.Height - GlobalVChange) / _r.Height
                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleHorizontal
                Dim newTransform As New ScaleTransform(scalex, scaley)
                ActualScale = newTransform

                If Not LineaVerticale Then
                    Dim oldX As Double = Canvas.GetLeft(AdornedElement)
                    'Set the transform state on the Attached AdornedElement

                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)


                End If


                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                'modifica della left viena effettuata spostando l'adorned
                'VETTORE VERTICALE VETICALE INCOGNITO


                If Proportional And Not LineaVerticale Then

                    ' Continuing the example, the left moves by -10 * 100 / 50 = -20 and the top
                    ' by -10, which matches the growth of 20 in width and 10 in height and keeps
                    ' the bottom-right corner fixed.
                    Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.VerticalChange * _r.Width / _r.Height)
                    Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange)
                Else
                    If Not LineaVerticale Then Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff))
                    Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement))


                End If

                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica

                If LineaVerticale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = New Rect(New Size(0.00001, CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If

                Corner = "TL"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                IsResized = True
                If Not LineaVerticale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            Else

                'NON PROPORZIONALE

                ' Update the value for the global change made by Handlers
                GlobalHChange += args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff)
                ' Non-proportional left drag changes only the width, so the vertical total is
                ' cleared and the vertical scale below is 1.
                GlobalVChange = 0

                ' Example: _r.Width 100 and a drag left by 20 with no snap give (100 + 20) / 100 =
                ' 1.2; the left shift of -20 below then keeps the right edge still.
                Dim scaleHorizontal As Double = (_r.Width - GlobalHChange) / _r.Width
                ' A vertical line cannot be widened from this grip: the scale returns to 1 and the
                ' total is cleared.
                If LineaVerticale Then
                    scaleHorizontal = 1.0
                    GlobalHChange = 0
                End If

                Dim scaleVertical As Double = 1
                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleVertical


                Dim newTransform As New ScaleTransform(scalex, scaley)
                ActualScale = newTransform

                If Not LineaVerticale Then

                    Dim oldX As Double = Canvas.GetLeft(AdornedElement)
                    'Set the transform state on the Attached AdornedElement

                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)


                End If


                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                'modifica della left viena effettuata spostando l'adorned
                'VETTORE VERTICALE VETICALE INCOGNITO


                If Proportional And Not LineaVerticale Then

                    Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.VerticalChange)
                    Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange)
                Else
                    ' snapX gets the same pointer-based input here as it did for the total above,
                    ' so the shift of Canvas.Left matches the width change and the right edge
                    ' stays fixed; a vertical line is not moved.
                    If Not LineaVerticale Then Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff))
                    Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement))


                End If

                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica
                If LineaVerticale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = New Rect(New Size(0.00001, CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If


                Corner = "TL"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                IsResized = True
                If Not LineaVerticale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            End If

        End If
    End Sub

    ''' <summary>
    ''' Right edge grip: non-proportional mode widens from the horizontal total with no position
    ''' change because the left edge is the fixed one; proportional mode takes a uniform scale from
    ''' vertical movement and also moves nothing.
    ''' </summary>
    Private Sub HandleRight(ByVal sender As Object, ByVal args As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        If selectedElements.Count <= 1 Then
            ' Limita il ridimensionamento dei misurini
            If DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).X <= Canvas.GetLeft(AdornedElement) + ToleranceResizeMisurino Then

            ElseIf Proportional And Not LineaOrizzontale Then
                'sposta Update the value for the global change made by Handlers

                'Rimette lo spessore originale

                ' Update the trasform post scalig

                GlobalVChange += args.VerticalChange
                ' Proportional right drag is driven by the vertical pointer movement; the
                ' horizontal total mirrors it.
                GlobalHChange = GlobalVChange


                ' Example: _r.Height 50 and a drag down by 10 (total +10) give (50 - 10) / 50 =
                ' 0.8, shrinking the drawing; dragging up by 10 gives 1.2.
                Dim scaleHorizontal As Double = (_r.Height - GlobalVChange) / _r.Height


                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleHorizontal
                Dim newTransform As New ScaleTransform(scalex, scaley)


                ActualScale = newTransform

                If Not LineaOrizzontale Then
                    Dim oldX As Double = Canvas.GetLeft(AdornedElement)
                    'Set the transform state on the Attached AdornedElement

                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)


                End If


                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                'modifica della left viena effettuata spostando l'adorned
                'VETTORE VERTICALE VETICALE INCOGNITO


                If Not LineaOrizzontale Then
                    If Proportional Then

                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement))
                    Else
                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement))

                    End If

                End If

                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica

                If LineaOrizzontale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If

                    Actualsize = New Rect(New Size(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width, 0.00001))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If

                Corner = "RR"

                ' Canvas.Left and Canvas.Top are not changed by this grip, so only the height term
                ' moves ActualPosition.
                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                IsResized = True
                If Not LineaOrizzontale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))


            Else

                'NON PROPORZIONALE
                ' Update the value for the global change made by Handlers
                GlobalHChange += args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff)
                ' Only the width changes in this branch, so the vertical total is cleared and the
                ' vertical scale is 1 for both lines and shapes.
                GlobalVChange = 0


                ' Example: _r.Width 100 and a total of +30 including snap give 1.3; a total of
                ' -100 gives 0, collapsing the drawing, and anything below -100 mirrors it.
                Dim scaleHorizontal As Double = (_r.Width + GlobalHChange) / _r.Width
                Dim scaleVertical As Double
                If LineaOrizzontale Then
                    GlobalVChange = 0
                    scaleVertical = 1.0

                Else

                    scaleVertical = 1.0
                End If

                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleVertical
                Dim newTransform As New ScaleTransform(scalex, scaley)

                ActualScale = newTransform

                'modifica della left viena effettuata spostando l'adorned
                'VETTORE VERTICALE VETICALE INCOGNITO

                If Not LineaOrizzontale Then

                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)


                End If


                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                If Not LineaOrizzontale Then
                    If Proportional Then

                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement))
                    Else
                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement))

                    End If

                End If


                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica
                If LineaOrizzontale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If

                    Actualsize = New Rect(New Size(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width, 0.00001))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If


                Corner = "RR"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                IsResized = True
                If Not LineaOrizzontale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            End If

        End If
    End Sub

    ''' <summary>
    ''' Bottom-right corner: the top-left stays in place, so neither mode moves the image; only the
    ''' scale changes.
    ''' </summary>
    Private Sub HandleBottomRight(ByVal sender As Object, ByVal args As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        ' For an element tagged "MISURINO" a pointer at or above its top plus the tolerance, or at
        ' or left of its left plus the tolerance, lands in an empty branch and the delta is
        ' ignored.
        If selectedElements.Count <= 1 Then
            ' Limita il ridimensionamento dei misurini
            If DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).Y <= Canvas.GetTop(AdornedElement) + ToleranceResizeMisurino Then

            ElseIf DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).X <= Canvas.GetLeft(AdornedElement) + ToleranceResizeMisurino Then

            ElseIf Proportional And Not LineaVerticale Then
                ' Update the value for the global change made by Handlers
                GlobalHChange += args.HorizontalChange
                ' Proportional mode follows horizontal movement only and copies it into the
                ' vertical total, so both axes share one factor.
                GlobalVChange = GlobalHChange
                ' Example: _r.Width 80 and a total change of -20 give 60 / 80 = 0.75 on both axes.
                Dim scaleHorizontal As Double = (_r.Width + GlobalHChange) / _r.Width
                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleHorizontal
                Dim newTransform As New ScaleTransform(scalex, scaley)

                'Rimette lo spessore originale

                ' Update the trasform post scalig
                ActualScale = newTransform
                Dim g As New GeometryDrawing


                If Not LineaVerticale Then
                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)
                End If

                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                If LineaVerticale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)

                    End If


                    Actualsize = New Rect(New Size(0.00001, CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)

                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If


                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height
                Corner = "BR"

                IsResized = True
                If Not LineaVerticale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            Else
                'Non Proportional

                ' Update the value for the global change made by Handlers

                GlobalHChange += args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff)
                ' Both axes take the pointer change plus their own snap offset, so the corner can
                ' settle on one x axis and one y axis at once.
                GlobalVChange += args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff)

                Dim scaleHorizontal As Double
                If LineaVerticale Then
                    scaleHorizontal = 1.0
                    GlobalHChange = 0
                Else
                    ' Example: _r 100 by 50 with totals +10 and +5 give scales 1.1 and 1.1; with
                    ' totals +10 and -25 they give 1.1 and 0.5.
                    scaleHorizontal = (_r.Width + GlobalHChange) / _r.Width
                End If
                'Create the new ScaleTransform
                Dim scaleVertical As Double = (_r.Height + GlobalVChange) / _r.Height
                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleVertical
                Dim newTransform As New ScaleTransform(scalex, scaley)

                ActualScale = newTransform
                Dim g As New GeometryDrawing

                'Rimette lo spessore originale

                If Not LineaVerticale Then TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)

                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                If LineaVerticale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)

                    End If


                    Actualsize = New Rect(New Size(0.00001, CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height))

                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)

                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height
                ' Corner and IsResized are written on each delta, so the last grip used before
                ' release is what Corner reports to ResizeCompleted listeners.
                Corner = "BR"

                IsResized = True
                If Not LineaVerticale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            End If


        End If
    End Sub

    ''' <summary>
    ''' Top-right corner: the bottom-left stays fixed, so only Canvas.Top moves, by the same amount
    ''' the height changes.
    ''' </summary>
    Private Sub HandleTopRight(ByVal sender As Object, ByVal args As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        If selectedElements.Count <= 1 Then
            ' Limita il ridimensionamento dei misurini
            If DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).Y >= Canvas.GetTop(AdornedElement) + CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height - ToleranceResizeMisurino Then

            ElseIf DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).X <= Canvas.GetLeft(AdornedElement) + ToleranceResizeMisurino Then

            ElseIf Proportional And Not LineaOrizzontale Then
                ' Update the value for the global change made by Handlers
                GlobalVChange += args.VerticalChange
                ' Proportional mode reads vertical movement and mirrors it into the horizontal
                ' total; the uniform factor grows as the pointer moves up.
                GlobalHChange = GlobalVChange
                ' Example: _r.Height 40 and a drag up by 8 (total -8) give (40 + 8) / 40 = 1.2 on
                ' both axes.
                Dim scaleHorizontal As Double = (_r.Height - GlobalVChange) / _r.Height
                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleHorizontal
                Dim newTransform As New ScaleTransform(scalex, scaley)

                'Rimette lo spessore originale

                ' Update the trasform post scalig
                ActualScale = newTransform

                If Not LineaOrizzontale Then
                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)

                End If


                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                'modifica del top viene effettuata spostando l'adounto
                If Not LineaOrizzontale Then
                    If Proportional Then
                        ' In this branch Proportional holds, so the top moves by each vertical
                        ' change without snapping, keeping the bottom edge fixed.
                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange)
                    Else
                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff))

                    End If

                End If

                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica

                If LineaOrizzontale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If

                    Actualsize = New Rect(New Size(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width, 0.00001))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If


                Corner = "TR"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                IsResized = True
                If Not LineaOrizzontale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            Else
                ' Non proporzionale 1027 vecchio codice
                ' Update the value for the global change made by Handlers
                GlobalHChange += args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff)
                ' Both totals include their snap offsets; the vertical total is later discarded
                ' for a horizontal line.
                GlobalVChange += args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff)

                ' The width grows with rightward movement and the height with upward movement: _r
                ' 100 by 50 and totals +20 and -10 give 1.2 and 1.2.
                Dim scaleHorizontal As Double = (_r.Width + GlobalHChange) / _r.Width
                Dim scaleVertical As Double
                If LineaOrizzontale Then
                    GlobalVChange = 0
                    scaleVertical = 1.0

                Else
                    ' Up is negative in canvas coordinates, so the vertical total is subtracted,
                    ' the same rule as the top grip.
                    scaleVertical = (_r.Height - GlobalVChange) / _r.Height
                End If
                'Create the new ScaleTransform
                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleVertical
                Dim newTransform As New ScaleTransform(scalex, scaley)

                ActualScale = newTransform
                If Not LineaOrizzontale Then

                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)


                End If


                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform


                If Not LineaOrizzontale Then
                    If Proportional Then
                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange)
                    Else
                        ' The top moves by the pointer change plus the snap offset, the same
                        ' amount added to the vertical total, so the bottom edge stays fixed.
                        Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff))

                    End If

                End If

                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica
                If LineaOrizzontale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If

                    Actualsize = New Rect(New Size(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width, 0.00001))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If
                Corner = "TR"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                IsResized = True
                If Not LineaOrizzontale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            End If


        End If
    End Sub

    ''' <summary>
    ''' Top-left corner: the bottom-right stays fixed, so both Canvas.Left and Canvas.Top move with
    ''' the drag.
    ''' </summary>
    Private Sub HandleTopLeft(ByVal sender As Object, ByVal args As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        If selectedElements.Count <= 1 Then
            ' Limita il ridimensionamento dei misurini
            If DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).Y >= Canvas.GetTop(AdornedElement) + CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height - ToleranceResizeMisurino Then

            ElseIf DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).X >= Canvas.GetLeft(AdornedElement) + CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width - ToleranceResizeMisurino Then

            ElseIf Proportional And Not LineaVerticale Then
                ' Update the value for the global change made by Handlers

                GlobalVChange += args.VerticalChange

                ' Proportional mode follows vertical movement and mirrors it into the horizontal
                ' total, like the top and left grips.
                GlobalHChange = GlobalVChange
                ' Example: _r.Height 50 and a drag up by 5 (total -5) give 55 / 50 = 1.1, applied
                ' to both axes through scalex.
                Dim scaleHorizontal As Double = (_r.Height - GlobalVChange) / _r.Height
                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleHorizontal

                Dim newTransform As New ScaleTransform(scalex, scalex)

                'Rimette lo spessore originale
                ' Update the trasform post scaling

                ActualScale = newTransform
                Dim oldX As Double = Canvas.GetLeft(AdornedElement)

                If Not LineaVerticale Then

                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)

                End If

                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                ' The height shrinks by exactly the total vertical change, so shifting top by each
                ' change keeps the bottom edge fixed. The left shift uses the same vertical
                ' change, converted to a width change by the drawing's aspect ratio.
                If Proportional And Not LineaVerticale Then
                    Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.VerticalChange * _r.Width / _r.Height)
                    Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange)
                Else
                    If Not LineaVerticale Then Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff))
                    Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff))

                End If

                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica
                If LineaVerticale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = New Rect(New Size(0.00001, CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If


                Corner = "TL"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                IsResized = True
                If Not LineaVerticale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            Else
                ' Non proportional
                ' Update the value for the global change made by Handlers
                GlobalHChange += args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff)
                ' Both totals include the snap offset of their axis, so the corner can land on an
                ' x axis and a y axis at once.
                GlobalVChange += args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff)

                Dim scaleHorizontal As Double
                If LineaVerticale Then
                    scaleHorizontal = 1.0
                    GlobalHChange = 0
                Else
                    ' Leftward movement is negative, so it is subtracted: _r.Width 100 and a total
                    ' of -20 give 1.2.
                    scaleHorizontal = (_r.Width - GlobalHChange) / _r.Width

                End If
                ' Upward movement is subtracted the same way: _r.Height 50 and a total of -10 give
                ' 1.2.
                Dim scaleVertical As Double = (_r.Height - GlobalVChange) / _r.Height
                'Create the new ScaleTransform
                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleVertical
                Dim newTransform As New ScaleTransform(scalex, scaley)
                ActualScale = newTransform

                If Not LineaVerticale Then

                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)

                End If

                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                If Proportional And Not LineaVerticale Then
                    Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.VerticalChange)
                    Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange)
                Else
                    If Not LineaVerticale Then Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff))
                    ' Both shifts reuse the pointer change plus snap offset added to the totals,
                    ' keeping the bottom-right corner in place; a vertical line keeps its left.
                    Canvas.SetTop(AdornedElement, Canvas.GetTop(AdornedElement) + args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff))

                End If

                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica
                If LineaVerticale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = New Rect(New Size(0.00001, CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If

                Corner = "TL"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height

                IsResized = True
                If Not LineaVerticale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Bottom-left corner: the top-right stays fixed, so only Canvas.Left moves, while the height
    ''' grows downward from the unchanged top.
    ''' </summary>
    Private Sub HandleBottomLeft(ByVal sender As Object, ByVal args As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        If selectedElements.Count <= 1 Then
            ' Limita il ridimensionamento dei misurini
            If DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).Y <= Canvas.GetTop(AdornedElement) + ToleranceResizeMisurino Then

            ElseIf DirectCast(AdornedElement, Image).Tag = "MISURINO" AndAlso Mouse.GetPosition(canv).X >= Canvas.GetLeft(AdornedElement) + CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width - ToleranceResizeMisurino Then

            ElseIf Proportional And Not LineaOrizzontale Then
                ' Update the value for the global change made by Handlers
                GlobalHChange += args.HorizontalChange
                ' Proportional mode follows horizontal movement, so dragging left enlarges the
                ' drawing on both axes.
                GlobalVChange = GlobalHChange

                ' Example: _r.Width 100 and a drag left by 25 (total -25) give 125 / 100 = 1.25.
                Dim scaleHorizontal As Double = (_r.Width - GlobalHChange) / _r.Width

                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleHorizontal
                Dim newTransform As New ScaleTransform(scalex, scaley)
                ActualScale = newTransform

                'Rimette lo spessore originale

                ' Update the trasform post scaling

                If Not LineaOrizzontale Then

                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)

                End If


                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                'modifica della left viene effettuata spostando l'adunto
                If Proportional And Not LineaOrizzontale Then
                    ' In this branch Proportional holds, so the left shifts by each horizontal
                    ' change, which keeps the right edge in place.
                    Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.HorizontalChange)
                Else
                    Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff))
                End If

                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica

                If LineaOrizzontale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If

                    Actualsize = New Rect(New Size(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width, 0.00001))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If

                Corner = "BL"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                ' For a horizontal line ActualPosition.Y stays at Canvas.Top, matching
                ' DragComleted, instead of adding the 0.00001 height.
                If LineaOrizzontale Then
                    ActualPosition.Y = Canvas.GetTop(AdornedElement)
                Else
                    ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height
                End If

                IsResized = True
                If Not LineaOrizzontale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            Else
                ' NON PROPORZIONALE
                ' Update the value for the global change made by Handlers
                GlobalHChange += args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff)
                ' Both totals carry their snap offsets; for a horizontal line the vertical total
                ' is discarded below.
                GlobalVChange += args.VerticalChange + snapY(Mouse.GetPosition(canv).Y + bottomRight.Height / 2 - Voff)

                ' Example: _r 100 by 50 with totals -20 and +10 give 120 / 100 = 1.2 and 60 / 50 =
                ' 1.2.
                Dim scaleHorizontal As Double = (_r.Width - GlobalHChange) / _r.Width

                Dim scaleVertical As Double
                If LineaOrizzontale Then
                    scaleVertical = 1.0
                    GlobalVChange = 0
                Else
                    scaleVertical = (_r.Height + GlobalVChange) / _r.Height

                End If
                'Create the new ScaleTransform
                Dim scalex As Double = scaleHorizontal
                Dim scaley As Double = scaleVertical
                Dim newTransform As New ScaleTransform(scalex, scaley)
                ActualScale = newTransform
                If Not LineaVerticale Then

                    TrasformGeo.PenThick(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup), 0)


                End If

                If CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity > 0.9 Then
                    CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Opacity / Factor
                End If

                ' Set the transform state on the Attached AdornedElement
                CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Transform = newTransform

                'modifica della left viene effettuata spostando l'adounto
                If Proportional And Not LineaOrizzontale Then
                    Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.HorizontalChange)
                Else
                    ' The left shifts by the pointer change plus the snap offset, the same amount
                    ' subtracted in the scale, so the right edge does not move.
                    Canvas.SetLeft(AdornedElement, Canvas.GetLeft(AdornedElement) + args.HorizontalChange + snapX(Mouse.GetPosition(canv).X + bottomRight.Width / 2 - Hoff))
                End If

                ' il bounds è calcolato oggi dopo la modifica gestita dallo scales, deve essere ora corretto aggiungendo il delta modifica
                If LineaOrizzontale Then
                    If Actualsize.Height <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If

                    Actualsize = New Rect(New Size(CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Width, 0.00001))
                Else
                    If Actualsize.Width <> 0 Then
                        PreviousSize = New Rect(Actualsize.Size)
                    End If


                    Actualsize = CType(CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds

                End If

                Corner = "BL"

                ActualPosition.X = Canvas.GetLeft(AdornedElement)
                If LineaOrizzontale Then
                    ActualPosition.Y = Canvas.GetTop(AdornedElement)
                Else
                    ActualPosition.Y = Canvas.GetTop(AdornedElement) + Actualsize.Height
                End If

                IsResized = True
                If Not LineaOrizzontale Then AdornedElement.RaiseEvent(New RoutedEventArgs(ResizeEvent))

            End If
        End If
    End Sub

    ' Override the ArrangeOverride method
    Protected Overrides Function ArrangeOverride(ByVal finalSize As System.Windows.Size) As System.Windows.Size


        ' Runs on every layout pass; besides placing the thumbs it decides whether the drawing is
        ' a vertical line, a horizontal line or a shape and sets the flags the drag handlers read.
        Dim d As New Object
        d = CType(DirectCast(AdornedElement, Image).Source, DrawingImage).Drawing
        Dim w As Double = d.Bounds.Width
        Dim h As Double = d.Bounds.Height


        ' Thumbs take the adorner's desired size, except along a line's zero axis where 12 is
        ' used, the same size BuildAdornerCorner gives each thumb.
        Dim thumbWidth As Double = Me.DesiredSize.Width
        Dim thumbHeight As Double = Me.DesiredSize.Height

        ' Width minus PEN_SIZE is rounded to three decimals: a width equal to PEN_SIZE gives
        ' "0.000", so the drawing is treated as a vertical line and only the two end grips are
        ' placed.
        If Format(d.Bounds.Width - CostantiGlobali.PEN_SIZE, "0.000") <= 0 Then
            thumbWidth = 12

            ' Arrange the Thumbs
            topLeft.Arrange(New Rect(-thumbWidth / 2, -thumbHeight / 2, thumbWidth, thumbHeight))
            ' The grips sit at the drawing's two ends, at 0,0 and at w,h, each centred on its
            ' point by subtracting half its size.
            bottomRight.Arrange(New Rect(w - thumbWidth / 2, h - thumbHeight / 2, thumbWidth, thumbHeight))

            ' Only this branch and the horizontal one set a flag, and the last branch clears both,
            ' so a drawing can become a line or a shape again on a later layout.
            LineaVerticale = True

        ElseIf Format(d.Bounds.height - CostantiGlobali.PEN_SIZE, "0.000") <= 0 Then
            ' Height minus PEN_SIZE at or below zero marks a horizontal line; it is tested only
            ' when the width test failed, so a drawing small in both directions is treated as
            ' vertical.
            thumbHeight = 12


            ' The horizontal line gets the bottom-left and top-right grips, which sit at its two
            ' ends because h is about PEN_SIZE.
            bottomLeft.Arrange(New Rect(-thumbWidth / 2, h - thumbHeight / 2, thumbWidth, thumbHeight))
            topRight.Arrange(New Rect(w - thumbWidth / 2, -thumbHeight / 2, thumbWidth, thumbHeight))


            LineaOrizzontale = True
        Else

            ' Arrange the Thumbs
            topLeft.Arrange(New Rect(-thumbWidth / 2, -thumbHeight / 2, thumbWidth, thumbHeight))
            ' Each corner thumb is centred on its corner of the w by h bounds, e.g. bounds 100 by
            ' 50 with 12-unit thumbs put bottomRight at 94,44.
            topRight.Arrange(New Rect(w - thumbWidth / 2, -thumbHeight / 2, thumbWidth, thumbHeight))
            bottomLeft.Arrange(New Rect(-thumbWidth / 2, h - thumbHeight / 2, thumbWidth, thumbHeight))
            bottomRight.Arrange(New Rect(w - thumbWidth / 2, h - thumbHeight / 2, thumbWidth, thumbHeight))

            ' Edge thumbs sit on the midpoints of their sides, e.g. top at 44,-6 and right at
            ' 94,19 for bounds 100 by 50.
            top.Arrange(New Rect(w / 2 - thumbWidth / 2, -thumbHeight / 2, thumbWidth, thumbHeight))
            bottom.Arrange(New Rect(w / 2 - thumbWidth / 2, h - thumbHeight / 2, thumbWidth, thumbHeight))
            left.Arrange(New Rect(-thumbWidth / 2, h / 2 - thumbHeight / 2, thumbWidth, thumbHeight))
            right.Arrange(New Rect(w - thumbWidth / 2, h / 2 - thumbHeight / 2, thumbWidth, thumbHeight))


            ' A shape clears both flags, which puts every handler back on its normal scaling
            ' paths.
            LineaVerticale = False
            LineaOrizzontale = False

        End If

        ' Return the final size
        Return finalSize

    End Function
    'end ArrangeOverride


    Private Sub BuildAdornerCorner(ByRef cornerThumb As Thumb, ByVal customizedCursor As Cursor)

        ' Has the cornerThumb already been set?
        If cornerThumb IsNot Nothing Then
            ' Later calls with a thumb already built return at once, so the thumb is neither
            ' recreated nor added twice to visualChildren.
            Return
        End If

        ' cornerThumb is passed ByRef, so this assignment fills the caller's field directly.
        cornerThumb = New Thumb()

        ' Set some arbitrary visual characteristics.
        cornerThumb.Cursor = customizedCursor


        ' A fixed 12 by 12 grip, half transparent at 0.4 opacity, filled with the colour chosen in
        ' the constructor.
        cornerThumb.Width = 12
        cornerThumb.Height = 12
        cornerThumb.Opacity = 0.4
        cornerThumb.Background = New System.Windows.Media.SolidColorBrush(adornercolor)

        ' Adding to visualChildren makes the thumb a visual child of the adorner, so it renders
        ' and receives mouse input.
        visualChildren.Add(CType(cornerThumb, Visual))

    End Sub

    ''' <summary>
    ''' Rebuilds the brush of every thumb with red or medium blue by the same rule as the
    ''' constructor, without recreating the thumbs.
    ''' </summary>
    Public Sub ReColor(ByVal reversedColor As Boolean)
        Dim c As Color
        If reversedColor Then
            c = Colors.Red
        Else
            c = Colors.MediumBlue
        End If


        ' Each child is cast to Thumb; this works because BuildAdornerCorner is the only code in
        ' the class that adds to visualChildren.
        For Each v As Visual In visualChildren
            CType(v, Thumb).Background = New System.Windows.Media.SolidColorBrush(c)
        Next
    End Sub

    Private Sub EnforceSize(ByVal adornedElement As FrameworkElement)
        ' Here you make sure the AdornedElement is sized appropriately
        ' Test valore dell'elemento attorno cui costruire la cornice per il ridimensionamento
        If adornedElement.Width.Equals(Double.NaN) Then
            ' This example, I'll just assigned the DesiredSize
            adornedElement.Width = adornedElement.DesiredSize.Width

        End If

        If adornedElement.Height.Equals(Double.NaN) Then
            ' This example, I'll just assigned the DesiredSize
            adornedElement.Height = adornedElement.DesiredSize.Height
        End If

        ' Make sure it is not larger than the Parent allows
        Dim parent As FrameworkElement = TryCast(adornedElement.Parent, FrameworkElement)

        ' Sembvrerebbe non essere MAI ON
        If parent IsNot Nothing Then

            adornedElement.MaxHeight = parent.ActualHeight
            adornedElement.MaxWidth = parent.ActualWidth

        End If
    End Sub

    ' Override Visual's count property
    Protected Overrides ReadOnly Property VisualChildrenCount() As Integer
        Get
            ' Reports the number of thumbs so WPF walks all of them when rendering and hit-testing
            ' the adorner.
            Return visualChildren.Count
        End Get
    End Property

    ' Override the GetVisualChild method
    Protected Overrides Function GetVisualChild(ByVal index As Integer) As Visual
        ' Index order follows the construction order of the thumbs.
        Return visualChildren(index)
    End Function

    Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, ByVal value As T) As T
        target = value

        Return value
    End Function


#Region "Snap"

    ''' <summary>
    ''' Returns the signed offset from X to the first axis in assix, then assixc, lying within
    ''' TOLLERANZA_SNAP_PX of it, or 0 when none does; handlers add that offset to move the edge
    ''' onto the axis.
    ''' </summary>
    Private Function snapX(ByVal X As Double) As Double
        ' Ricerca della X in lista assixc e assix (globali)
        ' Doppio assicoltolazione fra assixc, assix

        Dim t As Double = X

        ' The first axis in list order within tolerance wins, not the closest one, and assix is
        ' searched fully before assixc.
        For Each d As Double In assix
            If Math.Abs(d - t) < CostantiGlobali.TOLLERANZA_SNAP_PX Then

                Return Format(d - t)
            End If
        Next
        ' assixc is only consulted when no assix entry is close enough.
        For Each d As Double In assixc
            If Math.Abs(d - t) < CostantiGlobali.TOLLERANZA_SNAP_PX Then
                Return Format(d - t)
            End If
        Next
        ' No axis within tolerance: the offset is 0 and the drag follows the pointer alone.
        Return 0
    End Function

    ''' <summary>
    ''' Same search as snapX on the vertical lists: the first entry of assiy, then of assiyc, within
    ''' TOLLERANZA_SNAP_PX of Y gives the signed offset, e.g. Y 220 against an axis at 223 gives +3.
    ''' </summary>
    Private Function snapY(ByVal Y As Double) As Double
        ' SNAP FUNCTIONALITY applies to horizontal, no diagonal lines

        Dim t As Double = Y

        ' The comparison is strict, so an axis exactly TOLLERANZA_SNAP_PX away does not snap.
        For Each d As Double In assiy
            If Math.Abs(d - t) < CostantiGlobali.TOLLERANZA_SNAP_PX Then
                Return (d - t)
            End If
        Next


        ' t is reset to Y before the second list, so both searches compare against the same
        ' coordinate.
        t = Y

        For Each d As Double In assiyc
            If Math.Abs(d - t) < CostantiGlobali.TOLLERANZA_SNAP_PX Then
                Return (d - t)
            End If
        Next

        ' Returning 0 leaves the vertical total and Canvas.Top unchanged by snapping.
        Return 0

    End Function

#End Region


End Class
End Namespace
