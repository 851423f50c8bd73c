' Holds color and layer text with an ordered vertex list, which starts empty for each new
' instance.
Option Explicit On

Imports System.Collections.Generic

Namespace VStudioClass
    Public Class DXFLwPolyLine

        Public Property Color() As String = ""
        Public Property Layer() As String = ""
        Public Property Vertex() As New List(Of Windows.Point)

    End Class
End Namespace
