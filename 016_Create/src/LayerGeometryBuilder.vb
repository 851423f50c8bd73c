''' <summary>
''' Turns a layer's cut and drop objects into one frozen material outline: the layer rectangle with
''' holes removed and inner pieces added back. BuildHierarchy first nests objects by containment.
''' FindParent pairs each drop with the tightest cut around it and each cut with the tightest drop.
''' Build then folds the root nodes into the base rectangle, and BuildNodeGeometry recurses into
''' each node, subtracting children of the opposite kind, so nesting of any depth alternates between
''' hole and material. Objects with other processes are neither nested nor combined.
''' </summary>
Public Class LayerGeometryBuilder

    Public Function Build(ByVal layer As RLayer) As System.Windows.Media.Geometry
        If layer Is Nothing Then Return Nothing

        ' Only root nodes are applied here; nested objects reach the result through their parent's
        ' geometry in BuildNodeGeometry.
        Dim hierarchy = BuildHierarchy(layer)
        ' Starts from full material covering the layer, with its origin at 0,0.
        Dim baseMat As System.Windows.Media.Geometry = New System.Windows.Media.RectangleGeometry(New System.Windows.Rect(0, 0, layer.Width, layer.Height))
        For Each renderedNode In hierarchy
            ' A root cut removes its area minus any drops nested in it, and a root drop adds its
            ' area minus any cuts nested in it. Roots with other processes are skipped.
            If renderedNode.LObject.Process = EnumCl.LayerProcessType.Cut Or renderedNode.LObject.Process = EnumCl.LayerProcessType.RevCut Then
                baseMat = New System.Windows.Media.CombinedGeometry(System.Windows.Media.GeometryCombineMode.Exclude, baseMat, BuildNodeGeometry(renderedNode))
            ElseIf renderedNode.LObject.Process = EnumCl.LayerProcessType.Drop Then
                baseMat = New System.Windows.Media.CombinedGeometry(System.Windows.Media.GeometryCombineMode.Union, baseMat, BuildNodeGeometry(renderedNode))
            End If
        Next
        ' Freezing makes the result immutable, so the copy cached in RLayer.RenderedGeometry
        ' cannot change between renders.
        baseMat.Freeze()
        Return baseMat
    End Function
    Private Function BuildNodeGeometry(ByVal node As GeometryNode) As System.Windows.Media.Geometry
        If node Is Nothing Then Return Nothing
        If node.LObject Is Nothing Then Return Nothing
        If node.LObject.Geometry Is Nothing Then Return Nothing

        Dim nodeGeometry = node.LObject.Geometry
        ' A cut's nested drops stay material, so they are subtracted from the hole. Each drop's
        ' own nested cuts were already taken out of it by the recursive call.
        If node.LObject.Process = EnumCl.LayerProcessType.Cut Or node.LObject.Process = EnumCl.LayerProcessType.RevCut Then
            For Each child In node.Children
                If child.LObject.Process = EnumCl.LayerProcessType.Drop Then
                    nodeGeometry = New System.Windows.Media.CombinedGeometry(System.Windows.Media.GeometryCombineMode.Exclude, nodeGeometry, BuildNodeGeometry(child))
                End If
            Next
            ' With no drop children, nodeGeometry is still the object's own Geometry instance, so
            ' this freezes LayerObject.Geometry itself and it cannot be modified afterwards.
            nodeGeometry.Freeze()
            Return nodeGeometry
        ElseIf node.LObject.Process = EnumCl.LayerProcessType.Drop Then
            For Each child In node.Children
                If child.LObject.Process = EnumCl.LayerProcessType.Cut Or child.LObject.Process = EnumCl.LayerProcessType.RevCut Then
                    nodeGeometry = New System.Windows.Media.CombinedGeometry(System.Windows.Media.GeometryCombineMode.Exclude, nodeGeometry, BuildNodeGeometry(child))
                End If
            Next
            nodeGeometry.Freeze()
            Return nodeGeometry
        Else
            Return nodeGeometry
        End If
    End Function
    ''' <summary>
    ''' Only objects with geometry get nodes, and roots and children keep the order of
    ''' layer.Objects.
    ''' </summary>
    Public Function BuildHierarchy(ByVal layer As RLayer) As System.Collections.Generic.List(Of GeometryNode)
        Dim rootNodes As New System.Collections.Generic.List(Of GeometryNode)
        If layer Is Nothing Then Return rootNodes

        Dim nodes As New System.Collections.Generic.List(Of GeometryNode)
        For Each obj In layer.Objects
            If obj Is Nothing Then Continue For
            If obj.Geometry Is Nothing Then Continue For

            nodes.Add(New GeometryNode With {.LObject = obj})
        Next

        For Each node In nodes
            ' FindParent searches all layer objects and skips null geometry, just as the loop
            ' above does. A found parent therefore normally has a node, and the lookup below falls
            ' back to a root if it does not.
            Dim parent = FindParent(node.LObject, layer.Objects)
            If parent Is Nothing Then
                rootNodes.Add(node)
                Continue For
            End If

            ' Matched by reference, so two objects with equal geometry stay distinct nodes.
            Dim p = nodes.FirstOrDefault(Function(n As GeometryNode) n.LObject Is parent)
            If p Is Nothing Then
                rootNodes.Add(node)
                Continue For
            End If

            node.Parent = p
            p.Children.Add(node)
        Next
        Return rootNodes
    End Function

    ''' <summary>
    ''' Returns the innermost containing object of the opposite kind: drops look for Cut or RevCut,
    ''' and cuts look for Drop.
    ''' </summary>
    Public Function FindParent(ByVal obj As LayerObject, ByVal objects As System.Collections.Generic.IEnumerable(Of LayerObject)) As LayerObject
        If obj Is Nothing Then Return Nothing
        If obj.Geometry Is Nothing Then Return Nothing

        Dim suitableParentProcesses As New List(Of EnumCl.LayerProcessType)
        If obj.Process = EnumCl.LayerProcessType.Drop Then
            suitableParentProcesses.Clear()
            suitableParentProcesses.Add(EnumCl.LayerProcessType.Cut)
            suitableParentProcesses.Add(EnumCl.LayerProcessType.RevCut)
        ElseIf obj.Process = EnumCl.LayerProcessType.Cut Or obj.Process = EnumCl.LayerProcessType.RevCut Then
            suitableParentProcesses.Clear()
            suitableParentProcesses.Add(EnumCl.LayerProcessType.Drop)
        Else
            ' Pen, creasing and any other processes are never nested.
            Return Nothing
        End If

        Dim result As LayerObject = Nothing
        Dim minimalBoundsArea As Double = Double.MaxValue

        For Each o In objects
            If o Is Nothing Then Continue For
            If o.Geometry Is Nothing Then Continue For
            If Not suitableParentProcesses.Contains(o.Process) Then Continue For
            If Object.ReferenceEquals(o, obj) Then Continue For

            ' Among candidates that fully contain obj, the one with the smallest bounding-box area
            ' wins. Example: cuts of 100x80 (8000) and 40x50 (2000) both surround a drop, so the
            ' 2000 cut is chosen. The strict < keeps the earlier object on a tie.
            If Contains(o.Geometry, obj.Geometry) Then
                Dim rect = o.Geometry.Bounds
                Dim area = rect.Width * rect.Height
                If area < minimalBoundsArea Then
                    minimalBoundsArea = area
                    result = o
                End If
            End If
        Next

        Return result
    End Function
    Private Function Contains(ByVal parent As System.Windows.Media.Geometry, ByVal child As System.Windows.Media.Geometry) As Boolean
        If parent Is Nothing Then Return False
        If child Is Nothing Then Return False

        ' FillContains(Geometry) is true only when the child's filled area lies wholly inside the
        ' parent's fill, within WPF's default tolerance.
        Return parent.FillContains(child)
    End Function

    ''' <summary>
    ''' Tree node pairing a layer object with its containment parent and children; BuildHierarchy
    ''' sets Parent and fills Children.
    ''' </summary>
    Public Class GeometryNode
        Public Property LObject As LayerObject
        Public Property Parent As GeometryNode
        Public ReadOnly Property Children As New System.Collections.Generic.List(Of GeometryNode)
    End Class
End Class
