' Holds a corner code, a layer count, a distance list and ten numbers, set one by one after the
' empty constructor or together by the full one.
Partial Public Class C999
    Public Property P1 As Double
    Public Property P2 As Double
    Public Property P3 As Double
    Public Property P4 As Double
    Public Property P5 As Double
    Public Property P6 As Double
    Public Property P7 As Double
    Public Property P8 As Double
    Public Property P9 As Double
    Public Property P10 As Double
    Public Property CornerCode As String
    ''' <summary>
    ''' Starts empty, so the empty constructor never leaves this list null.
    ''' </summary>
    Public Property Distances As New List(Of Double)
    Public Property Layers As Integer

    Public Property LargeVG As Boolean = False

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Only the first two numbers are required; P3 to P10 default to 0 when omitted.
    ''' </summary>
    Public Sub New(ByVal Cc As String, ByVal NLayer As Integer, ByVal PDistances As List(Of Double), ByVal pp1 As Double, ByVal pp2 As Double, Optional ByVal pp3 As Double = 0, Optional ByVal pp4 As Double = 0, Optional ByVal pp5 As Double = 0, Optional ByVal pp6 As Double = 0, Optional ByVal pp7 As Double = 0, Optional ByVal pp8 As Double = 0, Optional ByVal pp9 As Double = 0, Optional ByVal pp10 As Double = 0)
        Layers = NLayer
        ' Stores the caller's list itself, not a copy, so later changes to it show here.
        Distances = PDistances
        CornerCode = Cc
        P1 = pp1
        P2 = pp2
        P3 = pp3
        P4 = pp4
        P5 = pp5
        P6 = pp6
        P7 = pp7
        P8 = pp8
        P9 = pp9
        P10 = pp10
    End Sub
End Class
