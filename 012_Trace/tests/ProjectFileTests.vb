Imports System.Windows
Imports Trace
Imports VStudioClass

''' <summary>
''' The .ptp project file: what Save / Save As writes (Project.WriteXML) comes back through Open and
''' the start-up recovery of AutoSaved.ptp (Project.ReadXML); undo keeps copies made by Project.Clone.
''' </summary>
Public Class ProjectFileTests

    ''' <summary>
    ''' The three elements chain end to start: the segment ends at (10.5, 0), where the quarter arc
    ''' starts, and the 3-point arc ends at (0, 0), where the segment starts. This gives the closed
    ''' loop that IsClosed checks, and the fractional coordinates check that doubles survive the
    ''' file.
    ''' </summary>
    Private Shared Function SampleProject() As Project
        Dim prj As New Project With {.PageWidth = 210, .PageHeight = 290}
        Dim sh As New Shape("SH_0001")
        sh.ShapeElements.Add(New ShapeElement("SHE_0001_03_0001", sh.Tag, EnumClass.Modalità.Segment, 2,
                                              New List(Of Point) From {New Point(0, 0), New Point(10.5, 0)}))
        ' The quarter arc is the only element given an ArcDirection. Its CW value is read back
        ' later as ArcMode.
        sh.ShapeElements.Add(New ShapeElement("SHE_0001_06_0002", sh.Tag, EnumClass.Modalità.Point2Arc, EnumClass.ArcDirection.CW, 2,
                                              New List(Of Point) From {New Point(10.5, 0), New Point(20, 9.5)}))
        sh.ShapeElements.Add(New ShapeElement("SHE_0001_05_0003", sh.Tag, EnumClass.Modalità.Point3Arc, 3,
                                              New List(Of Point) From {New Point(20, 9.5), New Point(10, 20), New Point(0, 0)}))
        prj.Shapes.Add(sh)
        Return prj
    End Function

    <Fact>
    Public Sub SavedProjectOpensWithItsPageShapesAndElements()
        ' The GUID keeps parallel runs apart, and the Finally removes the file even when an
        ' assertion fails.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "trace-test-" & Guid.NewGuid().ToString("N") & ".ptp")
        Try
            SampleProject().WriteXML(path)
            Dim back As Project = Project.ReadXML(path)

            ' Page size, tags, element types, direction and nodes are all checked, so each field
            ' that WriteXML writes must be read back into the same property.
            Assert.Equal(210.0, back.PageWidth)
            Assert.Equal(290.0, back.PageHeight)
            Assert.Single(back.Shapes)
            Dim sh As Shape = back.Shapes(0)
            Assert.Equal("SH_0001", sh.Tag)
            Assert.Equal(3, sh.ShapeElements.Count)
            Assert.Equal(EnumClass.Modalità.Segment, sh.ShapeElements(0).Type)
            Assert.Equal(EnumClass.Modalità.Point2Arc, sh.ShapeElements(1).Type)
            Assert.Equal(EnumClass.ArcDirection.CW, sh.ShapeElements(1).ArcMode)
            Assert.Equal(EnumClass.Modalità.Point3Arc, sh.ShapeElements(2).Type)
            Assert.Equal("SHE_0001_06_0002", sh.ShapeElements(1).Tag)
            Assert.Equal("SH_0001", sh.ShapeElements(1).ParentShapeTag)
            ' Assert.Equal on arrays compares element by element, so node order matters as well as
            ' node values.
            Assert.Equal(New Point() {New Point(10.5, 0), New Point(20, 9.5)}, sh.ShapeElements(1).Nodes.ToArray())
            Assert.Equal(3, sh.ShapeElements(2).Nodes.Count)
            ' The loop built in SampleProject must still close after the round trip.
            Assert.True(sh.IsClosed())
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub MissingFileOpensAsEmptyProject()
        ' No file exists at this fresh path. ReadXML must return a project with no shapes rather
        ' than throw.
        Dim back As Project = Project.ReadXML(IO.Path.Combine(IO.Path.GetTempPath(), "trace-missing-" & Guid.NewGuid().ToString("N") & ".ptp"))
        Assert.Empty(back.Shapes)
    End Sub

    <Fact>
    Public Sub UndoCopyIsNotChangedByLaterEdits()
        Dim prj As Project = SampleProject()
        ' Two things change after cloning: one node inside an element, and the element list
        ' itself. So the copy must share neither the Nodes lists nor the ShapeElements list.
        Dim copy As Project = prj.Clone()

        ' Point is a structure, so this replacement can only show up in the copy if the copy and
        ' the original share the same Nodes list.
        prj.Shapes(0).ShapeElements(0).Nodes(1) = New Point(99, 99)
        prj.Shapes(0).ShapeElements.RemoveAt(2)

        Assert.Equal(3, copy.Shapes(0).ShapeElements.Count)
        Assert.Equal(New Point(10.5, 0), copy.Shapes(0).ShapeElements(0).Nodes(1))
        ' This checks that the clone also carries element properties, not just the lists.
        Assert.Equal(EnumClass.ArcDirection.CW, copy.Shapes(0).ShapeElements(1).ArcMode)
    End Sub

End Class
