Imports System.Windows
Imports System.Windows.Media.Imaging

''' <summary>
''' A stock item defines a reel/batch of material with known length/location.
''' </summary>
Public Class FrameStock
    ''' <summary>
    ''' Profile associated to this stock item
    ''' </summary>
    Public Property Profile As FrameProfile

    ''' <summary>
    ''' Available length in millimeters
    ''' </summary>
    Public Property Length As Double

    ''' <summary>
    ''' Physical location (optional)
    ''' </summary>
    Public Property WarehousePosition As String

    ''' <summary>
    ''' Tracking/lot number (optional)
    ''' </summary>
    Public Property Batch As String
End Class

''' <summary>
''' Assembly representation of all 4 sides
''' </summary>
Public Class FrameAssembly
    ''' <summary>
    ''' Frame element of top side
    ''' </summary>
    Public Property Top As FrameElement

    ''' <summary>
    ''' Frame element of right side
    ''' </summary>
    Public Property Right As FrameElement

    ''' <summary>
    ''' Frame element of bottom side
    ''' </summary>
    Public Property Bottom As FrameElement

    ''' <summary>
    ''' Frame element of left side
    ''' </summary>
    Public Property Left As FrameElement

    ''' <summary>
    ''' Clears all of the frame elements
    ''' </summary>
    Public Sub ClearElements()
        ' After this, IsComplete reports False until all four sides are set again.
        Top = Nothing
        Right = Nothing
        Bottom = Nothing
        Left = Nothing
    End Sub
    ''' <summary>
    ''' Clear the rendered bitmap for all elements
    ''' </summary>
    Public Sub ClearRenderedBitmap()
        ' Every side is dereferenced, so call this only when IsComplete is True. Clearing makes
        ' FrameRenderer rebuild every bitmap on its next Render.
        Top.RenderedBitmap = Nothing
        Right.RenderedBitmap = Nothing
        Bottom.RenderedBitmap = Nothing
        Left.RenderedBitmap = Nothing
    End Sub
    ''' <summary>
    ''' Get all of the none null frame elements
    ''' </summary>
    Public Function GetElements() As IEnumerable(Of FrameElement)
        ' Sides come back in the order top, right, bottom, left. Nothing sides are skipped, so
        ' fewer than four can be returned.
        Return ({Top, Right, Bottom, Left}).Where(Function(e)
                                                      Return e IsNot Nothing
                                                  End Function)
    End Function

    ''' <summary>
    ''' Specifies whether all of the frame elements are specified
    ''' </summary>
    Public ReadOnly Property IsComplete As Boolean
        Get
            ' FrameRenderer draws nothing unless this is True.
            Return Top IsNot Nothing AndAlso Right IsNot Nothing AndAlso Bottom IsNot Nothing AndAlso Left IsNot Nothing
        End Get
    End Property
End Class

''' <summary>
''' Represents one side of the frame
''' </summary>
Public Class FrameElement
    ''' <summary>
    ''' Cross section profile
    ''' </summary>
    Public Property Profile As FrameProfile

    ''' <summary>
    ''' Frame side (top, right, etc.)
    ''' </summary>
    Public Property Side As FrameSide

    ''' <summary>
    ''' Length in millimeters
    ''' </summary>
    Public Property Length As Double

    ''' <summary>
    ''' Bar offset in millimeters
    ''' </summary>
    Public Property BarOffset As Double

    ''' <summary>
    ''' Non-sharable bitmap rendering of this element
    ''' Note: Requires render engine to populate this
    ''' </summary>
    Public Property RenderedBitmap As BitmapSource

    ''' <summary>
    ''' Calculated horizontal offset of rendered bitmap
    ''' </summary>
    Public Property RenderedBitmapOffset As Double

    ''' <summary>
    ''' Origin point in millimeters
    ''' </summary>
    Public Property Origin As Point

    ''' <summary>
    ''' Component rotation angle in degrees
    ''' </summary>
    Public Property Rotation As Double

    ''' <summary>
    ''' Specifies whether or not the profile will be laid out in horizontal direction
    ''' </summary>
    Public ReadOnly Property IsHorizontal As Boolean
        Get
            ' Top and bottom run along X. Every other side value counts as vertical.
            Return Side = FrameSide.Top OrElse Side = FrameSide.Bottom
        End Get
    End Property

    ''' <summary>
    ''' Specifies whether or not the profile will be laid out in vertical direction
    ''' </summary>
    Public ReadOnly Property IsVertical As Boolean
        Get
            ' Because this is derived, exactly one of IsHorizontal and IsVertical holds.
            Return Not IsHorizontal
        End Get
    End Property

    ''' <summary>
    ''' Specifies whether all of the frame element properties have been specified
    ''' </summary>
    Public ReadOnly Property IsReady As Boolean
        Get
            ' Length must be strictly positive. Zero or negative lengths are not ready.
            Return Profile IsNot Nothing AndAlso Length > 0
        End Get
    End Property
End Class

''' <summary>
''' A moulding profile: its code, its face width in millimeters and the image tiled along each side.
''' </summary>
Public Class FrameProfile
    Public Property Code As String
    Public Property Width As Double
    Public Property ProfileImage As BitmapSource

    Public Sub New(code As String, width As Double, profileImage As BitmapSource)
        Me.Code = code
        Me.Width = width
        Me.ProfileImage = profileImage
    End Sub
End Class

''' <summary>
''' The four sides of a frame.
''' </summary>
Public Enum FrameSide
    Top
    Right
    Bottom
    Left
End Enum
