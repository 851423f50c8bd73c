' A WPF control draws perspective-mapped copies of a list of polygons on its canvas. Setting
' Polygons rebuilds the canvas children as one point-less copy per source polygon, sharing its
' Fill. Setting Matrix reuses those children while their count still matches. Both paths then call
' TransformPoints, which fills child i with the points of Polygons(i) mapped through Matrix.
' Nothing is drawn until Polygons is non-empty and Matrix has a value.
Imports System
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes
Namespace NonAffineTransformDemo
    Partial Public Class NonAffinePolygonTransformer

        Public Property Polygons() As List(Of System.Windows.Shapes.Polygon)
            Get
                Return DirectCast(GetValue(PolygonsProperty), List(Of System.Windows.Shapes.Polygon))
            End Get
            Set(ByVal value As List(Of System.Windows.Shapes.Polygon))
                SetValue(PolygonsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The change callback runs only when a different list object is assigned, so adding or
        ''' removing items in the current list does not redraw.
        ''' </summary>
        Public Shared ReadOnly PolygonsProperty As DependencyProperty = DependencyProperty.Register("Polygons", GetType(List(Of System.Windows.Shapes.Polygon)), GetType(NonAffinePolygonTransformer), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnPolygonsChanged)))

        Private Shared Sub OnPolygonsChanged(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)
            TryCast(obj, NonAffinePolygonTransformer).OnPolygonsChanged(args)
        End Sub

        Private Sub OnPolygonsChanged(ByVal args As DependencyPropertyChangedEventArgs)
            ' Clearing first means that a null or empty list, or a missing matrix, leaves the
            ' canvas blank.
            canvas.Children.Clear()
            If Not (Polygons Is Nothing) Then
                If Polygons.Count = 0 Then
                    Return
                End If
                If Not Matrix.HasValue Then
                    Return
                End If
                CreatePolygons()
                TransformPoints()
            End If
        End Sub

        Public Property Matrix() As Nullable(Of MatrixNA)
            Get
                Dim o As Object = GetValue(MatrixProperty)
                Dim m As Nullable(Of MatrixNA) = Nothing
                ' A null stored value, which is the default, is returned as a Nullable with no
                ' value.
                If o Is Nothing Then
                    Return m
                End If
                Return DirectCast(o, Nullable(Of MatrixNA))
            End Get
            Set(ByVal value As Nullable(Of MatrixNA))
                SetValue(MatrixProperty, value)
            End Set
        End Property

        Public Shared ReadOnly MatrixProperty As DependencyProperty = DependencyProperty.Register("Matrix", GetType(Nullable(Of MatrixNA)), GetType(NonAffinePolygonTransformer), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnMatrixChanged)))

        Private Shared Sub OnMatrixChanged(ByVal obj As DependencyObject, ByVal args As DependencyPropertyChangedEventArgs)
            TryCast(obj, NonAffinePolygonTransformer).OnMatrixChanged(args)
        End Sub

        Private Sub OnMatrixChanged(ByVal args As DependencyPropertyChangedEventArgs)
            If Not (Polygons Is Nothing) Then
                If Polygons.Count = 0 Then
                    Return
                End If
                If Not Matrix.HasValue Then
                    Return
                End If
                ' Children are recreated only when their count no longer matches, because
                ' TransformPoints pairs canvas child i with Polygons(i) by index.
                If Polygons.Count <> canvas.Children.Count Then
                    CreatePolygons()
                End If
                TransformPoints()
            End If
        End Sub

        Public Sub New()
            InitializeComponent()
            ' Assigning an empty list fires OnPolygonsChanged, which only clears the canvas and
            ' returns.
            Polygons = New List(Of System.Windows.Shapes.Polygon)
        End Sub

        Private Sub CreatePolygons()
            canvas.Children.Clear()
            For Each pol As System.Windows.Shapes.Polygon In Polygons
                Dim polCopy = New System.Windows.Shapes.Polygon()
                polCopy.Fill = pol.Fill
                canvas.Children.Add(polCopy)
            Next
        End Sub

        Private Sub TransformPoints()
            For i = 0 To Polygons.Count - 1
                Dim polLocal = TryCast(canvas.Children(i), Polygon)
                Dim pc = polLocal.Points

                ' The point collection is detached, cleared and refilled, then reassigned, so the
                ' polygon picks up all the new points through one property change.
                polLocal.Points = Nothing
                pc.Clear()

                Dim pol = New Polygon

                pol.Points.Clear()

                For Each pt In Polygons(i).Points
                    pc.Add(Matrix.Value.Transform(pt))
                    pol.Points.Add(Matrix.Value.Transform(pt))
                Next

                polLocal.Points = pc

                ' A second, separate polygon with the same mapped points is added to
                ' TransformedPolygon on every call, so repeated calls add more entries.
                TransformedPolygon.Add(pol)
            Next
        End Sub

    End Class
End Namespace
