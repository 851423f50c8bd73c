Imports System.Windows
Imports System.IO.Packaging

''' <summary>
''' Shares the AppFolder collection because some tests here write program settings under the base
''' directory.
''' </summary>
<Collection("AppFolder")>
Public Class UtilityTests
    <Fact>
    Public Sub DirectionsAndCutCodes()
        ' Screen coordinates (Y down): angles grow counter-clockwise as seen on screen.
        Assert.Equal(45.0, Utility.Direzione(New Point(0, 0), New Point(1, -1)), 6)
        ' Up-left on screen: negative X and negative Y give 135.
        Assert.Equal(135.0, Utility.Direzione(New Point(0, 0), New Point(-1, -1)), 6)
        Assert.Equal(225.0, Utility.Direzione(New Point(0, 0), New Point(-1, 1)), 6)
        Assert.Equal(315.0, Utility.Direzione(New Point(0, 0), New Point(1, 1)), 6)
        ' Straight down on screen, Y growing, gives 270.
        Assert.Equal(270.0, Utility.Direzione(New Point(0, 0), New Point(0, 5)), 6)
        ' A 3-4-5 triangle: dx 3, dy 4, so 5, compared as Single.
        Assert.Equal(5.0F, Utility.Distanza(New Point(1, 1), New Point(4, 5)))
        Assert.Equal(EnumClass.TypeOfCut.OscillatingCut, Utility.SPCodeToTypeOfCut(10))
        ' The numeric suffix 001 becomes a prefix-specific code, MK001 for TMARKGOLD.
        Assert.Equal("TMARKGOLD-MK001", Utility.ConvertiToolCode("TMARKGOLD-001"))
        Assert.Equal("TEMBVIOLET-EMB01", Utility.ConvertiToolCode("TEMBVIOLET-009"))
        ' A suffix like L100 is expected to pass through unchanged.
        Assert.Equal("T90GREY-L100", Utility.ConvertiToolCode("T90GREY-L100"))
    End Sub

    <Fact>
    Public Sub UnitConversionUsesProgramSettings()
        Fixture.AppSettings()
        ' ConvertFactor 1 and format "0.0" in the program's settings.xml.
        Assert.Equal(25.4, Utility.ConvertUM("inch", 1))
        ' 12.34 comes back as 12.3 because the settings format 0.0 rounds it.
        Assert.Equal(12.3, Utility.ConvertUM("mm", 12.34))
        ' 2 cm is expected as 20, so the result is in millimetres.
        Assert.Equal(20.0, Utility.ConvertUM("cm", 2))
    End Sub

    <Fact>
    Public Sub FolderZipAndCopy()
        Using f As New Fixture
            Directory.CreateDirectory(f.PathOf("src/sub"))
            File.WriteAllText(f.PathOf("src/a.txt"), "A")
            File.WriteAllText(f.PathOf("src/sub/b.txt"), "B")
            ' True asks for subfolders, which the read of sub/b.txt in the copy then checks.
            Utility.DirectoryCopy(f.PathOf("src"), f.PathOf("copy"), True)
            Assert.Equal("B", File.ReadAllText(f.PathOf("copy/sub/b.txt")))
            Utility.ZipCartella(f.PathOf("src"), f.PathOf("out.zip"))
            Using pk = Package.Open(f.PathOf("out.zip"), FileMode.Open, FileAccess.Read)
                ' Package part URIs start with a slash, hence the expected names.
                Dim names = pk.GetParts().Select(Function(pp) pp.Uri.ToString()).ToList()
                Assert.Contains("/a.txt", names)
                Assert.Contains("/sub/b.txt", names)
            End Using
        End Using
    End Sub
End Class

''' <summary>
''' Pure geometry with no files, so no collection is needed.
''' </summary>
Public Class CurveTests
    <Fact>
    Public Sub FitFollowsTheSampledCurve()
        ' A half circle of radius 100, sampled every 3 degrees.
        Dim pts = Enumerable.Range(0, 61).Select(Function(i) New Point(100 * Math.Cos(i * 3 * Math.PI / 180), 100 * Math.Sin(i * 3 * Math.PI / 180))).ToList()
        ' Fits the 61 points of the half circle with a tolerance of 1.
        Dim curves = BezierFitAdvanced.FitBezierSegmentsAdvanced(pts, 1)
        Assert.True(curves.Count > 1)
        ' The first and last control points must be exactly the first and last samples.
        Assert.Equal(pts.First(), curves.First().ControlPoints.First())
        Assert.Equal(pts.Last(), curves.Last().ControlPoints.Last())
        ' Each segment must start where the previous one ends, so the curves form one continuous
        ' path.
        For i = 1 To curves.Count - 1
            Assert.Equal(curves(i - 1).ControlPoints.Last(), curves(i).ControlPoints.First())
        Next
        Dim poly = curves.SelectMany(Function(c) BezierFitAdvanced.BezierToPolyline(c, 20, 0)).ToList()
        ' Every sampled point must stay within 3 of the radius 100.
        Assert.True(poly.All(Function(q) Math.Abs(Math.Sqrt(q.X * q.X + q.Y * q.Y) - 100) < 3))
    End Sub

    <Fact>
    Public Sub BezierAndSplineControlPoints()
        Dim b As New Bezier(New List(Of Point) From {New Point(0, 0), New Point(0, 10), New Point(10, 10), New Point(10, 0)})
        ' Cubic at t=0.5 weights the four points 1/8, 3/8, 3/8, 1/8: X = (30 + 10) / 8 = 5, Y =
        ' (30 + 30) / 8 = 7.5.
        Assert.Equal(New Point(5, 7.5), b.Evaluate(0.5))
        ' The ends are the end control points, at full precision.
        Assert.Equal(New Point(10.1, 0.1), New Bezier(New List(Of Point) From {New Point(0, 0), New Point(10.1, 0.1)}).Evaluate(1))
        Dim first() As Point = Nothing, second() As Point = Nothing
        ' Three knots make two segments, hence two first control points.
        tallalin.BezierSpline.GetCurveControlPoints({New Point(0, 0), New Point(30, 0), New Point(60, 0)}, first, second)
        Assert.Equal(2, first.Length)
        ' Knots on Y=0 must give control points on that line, strictly between the end knots.
        Assert.True(first.Concat(second).All(Function(q) q.Y = 0 AndAlso q.X > 0 AndAlso q.X < 60))
        ' A single point cannot form a segment, so an ArgumentException is expected.
        Assert.Throws(Of ArgumentException)(Sub() tallalin.BezierSpline.GetCurveControlPoints({New Point(0, 0)}, first, second))
    End Sub
End Class

<Collection("AppFolder")>
Public Class LogLanguageAndKeyTests
    <Fact>
    Public Sub UsageLogReadsNewestFirst()
        Using f As New Fixture
            ' Each row is a date, a piece count and 42 columns of 7, 44 values in all.
            Dim row = Function(d As String, n As Integer) d & "," & n & "," & String.Join(",", Enumerable.Repeat("7", 42))
            File.WriteAllLines(f.PathOf("usage.csv"), {"Data,Pieces,...", row("2024-01-01", 3), row("2024-01-02", 5)})
            Dim l = UsageCounter.LoadFromFile(f.PathOf("usage.csv"))
            ' The file is in ascending order; the loader is expected to reverse it.
            Assert.Equal({"2024-01-02", "2024-01-01"}, l.Select(Function(u) u.Data).ToArray())
            Assert.Equal(5, l(0).Pieces)
            ' YV32Counter is read from one of the repeated 7 columns.
            Assert.Equal(7, l(0).YV32Counter)
        End Using
    End Sub

    <Fact>
    Public Sub UsageLogReadsUAndVAsTheDriverWritesThem()
        Using f As New Fixture
            ' The path ends with a separator because the fixture folder is passed as a directory
            ' prefix.
            dorvoNix.beldenoISOClass.inOpenCnc(0, 1000, 0, 0, f.Dir & Path.DirectorySeparatorChar)
            ' Clearing the list limits what is saved to the values set below.
            dorvoNix.beldenoISOClass.statisticheList.Clear()
            dorvoNix.beldenoISOClass.statistiche.workU = 111
            dorvoNix.beldenoISOClass.statistiche.workV = 222
            dorvoNix.beldenoISOClass.SaveListStat(f.PathOf("StatisticRecord.csv"))
            Dim header = File.ReadAllLines(f.PathOf("StatisticRecord.csv"))(0).Split(","c)
            ' Columns 9 and 10 of the driver's header must be WorkU and WorkV for the loader's
            ' mapping to hold.
            Assert.Equal({"WorkU", "WorkV"}, {header(9), header(10)})
            Dim u = UsageCounter.LoadFromFile(f.PathOf("StatisticRecord.csv"))(0)
            ' The values come back as Long in the UG0Space and VG0Space fields.
            Assert.Equal({111L, 222L}, {u.UG0Space, u.VG0Space})
        End Using
    End Sub

    <Fact>
    Public Sub MessagesComeFromTheLanguageFile()
        Fixture.AppSettings()
        Dim dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lang", "English")
        Directory.CreateDirectory(dir)
        ' Each line holds the text, its numeric id and an optional tag, separated by semicolons.
        File.WriteAllLines(Path.Combine(dir, "langCutMess.csv"), {"Invalid values;10000;", "No key;22;dongle"})
        ' Clearing the shared message table makes the results depend on the file written above.
        SharedLingua.tabLinguaMessaggi.Rows.Clear()
        Assert.Equal("Invalid values", SharedLingua.MLingua(10000, "Valori non validi"))
        Assert.Equal("No key", SharedLingua.MLingua(22, "Errore nel cercare dongle"))
        ' Id 5 is not in the file, so the fixed text is expected rather than the passed Italian
        ' one.
        Assert.Equal("language missing", SharedLingua.MLingua(5, "x"))
    End Sub

    <Fact>
    Public Sub NoDongleMeansNoKeyAndNoModules()
        ' Expects a machine with no dongle attached.
        Dim k As New Vkey
        Assert.True(k.NoKeyFound)
        Assert.Null(k.Matricola)
        ' Every listed module, including an unknown name, must be inactive without a key.
        For Each m In {"CREATE", "CUT", "BOX", "SCONTORNO", "CROCINI", "VXML", "MONITOR", "other"}
            Assert.False(k.ModuloAttivo(m))
        Next
    End Sub
End Class
