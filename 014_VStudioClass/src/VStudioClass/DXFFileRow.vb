' Pairs a numeric group code with its text value.
Option Explicit On


Namespace VStudioClass
    Public Class DXFFileRow

        Public Property GroupCode() As Long
        Public Property Value() As String

        ''' <summary>
        ''' This constructor leaves GroupCode at zero and Value at Nothing.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal g As Long, ByVal v As String)
            GroupCode = g
            Value = v
        End Sub

    End Class
End Namespace
