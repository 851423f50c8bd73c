' Holds a straight segment's color, its layer and its two end points.
Option Explicit On


Namespace VStudioClass
    Public Class DXFLine

        Public Property Color() As String = ""
        Public Property Layer() As String = ""
        ''' <summary>
        ''' A point that is never set stays at (0,0).
        ''' </summary>
        Public Property StartPoint() As Windows.Point
        Public Property EndPoint() As Windows.Point


    End Class
End Namespace
