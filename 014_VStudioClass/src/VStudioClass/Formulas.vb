' Plain data holders for DXF drawing entities: arcs and circles each keep a color, a layer and a
' list of WPF points, and a block groups a name, a layer and a list of DXFEntitie items.
Namespace VStudioClass
#Region "ARC"
Public Class DXFArc
    Public Property Color As String = ""
    Public Property Layer As String = ""
    Public Property Points As New List(Of System.Windows.Point)
End Class
#End Region

#Region "BLOCK"
Public Class DXFBlock
    Public Property BlockName As String = ""
    Public Property Entities As New List(Of DXFEntitie)
    Public Property LayerName As String = ""
End Class
#End Region

#Region "CIRCLE"
Public Class DXFCircle
    Public Property Color As String = ""
    Public Property Layer As String = ""
    Public Property Points As New List(Of System.Windows.Point)
End Class
#End Region

End Namespace
