Imports System.Windows
Imports OC_Library.NonAffineTransformDemo

Public Class MatrixNATests

    ' 011 ImageCut composes scale * projective * affine and maps the points of the cut with it.
    <Fact>
    Public Sub ComposedProjectiveMatrixMapsLikeEachStepInTurn()
        Dim scala As New MatrixNA(0.5, 0, 0, 0, 0.25, 0, 0, 0, 1)
        Dim prospettica As New MatrixNA(1, 0, 0.01, 0, 1, 0.02, 0, 0, 1)
        Dim affine As New MatrixNA(2, 1, 0, -1, 2, 0, 10, 20, 1)

        Dim p As New Point(40, 80)
        ' scala: (20, 20); prospettica: w = 0.2 + 0.4 + 1 = 1.6 -> (12.5, 12.5); affine: (22.5, 57.5)
        Dim risultato As Point = (scala * prospettica * affine).Transform(p)

        Assert.Equal(22.5, risultato.X, 9)
        Assert.Equal(57.5, risultato.Y, 9)
    End Sub

End Class
