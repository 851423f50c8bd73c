''' <summary>
''' Holds one passepartout layer: material size and color, processed objects, the pictures shown
''' through it, and the outline LayerRenderer caches until it is reset.
''' </summary>
Public Class RLayer

    Public Property MaterialCode As String
    Public Property Width As Double
    Public Property Height As Double
    Public Property Color As System.Windows.Media.Color
    Public ReadOnly Property Objects As New System.Collections.Generic.List(Of LayerObject)

    Public Property RenderedGeometry As System.Windows.Media.Geometry
    Public Property Images As New System.Collections.Generic.List(Of LayerImage)
End Class
