' Holds an ellipse's color and layer text along with its points, which start as an empty list for
' each new instance.
Option Explicit On

Imports System.Collections.Generic

Namespace VStudioClass
    Public Class DXFEllipse

        Public Property Color() As String = ""
        Public Property Layer() As String = ""
        Public Property Points() As New List(Of Windows.Point)


    End Class
End Namespace
