Imports System.Windows
Imports VStudioWDLL

' Only what loads without PresentationCore runs under Mono: Lavorazione and LavorazioneShared hold
' PathFigure/LineGeometry fields, so the cut job, the ISO file writer and their maths can't load here.
Public Class CuttingMathsTests

    ' Bevel and V-groove cuts (Lavorazione.5) move every point of the path by the blade offset
    ' through FunzioniESub.GetParallelPoint, which meets the two shifted sides with 021's Line2D.
    <Fact>
    Sub OffsetPathMeetsShiftedSidesAtCornersAndMovesOpenEndsAlongTheNormal()
        Dim square As New List(Of Point) From {New Point(0, 0), New Point(10, 0), New Point(10, 10), New Point(0, 10), New Point(0, 0)}

        Dim corner As Point = FunzioniESub.GetParallelPoint(square, 1, 1, True)
        Assert.Equal(9, corner.X, 6)
        Assert.Equal(1, corner.Y, 6)

        ' A closed path takes the neighbour before the first point from Count - 2.
        Dim first As Point = FunzioniESub.GetParallelPoint(square, 0, 1, True)
        Assert.Equal(1, first.X, 6)
        Assert.Equal(1, first.Y, 6)

        Dim openStart As Point = FunzioniESub.GetParallelPoint(square, 0, 1, False)
        Assert.Equal(0, openStart.X, 6)
        Assert.Equal(1, openStart.Y, 6)
    End Sub

End Class
