''' <summary>
''' Loads, saves and inserts materials, per-material colours, tool accessories, tool details and
''' blades from small XML files, and checks the defaults the loaders add to older entries. The
''' catalogue test writes the program's settings.xml first through Fixture.AppSettings, which is why
''' the class shares the AppFolder collection with the other tests using the program folder. Each
''' test writes its files, loads them and, where it saves, loads again to compare.
''' </summary>
<Collection("AppFolder")>
Public Class MatsTests
    ''' <summary>
    ''' Fields shared by every test material; each entry puts its own MatCode before them.
    ''' </summary>
    Private Const MatBase As String = "Brand=B|Description=D|Color=White|Note=|HeadPressure=2|BladeTimingDelay=0|FirstPassPercent=50|Thickness=1.4"

    <Fact>
    Public Sub MatCatalogueLoadsSavesAndInserts()
        Fixture.AppSettings()
        Using f As New Fixture
            Dim p = f.Write("mats.xml", Fixture.Doc("Mats", "MatCode=M1|" & MatBase, "MatCode=M2|" & MatBase))
            Dim all = Mat.LoadFromFile(p)
            ' Old entries get the feeder fields; the ghost material is always offered.
            Assert.Contains(all, Function(m) m.MatCode = "GHOST_MATERIAL")
            ' Entries of an older file come in as favourites.
            Assert.Equal(2, Mat.LoadFromFile(p, True).Count)
            Dim m2 = Mat.LoadFromFile(p, "M2")
            Assert.Equal(1.4, m2.Thickness)
            ' Clearing Preferite and saving M2 leaves M1 as the only favourite, as the assert
            ' after SaveMat expects; the new thickness and blade code are stored with it.
            m2.Preferite = False
            m2.Thickness = 2.5
            m2.BladeCode = "L50"
            Mat.SaveMat(p, m2)
            Assert.Equal("M1", Mat.LoadFromFile(p, True).Single().MatCode)
            Assert.Equal(2.5, Mat.LoadFromFile(p, "M2").Thickness)
            Assert.Equal("L50", Mat.LoadFromFile(p, "M2").BladeCode)
            ' A new material with an empty blade code is added and can then be found by its code.
            Dim n As New Mat With {.MatCode = "M3", .Brand = "B", .Description = "New", .Color = "Red", .Note = "", .Thickness = 3, .BladeCode = ""}
            Mat.InsertNewMat(p, n)
            Assert.Equal("New", Mat.LoadFromFile(p, "M3").Description)
        End Using
    End Sub

    <Fact>
    Public Sub MatColoursAreKeptPerMaterial()
        Using f As New Fixture
            Dim p = f.PathOf("matcolors.xml")
            ' A file that does not exist yet loads as an empty list.
            Assert.Empty(MatColors.LoadFromFile(p))
            MatColors.WriteToXml(p, {New MatColors With {.MatCode = "M1", .ColorCode = "A1", .R = 255, .G = 0, .B = 0, .Name = "Red", .Code = "1"},
                                     New MatColors With {.MatCode = "M1", .ColorCode = "A2", .R = 0, .G = 255, .B = 0, .Name = "Green", .Code = "2"}}.ToList(), "M1")
            ' Each write names one material and keeps the colours of the others, so 2 + 1 = 3
            ' rows.
            MatColors.WriteToXml(p, {New MatColors With {.MatCode = "M2", .ColorCode = "B1", .R = 1, .G = 2, .B = 3, .Name = "X", .Code = "3"}}.ToList(), "M2")
            Assert.Equal(3, MatColors.LoadFromFile(p).Count)
            ' Writing M1 again drops the M1 colours left out and keeps M2's.
            MatColors.WriteToXml(p, {New MatColors With {.MatCode = "M1", .ColorCode = "A2", .R = 0, .G = 128, .B = 0, .Name = "Green", .Code = "2"}}.ToList(), "M1")
            Dim m1 = MatColors.LoadFromFile(p, "M1")
            Assert.Equal("A2", m1.Single().ColorCode)
            ' The kept colour carries the new G of 128 in place of 255.
            Assert.Equal(128, m1.Single().G)
            Assert.Single(MatColors.LoadFromFile(p, "M2"))
        End Using
    End Sub

    <Fact>
    Public Sub AccessoriesDetailsAndBladesCompleteOldFiles()
        Using f As New Fixture
            Dim pa = f.Write("toolaccessories.xml", Fixture.Doc("ToolAccessories",
                "Code=L100|Description=Blade 100|ToolCodes=T90GREY;T90TANGREY|Offset=1.5"))
            Dim acc = ToolAccessories.LoadFromFile(pa)
            Assert.Equal(1.5, acc.Single(Function(a) a.Code = "L100").Offset)
            ' The pen and dummy accessories are always there; a tool code filters the list.
            Assert.Contains(acc, Function(a) a.Code = "PLO")
            Assert.Contains(acc, Function(a) a.Code = "DUMMY")
            ' Filtering by T90GREY keeps only L100, whose ToolCodes include it, and leaves out PLO
            ' and DUMMY.
            Assert.Equal({"L100"}, ToolAccessories.LoadFromFile(pa, "T90GREY").Select(Function(a) a.Code).ToArray())
            Dim pd = f.Write("toolsdetail.xml", Fixture.Doc("ToolsDetail", "ToolsDetailCode=TC10|ToolCode=TOSCBLACK|Description=Osc"))
            Dim td = ToolsDetail.LoadToolsDetails(pd).Single()
            ' An older detail entry without OffsetL loads with 0.
            Assert.Equal(0.0, td.OffsetL)
            Dim pb = f.Write("blades.xml", Fixture.Doc("Blades", "BladeCode=L100|BladeDescription=d|BladeLenght=100", "BladeCode=L50|BladeDescription=d|BladeLenght=50"))
            Assert.Equal(50.0, Blades.LoadBladesFromFile(pb, "L50").Single().BladeLenght)
            ' Without a blade code every blade loads, and one without ToolCodes reads as an empty
            ' string.
            Assert.Equal("", Blades.LoadBladesFromFile(pb)(0).ToolCodes)
        End Using
    End Sub
End Class
