Imports System.Windows

''' <summary>DXF and CF2 drawings written by the tests. DXF bulges go through the unit conversion, which reads the
''' program's settings.xml.</summary>
<Collection("AppFolder")>
Public Class CadImportTests
    ''' <summary>
    ''' DXF is a flat list of alternating group-code and value lines, so callers pass code, value,
    ''' code, value and each one lands on its own CRLF-separated line.
    ''' </summary>
    Private Shared Function Dxf(ParamArray pairs As String()) As String
        Return String.Join(vbCrLf, pairs)
    End Function

    <Fact>
    Public Sub DxfReadsLayersEntitiesAndBounds()
        ' Makes sure the program's settings.xml exists beside the test binary, because the bulge
        ' conversion reads it; the class is in the AppFolder collection for that shared folder.
        Fixture.AppSettings()
        Using f As New Fixture
            Dim p = f.PathOf("drawing.dxf")
            ' Header $INSUNITS 70 = 1 is expected back as "inch"; layer CUT has colour 1
            ' (#FF0000); the line runs from (0,0) to (100,0); the circle has colour 3, centre
            ' (50,50) and radius 10; the polyline goes from (0,80) to (20,80) with bulge 1 on its
            ' first vertex.
            File.WriteAllText(p, Dxf("0", "SECTION", "2", "HEADER", "9", "$INSUNITS", "70", "1", "0", "ENDSEC",
                "0", "SECTION", "2", "TABLES", "0", "TABLE", "2", "LAYER", "70", "1",
                "0", "LAYER", "2", "CUT", "70", "0", "62", "1", "0", "ENDTAB", "0", "ENDSEC",
                "0", "SECTION", "2", "ENTITIES",
                "0", "LINE", "8", "CUT", "10", "0", "20", "0", "11", "100", "21", "0",
                "0", "CIRCLE", "8", "CUT", "62", "3", "10", "50", "20", "50", "40", "10",
                "0", "LWPOLYLINE", "8", "CUT", "90", "2", "70", "0", "10", "0", "20", "80", "42", "1", "10", "20", "20", "80",
                "0", "ENDSEC", "0", "EOF"))
            Dim d As New DXFDocument(p)
            Assert.Equal("inch", d.Um)
            Assert.Equal("CUT", d.Layers.Single().LayerName)
            Assert.Equal("#FF0000", d.Layers.Single().LayerColor)
            ' The expected order puts LWPOLYLINE first although the file lists LINE first, so the
            ' indexes 0 to 2 used below depend on this order.
            Assert.Equal({"LWPOLYLINE", "LINE", "CIRCLE"}, d.Entities.Select(Function(e) e.EntitieType).ToArray())
            ' A line without its own colour takes its layer's; the circle keeps colour 3.
            Assert.Equal("#FF0000", d.Entities(1).Color)
            Assert.Equal("#00FF00", d.Entities(2).Color)
            ' The bulge of 1 makes a half circle of radius 10 between the two vertices.
            Dim arc = d.Entities(0).LwPolyLine.Vertex
            Assert.True(arc.Count > 2)
            Assert.True(arc.All(Function(v) Math.Abs(Math.Sqrt((v.X - 10) ^ 2 + (v.Y - 80) ^ 2) - 10) < 0.1))
            Assert.Contains(arc, Function(v) v.Y < 70.1)
            ' Worked bounds: X runs from 0 (line start) to 100 (line end); Y runs from 0 (the
            ' line) to 80 (the polyline vertices), and the circle's 40 to 60 and the arc's lowest
            ' point near 70 stay inside, so Top is the smallest Y and Bottom the largest.
            Dim b = d.Bounds()
            Assert.Equal(0.0, b.Left, 3)
            Assert.Equal(100.0, b.Right, 3)
            Assert.Equal(0.0, b.Top, 3)
            Assert.Equal(80.0, b.Bottom, 3)
        End Using
    End Sub

    <Fact>
    Public Sub DxfWithoutLayerTableTakesEachBlockAndUprightEllipse()
        Fixture.AppSettings()
        Using f As New Fixture
            Dim p = f.PathOf("blocks.dxf")
            ' There is no TABLES section; blocks A and B each hold one line, the ellipse has
            ' centre (50,50), major-axis endpoint offset (0,20), ratio 0.5 and a full sweep from 0
            ' to 6.283185, and there are INSERTs of A and of an undefined C.
            File.WriteAllText(p, Dxf("0", "SECTION", "2", "BLOCKS",
                "0", "BLOCK", "100", "AcDbBlockBegin", "2", "A", "8", "0",
                "0", "LINE", "8", "0", "10", "0", "20", "0", "11", "10", "21", "0", "0", "ENDBLK",
                "0", "BLOCK", "100", "AcDbBlockBegin", "2", "B", "8", "0",
                "0", "LINE", "8", "0", "10", "50", "20", "50", "11", "60", "21", "50", "0", "ENDBLK", "0", "ENDSEC",
                "0", "SECTION", "2", "ENTITIES",
                "0", "ELLIPSE", "8", "0", "10", "50", "20", "50", "11", "0", "21", "20", "40", "0.5", "41", "0", "42", "6.283185",
                "0", "INSERT", "8", "0", "2", "A", "0", "INSERT", "8", "0", "2", "C",
                "0", "ENDSEC", "0", "EOF"))
            ' Block B is defined but never inserted, so only block A's line appears and exactly
            ' one LINE is expected.
            Dim d As New DXFDocument(p)
            Assert.Empty(d.Layers)
            ' Block A holds one line only; the unknown block C adds nothing.
            Assert.Equal(New Point(10, 0), d.Entities.Single(Function(e) e.EntitieType = "LINE").Line.EndPoint)
            ' Major axis 40 upright, minor 20.
            Dim el = d.Entities.Single(Function(e) e.EntitieType = "ELLIPSE").Ellipse.Points
            ' The major axis offset (0,20) is a half-length of 20, so the Y span is 40; ratio 0.5
            ' makes the minor half-length 10, so the X span is 20.
            Assert.Equal(40.0, el.Max(Function(q) q.Y) - el.Min(Function(q) q.Y), 1)
            Assert.Equal(20.0, el.Max(Function(q) q.X) - el.Min(Function(q) q.X), 1)
        End Using
    End Sub

    <Fact>
    Public Sub Cf2ReadsMainSegmentsArcsAndSubs()
        Using f As New Fixture
            Dim p = f.PathOf("die.cf2")
            ' The drawing has corners LL (0,0) and UR (200,100), a main part with one L line, one
            ' A arc and one C call of PART at angle 90, then a sub PART holding one L line; UM
            ' carries no value, yet "mm" is expected.
            File.WriteAllLines(p, {"$BOF", "UM", "LL,0,0", "UR,200,100", "MA",
                "L,1,2,0,0,0,200,0,0,0", "A,1,3,0,100,0,50,50,50,0,-1,0", "C,PART,10,20,90,1,1", "EN",
                "SU,PART", "L,1,1,0,0,0,10,0,0,0", "EN", "$EOF"})
            Dim c As New CF2(p)
            Assert.Equal("mm", c.Main.UM)
            Assert.Equal(New Point(200, 100), c.Main.UR)
            Assert.Equal(New Point(200, 0), c.Main.lstSegment.Single().EndPoint)
            ' The cut type comes back as a hex colour string, not as the record's numeric fields.
            Assert.Equal("#02DCBA", c.Main.lstSegment.Single().CutType)
            ' Arcs become 100 points on their circle: clockwise (-1) from (100,0) round to (50,50) about (50,0).
            Dim a = c.Main.lstArc.Single().Points
            ' Clockwise from (100,0) about (50,0), the arc passes (50,-50) and (0,0) before ending
            ' at (50,50), a 270 degree sweep; the Y < -49 check proves it went that long way
            ' round.
            Assert.Equal(100, a.Count)
            Assert.Equal(100.0, a.First().X, 6)
            Assert.Equal(50.0, a.Last().X, 6)
            Assert.Equal(50.0, a.Last().Y, 6)
            Assert.True(a.All(Function(q) Math.Abs(Math.Sqrt((q.X - 50) ^ 2 + q.Y ^ 2) - 50) < 0.001))
            Assert.Contains(a, Function(q) q.Y < -49)
            Assert.Equal(90.0, c.Main.lstCall.Single().RotationAngle)
            Assert.Equal("PART", c.Subs.Single().Name)
            Assert.Single(c.Subs.Single().lstSegment)
        End Using
    End Sub
    <Fact>
    Public Sub SvgStylesBecomeAttributesAndNumbersAreSplit()
        Using f As New Fixture
            Dim p = f.PathOf("in.svg")
            File.WriteAllText(p, "<svg xmlns=""http://www.w3.org/2000/svg""><style>.a{fill:red}</style>" &
                "<path class=""a"" style=""stroke:blue;transform:rotate(45deg)"" d=""M1.5.5L2-3""/></svg>")
            ' SanitizeSvg returns the path of a new file, which is loaded again here; the asserts
            ' check that the class rule and the inline style become attributes, the deg unit is
            ' dropped from rotate, and the style element is removed.
            Dim outPath = SanitizeSVGClass.SanitizeSvg(p)
            Dim el = XDocument.Load(outPath).Descendants().Single(Function(e) e.Name.LocalName = "path")
            Assert.Equal("red", el.Attribute("fill").Value)
            Assert.Equal("blue", el.Attribute("stroke").Value)
            Assert.Equal("rotate(45)", el.Attribute("transform").Value)
            Assert.Null(el.Attribute("style"))
            ' Numbers run together are split: after "1.5" a second period starts the new number
            ' .5, and a minus sign starts -3, so each gets a space before it.
            Assert.Equal("M1.5 .5L2 -3", el.Attribute("d").Value)
            Assert.Empty(XDocument.Load(outPath).Descendants().Where(Function(e) e.Name.LocalName = "style"))
        End Using
    End Sub

    <Fact>
    Public Sub SvgInlineStyleWinsAndRepeatedRulesMerge()
        Using f As New Fixture
            Dim p = f.PathOf("in2.svg")
            ' Rule .a appears three times: fill red in the first and third, stroke green and
            ' opacity 0.5 in the second; all three merge, and the inline fill:blue overrides the
            ' class fill.
            File.WriteAllText(p, "<svg xmlns=""http://www.w3.org/2000/svg""><style>.a{fill:red} .a{stroke:green;opacity:0.5} .a{fill:red}</style>" &
                "<path class=""a"" style=""fill:blue"" d=""M1-2-3-4""/></svg>")
            Dim el = XDocument.Load(SanitizeSVGClass.SanitizeSvg(p)).Descendants().Single(Function(e) e.Name.LocalName = "path")
            Assert.Equal("blue", el.Attribute("fill").Value)
            Assert.Equal("green", el.Attribute("stroke").Value)
            Assert.Equal("0.5", el.Attribute("opacity").Value)
            ' Each minus sign that starts a number gets a space, so "1-2-3-4" becomes "1 -2 -3
            ' -4".
            Assert.Equal("M1 -2 -3 -4", el.Attribute("d").Value)
        End Using
    End Sub
End Class
