' Describes one drawing entity by a type string, a color and a layer, and gives one slot for each
' kind of shape.
Option Explicit On


Namespace VStudioClass
    Public Class DXFEntitie

        Public Property EntitieType() As String = ""
        Public Property Color() As String = ""
        Public Property Layer() As String = ""
        ''' <summary>
        ''' Each shape slot stays Nothing until it is assigned.
        ''' </summary>
        Public Property PolyLine() As DXFPolyLine
        Public Property Arc() As DXFArc
        Public Property Line() As DXFLine
        Public Property LwPolyLine() As DXFLwPolyLine
        Public Property Circle() As DXFCircle
        Public Property Ellipse() As DXFEllipse

        Public GroupCode As String

    End Class
End Namespace
