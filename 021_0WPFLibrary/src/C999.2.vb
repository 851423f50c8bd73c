' Partial part of C999 that turns CornerCode into sizes taken from P1 or P2, and copies the
' instance. Sporgenza and OffsetBoundsStartPoint read only CornerCode, P1 and P2, and CornerCode
' must not be Nothing because both call ToUpper on it. Clone copies the parameters and rebuilds
' the Distances list entry by entry.
Imports System.Windows

Partial Public Class C999

    ''' <summary>
    ''' ToUpper makes the match case-insensitive. C005, C025, C014 and C017 give P2 on both axes,
    ''' C013 gives P1, and any other code gives zero.
    ''' </summary>
    Public Function Sporgenza() As Size
        Dim S As Size
        Select Case CornerCode.ToUpper
            Case "C005", "C025"
                S = New Size(P2, P2)
            Case "C013"
                S = New Size(P1, P1)
            Case "C014"
                S = New Size(P2, P2)
            Case "C017"
                S = New Size(P2, P2)
            Case Else
                S = New Size(0, 0)
        End Select
        Return S
    End Function

    ''' <summary>
    ''' Only C025 gives a nonzero offset. Math.Abs keeps it valid, since System.Windows.Size rejects
    ''' negative sizes. Example: P2 = -3 gives (3, 3).
    ''' </summary>
    Public Function OffsetBoundsStartPoint() As Size
        Dim OffsetSize As Size
        Select Case CornerCode.ToUpper
            Case "C025"
                OffsetSize = New Size(Math.Abs(P2), Math.Abs(P2))
            Case Else
                OffsetSize = New Size(0, 0)
        End Select
        Return OffsetSize
    End Function


    Public Function Clone() As C999
        Dim c As New C999
        With Me
            c.P1 = .P1
            c.P2 = .P2
            c.P3 = .P3
            c.P4 = .P4
            c.P5 = .P5
            c.P6 = .P6
            c.P7 = .P7
            c.P8 = .P8
            c.P9 = .P9
            c.P10 = .P10
            c.CornerCode = .CornerCode
            ' Adding each value keeps the copy's Distances list separate from this instance's
            ' list.
            For Each dist As Double In .Distances
                c.Distances.Add(dist)
            Next
            c.Layers = .Layers
            c.LargeVG = .LargeVG

        End With
        Return c
    End Function

End Class
