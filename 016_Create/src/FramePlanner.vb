' Lays out the four bars of a picture frame from its profile width and inner opening, and stores
' them as the frame's FrameAssembly for FrameRenderer to draw later. Nothing happens if the frame
' or its profile is Nothing, and BarOffset always starts at zero.
Imports System.Windows

''' <summary>
''' Generates a frame assembly
''' </summary>
Public Class FramePlanner
    ''' <summary>
    ''' Plans the assembly of a frame
    ''' </summary>
    Public Sub Plan(ByRef frame As PictureFrame)
        If frame IsNot Nothing AndAlso frame.Profile IsNot Nothing Then
            Dim assembly As New FrameAssembly()
            Dim w = frame.Profile.Width
            Dim iw = frame.InternalSize.Width
            Dim ih = frame.InternalSize.Height

            ' Each bar spans the full outer edge; e.g. a 300×200 opening with a 20 mm profile
            ' gives 340×240, which puts Right at (320,0) and Bottom at (0,220).
            Dim ew = (iw + w * 2)
            Dim eh = (ih + w * 2)

            assembly.Top = CreateElement(frame.Profile, FrameSide.Top, ew, New Point(0, 0), 0)
            assembly.Right = CreateElement(frame.Profile, FrameSide.Right, eh, New Point(ew - w, 0), 90)
            assembly.Bottom = CreateElement(frame.Profile, FrameSide.Bottom, ew, New Point(0, eh - w), 180)
            assembly.Left = CreateElement(frame.Profile, FrameSide.Left, eh, New Point(0, 0), 270)

            frame.Assembly = assembly
        End If
    End Sub

    ''' <summary>
    ''' Creates an element
    ''' </summary>
    Private Function CreateElement(profile As FrameProfile, side As FrameSide, length As Double, origin As Point, rotation As Double) As FrameElement
        Return New FrameElement() With {
            .Profile = profile,
            .Side = side,
            .Length = length,
            .Origin = origin,
            .Rotation = rotation,
            .BarOffset = 0
        }
    End Function
End Class
