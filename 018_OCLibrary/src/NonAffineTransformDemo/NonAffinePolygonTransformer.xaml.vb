' A WPF control that draws its source polygons on a canvas after passing every vertex through a
' MatrixNA transform. Setting Polygons clears the canvas and, once a matrix exists, builds one
' shape per source polygon and fills in its points. Setting Matrix only recomputes the points,
' rebuilding the shapes first when the canvas child count differs from the list count. Canvas
' children pair with source polygons by index, so CreatePolygons must run before TransformPoints.
Imports System.Windows
Imports System.Windows.Shapes

Namespace NonAffineTransformDemo
Partial Public Class NonAffinePolygonTransformer

    Public Sub New()

        Me.InitializeComponent()

        ' This assignment goes through the dependency property and fires OnPolygonsChanged; with
        ' Matrix still Nothing, it only clears the canvas.
        Me.Polygons = New List(Of Polygon)

    End Sub

#Region " Polygons property "

    Public Property Polygons As List(Of Polygon)
        Get
            Return CType(MyBase.GetValue(NonAffinePolygonTransformer.PolygonsProperty), List(Of Polygon))
        End Get
        Set(value As List(Of Polygon))
            MyBase.SetValue(NonAffinePolygonTransformer.PolygonsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly PolygonsProperty As DependencyProperty = _
        DependencyProperty.Register("Polygons", GetType(List(Of Polygon)), GetType(NonAffinePolygonTransformer), _
            New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnPolygonsChanged)))

    Private Shared Sub OnPolygonsChanged(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)

        TryCast(obj, NonAffinePolygonTransformer).OnPolygonsChanged(args)

    End Sub

    Private Sub OnPolygonsChanged(ByVal args As DependencyPropertyChangedEventArgs)

        Me.canvas.Children.Clear()

        ' An empty or missing list leaves the canvas blank, and without a matrix no shapes are
        ' built until Matrix is set.
        If (Not Me.Polygons Is Nothing) AndAlso (Me.Polygons.Count <> 0) Then

            If Me.Matrix.HasValue Then

                Call Me.CreatePolygons()

                Call Me.TransformPoints()

            End If

        End If

    End Sub

#End Region

#Region " Matrix property "

    Public Property Matrix As Nullable(Of MatrixNA)
        Get
            Return CType(MyBase.GetValue(NonAffinePolygonTransformer.MatrixProperty), Nullable(Of MatrixNA))
        End Get
        Set(value As Nullable(Of MatrixNA))
            MyBase.SetValue(NonAffinePolygonTransformer.MatrixProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MatrixProperty As DependencyProperty = _
        DependencyProperty.Register("Matrix", GetType(Nullable(Of MatrixNA)), GetType(NonAffinePolygonTransformer), _
            New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnMatrixChanged)))

    Private Shared Sub OnMatrixChanged(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)

        TryCast(obj, NonAffinePolygonTransformer).OnMatrixChanged(args)

    End Sub

    Private Sub OnMatrixChanged(ByVal args As DependencyPropertyChangedEventArgs)

        If (Not Me.Polygons Is Nothing) AndAlso (Me.Polygons.Count <> 0) Then

            If Me.Matrix.HasValue Then

                ' For example, setting 3 polygons before any matrix leaves 0 children, so 3 <> 0
                ' triggers a rebuild and keeps the index lookups in TransformPoints aligned.
                If Me.Polygons.Count <> Me.canvas.Children.Count Then

                    Call Me.CreatePolygons()

                End If

                Call Me.TransformPoints()

            End If

        End If

    End Sub

#End Region

    Private Sub CreatePolygons()

        Me.canvas.Children.Clear()

        For Each _Polygon In Me.Polygons
            Dim _NewPolygon As New Polygon()
            ' Only Fill is carried over from the source; the points are supplied later by
            ' TransformPoints.
            _NewPolygon.Fill = _Polygon.Fill
            Me.canvas.Children.Add(_NewPolygon)
        Next

    End Sub

    Public TransformedPolygon As New List(Of Polygon)
    Private Sub TransformPoints()

        Dim count = Me.Polygons.Count - 1

        For i = 0 To count

            Dim _OriginalPolygon = Me.Polygons(i)
            Dim _NewPolygon = TryCast(Me.canvas.Children(i), Polygon)

            ' The existing point collection is detached, emptied, refilled and then assigned back,
            ' so the shape receives the filled collection through a fresh assignment.
            Dim _Points = _NewPolygon.Points
            _NewPolygon.Points = Nothing
            _Points.Clear()

            Dim tPoly = New Polygon()
            tPoly.Points.Clear()
            For Each _Point In _OriginalPolygon.Points
                ' Matrix.Value is safe to read here because both callers check HasValue before
                ' calling.
                _Points.Add(Me.Matrix.Value.Transform(_Point))
                tPoly.Points.Add(Me.Matrix.Value.Transform(_Point))

            Next

            _NewPolygon.Points = _Points

            ' A separate copy is appended on every pass, and nothing in this class empties
            ' TransformedPolygon.
            TransformedPolygon.Add(tPoly)

        Next

    End Sub

End Class
End Namespace
