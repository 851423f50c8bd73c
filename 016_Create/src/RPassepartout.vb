''' <summary>
''' Exposes its initially empty layer list by reference; callers can change its contents.
''' </summary>
Public Class RPassepartout
  Public ReadOnly Property Layers() As List(Of RLayer)
    Get
      Return _Layers
    End Get
  End Property
   Private _Layers As New List(Of RLayer)


End Class
