''' <summary>
''' Holds a picture frame's model and draws it in a WPF element. PictureFrame keeps the inner
''' opening size, the profile, the passepartout and the assembly; setting Profile pushes the new
''' profile to the four sides of an assembly that already has one. PictureFrameControl fits the
''' outer frame into its area with a 10-unit margin and paints the background. It then draws the
''' passepartout through PassepartoutRenderer with Y pointing up, and the frame through
''' FrameRenderer on top. GetPictureRect repeats the same fit so callers get the rectangle the frame
''' occupies.
''' </summary>
Public Class PictureFrame
    Private _profile As FrameProfile
    Public Property Pass As RPassepartout
    Public Sub New()
        JointType = EnumCl.FrameJointType.Miter
        Assembly = New FrameAssembly
    End Sub

    Public Property InternalSize As System.Windows.Size
    Public Property Profile As FrameProfile
        Get
            Return _profile
        End Get
        Set(ByVal value As FrameProfile)
            _profile = value

            ' The sides are updated only when Top already has a profile; otherwise only the field
            ' changes and the assembly keeps its old profiles.
            If Me.Assembly.Top IsNot Nothing AndAlso Me.Assembly.Top.Profile IsNot Nothing Then
                Me.Assembly.ClearRenderedBitmap()
                Me.Assembly.Top.Profile = value
                Me.Assembly.Left.Profile = value
                Me.Assembly.Right.Profile = value
                Me.Assembly.Bottom.Profile = value
            End If
        End Set
    End Property

    Public Property Matboard As RPassepartout
    Public Property Picture As System.Windows.Media.Imaging.BitmapSource

    Public Property Assembly As FrameAssembly
    Public Property JointType As EnumCl.FrameJointType
End Class


Public Class PictureFrameControl
    Inherits System.Windows.FrameworkElement

    Private _pictureFrame As PictureFrame
    Private ReadOnly _renderer As New FrameRenderer
    Private ReadOnly _passRenderer As New PassepartoutRenderer

    Public Shared ReadOnly BackgroundProperty As System.Windows.DependencyProperty =
    System.Windows.DependencyProperty.Register("Background", GetType(System.Windows.Media.Brush), GetType(PictureFrameControl),
    New System.Windows.FrameworkPropertyMetadata(System.Windows.Media.Brushes.Transparent, System.Windows.FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' This is a plain property, so it calls InvalidateVisual itself. Background is a dependency
    ''' property registered with AffectsRender, so it needs no such call.
    ''' </summary>
    Public Property PictureFrame As PictureFrame
        Get
            Return _pictureFrame
        End Get
        Set(ByVal value As PictureFrame)
            _pictureFrame = value
            Me.InvalidateVisual()
        End Set
    End Property

    Protected Overrides Sub OnRender(ByVal dc As System.Windows.Media.DrawingContext)
        MyBase.OnRender(dc)
        If Me._pictureFrame Is Nothing Then Return
        If Me._pictureFrame.Profile Is Nothing Then Return

        Dim frameWidth As Double = Me._pictureFrame.Profile.Width

        ' The outer size is the opening plus one profile width on each side. Example: an opening
        ' of 300x200 with profile 50 gives 400x300.
        Dim pictureWidth As Double = Me._pictureFrame.InternalSize.Width + frameWidth * 2
        Dim pictureHeight As Double = Me._pictureFrame.InternalSize.Height + frameWidth * 2
        If pictureWidth <= 0 OrElse pictureHeight <= 0 Then Return

        Dim margin As Double = 10
        Dim availableWidth As Double = Math.Max(0, Me.ActualWidth - margin * 2)
        Dim availableHeight As Double = Math.Max(0, Me.ActualHeight - margin * 2)
        If availableWidth <= 0 OrElse availableHeight <= 0 Then Return

        ' Uniform fit, centered. Continuing the example, a 420x320 control leaves 400x300, so
        ' scale is 1 and both offsets are 10.
        Dim scale As Double = Math.Min(availableWidth / pictureWidth, availableHeight / pictureHeight)
        Dim offsetX As Double = (Me.ActualWidth - pictureWidth * scale) / 2
        Dim offsetY As Double = (Me.ActualHeight - pictureHeight * scale) / 2

        ' Layer 0 supplies the passepartout size, so Pass must hold at least one layer here. The
        ' half-difference is how far the passepartout reaches under the profile on each side.
        Dim passepartoutX = (Me.PictureFrame.Pass.Layers(0).Width - Me.PictureFrame.InternalSize.Width) / 2
        Dim passepartoutY = (Me.PictureFrame.Pass.Layers(0).Height - Me.PictureFrame.InternalSize.Height) / 2

        Dim passTotalHeight = Me.PictureFrame.Pass.Layers(0).Height

        dc.DrawRectangle(Me.Background, Nothing, New System.Windows.Rect(0, 0, Me.ActualWidth, Me.ActualHeight))

        ' Transforms apply innermost first: shift by minus the layer height, flip Y while scaling,
        ' then move so the opening lines up with the inner edge of the profile. Layer y=0 lands at
        ' the bottom and y=height at the top. With layer 0 340 wide, passepartoutX is 20 and the
        ' layer starts at 10+50-20=40.
        dc.PushTransform(New System.Windows.Media.TranslateTransform(offsetX + frameWidth * scale - passepartoutX * scale, offsetY + frameWidth * scale - passepartoutY * scale))
        dc.PushTransform(New System.Windows.Media.ScaleTransform(scale, -scale))
        dc.PushTransform(New System.Windows.Media.TranslateTransform(0, -passTotalHeight))
        _passRenderer.Render(dc, _pictureFrame)
        ' Three pops match the three pushes, so the frame drawing below starts from the
        ' untransformed context.
        dc.Pop()
        dc.Pop()
        dc.Pop()

        dc.PushTransform(New System.Windows.Media.TranslateTransform(offsetX, offsetY))
        dc.PushTransform(New System.Windows.Media.ScaleTransform(scale, scale))
        ' The frame is drawn last, so its profile covers the passepartout edge that reaches under
        ' it.
        _renderer.Render(dc, _pictureFrame)
        dc.Pop()
        dc.Pop()
    End Sub

    Public Property Background As System.Windows.Media.Brush
        Get
            Return Me.GetValue(BackgroundProperty)
        End Get
        Set(ByVal value As System.Windows.Media.Brush)
            Me.SetValue(BackgroundProperty, value)
        End Set
    End Property


    Protected Overrides Sub OnRenderSizeChanged(ByVal sizeInfo As System.Windows.SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        ' ActualWidth and ActualHeight drive the fit, so the control redraws on every size change.
        Me.InvalidateVisual()
    End Sub
    ''' <summary>
    ''' Expects PictureFrame and its Profile to be set, since it reads them without the checks
    ''' OnRender makes. Returns Rect.Empty when the margin leaves no room.
    ''' </summary>
    Public Function GetPictureRect() As System.Windows.Rect
        Dim frameWidth As Double = Me._pictureFrame.Profile.Width

        Dim pictureWidth As Double = Me._pictureFrame.InternalSize.Width + frameWidth * 2
        Dim pictureHeight As Double = Me._pictureFrame.InternalSize.Height + frameWidth * 2

        Dim margin As Double = 10
        Dim availableWidth As Double = Math.Max(0, Me.ActualWidth - margin * 2)
        Dim availableHeight As Double = Math.Max(0, Me.ActualHeight - margin * 2)
        If availableWidth <= 0 OrElse availableHeight <= 0 Then Return System.Windows.Rect.Empty

        Dim scale As Double = Math.Min(availableWidth / pictureWidth, availableHeight / pictureHeight)
        Dim offsetX As Double = (Me.ActualWidth - pictureWidth * scale) / 2
        Dim offsetY As Double = (Me.ActualHeight - pictureHeight * scale) / 2

        Return New System.Windows.Rect(offsetX, offsetY, pictureWidth * scale, pictureHeight * scale)
    End Function
End Class
