''' <summary>
''' Draws one layer: first the combined material outline filled with the layer color, then
''' stroke-only marks for line processes on top. The outline comes from LayerGeometryBuilder and is
''' cached on the layer, so it is built on the first render only.
''' </summary>
Public Class LayerRenderer

    Private ReadOnly _builder As New LayerGeometryBuilder

    Public Sub Render(ByVal dc As System.Windows.Media.DrawingContext, ByVal layer As RLayer)
        If layer Is Nothing Then Return

        ' The outline is rebuilt only while the cache is empty, so after editing Objects or the
        ' size, set RenderedGeometry to Nothing to see the change.
        If layer.RenderedGeometry Is Nothing Then
            layer.RenderedGeometry = _builder.Build(layer)
        End If

        If layer.RenderedGeometry Is Nothing Then Return


        Dim backgroundBrush As New System.Windows.Media.SolidColorBrush(layer.Color)
        backgroundBrush.Freeze()

        ' The transparent pen leaves no visible edge around the fill.
        Dim backgroundPen As New System.Windows.Media.Pen(System.Windows.Media.Brushes.Transparent, 1)
        backgroundPen.Freeze()

        dc.DrawGeometry(backgroundBrush, backgroundPen, layer.RenderedGeometry)

        RenderProcessings(dc, layer)
    End Sub
    Private Sub RenderProcessings(ByVal dc As System.Windows.Media.DrawingContext, ByVal layer As RLayer)
        If layer Is Nothing Then Return

        ' Cut, RevCut and Drop already shaped the fill, so only line processes are stroked here;
        ' any other process falls through the Select.
        For Each obj In layer.Objects

            If obj Is Nothing Then Continue For
            If obj.Geometry Is Nothing Then Continue For

            Select Case obj.Process
                Case EnumCl.LayerProcessType.Pen
                    Dim pen As New System.Windows.Media.Pen(System.Windows.Media.Brushes.Black, 1)
                    pen.Freeze()
                    dc.DrawGeometry(Nothing, pen, obj.Geometry)
                Case EnumCl.LayerProcessType.Debossing, EnumCl.LayerProcessType.Creasing
                    ' Debossing and creasing use the layer color darkened by 20 percent, so these
                    ' marks follow the material color.
                    Dim pen As New System.Windows.Media.Pen(New System.Windows.Media.SolidColorBrush(GetDarkerColor(layer.Color, 0.2)), 2)
                    pen.Freeze()
                    dc.DrawGeometry(Nothing, pen, obj.Geometry)
                Case EnumCl.LayerProcessType.VGroove
                    Dim pen As New System.Windows.Media.Pen(System.Windows.Media.Brushes.White, 1.5)
                    pen.Freeze()
                    dc.DrawGeometry(Nothing, pen, obj.Geometry)
                Case EnumCl.LayerProcessType.Perforating
                    Dim pen As New System.Windows.Media.Pen(System.Windows.Media.Brushes.Gray, 1)
                    pen.Freeze()
                    dc.DrawGeometry(Nothing, pen, obj.Geometry)
            End Select

        Next
    End Sub

    ''' <summary>
    ''' Scales each channel by 1 - Amount and keeps alpha. Assigning the Double to a Byte rounds the
    ''' value, e.g. R 200 with Amount 0.2 gives 160, and 255 gives 204.
    ''' </summary>
    Private Function GetDarkerColor(ByVal MyCol As System.Windows.Media.Color, Optional ByVal Amount As Double = 0.3) As System.Windows.Media.Color
        Dim R As Byte
        Dim G As Byte
        Dim B As Byte

        R = MyCol.R * (1 - Amount)
        G = MyCol.G * (1 - Amount)
        B = MyCol.B * (1 - Amount)

        Return System.Windows.Media.Color.FromArgb(MyCol.A, R, G, B)
    End Function

End Class
