' Locates reference marks and sheet edges in the camera snapshot cam\click.bmp under the
' application directory, and turns the pixel positions it finds into machine coordinates. Mark
' reading may recolour or invert the image first, then uses AForge colour filtering, blob counting
' and shape checks, and accepts exactly one circle or square of the expected size. Edge reading
' has two paths. One takes a quadrilateral blob touching the frame. The other builds brightness
' profiles across the edge, finds subpixel crossings and fits a robust line. AngoloFoglio, KAngolo
' and AngoloCrociniQuadrati are written by the readings, and the results go through RealPosition
' or RealPositionBorders with the configured field of view and camera offset. Side files such as
' Org.bmp, Reversed.bmp, Bordo.png and Bordo.log are written next to the snapshot.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Threading
Imports System.Windows.Threading
Imports AForge.Math.Geometry
Imports DoublePoint = AForge.DoublePoint
Imports IntPoint = AForge.IntPoint
Imports IntRange = AForge.IntRange
Imports Point = System.Windows.Point
Imports Size = System.Windows.Size

''' <summary>
''' An instance keeps its configuration from construction, and the public angle properties are
''' written by the readings. A caller that wants a new sheet angle must set AngoloFoglio to -1000
''' before the left edge is read, because both edge methods compute the angle only while it holds
''' that value.
''' </summary>
Public Class OCBitmapParser
    ''' <summary>
    ''' _sogliaNero is the per-channel upper bound for a pixel to count as dark in AbbastanzaNero;
    ''' any channel above it makes AbbastanzaBianco true. _scartonero is the largest allowed
    ''' difference between any two channels of a dark pixel.
    ''' </summary>
    Private _sogliaNero, _scartonero As Integer
    ''' <summary>
    ''' Both flags are only ever compared with "N"; any other value, including Nothing, selects the
    ''' other branch everywhere they are tested.
    ''' </summary>
    Private _FastDetection, _ReversedColor As String
    ''' <summary>
    ''' Pixel tolerances: for squares, the allowed difference between the measured and expected
    ''' side; for circles, the allowed difference between the found and expected radius.
    ''' </summary>
    Private _PixelTolleranzaRiconoscimentoQuadrato, _PixelTolleranzaRiconoscimentoCerchio As Integer
    ''' <summary>
    ''' "C" selects circle detection in ParseBitmap; any other value selects square detection.
    ''' </summary>
    Private _TipoCrocino As String
    ''' <summary>
    ''' The configured image resolution, not the size of the loaded bitmap; it sets the
    ''' pixel-to-unit scale and is used to flip Y in ParseBitmap and in the RealPosition methods.
    ''' </summary>
    Private _RisoluzioneBMP As Size
    Private _DimCrocino As Double
    ''' <summary>
    ''' Width of the framed area in millimetres; together with _RisoluzioneBMP.Width it gives the
    ''' scale used by FromPixelToUM and FromUMtoPixel.
    ''' </summary>
    Private _AreaInquadrataMM As Size
    ''' <summary>
    ''' The trailing separator is trimmed so that concatenating "\cam\..." gives exactly one
    ''' separator.
    ''' </summary>
    Private _DirectoryPath As String
    Private _UM As String
    ''' <summary>
    ''' Offset between the camera and the machine reference in millimetres; it is converted to _UM
    ''' before being added in RealPosition and RealPositionBorders.
    ''' </summary>
    Private _MachineOffsetCamera As Point
    ''' <summary>
    ''' Written only by the square branch of ParseBitmap when DbgString is "1"; -1000 means a corner
    ''' was found on the same row as the first corner.
    ''' </summary>
    Public Property AngoloCrociniQuadrati As Double
    ''' <summary>
    ''' -1000 acts as "not yet measured": ParseBitmapBordoSottoPixel and FindMidPoint fill it from a
    ''' left-edge reading only while it holds that value, then fold it to at most 90 degrees.
    ''' </summary>
    Public Property AngoloFoglio As Double
    ''' <summary>
    ''' Set with AngoloFoglio: -1 when the raw angle was at most 90, and 1 when it was above 90 and
    ''' got folded to 180 minus the angle.
    ''' </summary>
    Public Property KAngolo As Double

    ''' <summary>
    ''' Full configuration, needed by mark detection and by the pixel/unit conversions, because
    ''' those read the resolution, the framed area, the tolerances and the thresholds.
    ''' </summary>
    Public Sub New(DimCrocino As Double, TipoCrocino As String, RisoluzioneBMP As Size, FastDetection As String, ReverseColor As String,
                Soglianero As Integer, Scartonero As Integer, PixelTolleranzaRiconoscimentoQuadrato As Integer, PixelTolleranzaRiconoscimentoCerchio As Integer, AreaInquadrataMM As Size, UM As String, MachineOffsetCamera As Point)
        _sogliaNero = Soglianero
        _scartonero = Scartonero
        _FastDetection = FastDetection
        _ReversedColor = ReverseColor
        _PixelTolleranzaRiconoscimentoQuadrato = PixelTolleranzaRiconoscimentoQuadrato
        _PixelTolleranzaRiconoscimentoCerchio = PixelTolleranzaRiconoscimentoCerchio
        _TipoCrocino = TipoCrocino
        _RisoluzioneBMP = RisoluzioneBMP
        _DimCrocino = DimCrocino
        _AreaInquadrataMM = AreaInquadrataMM
        _UM = UM
        _MachineOffsetCamera = MachineOffsetCamera
        _DirectoryPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar)
    End Sub

    ''' <summary>
    ''' Sets only the reversal flag, the unit and the directory. The subpixel edge path and the blob
    ''' edge path read nothing else, while the conversions and mark detection need the full
    ''' constructor.
    ''' </summary>
    Public Sub New(ReverseColor As String, UM As String)
        _ReversedColor = ReverseColor
        _UM = UM
        _DirectoryPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar)
    End Sub

    ''' <summary>
    ''' A pixel counts as dark when every channel is at most _sogliaNero and the channels are close
    ''' to each other. For example, with _sogliaNero 80 and _scartonero 20, (70,60,75) passes, but
    ''' (70,30,75) fails because red minus green is 40.
    ''' </summary>
    Private Function AbbastanzaNero(colore As Drawing.Color) As Boolean
        Dim Red As Integer = colore.R
        Dim Blu As Integer = colore.B
        Dim Verde As Integer = colore.G

        If Red > _sogliaNero OrElse Verde > _sogliaNero OrElse Blu > _sogliaNero Then Return False
        ' This rejects dark but coloured pixels, so only near-grey dark tones are painted as
        ' marks.
        If Math.Abs(Red - Verde) > _scartonero OrElse Math.Abs(Red - Blu) > _scartonero OrElse Math.Abs(Blu - Verde) > _scartonero Then Return False
        Return True
    End Function

    ''' <summary>
    ''' It tests brightness only, with no grey-balance check: it is true exactly when some channel
    ''' exceeds _sogliaNero, which is the negation of AbbastanzaNero's first test.
    ''' </summary>
    Private Function AbbastanzaBianco(colore As Drawing.Color) As Boolean
        Dim Red As Integer = colore.R
        Dim Blu As Integer = colore.B
        Dim Verde As Integer = colore.G

        If Red > _sogliaNero OrElse Verde > _sogliaNero OrElse Blu > _sogliaNero Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Returns the corners of the single square blob whose first edge length is within the
    ''' tolerance of side. It returns an empty list when no square or more than one square
    ''' qualifies, so ParseBitmap's check for fewer than four corners covers both cases. The bitmap
    ''' is modified in place by the colour filter.
    ''' </summary>
    Private Function FindSquare(bitmap As System.Drawing.Bitmap, side As Integer) As List(Of IntPoint)
        Dim cornerList As New List(Of List(Of IntPoint))

        ' cornerPoints verrà riempito con gli angoli del quadrato valido da considerare
        Dim cornerPoints As New List(Of IntPoint)

        ' TROVA L'OGGETTO ROSSO NELL'IMMAGINE
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Lock the bitmap's data
        Dim bitmapData As BitmapData = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.[ReadWrite], bitmap.PixelFormat)

        ' Step 1 - Turn background to black
        Dim colorFilter As New AForge.Imaging.Filters.ColorFiltering()
        ' The slow path has already painted marks pure red and everything else black, so a narrow
        ' 0..64 range is enough to blank the background. The fast path works on the raw or
        ' inverted photo and needs the wider 0..140 range. With FillOutsideRange False, pixels
        ' inside the range are the ones filled.
        If _FastDetection = "N" Then
            colorFilter.Red = New IntRange(0, 64)
            colorFilter.Green = New IntRange(0, 64)
            colorFilter.Blue = New IntRange(0, 64)
            colorFilter.FillOutsideRange = False
        Else
            colorFilter.Red = New IntRange(0, 140)
            colorFilter.Green = New IntRange(0, 140)
            colorFilter.Blue = New IntRange(0, 140)
            colorFilter.FillOutsideRange = False
        End If
        ' The filter works directly on the locked bits, so the caller's bitmap is altered; the
        ' lock must stay open until BlobCounter has processed the same data.
        colorFilter.ApplyInPlace(bitmapData)

        ' Step 2 - Locating objects
        Dim blobCounter As New AForge.Imaging.BlobCounter()
        ' Blobs smaller than 5 by 5 pixels are dropped as noise before any shape check.
        blobCounter.FilterBlobs = True
        blobCounter.MinHeight = 5
        blobCounter.MinWidth = 5

        blobCounter.ProcessImage(bitmapData)
        Dim blobs As AForge.Imaging.Blob() = blobCounter.GetObjectsInformation()

        ' Unlock the bitmap's data
        bitmap.UnlockBits(bitmapData)

        ' Step 3 - Check for shapes
        Dim shapeChecker As New SimpleShapeChecker()

        Dim i = 0

        Dim blobCntList As List(Of IntPoint)
        Dim circleCenter As DoublePoint
        Dim circleRadius As Double
        While i < blobs.Length
            blobCntList = blobCounter.GetBlobsEdgePoints(blobs(i))

            ' IsCircle verifica che sia un cerchio e ritorna centro e raggio
            If Not shapeChecker.IsCircle(blobCntList, circleCenter, circleRadius) Then
                ' Round blobs are excluded first, so a circular mark can never be counted as a
                ' square. IsConvexPolygon hands back the corner list that is checked for the
                ' square subtype.
                If shapeChecker.IsConvexPolygon(blobCntList, cornerPoints) Then
                    ' get sub-type
                    Dim subType = shapeChecker.CheckPolygonSubType(cornerPoints)
                    ' Misuro solo se è un quadrato
                    If (subType = PolygonSubType.Square) Then
                        Dim dist As Double = 0.0

                        ' find distance
                        Dim pt1, pt2 As System.Windows.Point
                        pt1 = New Point(cornerPoints(0).X, cornerPoints(0).Y)
                        pt2 = New Point(cornerPoints(1).X, cornerPoints(1).Y)
                        ' Only the edge from corner 0 to corner 1 is measured. For example, with
                        ' side 40 and tolerance 3, a distance of 42.6 rounds to 43 and is
                        ' accepted, while 43.6 rounds to 44 and is rejected.
                        dist = FunzioniAccessorie._Distanza(pt1, pt2)
                        ' margine di errore in pixel per non scartare un quadrato valido a causa delle distorsioni
                        If Math.Abs(CInt(dist) - side) <= _PixelTolleranzaRiconoscimentoQuadrato Then
                            cornerList.Add(cornerPoints)
                        End If
                    End If
                End If
            End If
            i += 1
        End While

        ' Verifico che abbia individuato un solo quadrato
        If cornerList.Count = 1 Then
            ' Accepting only a single candidate avoids choosing arbitrarily between two similar
            ' squares in the same frame.
            Return cornerList.Item(0)
        Else
            cornerPoints.Clear()
            Return cornerPoints
        End If
    End Function

    ''' <summary>
    ''' Returns the rounded centre of the single circular blob whose radius is within tolerance of
    ''' r. It returns IntPoint (0,0) when zero or several circles qualify, so a real centre at
    ''' exactly (0,0) cannot be told apart from failure.
    ''' </summary>
    Private Function FindCircle(bitmap As System.Drawing.Bitmap, r As Integer) As IntPoint
        Dim centerList As New List(Of IntPoint)

        ' Restituisce il centro del crocino circolare ovvero usa i filtri aforge per cercare un'immagine 
        ' rossa e poi verifica se è un cerchio.
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        ' TROVA L'OGGETTO ROSSO NELL'IMMAGINE
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Lock the bitmap's data
        Dim bitmapData As BitmapData = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.[ReadWrite], bitmap.PixelFormat)

        ' Step 1 - Turn background to black
        Dim colorFilter As New AForge.Imaging.Filters.ColorFiltering()
        If _FastDetection = "N" Then
            colorFilter.Red = New IntRange(0, 64)
            colorFilter.Green = New IntRange(0, 64)
            colorFilter.Blue = New IntRange(0, 64)
            colorFilter.FillOutsideRange = False
        Else
            colorFilter.Red = New IntRange(0, 140)
            colorFilter.Green = New IntRange(0, 140)
            colorFilter.Blue = New IntRange(0, 140)
            colorFilter.FillOutsideRange = False
        End If
        colorFilter.ApplyInPlace(bitmapData)

        ' Step 2 - Locating objects
        Dim blobCounter As New AForge.Imaging.BlobCounter()
        blobCounter.FilterBlobs = True
        blobCounter.MinHeight = 5
        blobCounter.MinWidth = 5

        blobCounter.ProcessImage(bitmapData)
        Dim blobs As AForge.Imaging.Blob() = blobCounter.GetObjectsInformation()

        ' Unlock the bitmap's data
        bitmap.UnlockBits(bitmapData)

        ' Step 3 - Check for shapes
        Dim shapeChecker As New SimpleShapeChecker()

        Dim i = 0

        Dim blobCntList As List(Of IntPoint)
        Dim circleCenter As DoublePoint
        Dim circleRadius As Double
        While i < blobs.Length
            blobCntList = blobCounter.GetBlobsEdgePoints(blobs(i))

            ' IsCircle verifica se è un cerchio e ne ritorna centro e raggio
            If shapeChecker.IsCircle(blobCntList, circleCenter, circleRadius) Then
                ' The radius is rounded before the comparison. For example, r 20 with tolerance 2
                ' accepts rounded radii from 18 to 22 inclusive.
                If (CInt(circleRadius) >= r - _PixelTolleranzaRiconoscimentoCerchio And CInt(circleRadius) <= r + _PixelTolleranzaRiconoscimentoCerchio) Then
                    If _FastDetection = "N" Then
                        centerList.Add(New IntPoint(CInt(circleCenter.X), CInt(circleCenter.Y)))
                    Else
                        centerList.Add(New IntPoint(CInt(circleCenter.X), CInt(circleCenter.Y)))
                    End If
                End If
            End If
            i += 1
        End While

        ' Verifico che abbia individuato un solo cerchio
        If centerList.Count = 1 Then
            Return centerList.Item(0)
        Else
            Return New IntPoint()
        End If
    End Function

    ''' <summary>
    ''' Reads one mark from cam\click.bmp and returns its position in pixels with Y counted upward
    ''' from the bottom of the configured resolution. A failed licence check or a missing mark
    ''' returns Nothing, which for this structure is the point (0,0). DbgString, when non-empty,
    ''' enables the position log, and the value "1" also computes AngoloCrociniQuadrati.
    ''' </summary>
    Public Function ParseBitmap(Optional DbgString As String = "") As Point
        Dim bitmap As System.Drawing.Bitmap

        If Not FunzioniAccessorie._CheckLicence() Then Return Nothing

        If _FastDetection = "N" Then
            ' Carico l'immagine
            Dim fs As FileStream
            ' The file is opened through a stream and the decoded image is copied into a new
            ' Bitmap, so the returned bitmap does not depend on the stream, which is then closed.
            fs = New FileStream(_DirectoryPath + "\cam\click.bmp", FileMode.Open)
            Using tmp As New Bitmap(fs)
                bitmap = New Bitmap(tmp)
            End Using
            fs.Flush()
            Dim ImageWidth As Integer
            Dim ImageHeight As Integer
            fs.Close()
            fs = Nothing
            ImageWidth = bitmap.Width
            ImageHeight = bitmap.Height
            Dim colo As Color
            ' The slow path classifies every pixel with GetPixel/SetPixel, painting matching
            ' pixels pure red and all others black. The colour filter in FindSquare/FindCircle
            ' then keeps only the red marks. With ReversedColor "N" dark pixels are marks,
            ' otherwise bright ones are.
            For X As Integer = 0 To ImageWidth - 1
                For y As Integer = 0 To ImageHeight - 1
                    colo = bitmap.GetPixel(X, y)
                    If _ReversedColor = "N" Then
                        If AbbastanzaNero(colo) Then
                            bitmap.SetPixel(X, y, System.Drawing.Color.Red)
                        Else
                            bitmap.SetPixel(X, y, System.Drawing.Color.Black)
                        End If
                    Else
                        If AbbastanzaBianco(colo) Then
                            bitmap.SetPixel(X, y, System.Drawing.Color.Red)
                        Else
                            bitmap.SetPixel(X, y, System.Drawing.Color.Black)
                        End If
                    End If
                Next
            Next
        Else
            If _ReversedColor = "N" Then
                ' Org.bmp keeps an untouched copy. The image is loaded from click-.bmp because
                ' Image.FromFile keeps its file locked until disposed, and click.bmp is
                ' overwritten with the inverted image just below.
                System.IO.File.Copy(_DirectoryPath + "\cam\click.bmp", _DirectoryPath + "\cam\Org.bmp", True)
                System.IO.File.Copy(_DirectoryPath + "\cam\click.bmp", _DirectoryPath + "\cam\click-.bmp", True)
                Dim Image As Image = System.Drawing.Image.FromFile(_DirectoryPath + "\cam\click-.bmp")
                Dim immagineInvertita As Image = InvertImage(Image)
                Image.Dispose()
                Image = Nothing
                ' The inverted image replaces click.bmp and is reloaded through a stream, so the
                ' bitmap no longer holds a file lock.
                immagineInvertita.Save(_DirectoryPath + "\cam\click.bmp")
                immagineInvertita.Dispose()
                Dim fs As FileStream
                fs = New FileStream(_DirectoryPath + "\cam\click.bmp", FileMode.Open)
                Using tmp As New Bitmap(fs)
                    bitmap = New Bitmap(tmp)
                End Using
                fs.Flush()
                fs.Close()
                fs = Nothing
                System.IO.File.Copy(_DirectoryPath + "\cam\click.bmp", _DirectoryPath + "\cam\Reversed.bmp", True)
                ' In this branch click.bmp is deleted after a copy is kept in Reversed.bmp, so a
                ' new snapshot must be written before the next call reads it.
                System.IO.File.Delete(_DirectoryPath + "\cam\click.bmp")
            Else
                Dim fs As FileStream
                fs = New FileStream(_DirectoryPath + "\cam\click.bmp", FileMode.Open)
                Using tmp As New Bitmap(fs)
                    bitmap = New Bitmap(tmp)
                End Using
                fs.Flush()
                fs.Close()
                fs = Nothing
            End If
        End If

        ' Finally disposes the working bitmap on every return path, including the early returns
        ' for missing marks.
        Try
        Dim pixelDimCrocino As Integer
        ' The mark size in user units is turned into pixels with the configured scale. For
        ' example, 4 units at 0.1 units per pixel gives 40 pixels, used as the square side or
        ' halved as the circle radius.
        pixelDimCrocino = FromUMtoPixel(_DimCrocino)

        If _TipoCrocino = "C" Then
            ' Cerchio
            Dim center As IntPoint = FindCircle(bitmap, CInt(pixelDimCrocino / 2))

            ' FindCircle signals failure with (0,0), so this returns the default point as well.
            If center.X = 0 And center.Y = 0 Then
                Return Nothing
            End If

            ' Scrive i log se abilitati
            If DbgString > "" Then
                ' Any non-empty DbgString compares greater than the empty string, so every tagged
                ' call appends the raw, unflipped pixel centre to posCrocinoPixel.txt.
                System.IO.File.AppendAllText(_DirectoryPath + "\posCrocinoPixel.txt", "Crocino " & DbgString & "- X=" & center.X & "   Y=" & center.Y & vbNewLine)
            End If
            ' Y is flipped against the configured height. For example, a centre at y 100 with a
            ' resolution height of 480 is returned as 380.
            Return New Point(center.X, _RisoluzioneBMP.Height - center.Y)

        Else
            ' Quadrato
            Dim CornerPoints As List(Of IntPoint) = FindSquare(bitmap, pixelDimCrocino)

            ' Y is flipped before sorting, so the sort below orders the corners by distance from
            ' the bottom-left of the image.
            For i As Integer = 0 To CornerPoints.Count - 1
                CornerPoints(i) = New IntPoint(CornerPoints(i).X, CInt(_RisoluzioneBMP.Height - CornerPoints(i).Y))
            Next

            ' The corners are ordered by distance from the origin. For the square
            ' (100,100),(140,100),(100,140),(140,140) the distances are 141.4, 172.0, 172.0 and
            ' 198.0, so index 0 and index 3 are diagonal corners.
            CornerPoints.Sort(Function(p1, p2) Math.Sqrt(p1.X ^ 2 + p1.Y ^ 2).CompareTo(Math.Sqrt(p2.X ^ 2 + p2.Y ^ 2)))

            ' An empty list from FindSquare lands here and returns the default point (0,0).
            If CornerPoints.Count < 4 Then Return Nothing

            ' The midpoint of the nearest and farthest corners is taken as the centre. In the
            ' example above this gives (120,120); with a small rotation these two corners stay
            ' diagonally opposite.
            Dim Centro As Drawing.Point = New Drawing.Point(CInt((CornerPoints(0).X + CornerPoints(3).X) / 2), CInt((CornerPoints(0).Y + CornerPoints(3).Y) / 2))

            If CornerPoints.Count = 4 And DbgString = "1" Then
                'controllo se ci sta frapposto un quadrato con quota y uguale alla prima
                Dim ktoll As Integer = _PixelTolleranzaRiconoscimentoQuadrato
                ' Small marks use a third of the square tolerance. For example, a tolerance of 6
                ' becomes 2, so a corner counts as being on the same row only when its Y is within
                ' 2 pixels.
                If _DimCrocino < 10 Then
                    ktoll = CInt(ktoll / 3)
                End If
                Dim IsInSameRow As Boolean = False
                Dim minDiff As Double = 10 ^ 8
                Dim imin As Integer = 2
                ' Finds either a corner on corner 0's row, which ends the search, or the corner
                ' with the smallest Y difference. imin starts at 2 and is replaced by the first
                ' corner with a smaller difference.
                For i As Integer = 1 To 3
                    Dim yi As Integer
                    yi = Math.Abs(CornerPoints(i).Y - CornerPoints(0).Y)
                    If yi <= ktoll Then
                        IsInSameRow = True
                        Exit For
                    Else
                        If Math.Abs(-CornerPoints(0).Y + CornerPoints(i).Y) < minDiff Then
                            minDiff = Math.Abs(-CornerPoints(0).Y + CornerPoints(i).Y)
                            imin = i
                        End If
                    End If
                Next
                If IsInSameRow = False Then
                    AngoloCrociniQuadrati = FunzioniAccessorie._AngleBetween(New Point(CornerPoints(0).X, CornerPoints(0).Y), New Point(CornerPoints(imin).X, CornerPoints(imin).Y))
                    ' The raw angle is brought into a signed range: an angle in (0,90] becomes its
                    ' negative, so 30 becomes -30, and an angle in (270,360] becomes 360 minus it,
                    ' so 350 becomes 10. Other values stay as returned.
                    If AngoloCrociniQuadrati > 0 And AngoloCrociniQuadrati <= 90 Then
                        AngoloCrociniQuadrati = -FunzioniAccessorie._AngleBetween(New Point(CornerPoints(0).X, CornerPoints(0).Y), New Point(CornerPoints(imin).X, CornerPoints(imin).Y))
                    ElseIf AngoloCrociniQuadrati > 270 And AngoloCrociniQuadrati <= 360 Then
                        AngoloCrociniQuadrati = 360 - FunzioniAccessorie._AngleBetween(New Point(CornerPoints(0).X, CornerPoints(0).Y), New Point(CornerPoints(imin).X, CornerPoints(imin).Y))
                    End If
                Else
                    ' -1000 marks that the square's edge is level with corner 0, so no tilt was
                    ' measured.
                    AngoloCrociniQuadrati = -1000
                End If
            End If

            Return New Point(Centro.X, Centro.Y)

        End If
        Finally
            bitmap.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' With W the framed width converted from millimetres to _UM, the result is W divided by the
    ''' resolution width, times px. For example, W 64 and 640 pixels give 0.1 per pixel, so 50
    ''' pixels become 5.
    ''' </summary>
    Public Function FromPixelToUM(px As Integer) As Double
        ' px = pixel
        Return FunzioniAccessorie._ConvertUM("mm", _UM, _AreaInquadrataMM.Width) / _RisoluzioneBMP.Width * px
    End Function

    ''' <summary>
    ''' The inverse of FromPixelToUM, rounded by CInt to the nearest integer (ties go to even). In
    ''' the example above, 5 units become 50 pixels.
    ''' </summary>
    Public Function FromUMtoPixel(mm As Double) As Integer
        Return CInt(_RisoluzioneBMP.Width / FunzioniAccessorie._ConvertUM("mm", _UM, _AreaInquadrataMM.Width) * mm)
    End Function

    ''' <summary>
    ''' Invoke blocks until the empty handler runs at Background priority, so dispatcher work
    ''' already queued at a higher priority is processed first.
    ''' </summary>
    Private Sub DoEvents(dispatch As Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background, New Object(-1) {})
    End Sub

    Private Sub DoEventsHandler()
    End Sub

    ''' <summary>
    ''' Computes two candidate tilt angles from a corner list. The first runs from the corner with
    ''' the smallest X to the corner with the smallest Y, and the second from the smallest-Y corner
    ''' to the largest-X corner. It returns the first whose magnitude is under 45 degrees, otherwise
    ''' -1000. Ties keep the earliest index because the comparisons are strict.
    ''' </summary>
    Private Function CalcolaAngolo(c As List(Of IntPoint)) As Double

        ' Angolo fra punto a x e y più basse e punto a y e x più basse
        Dim y, x, Min, i As Integer
        ' The start value 10000 assumes coordinates below it; otherwise the index stays at 0.
        Min = 10000
        For i = 0 To c.Count - 1
            If c(i).X < Min Then
                x = i
                Min = c(i).X
            End If
        Next
        Min = 10000
        For i = 0 To c.Count - 1
            If c(i).Y < Min Then
                y = i
                Min = c(i).Y
            End If
        Next
        Dim Angolo1 As Double
        Angolo1 = FunzioniAccessorie._AngleBetween(New Point(c(x).X, c(x).Y), New Point(c(y).X, c(y).Y))
        If Angolo1 > 0 And Angolo1 <= 90 Then
            Angolo1 = -FunzioniAccessorie._AngleBetween(New Point(c(x).X, c(x).Y), New Point(c(y).X, c(y).Y))
        ElseIf Angolo1 > 270 And Angolo1 <= 360 Then
            Angolo1 = 360 - FunzioniAccessorie._AngleBetween(New Point(c(x).X, c(x).Y), New Point(c(y).X, c(y).Y))
        End If

        ' Angolo fra punto a x e y più bassa e punto a y e x più alta
        Dim y2, x2 As Integer
        Min = 10000
        For i = 0 To c.Count - 1
            If c(i).Y < Min Then
                y2 = i
                Min = c(i).Y
            End If
        Next
        Min = -10000
        For i = 0 To c.Count - 1
            If c(i).X > Min Then
                x2 = i
                Min = c(i).X
            End If
        Next
        Dim Angolo2 As Double
        Angolo2 = FunzioniAccessorie._AngleBetween(New Point(c(y2).X, c(y2).Y), New Point(c(x2).X, c(x2).Y))
        If Angolo2 > 0 And Angolo2 <= 90 Then
            Angolo2 = -FunzioniAccessorie._AngleBetween(New Point(c(y2).X, c(y2).Y), New Point(c(x2).X, c(x2).Y))
        ElseIf Angolo2 > 270 And Angolo2 <= 360 Then
            Angolo2 = 360 - FunzioniAccessorie._AngleBetween(New Point(c(y2).X, c(y2).Y), New Point(c(x2).X, c(x2).Y))
        End If
        ' Both angles have been normalised like the one in ParseBitmap, so a near-level edge gives
        ' a small signed value and a steep one falls through to the next test.
        If Math.Abs(Angolo1) < 45 Then
            Return Angolo1
        ElseIf Math.Abs(Angolo2) < 45 Then
            Return Angolo2
        Else
            Return -1000
        End If

    End Function

    ''' <summary>
    ''' The file is drawn into a new bitmap of the same size and pixel format, and the original is
    ''' disposed, so the returned image holds no lock on the file. A missing file returns Nothing.
    ''' </summary>
    Public Function SafeImageFromFile(ByVal fn As String) As Image
        If System.IO.File.Exists(fn) Then
            Dim org As Image = Image.FromFile(fn)
            Dim bmp As New Bitmap(org.Width, org.Height, org.PixelFormat)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.DrawImage(org, Drawing.Point.Empty)
            End Using
            org.Dispose()
            Return bmp
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Inverts the colours of img in place by drawing it over itself, then returns a clone. The
    ''' caller therefore owns two inverted images and must dispose both. Graphics.FromImage requires
    ''' a non-indexed pixel format.
    ''' </summary>
    Private Function InvertImage(ByVal img As Image) As Image
        ' the rectangle the size of the image.
        Dim rect As New Rectangle(Drawing.Point.Empty, img.Size)

        Using g As Graphics = Graphics.FromImage(img)

            ' Set the compositing mode to SourceCopy. 
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy

            ' Make a color matrix that inverts the colors.
            Dim colorMatrix As New ColorMatrix()
            ' A diagonal of -1 with a translation row of 1 maps each normalised channel c to 1 -
            ' c, so a byte value of 30 becomes 225. Alpha is untouched, and SourceCopy writes the
            ' result without blending.
            colorMatrix.Matrix00 = -1
            colorMatrix.Matrix11 = -1
            colorMatrix.Matrix22 = -1
            colorMatrix.Matrix40 = 1
            colorMatrix.Matrix41 = 1
            colorMatrix.Matrix42 = 1

            Using attributes As New ImageAttributes()
                attributes.SetColorMatrix(colorMatrix)

                ' Draw the image over itself
                ' applying the new color attributes.
                g.DrawImage(img, rect, 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Using

        ' The clone is independent of img, so the caller may dispose img right after the call.
        Return DirectCast(img.Clone(), Image)
    End Function

    ''' <summary>
    ''' Shows whether a debugger is attached as True or False in a message box.
    ''' </summary>
    Public Sub test()
        MsgBox(Debugger.IsAttached)
    End Sub

#Region " Borders "

    ''' <summary>
    ''' The form without AForgeMode (011 ImageCut calls it so) reads with the default reader.
    ''' </summary>
    Public Function ParseBitmapBordo(Quale As String, Optional DbgString As String = "") As System.Windows.Point
        ' Defaults AForgeMode to False, so the subpixel reader is used unless BordoVecchio.flg
        ' exists in the application directory.
        Return ParseBitmapBordo(Quale, False, DbgString)
    End Function

    Public Function ParseBitmapBordo(Quale As String, AForgeMode As Boolean, Optional DbgString As String = "") As System.Windows.Point
        If Not FunzioniAccessorie._CheckLicence() Then Return New Point(-100, -100)

        ' The subpixel method runs only when AForgeMode is False and the flag file is absent;
        ' otherwise the quadrilateral blob method below is used. Quale is "SX", "DX" or "BOTTOM".
        If Not AForgeMode And Not System.IO.File.Exists(_DirectoryPath & "\BordoVecchio.flg") Then
            Return ParseBitmapBordoSottoPixel(Quale)

        Else 'Codice dei bordi precedente: start
            ' Carico l'immagine
            Dim bitmap As System.Drawing.Bitmap

            ' The file handling matches the fast path of ParseBitmap: with "N" the snapshot is
            ' inverted, saved to Reversed.bmp, and click.bmp is deleted.
            If _ReversedColor = "N" Then
                System.IO.File.Copy(_DirectoryPath + "\cam\click.bmp", _DirectoryPath + "\cam\Org.bmp", True)
                System.IO.File.Copy(_DirectoryPath + "\cam\click.bmp", _DirectoryPath + "\cam\click-.bmp", True)
                Dim Image As Image = System.Drawing.Image.FromFile(_DirectoryPath + "\cam\click-.bmp")
                Dim immagineInvertita As Image = InvertImage(Image)
                Image.Dispose()
                Image = Nothing
                immagineInvertita.Save(_DirectoryPath + "\cam\click.bmp")
                immagineInvertita.Dispose()
                Dim fs As FileStream
                fs = New FileStream(_DirectoryPath + "\cam\click.bmp", FileMode.Open)
                Using tmp As New Bitmap(fs)
                    bitmap = New Bitmap(tmp)
                End Using
                fs.Flush()
                fs.Close()
                fs = Nothing
                System.IO.File.Copy(_DirectoryPath + "\cam\click.bmp", _DirectoryPath + "\cam\Reversed.bmp", True)
                System.IO.File.Delete(_DirectoryPath + "\cam\click.bmp")
            Else
                Dim fs As FileStream
                fs = New FileStream(_DirectoryPath + "\cam\click.bmp", FileMode.Open)
                Using tmp As New Bitmap(fs)
                    bitmap = New Bitmap(tmp)
                End Using
                fs.Flush()
                fs.Close()
                fs = Nothing
            End If

            ' The bitmap is disposed after FindMidPoint returns; FindMidPoint alters it in place,
            ' so it must not be reused.
            Using bitmap
                Return FindMidPoint(bitmap, Quale)
            End Using
        End If 'Codice dei bordi precedente: end
    End Function

    ''' <summary>
    ''' Reads one edge with subpixel precision and returns its middle point in image pixels, with Y
    ''' downward, or (-100,-100) when Quale is unknown or no edge passes the checks. It also writes
    ''' Bordo.png and, when Bordo.log exists, a log line. With ReversedColor "N", click.bmp is
    ''' deleted afterwards.
    ''' </summary>
    Private Function ParseBitmapBordoSottoPixel(Quale As String) As Point
        Dim percorsoFoto As String = _DirectoryPath + "\cam\click.bmp"
        Dim result As New Point(-100, -100)
        ' Rejecting unknown sides here also keeps ProfiliBordo and PuntoFoto from treating an
        ' unknown value as DX.
        If Quale <> "SX" And Quale <> "DX" And Quale <> "BOTTOM" Then Return result
        If _ReversedColor = "N" Then
            System.IO.File.Copy(percorsoFoto, _DirectoryPath & "\cam\Org.bmp", True)
            System.IO.File.Copy(percorsoFoto, _DirectoryPath & "\cam\click-.bmp", True)
        End If
        ' The whole file is read into memory and decoded from a MemoryStream, so click.bmp is not
        ' locked and can be deleted at the end.
        Dim datifoto() As Byte = System.IO.File.ReadAllBytes(percorsoFoto)
        Using memstream As New IO.MemoryStream(datifoto)
            Using foto As New System.Drawing.Bitmap(memstream)
                ' 1) calcolo i 'profili' lungo Quale, cioè le righe per SX,DX e le colonne per BOTTOM; i punti dei profili sono
                '    calcolati rispetto alla foto ruotata
                Dim profili(,) As Single = ProfiliBordo(foto, Quale)
                ' 2) cerco le transizioni cartone-feltro
                Dim lettura As LetturaBordo = TrovaBordoSottoPixel(profili)
                ' 3) calcolo il punto centrale con sottopixel
                Dim puntoBordo As Point = New Point(-100, -100)
                If lettura.Trovato Then
                    ' The point is taken on the fitted line at the middle profile. For example,
                    ' 480 profiles give a middle of 239.5, and with Quota 12 and Pendenza 0.01 the
                    ' crossing is 14.395 along that profile.
                    Dim lungoCentro As Double = (lettura.NumeroProfili - 1) / 2
                    puntoBordo = PuntoFoto(Quale, lungoCentro, lettura.Quota + lettura.Pendenza * lungoCentro, foto.Width)
                    ' stima angolo foglio
                    If Quale = "SX" And AngoloFoglio = -1000 Then
                        Dim lungoTop As Double = lettura.NumeroProfili - 1
                        Dim punto1 As Point = PuntoFoto(Quale, lungoTop, lettura.Quota + lettura.Pendenza * lungoTop, foto.Width)
                        Dim punto0 As Point = PuntoFoto(Quale, 0, lettura.Quota, foto.Width)
                        KAngolo = -1
                        AngoloFoglio = FunzioniAccessorie._AngleBetween(punto1, punto0)
                        If AngoloFoglio > 90 Then
                            AngoloFoglio = 180 - AngoloFoglio
                            KAngolo = 1
                        End If
                    End If
                End If
                ' scrivo immagine controllo
                SalvaControlloBordo(foto, Quale, lettura, puntoBordo)
                ' scrivo il log
                ScriviLogBordo(foto, Quale, lettura, puntoBordo)

                ' 4) restituisco il punto
                result = puntoBordo

            End Using
        End Using
        ' Only the "N" branch made copies of the snapshot, so only that branch removes it.
        If _ReversedColor = "N" Then System.IO.File.Delete(percorsoFoto)
        Return result
    End Function

    ''' <summary>
    ''' Returns grey levels arranged as (profile, position), so that every edge side is read the
    ''' same way. For BOTTOM the profiles are columns read from top to bottom. For SX they are rows
    ''' read from the right edge leftward, and for DX rows read from the left edge rightward. With
    ''' ReversedColor other than "N" the values are inverted.
    ''' </summary>
    Private Function ProfiliBordo(Foto As System.Drawing.Bitmap, Quale As String) As Single(,)
        Dim larghezzaFoto = Foto.Width
        Dim altezzaFoto = Foto.Height
        Dim bytesPerPixel As Integer = 3
        Dim larghezzaRiga As Integer = larghezzaFoto * bytesPerPixel
        ' Rows are copied one by one with the stride taken into account, because each locked row
        ' may carry padding beyond width times 3 bytes; the array holds packed rows with no
        ' padding.
        Dim data(larghezzaRiga * altezzaFoto - 1) As Byte
        Dim bitmapData As BitmapData = Foto.LockBits(New Rectangle(0, 0, _
        larghezzaFoto, altezzaFoto), _
        ImageLockMode.ReadOnly, _
        PixelFormat.Format24bppRgb)
        For j As Integer = 0 To altezzaFoto - 1
            System.Runtime.InteropServices.Marshal.Copy( _
        New IntPtr(bitmapData.Scan0.ToInt64() + CLng(j) * CLng(bitmapData.Stride)), _
        data, j * larghezzaRiga, larghezzaRiga)
        Next
        Foto.UnlockBits(bitmapData)
        Dim bottom As Boolean = Quale = "BOTTOM"
        Dim sx As Boolean = Quale = "SX"
        Dim inverti As Boolean = _ReversedColor <> "N"
        Dim result(,) As Single
        If bottom Then
            ReDim result(larghezzaFoto - 1, altezzaFoto - 1)
        Else
            ReDim result(altezzaFoto - 1, larghezzaFoto - 1)
        End If
        For j = 0 To altezzaFoto - 1
            For i = 0 To larghezzaFoto - 1
                Dim k As Integer = j * larghezzaRiga + i * 3
                ' The three bytes are averaged, so their storage order does not matter. With
                ' inversion a grey of 40 becomes 215.
                Dim valore As Single = (CSng(data(k)) + CSng(data(k + 1)) + data(k + 2)) / 3
                If inverti Then valore = 255 - valore
                If bottom Then
                    result(i, j) = valore
                ElseIf sx Then
                    ' For SX, position 0 is the rightmost column. For example, with width 640,
                    ' column 639 goes to position 0 and column 0 to position 639.
                    result(j, larghezzaFoto - 1 - i) = valore
                Else
                    result(j, i) = valore
                End If
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' The inverse of the ProfiliBordo layout: Lungo is the profile index and Attraverso the
    ''' position along it. For example, for SX with width 640, Lungo 100 and Attraverso 12.4 give
    ''' the image point (627.6, 100).
    ''' </summary>
    Private Function PuntoFoto(Quale As String, Lungo As Double, Attraverso As Double, LarghezzaFoto As Integer) As Point
        ' in lungo e attraverso ci sono le coordinate relative alla foto ruotata delle synch line, i punti suul bordo del pannello e il bordo stesso
        ' ritorna il punto sulla foto originale non ruotata
        If Quale = "BOTTOM" Then
            Return New Point(Lungo, Attraverso)
        ElseIf Quale = "SX" Then
            Return New Point(LarghezzaFoto - 1 - Attraverso, Lungo)
        Else
            Return New Point(Attraverso, Lungo)
        End If
    End Function

    ''' <summary>
    ''' Result of one subpixel reading. Lungo, Attraverso and Usato are parallel lists with one
    ''' entry per profile where a crossing was found. Quota and Pendenza describe the line
    ''' Attraverso = Quota + Pendenza times Lungo. When Trovato is False, Motivo holds the reason.
    ''' </summary>
    Private Class LetturaBordo
        Public Trovato As Boolean = False
        Public Motivo As String = ""
        Public NumeroProfili As Integer = 0
        Public LivelloCartone As Double = 0
        Public LivelloFeltro As Double = 0
        Public Soglia As Double = 0
        Public Lungo As List(Of Double) = New List(Of Double)
        Public Attraverso As List(Of Double) = New List(Of Double)
        Public Usato As List(Of Boolean) = New List(Of Boolean)
        Public PuntiUsati As Integer = 0
        Public Quota As Double = 0
        Public Pendenza As Double = 0
        Public Scarto As Double = 0
    End Class

    ''' <summary>
    ''' Runs in stages, and any stage can stop with a reason. It finds a coarse crossing per profile
    ''' against an Otsu threshold, then estimates the bright and dark levels around those crossings.
    ''' Next it refines each crossing to subpixel against a threshold 30% above the dark level, and
    ''' finally fits a line while discarding outliers.
    ''' </summary>
    Private Function TrovaBordoSottoPixel(Profili As Single(,)) As LetturaBordo
        Dim result As New LetturaBordo
        result.NumeroProfili = Profili.GetLength(0)
        Dim lunghezzaProfilo As Integer = Profili.GetLength(1)
        Dim soglia As Double = SogliaOtsu(Profili)
        Dim eTransizione(result.NumeroProfili - 1) As Integer
        For profilo As Integer = 0 To result.NumeroProfili - 1
            eTransizione(profilo) = -1
            ' A profile counts only if it starts on the bright side, and its coarse crossing is
            ' the first position where four samples in a row fall below the threshold; this keeps
            ' single dark specks from counting. Profiles without one keep -1.
            If Profili(profilo, 0) >= soglia Then
                For pos As Integer = 1 To lunghezzaProfilo - 4
                    If Profili(profilo, pos) < soglia And Profili(profilo, pos + 1) < soglia And Profili(profilo, pos + 2) < soglia And Profili(profilo, pos + 3) < soglia Then
                        eTransizione(profilo) = pos
                        Exit For
                    End If
                Next
            End If
        Next
        ' stima livelli cartone e feltro
        Dim bianchi As New List(Of Double)
        Dim neri As New List(Of Double)
        For profilo As Integer = 0 To result.NumeroProfili - 1
            If eTransizione(profilo) >= 0 Then
                ' Samples taken 10 to 25 positions before and after each crossing stay clear of
                ' the blurred transition itself, and the indexes outside the profile are skipped.
                For d As Integer = 10 To 25 ' d = distanza dalla transizione
                    If eTransizione(profilo) - d >= 0 Then bianchi.Add(Profili(profilo, eTransizione(profilo) - d))
                    If eTransizione(profilo) + d < lunghezzaProfilo Then neri.Add(Profili(profilo, eTransizione(profilo) + d))
                Next
            End If
        Next
        If bianchi.Count = 0 Or neri.Count = 0 Then
            result.Motivo = "bordo non inquadrato"
            Return result
        End If
        result.LivelloCartone = Mediana(bianchi)
        result.LivelloFeltro = Mediana(neri)
        ' The bright level must exceed the dark level by at least 50 grey levels; a weaker
        ' contrast gives no reliable crossing.
        If result.LivelloCartone - result.LivelloFeltro < CONTRASTO_MINIMO_BORDO Then
            result.Motivo = "poca differenza di luminosità tra cartone e feltro"
            Return result
        End If
        ' stima la posizione dei punti del bordo
        result.Soglia = result.LivelloFeltro + SOGLIA_BORDO * (result.LivelloCartone - result.LivelloFeltro)
        ' The search starts 15 positions before the coarse crossing, because the refined threshold
        ' can lie earlier than the Otsu threshold, and it stops at the first bright-to-dark step.
        For profilo As Integer = 0 To result.NumeroProfili - 1
            If eTransizione(profilo) >= 0 Then
                Dim limInf = Math.Max(0, eTransizione(profilo) - 15)
                For i As Integer = limInf To lunghezzaProfilo - 2
                    Dim vi As Double = Profili(profilo, i)
                    Dim vip1 As Double = Profili(profilo, i + 1)
                    ' The crossing is interpolated linearly between samples i and i+1. For
                    ' example, with threshold 102, vi 130 and vip1 90, the result is i + 28/40 = i
                    ' + 0.7.
                    If vi >= result.Soglia And vip1 < result.Soglia Then
                        result.Lungo.Add(CDbl(profilo))
                        ' la posizione lungo al sottopixel: il punto è alla soglia, compreso fra i e i+1, e proporzionalmente fra vi e vip1
                        result.Attraverso.Add(i + (vi - result.Soglia) / (vi - vip1))
                        result.Usato.Add(True)
                        Exit For
                    End If
                Next
            End If
        Next
        ' At least half of the profiles must contain a crossing; for 480 profiles, 240 are needed.
        If result.Lungo.Count < result.NumeroProfili / 2 Then
            result.Motivo = "bordo trovato solo in " & result.Lungo.Count.ToString & " profili su " & result.NumeroProfili.ToString
            Return result
        End If
        ' interpola la retta scartando valori distanti più della mediana degli scarti * risultato atteso * 1.5
        InterpolaRettaBordo(result)
        ' The outlier rejection must also leave at least half of the profiles in the fit.
        If result.PuntiUsati < result.NumeroProfili / 2 Then
            result.Motivo = "troppi punti lontani dalla retta (usati " & result.PuntiUsati.ToString & " su " & result.NumeroProfili.ToString & ")"
            Return result
        End If
        ' The root mean square residual must not exceed 2 pixels.
        If result.Scarto > 2 Then
            result.Motivo = "bordo troppo irregolare (scarto medio " & result.Scarto.ToString("0.00") & " pixel)"
            Return result
        End If
        ' A slope above 1 in magnitude means the edge runs more across the profiles than along
        ' them.
        If Math.Abs(result.Pendenza) > 1 Then
            result.Motivo = "bordo inclinato più di 45 gradi"
            Return result
        End If
        result.Trovato = True
        Return result
    End Function

    ''' <summary>
    ''' Picks the grey level that maximises the product of the two class counts and the squared
    ''' difference of their means, taking the first level when several tie. Values compared against
    ''' the result are bright when greater than or equal to it.
    ''' </summary>
    Private Function SogliaOtsu(Profili As Single(,)) As Double
        ' calcolo istogramma
        Dim istogramma(255) As Double
        For x = 0 To Profili.GetLength(0) - 1
            For y = 0 To Profili.GetLength(1) - 1
                ' CInt rounds each value to a whole level; the values come from byte averages, so
                ' the index stays within 0..255.
                istogramma(CInt(Profili(x, y))) += 1
            Next
        Next
        ' soglia = argmax(contaAlfa*contaBeta*(mediaBeta-mediaAlfa)^2)
        Dim conta, intensita, contaAlfa, intensitaAlfa, fmin, d As Double
        Dim indiceMax As Integer
        Dim i As Integer
        conta = 0
        intensita = 0
        For i = 0 To 255
            conta += istogramma(i)
            intensita += i * istogramma(i)
        Next
        contaAlfa = 0
        intensitaAlfa = 0
        fmin = -1
        ' 127 remains the answer when every split leaves one class empty, for example a uniform
        ' image.
        indiceMax = 127
        For i = 0 To 254
            contaAlfa += istogramma(i)
            intensitaAlfa += i * istogramma(i)
            Dim contabeta = conta - contaAlfa
            If contaAlfa > 0 And contabeta > 0 Then
                Dim mediaAlfa = intensitaAlfa / contaAlfa
                Dim mediaBeta = (intensita - intensitaAlfa) / contabeta
                d = contaAlfa * contabeta * (mediaBeta - mediaAlfa) * (mediaBeta - mediaAlfa)
                If d > fmin Then
                    fmin = d
                    indiceMax = i
                End If
            End If
        Next
        ' Adding 0.5 places the threshold between two integer levels. For example, a best split at
        ' 100 gives 100.5, so 100 counts as dark and 101 as bright.
        Return indiceMax + 0.5
    End Function

    ''' <summary>
    ''' Runs five passes. Each pass fits the line to the points currently in use, then reselects
    ''' every point whose residual is within the bound, so a point dropped earlier can come back. A
    ''' final fit follows, and Scarto is the root mean square residual of the points in use.
    ''' </summary>
    Private Sub InterpolaRettaBordo(Lettura As LetturaBordo)
        ' interpola retta togliendo i punti troppo distanti
        Dim iterazione As Integer = 1
        Do
            CalcolaRettaBordo(Lettura)
            ' calcolo gli scarti solo per i punti usati
            Dim scarti As New List(Of Double)
            For j = 0 To Lettura.Lungo.Count - 1
                If Lettura.Usato(j) Then scarti.Add(Math.Abs(Lettura.Attraverso(j) - (Lettura.Quota + Lettura.Pendenza * Lettura.Lungo(j))))
            Next
            ' distanza massima giustificata (SIGMA * scarto atteso * 1.5)
            Dim distMax As Double = Math.Max(0.5, 4.4478 * Mediana(scarti))
            ' considero usati i punti entro la distMax
            For j = 0 To Lettura.Lungo.Count - 1
                ' For example, a median residual of 0.3 gives a bound of 1.334 pixels, while a
                ' median of 0.1 would give 0.445, so the 0.5 floor applies.
                If Math.Abs(Lettura.Attraverso(j) - (Lettura.Quota + Lettura.Pendenza * Lettura.Lungo(j))) <= distMax Then
                    Lettura.Usato(j) = True
                Else
                    Lettura.Usato(j) = False
                End If
            Next
            ' The counter starts at 1 and the loop stops once it exceeds 5, so there are exactly
            ' five passes.
            iterazione += 1
        Loop Until iterazione > 5
        CalcolaRettaBordo(Lettura)
        ' calcolo scarti
        Dim sommaScarti As Double = 0
        Lettura.PuntiUsati = 0
        For j = 0 To Lettura.Lungo.Count - 1
            If Lettura.Usato(j) Then
                Dim scarto As Double = Lettura.Attraverso(j) - (Lettura.Quota + Lettura.Pendenza * Lettura.Lungo(j))
                sommaScarti += scarto * scarto
                Lettura.PuntiUsati += 1
            End If
        Next
        If Lettura.PuntiUsati > 0 Then
            ' Scarto stays at 0 when no point is in use; the PuntiUsati check in the caller
            ' rejects that case anyway.
            Lettura.Scarto = Math.Sqrt(sommaScarti / Lettura.PuntiUsati)
        End If
    End Sub

    ''' <summary>
    ''' A least-squares fit of Attraverso on Lungo over the points in use. For example, the points
    ''' (0,10), (1,11) and (2,12) give means 1 and 11, sums 2 and 2, so Pendenza is 1 and Quota is
    ''' 10.
    ''' </summary>
    Private Sub CalcolaRettaBordo(Lettura As LetturaBordo)
        ' calcolo punti medi
        Dim somma As Integer = 0
        Dim lungoMedio As Double = 0
        Dim attraversoMedio As Double = 0
        For i = 0 To Lettura.Lungo.Count - 1
            If Lettura.Usato(i) Then
                somma += 1
                lungoMedio += Lettura.Lungo(i)
                attraversoMedio += Lettura.Attraverso(i)
            End If
        Next
        ' With fewer than two points in use, or with all of them on one profile, the previous
        ' Quota and Pendenza are kept; initially they are 0.
        If somma < 2 Then Exit Sub
        lungoMedio = lungoMedio / somma
        attraversoMedio = attraversoMedio / somma
        ' verifico differenziale varianze
        Dim sommaQuadratoLungo As Double = 0
        Dim sommaProdottoMisto As Double = 0
        For i = 0 To Lettura.Lungo.Count - 1
            If Lettura.Usato(i) Then
                sommaQuadratoLungo += (Lettura.Lungo(i) - lungoMedio) * (Lettura.Lungo(i) - lungoMedio)
                sommaProdottoMisto += (Lettura.Lungo(i) - lungoMedio) * (Lettura.Attraverso(i) - attraversoMedio)
            End If
        Next
        If sommaQuadratoLungo = 0 Then Exit Sub
        Lettura.Pendenza = sommaProdottoMisto / sommaQuadratoLungo
        Lettura.Quota = attraversoMedio - Lettura.Pendenza * lungoMedio
    End Sub

    ''' <summary>
    ''' Sorts the passed list in place and returns the element at index Count \ 2, which is the
    ''' upper middle for even counts: for 4 values it is the third smallest. An empty list gives 0.
    ''' </summary>
    Private Function Mediana(Valori As List(Of Double)) As Double
        If Valori.Count = 0 Then Return 0
        Valori.Sort()
        Return Valori(Valori.Count \ 2)
    End Function

    ''' <summary>
    ''' Fraction of the distance from the dark level to the bright level where the refined threshold
    ''' sits. For example, levels 60 and 200 give 60 + 0.3 × 140 = 102.
    ''' </summary>
    Const SOGLIA_BORDO As Double = 0.3
    Const CONTRASTO_MINIMO_BORDO As Double = 50
    Const SCARTO_MASSIMO_BORDO As Double = 2
    ''' <summary>
    ''' 1048576 bytes; Bordo.log is copied and emptied once it grows past this size.
    ''' </summary>
    Const DIMENSIONE_MASSIMA_LOG_BORDO As Long = 1048576 ' 1 Mb

    ''' <summary>
    ''' Writes Bordo.png with the snapshot, every crossing found, the fitted edge, the returned
    ''' point and a text summary. This happens for failed readings too, so the reason can be
    ''' inspected. Drawing or saving errors are swallowed so they never affect the returned point.
    ''' </summary>
    Private Sub SalvaControlloBordo(Foto As Bitmap, Quale As String, Lettura As LetturaBordo, PuntoBordo As Point)
        Try
            Using tmp As New Drawing.Bitmap(Foto.Width, Foto.Height, PixelFormat.Format24bppRgb)
                Using grafica As Drawing.Graphics = Drawing.Graphics.FromImage(tmp)
                    grafica.DrawImage(Foto, 0, 0, Foto.Width, Foto.Height)
                    ' disegna i punti trovati        
                    For p = 0 To Lettura.Lungo.Count - 1
                        Dim puntoDisegno As Point = PuntoFoto(Quale, Lettura.Lungo(p), Lettura.Attraverso(p), Foto.Width)
                        If Lettura.Usato(p) Then ' piccolo punto verde
                            ' Green dots are the points the fit used, and red 3-pixel squares are
                            ' the points rejected as outliers.
                            grafica.FillRectangle(Brushes.Lime, CSng(puntoDisegno.X - 0.5), CSng(puntoDisegno.Y - 0.5), CSng(1), CSng(1))
                        Else             ' quadratino rosso
                            grafica.FillRectangle(Brushes.Red, CSng(puntoDisegno.X - 1.5), CSng(puntoDisegno.Y - 1.5), CSng(3), CSng(3))
                        End If
                    Next
                    If Lettura.Trovato Then
                        ' disegno il bordo con una riga gialla semitrasparente
                        Dim puntoSX As Point = PuntoFoto(Quale, 0, Lettura.Quota, Foto.Width)
                        Dim puntoDX As Point = PuntoFoto(Quale, Lettura.NumeroProfili - 1, Lettura.Quota + Lettura.Pendenza * (Lettura.NumeroProfili - 1), Foto.Width)
                        Using penna As New Drawing.Pen(Drawing.Color.FromArgb(90, Drawing.Color.Yellow), CSng(1))
                            grafica.DrawLine(penna, CSng(puntoSX.X), CSng(puntoSX.Y), CSng(puntoDX.X), CSng(puntoDX.Y))
                        End Using
                        ' disegno il punto come X ciano
                        Dim x As Single = CSng(PuntoBordo.X)
                        Dim y As Single = CSng(PuntoBordo.Y)
                        Using penna As New Drawing.Pen(Drawing.Color.Cyan, CSng(1))
                            ' The four strokes form an X with a 4-pixel gap around the point, so
                            ' the marked pixel itself stays visible.
                            grafica.DrawLine(penna, x - 16, y - 16, x - 4, y - 4)
                            grafica.DrawLine(penna, x + 4, y + 4, x + 16, y + 16)
                            grafica.DrawLine(penna, x - 16, y + 16, x - 4, y + 4)
                            grafica.DrawLine(penna, x + 4, y - 4, x + 16, y - 16)
                        End Using
                    End If
                    ' scrivo testo informativo in alto a sinistra
                    Dim quale2 As String = "colonne"
                    If Quale <> "BOTTOM" Then quale2 = "righe"
                    Dim s As String = "Lettura bordo " & Quale & " (sotto-pixel)   " & DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & vbNewLine
                    If Lettura.Trovato Then
                        s &= "Punto: x " & PuntoBordo.X.ToString("0.00") & "  y " & PuntoBordo.Y.ToString("0.00") &
                            "   inclinazione rispetto al lato della foto " & (Math.Atan(Lettura.Pendenza) * 180 / Math.PI).ToString("0.000") & " gradi" & vbNewLine
                    Else
                        s &= "BORDO NON TROVATO: " & Lettura.Motivo & vbNewLine
                    End If
                    s &= "Luminosità: cartone " & Lettura.LivelloCartone.ToString("0") & "  feltro " & Lettura.LivelloFeltro.ToString("0") &
                         "  soglia " & Lettura.Soglia.ToString("0") & vbNewLine &
                         "Punti usati " & Lettura.PuntiUsati.ToString & " su " &
                         Lettura.Lungo.Count.ToString & " trovati (" & quale2 & " " & Lettura.NumeroProfili.ToString & ")   " &
                         "scarto medio dalla retta " & Lettura.Scarto.ToString("0.00") & " pixel"
                    Using Font As New Font("Arial", 10)
                        Dim dims As SizeF = grafica.MeasureString(s, Font)
                        grafica.FillRectangle(Brushes.Black, 4, 4, dims.Width + 4, dims.Height + 4)
                        grafica.DrawString(s, Font, Brushes.Yellow, 6, 6)
                    End Using
                End Using
                ' Each reading overwrites the same file, so only the latest check image is kept.
                tmp.Save(_DirectoryPath & "\cam\Bordo.png", ImageFormat.Png)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Appends one semicolon-separated line per reading, but only when Bordo.log already exists, so
    ''' creating the file turns logging on. The line also holds the result of the blob method and
    ''' its distance from the fitted line. Any failure is swallowed.
    ''' </summary>
    Private Sub ScriviLogBordo(Foto As Bitmap, Quale As String, Lettura As LetturaBordo, PuntoBordo As Point)
        Dim pathLogBordo As String = _DirectoryPath & "\cam\Bordo.log"
        Try

            If Not IO.File.Exists(pathLogBordo) Then Exit Sub
            ' svuoto il log se supera 1 Mb, conservandone una copia
            If New IO.FileInfo(pathLogBordo).Length > DIMENSIONE_MASSIMA_LOG_BORDO Then
                System.IO.File.Copy(pathLogBordo, _DirectoryPath & "\cam\Bordo_precedente.log", True)
                IO.File.WriteAllText(pathLogBordo, "")
            End If
            ' scrivo l'intestazione se il log è vuoto
            If New IO.FileInfo(pathLogBordo).Length <= 3 Then
                ' The header is written when the file is at most 3 bytes long, that is empty or
                ' holding only a UTF-8 byte order mark, and it is written with a byte order mark.
                IO.File.WriteAllText(pathLogBordo,
                    "Data e ora;Lato;Trovato;X (pixel);Y (pixel);Inclinazione nella foto (gradi);Luminosità cartone;Luminosità feltro;Soglia;Punti trovati;Punti usati;Righe o colonne;Scarto medio dalla retta (pixel);X metodo precedente (pixel);Y metodo precedente (pixel);Metodo precedente: distanza dalla retta (pixel, + verso il feltro);Motivo" & vbNewLine,
                    New System.Text.UTF8Encoding(True))
            End If
            Dim trovato As String = "NO", x As String = "", y As String = "", inclinazione As String = ""
            If Lettura.Trovato Then
                trovato = "SI"
                x = PuntoBordo.X.ToString("0.000")
                y = PuntoBordo.Y.ToString("0.000")
                inclinazione = (Math.Atan(Lettura.Pendenza) * 180 / Math.PI).ToString("0.0000")
            End If
            ' scrivo anche la posizione ricavata col metodo precedente e la distanza fra i due (rispetto al metodo precedente positive verso il feltro)
            Dim xMetPre As String = "", yMetPre As String = "", distanzaMetPre As String = ""
            ' The blob method can set AngoloFoglio and KAngolo, so their values are saved here and
            ' restored in Finally even if it throws.
            Dim AngoloFoglioPrecedente As Double = AngoloFoglio
            Dim KAngoloPrecedente As Double = KAngolo
            Try
                Try
                    ' la lettura coi sottopixel conserva questi valori, la lettura col metodo precedente no, per cui recupero e ripristino i valori originali
                    Dim punto As Point = PuntoBordoMetodoPrecedente(Foto, Quale)

                    xMetPre = punto.X.ToString("0.000")
                    yMetPre = punto.Y.ToString("0.000")
                    ' A distance is computed only if the subpixel reading succeeded and the blob
                    ' method did not return its (-100,-100) failure point.
                    If Lettura.Trovato And (punto.X >= 0 Or punto.Y >= 0) Then
                        distanzaMetPre = DistanzaDallaRettaBordo(Quale, Lettura, punto, Foto.Width).ToString("0.000")
                    End If
                Catch ex As Exception
                    xMetPre = "errore"
                End Try
            Finally
                AngoloFoglio = AngoloFoglioPrecedente
                KAngolo = KAngoloPrecedente
            End Try
            Dim riga As String = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & ";" & Quale & ";" & trovato & ";" &
                                  x & ";" & y & ";" & inclinazione & ";" & Lettura.LivelloCartone.ToString("0") & ";" & Lettura.LivelloFeltro.ToString("0") & ";" &
                                  Lettura.Soglia.ToString("0.0") & ";" & Lettura.Lungo.Count.ToString & ";" & Lettura.PuntiUsati.ToString & ";" & Lettura.NumeroProfili.ToString & ";" &
                                  Lettura.Scarto.ToString("0.000") & ";" & xMetPre & ";" & yMetPre & ";" & distanzaMetPre & ";" & Lettura.Motivo
            IO.File.AppendAllText(pathLogBordo, riga & vbNewLine)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Works on a 24-bit clone so that the colour filter in FindMidPoint does not alter Foto. With
    ''' "N" the clone is inverted first, matching the inversion done by the blob path of
    ''' ParseBitmapBordo.
    ''' </summary>
    Private Function PuntoBordoMetodoPrecedente(Foto As Bitmap, Quale As String) As Point
        Using underData As System.Drawing.Bitmap = Foto.Clone(New Rectangle(0, 0, Foto.Width, Foto.Height), PixelFormat.Format24bppRgb)
            If Me._ReversedColor = "N" Then
                Using reversed As System.Drawing.Bitmap = DirectCast(Me.InvertImage(underData), System.Drawing.Bitmap)
                    Return Me.FindMidPoint(reversed, Quale)
                End Using
            Else
                Return Me.FindMidPoint(underData, Quale)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Maps an image point back to profile coordinates and returns its signed distance along the
    ''' profile from the fitted line; positive means further along the profile. For example, for
    ''' BOTTOM with Quota 50 and Pendenza 0, the point (200, 53.5) gives 3.5.
    ''' </summary>
    Private Function DistanzaDallaRettaBordo(Quale As String, Lettura As LetturaBordo, Punto As Point, LarghezzaFoto As Integer) As Double
        ' riporta il punto (dalla foto non ruotata) alla forma della lettura coi sottopixel (coordinante delle synch line e distanza dalla sinch line di riferimento)
        Dim lungo, attraverso As Double
        If Quale = "BOTTOM" Then
            lungo = Punto.X
            attraverso = Punto.Y
        ElseIf Quale = "SX" Then
            lungo = Punto.Y
            attraverso = LarghezzaFoto - 1 - Punto.X
        Else
            lungo = Punto.Y
            attraverso = Punto.X
        End If
        Return attraverso - (Lettura.Quota + Lettura.Pendenza * lungo)
    End Function

    ''' <summary>
    ''' Returns the midpoint of the two corners of the first four-cornered convex blob that lie away
    ''' from the chosen frame side, or (-100,-100). The blob must have one corner within 10 pixels
    ''' of the expected image corner and must not fill the whole frame. The filter alters the bitmap
    ''' in place.
    ''' </summary>
    Private Function FindMidPoint(bitmap As System.Drawing.Bitmap, Quale As String) As Point
        ' Usa i filtri aforge per cercare un'immagine rossa e poi verifica se è un rettangolo
        ' da cui calccola Orizz e Vert

        ' TROVA L'OGGETTO ROSSO NELL'IMMAGINE
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim CornerPoints As New List(Of IntPoint)

        ' Lock the bitmap's data
        Dim bitmapData As BitmapData = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.[ReadWrite], bitmap.PixelFormat)

        ' Step 1 - Turn background to black
        Dim colorFilter As New AForge.Imaging.Filters.ColorFiltering()
        ' Pixels whose three channels all lie in 0..170 are filled, leaving the brighter pixels as
        ' blobs.
        colorFilter.Red = New IntRange(0, 170)
        colorFilter.Green = New IntRange(0, 170)
        colorFilter.Blue = New IntRange(0, 170)
        colorFilter.FillOutsideRange = False
        colorFilter.ApplyInPlace(bitmapData)
        ' Step 2 - Locating objects
        Dim blobCounter As New AForge.Imaging.BlobCounter()
        blobCounter.FilterBlobs = True
        blobCounter.MinHeight = 5
        blobCounter.MinWidth = 5

        blobCounter.ProcessImage(bitmapData)
        Dim blobs As AForge.Imaging.Blob() = blobCounter.GetObjectsInformation()

        ' Unlock the bitmap's data
        bitmap.UnlockBits(bitmapData)

        ' Step 3 - Check for shapes
        Dim shapeChecker As New SimpleShapeChecker()

        For i As Integer = 0 To blobs.Length - 1
            Dim blobCntList As List(Of IntPoint) = blobCounter.GetBlobsEdgePoints(blobs(i))

            ' IsConvexPolygon returns the corner list used below, and blobs without exactly four
            ' corners are skipped.
            If shapeChecker.IsConvexPolygon(blobCntList, CornerPoints) AndAlso CornerPoints.Count = 4 Then
                ' isOnBH stays True only when every corner is within 10 pixels of both a vertical
                ' and a horizontal image border, that is when the blob covers the whole frame;
                ' such blobs are rejected.
                Dim isOnBH As Boolean = True
                For Each punto In CornerPoints
                    If punto.X > 10 And punto.X < bitmap.Width - 10 Then
                        isOnBH = False
                        Exit For
                    End If
                    If punto.Y > 10 And punto.Y < bitmap.Height - 10 Then
                        isOnBH = False
                        Exit For
                    End If
                Next
                Select Case Quale
                    Case "SX"
                        ' The corner nearest the top-left must lie within 10 pixels of it. It and
                        ' then the corner nearest the bottom-left are removed, so the two
                        ' remaining corners form the side facing away from the left border.
                        CornerPoints.Sort(Function(p1, p2) Math.Sqrt(p1.X ^ 2 + p1.Y ^ 2).CompareTo(Math.Sqrt(p2.X ^ 2 + p2.Y ^ 2)))
                        If CornerPoints(0).X < 10 And CornerPoints(0).Y < 10 And Not isOnBH Then
                            CornerPoints.RemoveAt(0)
                            CornerPoints.Sort(Function(p1, p2) (Math.Sqrt(p1.X ^ 2 + (p1.Y - bitmap.Height) ^ 2)).CompareTo(Math.Sqrt((p2.X) ^ 2 + (p2.Y - bitmap.Height) ^ 2)))
                            CornerPoints.RemoveAt(0)
                            ' The first left-edge reading fixes the sheet angle from the two
                            ' remaining corners, folded like in ParseBitmapBordoSottoPixel.
                            If AngoloFoglio = -1000 Then
                                KAngolo = -1
                                AngoloFoglio = FunzioniAccessorie._AngleBetween(New Point(CornerPoints(0).X, CornerPoints(0).Y), New Point(CornerPoints(1).X, CornerPoints(1).Y))
                                If AngoloFoglio > 90 Then
                                    AngoloFoglio = 180 - AngoloFoglio
                                    KAngolo = 1
                                End If
                            End If
                            ' For example, the remaining corners (310,5) and (300,470) give (305,
                            ' 237.5).
                            Return New Point((CornerPoints(0).X + CornerPoints(1).X) / 2, (CornerPoints(0).Y + CornerPoints(1).Y) / 2)
                        End If
                    Case "BOTTOM"
                        Dim OriginalCornerPoints As New List(Of IntPoint)
                        OriginalCornerPoints.InsertRange(0, CornerPoints)

                        CornerPoints.Sort(Function(p1, p2) Math.Sqrt(p1.X ^ 2 + (p1.Y - bitmap.Height) ^ 2).CompareTo(Math.Sqrt(p2.X ^ 2 + (p2.Y - bitmap.Height) ^ 2)))

                        ' The same scheme anchored at the bottom border: the corners nearest the
                        ' bottom-left and then the bottom-right are removed.
                        If CornerPoints(0).X < 10 And bitmap.Height - CornerPoints(0).Y < 10 And Not isOnBH Then
                            CornerPoints.RemoveAt(0)
                            CornerPoints.Sort(Function(p1, p2) (Math.Sqrt((p1.X - bitmap.Width) ^ 2 + (p1.Y - bitmap.Height) ^ 2)).CompareTo(Math.Sqrt((p2.X - bitmap.Width) ^ 2 + (p2.Y - bitmap.Height) ^ 2)))
                            CornerPoints.RemoveAt(0)
                            Return New Point((CornerPoints(0).X + CornerPoints(1).X) / 2, (CornerPoints(0).Y + CornerPoints(1).Y) / 2)
                        End If
                    Case "DX"
                        CornerPoints.Sort(Function(p1, p2) Math.Sqrt((p1.X - bitmap.Width) ^ 2 + (p1.Y - bitmap.Height) ^ 2).CompareTo(Math.Sqrt((p2.X - bitmap.Width) ^ 2 + (p2.Y - bitmap.Height) ^ 2)))
                        ' For the right side, the corners nearest the bottom-right and then the
                        ' top-right are removed.
                        If ((bitmap.Width - CornerPoints(0).X < 10 And bitmap.Height - CornerPoints(0).Y < 10) And Not isOnBH) Then
                            CornerPoints.RemoveAt(0)
                            CornerPoints.Sort(Function(p1, p2) (Math.Sqrt((p1.X - bitmap.Width) ^ 2 + p1.Y ^ 2)).CompareTo(Math.Sqrt((p2.X - bitmap.Width) ^ 2 + p2.Y ^ 2)))
                            CornerPoints.RemoveAt(0)
                            Return New Point((CornerPoints(0).X + CornerPoints(1).X) / 2, (CornerPoints(0).Y + CornerPoints(1).Y) / 2)
                        End If
                End Select
            End If
        Next

        ' Reached when no blob met the conditions for the requested side, or when Quale is not one
        ' of the three handled values.
        Return New Point(-100, -100)

    End Function


#End Region


    ''' <summary>
    ''' Adds the converted camera offset and the machine position to the mark's pixel offset from
    ''' the image centre, scaled to units. Y is added because ParseBitmap has already flipped it
    ''' upward. For example, at 0.1 per pixel and 640 × 480, the mark (400,300) adds 8 to X and 6 to
    ''' Y.
    ''' </summary>
    Function RealPosition(ByVal posmacchina As System.Windows.Point, ByVal poscrocino As System.Windows.Point) As System.Windows.Point ' converte il punto letto dalla telecamera (single size) in posizione macchina con offset rispetto al mandrino
        Return New Point(FunzioniAccessorie._ConvertUM("mm", _UM, _MachineOffsetCamera.X) + posmacchina.X + (FromPixelToUM(CInt(poscrocino.X)) - FromPixelToUM(CInt(_RisoluzioneBMP.Width / 2))), FunzioniAccessorie._ConvertUM("mm", _UM, _MachineOffsetCamera.Y) + posmacchina.Y + FromPixelToUM(CInt(poscrocino.Y)) - FromPixelToUM(CInt(_RisoluzioneBMP.Height / 2)))

    End Function

    ''' <summary>
    ''' Like RealPosition, but the edge point still has Y pointing down, so its scaled Y is
    ''' subtracted and the half height added. For example, at 0.1 per pixel and 640 × 480, the point
    ''' (400,100) adds 8 to X and 14 to Y.
    ''' </summary>
    Function RealPositionBorders(ByVal posmacchina As System.Windows.Point, ByVal posbordo As System.Windows.Point) As System.Windows.Point ' converte il punto letto dalla telecamera (single size) in posizione macchina con offset rispetto al mandrino
        Return New Point(FunzioniAccessorie._ConvertUM("mm", _UM, _MachineOffsetCamera.X) + posmacchina.X + (FromPixelToUM(CInt(posbordo.X)) - FromPixelToUM(CInt(_RisoluzioneBMP.Width / 2))), FunzioniAccessorie._ConvertUM("mm", _UM, _MachineOffsetCamera.Y) + posmacchina.Y - FromPixelToUM(CInt(posbordo.Y)) + FromPixelToUM(CInt(_RisoluzioneBMP.Height / 2)))
    End Function


End Class
