' Holds two text values, VVC and ISOCommand, as plain read/write properties with no checks or
' logic.
Namespace VStudioClass
Public Class VVCMask

    Private _VVC As String
    Private _ISOCommand As String
    Public Property VVC() As String
        Get
            Return _VVC
        End Get
        Set(ByVal value As String)
            _VVC = value
        End Set
    End Property
    Public Property ISOCommand() As String
        Get
            Return _ISOCommand
        End Get
        Set(ByVal value As String)
            _ISOCommand = value
        End Set
    End Property
End Class
End Namespace
