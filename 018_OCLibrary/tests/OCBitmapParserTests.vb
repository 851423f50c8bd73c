Imports System.Drawing
Imports OC_Library

Public Class OCBitmapParserTests

    ' 1280 x 960 pixels over 64 x 48 mm: 20 pixels per mm; camera 10 mm right and 5 mm up of the spindle.
    Private Function NuovoParser(Optional UM As String = "mm") As OCBitmapParser
        Return New OCBitmapParser(5, "S", New Windows.Size(1280, 960), "N", "N", 80, 20, 4, 4,
                                  New Windows.Size(64, 48), UM, New Windows.Point(10, 5))
    End Function

    ' The parser reads <exe>\cam\click.bmp
    Private Function PercorsoCam() As String
        Dim cartella As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cam")
        Directory.CreateDirectory(cartella)
        Return cartella
    End Function

    <Fact>
    Public Sub PixelsAndMillimetresConvertThroughTheFramedArea()
        Dim parser = NuovoParser()
        Assert.Equal(100, parser.FromUMtoPixel(5))
        Assert.Equal(1.5, parser.FromPixelToUM(30), 9)
        ' mark 60 px right of the centre, Y already flipped upwards by ParseBitmap
        Dim crocino = parser.RealPosition(New Windows.Point(100, 200), New Windows.Point(700, 500))
        Assert.Equal(113, crocino.X, 9)
        Assert.Equal(206, crocino.Y, 9)
        ' border points keep image Y (downwards), so 20 px above the centre is 1 mm further up
        Dim bordo = parser.RealPositionBorders(New Windows.Point(100, 200), New Windows.Point(640, 460))
        Assert.Equal(110, bordo.X, 9)
        Assert.Equal(206, bordo.Y, 9)
    End Sub

    <Fact>
    Public Sub InchesAreConvertedFromTheMillimetreArea()
        Dim parser = NuovoParser("inch")
        ' 64 mm = 2.5197 inch over 1280 px
        Assert.Equal(2.5197 / 1280 * 640, parser.FromPixelToUM(640), 9)
        Assert.Equal(508, parser.FromUMtoPixel(1))
    End Sub

    ' A clear 100 px black square (5 mm) on white: without the Opticrop dongle nothing is found.
    <Fact>
    Public Sub CropMarkIsNotFoundWithoutTheLicenceDongle()
        Using foto As New Bitmap(1280, 960, Imaging.PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(foto)
                g.Clear(Color.White)
                g.FillRectangle(Brushes.Black, 590, 430, 100, 100)
            End Using
            foto.Save(Path.Combine(PercorsoCam(), "click.bmp"), Imaging.ImageFormat.Bmp)
        End Using
        Dim parser = NuovoParser()

        Dim crocino As Windows.Point = parser.ParseBitmap("1")

        Assert.Equal(New Windows.Point(0, 0), crocino)
    End Sub

    ' A sharp sheet edge on the left: without the Opticrop dongle it is not read, whichever form of
    ' the call is used.
    <Fact>
    Public Sub SheetEdgeIsNotFoundWithoutTheLicenceDongle()
        Dim cam = PercorsoCam()
        Using foto As New Bitmap(640, 480, Imaging.PixelFormat.Format24bppRgb)
            Using g = Graphics.FromImage(foto)
                g.Clear(Color.FromArgb(30, 30, 30))
                g.FillRectangle(Brushes.White, 300, 0, 340, 480)
            End Using
            foto.Save(Path.Combine(cam, "click.bmp"), Imaging.ImageFormat.Bmp)
        End Using
        Dim parser = NuovoParser()

        Assert.Equal(New Windows.Point(-100, -100), parser.ParseBitmapBordo("SX", False, ""))
        Assert.Equal(New Windows.Point(-100, -100), parser.ParseBitmapBordo("SX", ""))
    End Sub

End Class
