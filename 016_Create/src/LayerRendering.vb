''' <summary>
''' Paints a passepartout in layer order. For each layer it draws the pictures clipped to their
''' openings, then soft shadows along cut and drop edges, then the layer's material through
''' LayerRenderer. After the last layer it adds an inner shadow around the frame opening. Because
''' each fill is painted after that layer's pictures, a picture shows only where that layer's
''' material has holes and later layers leave it uncovered. LayerImage pairs a bitmap with the
''' object whose geometry is its window, and LayerObject pairs a geometry with the process that
''' decides how it is combined and drawn. Everything is drawn in layer units; PictureFrameControl
''' supplies the scale and the Y flip.
''' </summary>
Public Class LayerImage
    Public Property Opening As LayerObject
    Public Property Image As System.Windows.Media.Imaging.BitmapSource
End Class
Public Class LayerObject
    Public Property Geometry As System.Windows.Media.Geometry
    Public Property Process As EnumCl.LayerProcessType
End Class

Public Class PassepartoutRenderer

    Private ReadOnly _layerRenderer As New LayerRenderer

    Public Sub Render(ByVal dc As System.Windows.Media.DrawingContext, ByVal frame As PictureFrame)
        If frame Is Nothing Then Return
        If frame.Pass Is Nothing Then Return

        Dim pass = frame.Pass
        ' With no layers nothing is drawn, including the frame shadow.
        If pass.Layers Is Nothing OrElse pass.Layers.Count = 0 Then Return

        For Each layer In pass.Layers
            If layer Is Nothing Then Continue For

            For Each img In layer.Images
                DrawPicture(dc, img.Image, img.Opening)
            Next
            DrawShadows(dc, layer)
            _layerRenderer.Render(dc, layer)
            ' The frame shadow follows the last layer's fill, so no layer paints over it.
            If layer Is pass.Layers.Last Then DrawFrameShadow(dc, frame)
        Next
    End Sub
    Private Sub DrawPicture(ByVal dc As System.Windows.Media.DrawingContext, ByVal picture As System.Windows.Media.Imaging.BitmapSource, ByVal opening As LayerObject)
        If picture Is Nothing Then Return
        If opening Is Nothing OrElse opening.Geometry Is Nothing Then Return

        Dim openingRect = opening.Geometry.Bounds
        ' A zero-sized opening would make the scale zero or infinite.
        If openingRect.Width <= 0 OrElse openingRect.Height <= 0 Then Return

        Dim pictureWidth = picture.PixelWidth
        Dim pictureHeight = picture.PixelHeight
        If pictureWidth <= 0 OrElse pictureHeight <= 0 Then Return

        ' масштаб, чтобы изображение полностью покрыло opening
        Dim scaleX = openingRect.Width / pictureWidth
        Dim scaleY = openingRect.Height / pictureHeight
        ' Example: an opening of 200x100 and a picture of 400x400 give scaleX 0.5 and scaleY 0.25,
        ' so scale is 0.5 and the picture is drawn at 200x200.
        Dim scale = Math.Max(scaleX, scaleY)

        Dim drawWidth = pictureWidth * scale
        Dim drawHeight = pictureHeight * scale

        ' смещение, чтобы изображение было по центру окна
        Dim offsetX = openingRect.X + (openingRect.Width - drawWidth) / 2.0
        ' Continuing the example, offsetY is Y minus 50, so 50 units spill above and below the
        ' opening and are clipped.
        Dim offsetY = openingRect.Y + (openingRect.Height - drawHeight) / 2.0

        ' Clips to the opening's real shape rather than its bounding box, so round or irregular
        ' windows crop correctly; the Pop below must match this push.
        dc.PushClip(opening.Geometry)
        dc.DrawImage(picture, New System.Windows.Rect(offsetX, offsetY, drawWidth, drawHeight))
        dc.Pop()
    End Sub

    Private Sub DrawShadows(ByVal dc As System.Windows.Media.DrawingContext, ByVal layer As RLayer)
        If layer Is Nothing OrElse layer.Objects Is Nothing Then Return

        For Each obj In layer.Objects
            If obj Is Nothing OrElse obj.Geometry Is Nothing Then Continue For

            Select Case obj.Process
                Case EnumCl.LayerProcessType.Cut, EnumCl.LayerProcessType.RevCut
                    DrawCutShadow(dc, obj)
                Case EnumCl.LayerProcessType.Drop
                    DrawDropShadow(dc, obj)
            End Select
        Next
    End Sub
    Private Sub DrawCutShadow(ByVal dc As System.Windows.Media.DrawingContext, ByVal cut As LayerObject)
        If cut Is Nothing OrElse cut.Geometry Is Nothing Then Return

        Dim shiftMult = 2
        Dim shadowShift = New System.Windows.Vector(shiftMult, shiftMult)

        ' Clone gives a modifiable copy, so setting Transform works even when cut.Geometry is
        ' frozen, which LayerGeometryBuilder may do, and the shared geometry is left untouched.
        Dim checkingGeometry = cut.Geometry.Clone()

        ' Only Cut gets the white edge; RevCut gets the shadows alone.
        If cut.Process = EnumCl.LayerProcessType.Cut Then
            dc.DrawGeometry(Nothing, New System.Windows.Media.Pen(System.Windows.Media.Brushes.White, 2), checkingGeometry)
        End If

        ' Three passes shift the copy by 0.7, 1.4 and 2.1 units along +X and -Y, and each keeps
        ' the part of the cut outside the shifted copy, a strip along one edge. The strips
        ' overlap, so alpha 70, 50 and 30 stack darkest next to the edge.
        For layerIndex = 1 To 3
            Dim transform As New System.Windows.Media.TranslateTransform(layerIndex * 0.7, -layerIndex * 0.7)
            checkingGeometry.Transform = transform
            Dim drawingGeom = System.Windows.Media.Geometry.Combine(cut.Geometry, checkingGeometry, System.Windows.Media.GeometryCombineMode.Exclude, Nothing)
            If drawingGeom Is Nothing Then Exit For
            Dim brush As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(90 - layerIndex * 20, 0, 0, 0))
            brush.Freeze()
            dc.DrawGeometry(brush, Nothing, drawingGeom)
            checkingGeometry.Transform = Nothing
        Next

    End Sub
    Private Sub DrawDropShadow(ByVal dc As System.Windows.Media.DrawingContext, ByVal drop As LayerObject)
        If drop Is Nothing OrElse drop.Geometry Is Nothing Then Return

        Dim checkingGeometry = drop.Geometry.Clone
        For layerIndex = 1 To 3
            Dim transform As New System.Windows.Media.TranslateTransform(layerIndex * 0.7, -layerIndex * 0.7)
            checkingGeometry.Transform = transform
            ' The operands are reversed from DrawCutShadow. Here the shifted copy minus the drop
            ' leaves a strip outside the drop's edge, where the cut version leaves a strip inside
            ' its hole.
            Dim drawingGeom = System.Windows.Media.Geometry.Combine(checkingGeometry, drop.Geometry, System.Windows.Media.GeometryCombineMode.Exclude, Nothing)
            If drawingGeom Is Nothing Then Exit For
            Dim brush As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(90 - 20 * layerIndex, 0, 0, 0))
            brush.Freeze()
            dc.DrawGeometry(brush, Nothing, drawingGeom)
            checkingGeometry.Transform = Nothing
        Next
    End Sub

    Private Sub DrawFrameShadow(ByVal dc As System.Windows.Media.DrawingContext, ByVal frame As PictureFrame)
        If frame Is Nothing Then Return
        If frame.Profile Is Nothing Then Return
        If frame.Pass Is Nothing Then Return
        If frame.Pass.Layers Is Nothing OrElse frame.Pass.Layers.Count = 0 Then Return

        Dim profileWidth = frame.Profile.Width
        Dim lastLayer = frame.Pass.Layers.Last
        If lastLayer Is Nothing Then Return

        Dim layerWidth = lastLayer.Width
        Dim layerHeight = lastLayer.Height

        ' Centers the frame's internal size on the last layer's size.
        Dim frameX = (layerWidth - frame.InternalSize.Width) / 2
        Dim frameY = (layerHeight - frame.InternalSize.Height) / 2


        Dim internalClipBig = New System.Windows.Media.RectangleGeometry(New System.Windows.Rect(frameX, frameY, frame.InternalSize.Width, frame.InternalSize.Height))


        Dim shiftMult As Integer = 4
        Dim shadowShift = New System.Windows.Vector(shiftMult, shiftMult)

        Dim checkingGeometry = internalClipBig.Clone()

        ' Five passes shifted 1 to 5 units, with alpha falling from 75 to 15, give a wider and
        ' softer inner shadow than the object shadows.
        For layerIndex = 1 To 5
            checkingGeometry.Transform = New System.Windows.Media.TranslateTransform(layerIndex, -layerIndex)
            Dim drawingGeom = System.Windows.Media.Geometry.Combine(internalClipBig, checkingGeometry, System.Windows.Media.GeometryCombineMode.Exclude, Nothing)
            If drawingGeom Is Nothing Then Exit For

            Dim brush As New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(90 - layerIndex * 15, 0, 0, 0))
            brush.Freeze()

            dc.DrawGeometry(brush, Nothing, drawingGeom)
            checkingGeometry.Transform = Nothing
        Next
    End Sub
End Class
