' Records a layer's name, its color text and a flag for whether to import it.
Option Explicit On


Namespace VStudioClass
    Public Class DXFLayer

        Public Property LayerName() As String = ""
        Public Property LayerColor() As String = ""
        ''' <summary>
        ''' A layer is imported unless this flag is cleared.
        ''' </summary>
        Public Property ToImport() As Boolean = True

    End Class
End Namespace
