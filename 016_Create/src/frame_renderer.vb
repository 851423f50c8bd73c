' Draws a planned frame in two stages. FrameElementRenderer tiles the profile image along one bar
' into a frozen bitmap at a given pixels-per-millimeter resolution. The image is turned to face
' the bar's side and scaled to the bar's thickness, and the pixel shift used to align the tiles is
' recorded. FrameRenderer, given a complete assembly, renders only the bars whose bitmap is still
' Nothing. It then draws each bar at its origin, clipped to a rectangle for butt joints or a
' trapezoid otherwise. Cached bitmaps are reused, so a changed length, profile or offset needs
' ClearRenderedBitmap first.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Represents a single side (horizontal or vertical) profile renderer.
''' </summary>
Public Class FrameElementRenderer
    ''' <summary>
    ''' Renders specified element
    ''' </summary>
    ''' <param name="element">Element definition</param>
    ''' <param name="pixelsPerMM">Rendering resolution in pixels/millimeters</param>
    Public Sub Render(element As FrameElement, pixelsPerMM As Double)
        ' Any missing input or a non-positive resolution returns without touching the existing
        ' RenderedBitmap.
        If element IsNot Nothing AndAlso element.Profile IsNot Nothing AndAlso element.Profile.ProfileImage IsNot Nothing AndAlso pixelsPerMM > 0 Then
            ' Get profile tile for side
            Dim tile = GetOrientedTile(element.Profile.ProfileImage, element.Side)

            ' Calculate pixel dimensions
            Dim profilePixelLength, profilePixelWidth As Integer
            ' Pixel "length" is always the bitmap's x extent and "width" its y extent, so vertical
            ' bars swap them; e.g. a 340 mm top bar with a 20 mm profile at 4 px/mm gives 1360 ×
            ' 80.
            If element.IsHorizontal Then
                profilePixelLength = Math.Ceiling(element.Length * pixelsPerMM)
                profilePixelWidth = Math.Ceiling(element.Profile.Width * pixelsPerMM)
            Else
                profilePixelLength = Math.Ceiling(element.Profile.Width * pixelsPerMM)
                profilePixelWidth = Math.Ceiling(element.Length * pixelsPerMM)
            End If

            ' Zero-length or zero-width bars round to zero pixels and produce no bitmap.
            If profilePixelLength > 0 AndAlso profilePixelWidth > 0 Then
                ' Calculate image scale
                Dim scale As Double = (profilePixelWidth / tile.PixelHeight)
                If element.IsVertical Then
                    scale = (profilePixelLength / tile.PixelWidth)
                End If
                ' Scale rendered tile dimensions
                Dim renderTileWidth = (tile.PixelWidth * scale)
                Dim renderTileHeight = (tile.PixelHeight * scale)

                ' Calculate bar offset modulus and offset rendering
                Dim barOffset = ((element.BarOffset * pixelsPerMM) Mod renderTileWidth)

                ' Initialize drawing context
                Dim visual As New DrawingVisual()
                ' hOffset is how far the first tile starts before the bitmap edge; it is added to
                ' the bitmap's x extent and reused by CreateClip to shift the clip.
                Dim hOffset As Double = 0
                Using dc As DrawingContext = visual.RenderOpen()
                    ' Draw image tiles using frame side determined orientation
                    Select Case element.Side
                        Case FrameSide.Top
                            ' Top and Right start the pattern one offset before the start edge and
                            ' repeat until past the end, so the last tile may overhang; e.g. 1360
                            ' px with 64 px tiles and offset 16 draws 22 tiles, from −16 up to
                            ' 1328.
                            Dim x = -barOffset
                            hOffset = -x

                            ' Loop from left to right
                            While x < profilePixelLength
                                dc.DrawImage(tile, New Rect(x, 0, renderTileWidth, profilePixelWidth))
                                x += renderTileWidth
                            End While

                        Case FrameSide.Right
                            Dim x = -barOffset
                            hOffset = -x

                            ' Loop from top to bottom
                            While x < profilePixelWidth
                                dc.DrawImage(tile, New Rect(0, x, profilePixelLength, renderTileHeight))
                                x += renderTileHeight
                            End While

                        Case FrameSide.Bottom
                            ' Bottom and Left anchor the pattern at the far end: tailLength is the
                            ' next whole tile multiple above length + offset, and x backs up by
                            ' the excess. E.g. 1360 + 16 = 1376, and 22 tiles make 1408, so x
                            ' starts at −32 and the last tile ends at 1376. When length + offset
                            ' is already a tile multiple, one extra whole tile starts before the
                            ' edge.
                            Dim tailLength = (Math.Truncate((profilePixelLength + barOffset) / renderTileWidth) + 1) * renderTileWidth
                            Dim x = -(tailLength Mod (profilePixelLength + barOffset))
                            hOffset = -x

                            ' Loop from right to left
                            While x < profilePixelLength
                                dc.DrawImage(tile, New Rect(x, 0, renderTileWidth, profilePixelWidth))
                                x += renderTileWidth
                            End While

                        Case FrameSide.Left
                            ' Same far-end anchoring as Bottom, run along y with the scaled tile
                            ' height.
                            Dim tailLength = (Math.Truncate((profilePixelWidth + barOffset) / renderTileHeight) + 1) * renderTileHeight
                            Dim x = -(tailLength Mod (profilePixelWidth + barOffset))
                            hOffset = -x

                            ' Loop from bottom to top
                            While x < profilePixelWidth
                                dc.DrawImage(tile, New Rect(0, x, profilePixelLength, renderTileHeight))
                                x += renderTileHeight
                            End While

                    End Select
                End Using

                ' Render bitmap
                Dim bmp As New RenderTargetBitmap((profilePixelLength + hOffset), profilePixelWidth, 96, 96, PixelFormats.Pbgra32)
                bmp.Render(visual)
                ' Freezing makes the cached bitmap immutable so later Render calls can reuse it.
                bmp.Freeze()

                ' Apply rendered bitmap and offset
                element.RenderedBitmap = bmp
                element.RenderedBitmapOffset = hOffset
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rotate image such that left of image represents top when rendering side
    ''' </summary>
    Private Function GetOrientedTile(source As BitmapSource, side As FrameSide) As BitmapSource
        ' The angles match the rotations FramePlanner gives each side; any other value falls
        ' through to the unrotated source.
        Select Case side
            Case FrameSide.Top
                Return source
            Case FrameSide.Right
                Return Rotate(source, 90)
            Case FrameSide.Bottom
                Return Rotate(source, 180)
            Case FrameSide.Left
                Return Rotate(source, 270)
        End Select

        ' Default
        Return source
    End Function

    ''' <summary>
    ''' Rotate source image by angle degrees
    ''' </summary>
    Private Function Rotate(source As BitmapSource, angle As Double) As BitmapSource
        ' Source and Transform must be set between BeginInit and EndInit; a 90 or 270 degree turn
        ' swaps PixelWidth and PixelHeight, which the vertical scale in Render depends on.
        Dim bmp As New TransformedBitmap()
        bmp.BeginInit()
        bmp.Source = source
        bmp.Transform = New RotateTransform(angle)
        bmp.EndInit()
        bmp.Freeze()
        Return bmp
    End Function
End Class

''' <summary>
''' Renders a complete frame from its planned assembly.
''' </summary>
Public Class FrameRenderer
    ''' <summary>
    ''' Bars are rasterized at 4 px/mm, so a 340 mm bar becomes 1360 px before DrawElement scales it
    ''' back to millimeter units.
    ''' </summary>
    Private Const ElementPixelsPerMM As Double = 4
    Private ReadOnly _elementRenderer As New FrameElementRenderer()

    ''' <summary>
    ''' Renders all of the frame elements into the drawing context
    ''' </summary>
    Public Sub Render(dc As DrawingContext, frame As PictureFrame)
        ' An assembly missing any side draws nothing at all.
        If frame IsNot Nothing AndAlso frame.Profile IsNot Nothing AndAlso frame.Assembly IsNot Nothing AndAlso frame.Assembly.IsComplete Then
            ' Render missing element bitmaps
            For Each element In frame.Assembly.GetElements()
                ' Only uncached bitmaps are rendered, so repeated calls reuse earlier work.
                If element.RenderedBitmap Is Nothing Then
                    _elementRenderer.Render(element, ElementPixelsPerMM)
                End If
            Next

            ' Draw elements
            For Each element In frame.Assembly.GetElements()
                DrawElement(dc, frame, element)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Draws a single element clipped to its joint shape
    ''' </summary>
    Private Sub DrawElement(dc As DrawingContext, frame As PictureFrame, element As FrameElement)
        If element IsNot Nothing AndAlso element.RenderedBitmap IsNot Nothing Then
            ' The clip is in the bar's local coordinates because it is pushed after the
            ' translation.
            Dim clip = CreateClip(element, frame.JointType)
            dc.PushTransform(New TranslateTransform(element.Origin.X, element.Origin.Y))
            dc.PushClip(clip)
            If element.IsHorizontal Then
                ' The bitmap is stretched into a Length × Width rectangle in millimeter units,
                ' whatever its pixel size.
                dc.DrawImage(element.RenderedBitmap, New Rect(0, 0, element.Length, element.Profile.Width))
            Else
                dc.DrawImage(element.RenderedBitmap, New Rect(0, 0, element.Profile.Width, element.Length))
            End If
            ' These two pops undo the clip and then the translation, matching the two pushes.
            dc.Pop()
            dc.Pop()
        End If
    End Sub

    ''' <summary>
    ''' Creates the clipping geometry of an element for the joint type
    ''' </summary>
    Private Function CreateClip(element As FrameElement, joint As EnumCl.FrameJointType) As Geometry
        Dim clip As Geometry = Nothing
        ' Every shape is shifted along its bar by the stored rendered offset.
        Dim offset = element.RenderedBitmapOffset
        Select Case element.Side
            Case FrameSide.Top
                Dim width = element.Profile.Width
                Dim length = element.Length
                ' Butt joints keep each full-length bar as a rectangle, so bars overlap at the
                ' corners and draw order decides which one shows.
                If joint = EnumCl.FrameJointType.Butt Then
                    clip = New RectangleGeometry(New Rect(offset, 0, length, width))
                Else
                    ' A miter is a trapezoid with its long edge on the outer side (y = 0) and 45°
                    ' cuts; e.g. length 340 and width 20 give (0,0), (340,0), (320,20), (20,20)
                    ' before the offset.
                    Dim geometry As New StreamGeometry()
                    Using ctx As StreamGeometryContext = geometry.Open()
                        ' Figures are filled and closed, so the last LineTo joins back to the
                        ' start point.
                        ctx.BeginFigure(New Point(offset, 0), True, True)
                        ctx.LineTo(New Point(length + offset, 0), True, False)
                        ctx.LineTo(New Point(length - width + offset, width), True, False)
                        ctx.LineTo(New Point(width + offset, width), True, False)
                    End Using
                    geometry.Freeze()
                    clip = geometry
                End If

            Case FrameSide.Right
                Dim width = element.Profile.Width
                Dim length = element.Length
                If joint = EnumCl.FrameJointType.Butt Then
                    clip = New RectangleGeometry(New Rect(0, offset, width, length))
                Else
                    Dim geometry As New StreamGeometry()
                    Using ctx As StreamGeometryContext = geometry.Open()
                        ' The right bar's outer edge is x = width, and its inner edge runs from y
                        ' = width to length − width.
                        ctx.BeginFigure(New Point(0, width + offset), True, True)
                        ctx.LineTo(New Point(width, offset), True, False)
                        ctx.LineTo(New Point(width, length + offset), True, False)
                        ctx.LineTo(New Point(0, length - width + offset), True, False)
                    End Using
                    geometry.Freeze()
                    clip = geometry
                End If

            Case FrameSide.Bottom
                Dim width = element.Profile.Width
                Dim length = element.Length
                If joint = EnumCl.FrameJointType.Butt Then
                    clip = New RectangleGeometry(New Rect(offset, 0, length, width))
                Else
                    Dim geometry As New StreamGeometry()
                    Using ctx As StreamGeometryContext = geometry.Open()
                        ' The bottom bar's outer edge is y = width, with the short inner edge
                        ' along y = 0.
                        ctx.BeginFigure(New Point(offset + width, 0), True, True)
                        ctx.LineTo(New Point(length + offset - width, 0), True, False)
                        ctx.LineTo(New Point(length + offset, width), True, False)
                        ctx.LineTo(New Point(offset, width), True, False)
                    End Using
                    geometry.Freeze()
                    clip = geometry
                End If

            Case FrameSide.Left
                Dim width = element.Profile.Width
                Dim length = element.Length
                If joint = EnumCl.FrameJointType.Butt Then
                    clip = New RectangleGeometry(New Rect(0, offset, width, length))
                Else
                    Dim geometry As New StreamGeometry()
                    Using ctx As StreamGeometryContext = geometry.Open()
                        ' The left bar's outer edge is x = 0, and its inner edge is inset by width
                        ' at both ends.
                        ctx.BeginFigure(New Point(0, offset), True, True)
                        ctx.LineTo(New Point(width, width + offset), True, False)
                        ctx.LineTo(New Point(width, length - width + offset), True, False)
                        ctx.LineTo(New Point(0, length + offset), True, False)
                    End Using
                    geometry.Freeze()
                    clip = geometry
                End If
        End Select
        Return clip
    End Function
End Class
