' Locates registration marks (circles or squares) and sheet-edge features in a camera snapshot
' saved as cam\click.bmp, and turns their pixel positions into machine coordinates. ParseBitmap
' and ParseBitmapBordo load the snapshot and invert it when _ReversedColor is "N". They pass the
' bitmap to FindCircle, FindSquare or FindMidPoint, which threshold it with AForge ColorFiltering,
' collect blobs with BlobCounter and test their shapes with SimpleShapeChecker. Every
' pixel-to-length conversion scales by the framed width over the pixel width. RealPosition and
' RealPositionBorders add that offset to the machine position and camera offset. Angle results are
' left in the public properties, with -1000 meaning no usable angle.
Imports AForge
Imports AForge.Imaging
Imports AForge.Math.Geometry
Imports AForge.Imaging.Filters
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports System.Windows.Threading

Imports System.IO

Public Class OCBitmapParser
    ''' <summary>
    ''' Upper limit for each RGB channel: at or below it a channel counts as dark in AbbastanzaNero,
    ''' and above it the pixel counts as light in AbbastanzaBianco.
    ''' </summary>
    Private _sogliaNero As Integer
    ''' <summary>
    ''' Largest allowed difference between any two channels for a dark pixel to count as black
    ''' rather than as a dark tint.
    ''' </summary>
    Private _scartonero As Integer
    ''' <summary>
    ''' When "N", ParseBitmap repaints every pixel itself and the shape finders use the narrower
    ''' 0..64 filter range; any other value skips the repaint and uses 0..140.
    ''' </summary>
    Private _FastDetection As String
    ''' <summary>
    ''' When "N", the non-fast paths invert the snapshot before detection and the fast path marks
    ''' dark pixels; otherwise the fast path marks light pixels and no inversion happens.
    ''' </summary>
    Private _ReversedColor As String
    Private _PixelTolleranzaRiconoscimentoQuadrato As Integer
    Private _PixelTolleranzaRiconoscimentoCerchio As Integer
    ''' <summary>
    ''' "C" selects circle marks in ParseBitmap; any other value selects square marks.
    ''' </summary>
    Private _TipoCrocino As String
    ''' <summary>
    ''' Expected pixel size of the snapshot: Height is used to flip Y so the origin sits at the
    ''' bottom left, and Width sets the pixel scale.
    ''' </summary>
    Private _RisoluzioneBMP As System.Windows.Size
    Private _DimCrocino As Double
    ''' <summary>
    ''' Size of the framed area in millimetres; together with _RisoluzioneBMP it gives the
    ''' units-per-pixel scale.
    ''' </summary>
    Private _AreaInquadrataMM As System.Windows.Size
    Private _DirectoryPath As String
    Private _UM As String
    ''' <summary>
    ''' Camera offset, passed to _ConvertUM together with "mm" and _UM before being added in
    ''' RealPosition and RealPositionBorders.
    ''' </summary>
    Private _MachineOffsetCamera As System.Windows.Point

    ''' <summary>
    ''' Angle of a square mark, set by ParseBitmap only on the call tagged "1"; -1000 means one side
    ''' was already level.
    ''' </summary>
    Public Property AngoloCrociniQuadrati As Double
    ''' <summary>
    ''' FindMidPoint computes this only while it holds -1000, so a caller sets -1000 to request a
    ''' fresh sheet angle.
    ''' </summary>
    Public Property AngoloFoglio As Double
    ''' <summary>
    ''' Companion of AngoloFoglio: -1 when the raw angle was kept, 1 when it was folded down from
    ''' above 90 degrees.
    ''' </summary>
    Public Property KAngolo As Double



    ''' <summary>
    ''' Stores the detection settings as given, with no validation; the string flags are later
    ''' compared with exact values such as "N" and "C".
    ''' </summary>
    Public Sub New(ByVal DimCrocino As Double, ByVal TipoCrocino As String, ByVal RisoluzioneBMP As System.Windows.Size, ByVal FastDetection As String, ByVal ReverseColor As String, ByVal Soglianero As Integer, ByVal Scartonero As Integer,
                       ByVal PixelTolleranzaRiconoscimentoQuadrato As Integer, ByVal PixelTolleranzaRiconoscimentoCerchio As Integer, ByVal AreaInquadrataMM As System.Windows.Size,
                       ByVal UM As String, ByVal MachineOffsetCamera As System.Windows.Point)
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
        ' BaseDirectory normally ends with a backslash, and removing the last one lets every path
        ' below be built as _DirectoryPath & "\cam\...".
        _DirectoryPath = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)
    End Sub
    ' questo si usa per fare una sola operazione (es FromUMtoPixel e FromPixelToUM)
    Public Sub New(ByVal ReverseColor As String, ByVal UM As String)
        ' Only the colour flag, the unit and the directory are set; every other field keeps its
        ' default of zero or Nothing.
        _ReversedColor = ReverseColor
        _UM = UM

        _DirectoryPath = AppDomain.CurrentDomain.BaseDirectory.Remove(AppDomain.CurrentDomain.BaseDirectory.LastIndexOf("\"), 1)
    End Sub

    ''' <summary>
    ''' Every channel must be at or below _sogliaNero and each pair of channels within _scartonero,
    ''' so greyish dark pixels pass and tinted ones fail. With thresholds 80 and 20, (70,60,55)
    ''' passes, while (70,30,30) fails on the 40 gap between red and green.
    ''' </summary>
    Private Function AbbastanzaNero(ByVal colore As Color) As Boolean
        Dim diff As Integer
        Dim r As Integer = colore.R
        Dim g As Integer = colore.G
        Dim b As Integer = colore.B
        If (r > _sogliaNero OrElse g > _sogliaNero OrElse b > _sogliaNero) Then Return False
        diff = System.Math.Abs(r - g)
        If diff > _scartonero Then Return False
        diff = System.Math.Abs(r - b)
        If diff > _scartonero Then Return False
        diff = System.Math.Abs(g - b)
        If diff > _scartonero Then Return False
        ' altrimenti e' nero
        Return True
    End Function

    ''' <summary>
    ''' Returns true as soon as any channel exceeds _sogliaNero, with no tint check, so it is not
    ''' the exact opposite of AbbastanzaNero: (70,30,30) is neither black nor white under thresholds
    ''' 80 and 20.
    ''' </summary>
    Private Function AbbastanzaBianco(ByVal colore As Color) As Boolean
        Dim r As Integer = colore.R
        Dim g As Integer = colore.G
        Dim b As Integer = colore.B
        If (r > _sogliaNero OrElse g > _sogliaNero OrElse b > _sogliaNero) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns the four corners of the single square blob whose side is about side pixels, or an
    ''' empty list when none or several match; the filter alters the bitmap in place.
    ''' </summary>
    Private Function FindSquare(ByVal bitmap As Bitmap, ByVal side As Integer) As List(Of IntPoint)
        Dim bmData As BitmapData = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), _
            ImageLockMode.ReadWrite, bitmap.PixelFormat)
        Dim filter As New ColorFiltering()

        If _FastDetection = "N" Then
            filter.Red = New IntRange(0, 64)
            filter.Green = New IntRange(0, 64)
            filter.Blue = New IntRange(0, 64)
        Else
            filter.Red = New IntRange(0, 140)
            filter.Green = New IntRange(0, 140)
            filter.Blue = New IntRange(0, 140)
        End If
        ' With FillOutsideRange False, AForge paints the pixels whose channels all lie inside the
        ' range with the fill colour, black by default, which BlobCounter treats as background, so
        ' only brighter regions remain as blobs.
        filter.FillOutsideRange = False
        filter.ApplyInPlace(bmData)

        ' locate blobs 
        Dim blobCounter As New BlobCounter()
        ' Blobs narrower or shorter than 5 pixels are dropped as noise.
        blobCounter.FilterBlobs = True
        blobCounter.MinHeight = 5
        blobCounter.MinWidth = 5
        blobCounter.ProcessImage(bmData)
        Dim blobs As Blob() = blobCounter.GetObjectsInformation()
        bitmap.UnlockBits(bmData)


        Dim shapeChecker As New SimpleShapeChecker()
        Dim i As Integer = 0, n As Integer = blobs.Length
        Dim cornerPoints As List(Of IntPoint) = New List(Of IntPoint)

        Dim safe As List(Of List(Of IntPoint)) = New List(Of List(Of IntPoint))

        While i < n
            Dim edgePoints As List(Of IntPoint) = blobCounter.GetBlobsEdgePoints(blobs(i))
            Dim circleCenter As New DoublePoint()
            Dim circleRadius As Double
            ' Only blobs that are not circles, are convex polygons and are classed as Square by
            ' AForge get their side measured.
            If Not shapeChecker.IsCircle(edgePoints, circleCenter, circleRadius) Then
                If shapeChecker.IsConvexPolygon(edgePoints, cornerPoints) Then
                    Dim [sub] As PolygonSubType = shapeChecker.CheckPolygonSubType(cornerPoints)
                    If [sub] = PolygonSubType.Square Then
                        ' verifica che la lunghezza dei lati sia quella cercata
                        Dim pt1 As New Windows.Point(cornerPoints(0).X, cornerPoints(0).Y)
                        Dim pt2 As New Windows.Point(cornerPoints(1).X, cornerPoints(1).Y)
                        ' Only the side between the first two corners is compared. With side 40
                        ' and tolerance 3, a measured 42 (diff 2) is accepted and 44 is rejected.
                        Dim diff As Integer = System.Math.Abs(CInt(_Distanza(pt1, pt2)) - side)  ' conto solo il lato superiore
                        If diff <= _PixelTolleranzaRiconoscimentoQuadrato Then safe.Add(cornerPoints)
                    End If
                End If
            End If
            i += 1
        End While
        ' Exactly one match is required, so several matches are treated like none.
        If safe.Count = 1 Then Return safe(0)

        ' The empty list returned here is what ParseBitmap tests with Count = 0.
        cornerPoints.Clear()
        Return cornerPoints
    End Function

    ''' <summary>
    ''' Returns the centre of the single circle whose radius lies within r plus or minus
    ''' _PixelTolleranzaRiconoscimentoCerchio, thresholding the bitmap in place as FindSquare does.
    ''' </summary>
    Private Function FindCircle(ByVal bitmap As Bitmap, ByVal r As Integer) As IntPoint
        Dim bmData As BitmapData = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), _
                ImageLockMode.ReadWrite, bitmap.PixelFormat)
        Dim filter As New ColorFiltering()

        If _FastDetection = "N" Then
            filter.Red = New IntRange(0, 64)
            filter.Green = New IntRange(0, 64)
            filter.Blue = New IntRange(0, 64)
        Else
            filter.Red = New IntRange(0, 140)
            filter.Green = New IntRange(0, 140)
            filter.Blue = New IntRange(0, 140)
        End If

        filter.FillOutsideRange = False
        filter.ApplyInPlace(bmData)

        ' locate blobs 
        Dim blobCounter As New BlobCounter()
        blobCounter.FilterBlobs = True
        blobCounter.MinHeight = 5
        blobCounter.MinWidth = 5
        blobCounter.ProcessImage(bmData)
        Dim blobs As Blob() = blobCounter.GetObjectsInformation()
        bitmap.UnlockBits(bmData)

        ' check for circles 
        Dim safe As List(Of IntPoint) = New List(Of IntPoint)
        Dim shapeChecker As New SimpleShapeChecker()
        Dim i As Integer = 0, n As Integer = blobs.Length

        While (i < n)
            Dim edgePoints As List(Of IntPoint) = blobCounter.GetBlobsEdgePoints(blobs(i))
            Dim circleCenter As New DoublePoint()
            Dim circleRadius As Double
            If shapeChecker.IsCircle(edgePoints, circleCenter, circleRadius) Then
                ' The radius is rounded with CInt before comparing: r 20 with tolerance 2 accepts
                ' 18 to 22, so 22.4 passes and 22.6, rounded to 23, fails.
                If (CInt(circleRadius) >= (r - _PixelTolleranzaRiconoscimentoCerchio) And CInt(circleRadius) <= (r + _PixelTolleranzaRiconoscimentoCerchio)) Then
                    If _FastDetection = "N" Then
                        safe.Add(New IntPoint(CInt(circleCenter.X), CInt(circleCenter.Y)))
                    Else
                        safe.Add(New IntPoint(CInt(circleCenter.X), CInt(circleCenter.Y)))
                    End If
                End If
            End If
            i += 1
        End While
        ' Zero or several matches return Nothing, that is IntPoint(0,0), which ParseBitmap reads
        ' as not found.
        If safe.Count = 1 Then Return safe(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the mark centre in pixels with Y measured from the bottom. A failed licence check,
    ''' no circle or no square ends with Exit Function, which returns the default point (0,0).
    ''' </summary>
    Public Function ParseBitmap(Optional ByVal DbgString As String = "") As Windows.Point
        If _CheckLicence() = False Then Exit Function

        Dim Risultato As Windows.Point

        Dim centro As System.Drawing.Point
        Dim ok As Boolean = True
        Dim colore As Color
        Dim r As Integer
        Dim bmp As Bitmap
        Dim fs As FileStream

        ' Fast path: each pixel becomes red if it qualifies (dark, or light when reversed) and
        ' black otherwise; red survives the 0..64 filter and black becomes background.
        If _FastDetection = "N" Then
            fs = New FileStream(_DirectoryPath & "\cam\click.bmp", FileMode.Open)
            bmp = New Bitmap(fs)
            fs.Flush()
            fs.Close()
            fs = Nothing
            For i = 0 To bmp.Width - 1
                For rr = 0 To bmp.Height - 1
                    colore = bmp.GetPixel(i, rr)
                    If _ReversedColor = "N" Then
                        If (AbbastanzaNero(colore)) Then
                            bmp.SetPixel(i, rr, Color.Red)
                        Else
                            bmp.SetPixel(i, rr, Color.Black)
                        End If
                    Else
                        If (AbbastanzaBianco(colore)) Then
                            bmp.SetPixel(i, rr, Color.Red)
                        Else
                            bmp.SetPixel(i, rr, Color.Black)
                        End If
                    End If
                Next
            Next
        Else
            '******* Find crocino uses AForge 
            If _ReversedColor = "N" Then
                ' Org.bmp keeps the untouched snapshot; the image is loaded from the click-.bmp
                ' copy, and the inverted result is saved over click.bmp.
                System.IO.File.Copy(_DirectoryPath & "\cam\click.bmp", _DirectoryPath & "\cam\Org.bmp", True)
                System.IO.File.Copy(_DirectoryPath & "\cam\click.bmp", _DirectoryPath & "\cam\click-.bmp", True)
                Dim nImg As System.Drawing.Image = System.Drawing.Image.FromFile(_DirectoryPath & "\cam\click-.bmp")
                Dim simg = InvertImage(nImg)
                nImg.Dispose()
                nImg = Nothing
                simg.Save(_DirectoryPath & "\cam\click.bmp")
                simg.Dispose()
                simg = Nothing
                'cambio colori
                fs = New FileStream(_DirectoryPath & "\cam\click.bmp", FileMode.Open)
                bmp = New Bitmap(fs)
                fs.Flush()
                fs.Close()
                fs = Nothing
                ' Reversed.bmp keeps the inverted image and click.bmp is deleted, so every call
                ' through this branch needs a fresh snapshot written first.
                System.IO.File.Copy(_DirectoryPath & "\cam\click.bmp", _DirectoryPath & "\cam\Reversed.bmp", True)
                System.IO.File.Delete(_DirectoryPath & "\cam\click.bmp")
            Else
                fs = New FileStream(_DirectoryPath & "\cam\click.bmp", FileMode.Open)
                bmp = New Bitmap(fs)
                fs.Flush()
                fs.Close()
                fs = Nothing
            End If
        End If

        ' ***********  ESTRAE IL CROCINO DALLA BMP **********
        Dim pxcrocino As Integer
        ' Mark size in pixels: the diameter for a circle, the side for a square.
        pxcrocino = Me.FromUMtoPixel(_DimCrocino)
        ' ****** tipo crocino
        If _TipoCrocino = "C" Then
            ' crocino di tipo cerchio
            Dim posc As IntPoint
            ' The radius is half the pixel size, rounded by CInt to the even integer on .5: 41 px
            ' gives 20, and 43 px gives 22.
            posc = FindCircle(bmp, CInt(pxcrocino / 2))
            bmp.Dispose()
            ' A centre at (0,0) is the not-found value from FindCircle.
            If posc.X = 0 And posc.Y = 0 Then
                Exit Function
            Else
                ' Any non-empty DbgString appends the raw pixel centre to posCrocinoPixel.txt.
                If DbgString > "" Then
                    System.IO.File.AppendAllText(_DirectoryPath & "\posCrocinoPixel.txt", "Crocino " & DbgString & "- X=" & posc.X & "   Y=" & posc.Y & vbNewLine)
                End If
                ' Y is flipped with the configured height, not the bitmap's own, so
                ' _RisoluzioneBMP must match the snapshot.
                Return New Windows.Point(posc.X, _RisoluzioneBMP.Height - posc.Y)
            End If
        Else
            ' crocino di tipo Box
            Dim centroblobs = FindSquare(bmp, pxcrocino)
            bmp.Dispose()
            ' in tutti i punti della lista cambio la Y perchè l'origine della BMP non e' in BassoSinistra
            For i = 0 To centroblobs.Count - 1
                ' With height 480, a corner at image Y 100 becomes Y 380.
                centroblobs(i) = New IntPoint(centroblobs(i).X, CInt(_RisoluzioneBMP.Height - centroblobs(i).Y))
            Next
            ' Sorting by distance from the bottom-left origin puts the nearest corner first and
            ' the farthest last, and for a nearly level square these are diagonal opposites.
            ' Corners (10,10), (50,10), (10,50), (50,50) sort with (10,10) first and (50,50) last,
            ' giving centre (30,30).
            centroblobs.Sort(Function(p1, p2) System.Math.Sqrt(p1.X ^ 2 + p1.Y ^ 2).CompareTo(System.Math.Sqrt(p2.X ^ 2 + p2.Y ^ 2)))
            ' FindSquare returns either four corners or none, so once this check passes, indexes 0
            ' and 3 exist.
            If centroblobs.Count = 0 Then Exit Function
            centro = New System.Drawing.Point(CInt((centroblobs(0).X + centroblobs(3).X) / 2), CInt((centroblobs(0).Y + centroblobs(3).Y) / 2))
            ' The angle is measured only on the call tagged "1"; later marks leave
            ' AngoloCrociniQuadrati unchanged.
            If centroblobs.Count = 4 And DbgString = "1" Then
                ' setto qui l'angolo se crocino box (vale solo per il primo crocino)
                Dim punto2 As Integer = 2
                Dim allineato As Boolean = False
                Dim minimoYprossimo As Double = 100000000
                For i = 1 To 3
                    Dim _tolleranzaallineamento As Integer = _PixelTolleranzaRiconoscimentoQuadrato
                    ' Marks under 10 units use a third of the tolerance, rounded by CInt, so 7
                    ' becomes 2.
                    If _DimCrocino < 10 Then _tolleranzaallineamento = CInt(_tolleranzaallineamento / 3)
                    ' If another corner has nearly the same Y as the nearest corner, a side is
                    ' level and the loop stops. Otherwise the corner with the closest Y is kept as
                    ' the far end of that side.
                    If System.Math.Abs(centroblobs(i).Y - centroblobs(0).Y) <= _tolleranzaallineamento Then
                        allineato = True
                        Exit For
                    Else
                        If System.Math.Abs(centroblobs(0).Y - centroblobs(i).Y) < minimoYprossimo Then
                            minimoYprossimo = System.Math.Abs(centroblobs(0).Y - centroblobs(i).Y)
                            punto2 = i
                        End If
                    End If
                Next
                If allineato = False Then
                    AngoloCrociniQuadrati = _AngleBetween(New System.Windows.Point(centroblobs(0).X, centroblobs(0).Y), New System.Windows.Point(centroblobs(punto2).X, centroblobs(punto2).Y))
                    ' Angles just above 0 are negated and angles just below 360 become 360 minus
                    ' the value, so 5 gives -5 and 355 gives 5; values between 90 and 270 pass
                    ' unchanged.
                    If AngoloCrociniQuadrati > 0 And AngoloCrociniQuadrati <= 90 Then
                        AngoloCrociniQuadrati = -_AngleBetween(New System.Windows.Point(centroblobs(0).X, centroblobs(0).Y), New System.Windows.Point(centroblobs(punto2).X, centroblobs(punto2).Y))
                    ElseIf AngoloCrociniQuadrati > 270 And AngoloCrociniQuadrati <= 360 Then
                        AngoloCrociniQuadrati = 360 - _AngleBetween(New System.Windows.Point(centroblobs(0).X, centroblobs(0).Y), New System.Windows.Point(centroblobs(punto2).X, centroblobs(punto2).Y))
                    End If
                Else
                    ' -1000 marks a level square, with no angle to report.
                    AngoloCrociniQuadrati = -1000
                End If
            End If
            Return New Windows.Point(centro.X, centro.Y)
        End If

    End Function

    Public Function FromPixelToUM(ByVal px As Integer) As Double
        ' Multiplies px by the framed width, passed through _ConvertUM, over the pixel width: with
        ' 64 over 1280 pixels, 100 px gives 5.
        FromPixelToUM = _ConvertUM("mm", _UM, _AreaInquadrataMM.Width) / _RisoluzioneBMP.Width * px
    End Function

    Public Function FromUMtoPixel(ByVal mm As Double) As Integer
        ' Inverse of FromPixelToUM, rounded by CInt: with 1280 pixels over 64, 5 gives 100 px.
        ' Both conversions use only the width, so one scale applies to both axes.
        FromUMtoPixel = CInt(_RisoluzioneBMP.Width / _ConvertUM("mm", _UM, _AreaInquadrataMM.Width) * mm)
    End Function

    Private Sub DoEvents(ByVal dispatch As Dispatcher)
        ' Dispatcher.Invoke at Background priority blocks until work queued at higher priorities
        ' has run, letting pending dispatcher work through; the empty handler only serves as the
        ' queued item.
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
    End Sub
    Private Sub DoEventsHandler()

    End Sub

    ''' <summary>
    ''' Estimates a tilt twice, from the leftmost to the lowest-Y point and from the lowest-Y to the
    ''' rightmost point, each folded as in ParseBitmap. Returns the first with magnitude under 45
    ''' degrees, otherwise -1000; an empty list throws at c(0).
    ''' </summary>
    Private Function CalcolaAngolo(ByVal c As List(Of IntPoint)) As Double
        Dim angolo1 As Double
        Dim angolo2 As Double
        Dim ind0 As Integer
        ' Starting at 10000 means coordinates at or beyond it are never picked, and the index then
        ' stays 0.
        Dim mindistX As Integer = 10000
        Dim MinX As Integer
        Dim ind1 As Integer
        Dim MaxX As Integer
        For i = 0 To c.Count - 1
            If c(i).X < mindistX Then
                ind0 = i
                mindistX = c(i).X
            End If
        Next
        mindistX = 10000
        For i = 0 To c.Count - 1
            If c(i).Y < mindistX Then
                MinX = i
                mindistX = c(i).Y
            End If
        Next
        angolo1 = _AngleBetween(New System.Windows.Point(c(ind0).X, c(ind0).Y), New System.Windows.Point(c(MinX).X, c(MinX).Y))
        If angolo1 > 0 And angolo1 <= 90 Then
            angolo1 = -_AngleBetween(New System.Windows.Point(c(ind0).X, c(ind0).Y), New System.Windows.Point(c(MinX).X, c(MinX).Y))
        ElseIf angolo1 > 270 And angolo1 <= 360 Then
            angolo1 = 360 - _AngleBetween(New System.Windows.Point(c(ind0).X, c(ind0).Y), New System.Windows.Point(c(MinX).X, c(MinX).Y))
        End If

        mindistX = 10000
        For i = 0 To c.Count - 1
            If c(i).Y < mindistX Then
                ind1 = i
                mindistX = c(i).Y
            End If
        Next
        mindistX = -10000
        For i = 0 To c.Count - 1
            If c(i).X > mindistX Then
                MaxX = i
                mindistX = c(i).X
            End If
        Next
        angolo2 = _AngleBetween(New System.Windows.Point(c(ind1).X, c(ind1).Y), New System.Windows.Point(c(MaxX).X, c(MaxX).Y))
        If angolo2 > 0 And angolo2 <= 90 Then
            angolo2 = -_AngleBetween(New System.Windows.Point(c(ind1).X, c(ind1).Y), New System.Windows.Point(c(MaxX).X, c(MaxX).Y))
        ElseIf angolo2 > 270 And angolo2 <= 360 Then
            angolo2 = 360 - _AngleBetween(New System.Windows.Point(c(ind1).X, c(ind1).Y), New System.Windows.Point(c(MaxX).X, c(MaxX).Y))
        End If


        If System.Math.Abs(angolo1) < 45 Then
            Return angolo1
        ElseIf System.Math.Abs(angolo2) < 45 Then
            Return angolo2
        Else
            Return -1000
        End If
    End Function

    ''' <summary>
    ''' Copies the file into a new in-memory bitmap and disposes the source, so the file is
    ''' released; returns Nothing when the file does not exist. Graphics.FromImage throws for
    ''' indexed pixel formats, so such images fail here.
    ''' </summary>
    Public Function SafeImageFromFile(ByVal fn As String) As System.Drawing.Image
        If File.Exists(fn) = True Then
            Dim sourceImage As System.Drawing.Image = System.Drawing.Image.FromFile(fn)
            Dim result As Bitmap = New Bitmap(sourceImage.Width, sourceImage.Height, sourceImage.PixelFormat)
            Using gr As Graphics = Graphics.FromImage(result)
                gr.DrawImage(sourceImage, System.Drawing.Point.Empty)
            End Using
            sourceImage.Dispose()
            Return result
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The matrix maps each channel c, on a 0 to 1 scale, to 1 - c, that is 255 minus the value, so
    ''' 200 becomes 55. SourceCopy makes drawn pixels replace the originals instead of blending. The
    ''' image passed in is itself changed and a clone is returned, so the caller disposes both.
    ''' </summary>
    Private Function InvertImage(ByVal img As System.Drawing.Image) As System.Drawing.Image
        Dim rect = New Rectangle(System.Drawing.Point.Empty, img.Size)
        Using g = Graphics.FromImage(img)
            g.CompositingMode = CompositingMode.SourceCopy
            Dim clrMatrix As ColorMatrix = New ColorMatrix()
            With clrMatrix
                .Matrix00 = -1
                .Matrix11 = -1
                .Matrix22 = -1
                .Matrix40 = 1
                .Matrix41 = 1
                .Matrix42 = 1
            End With
            Using ia As ImageAttributes = New ImageAttributes()
                ia.SetColorMatrix(clrMatrix)
                g.DrawImage(img, rect, 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
            End Using
        End Using
        Return CType(img.Clone(), System.Drawing.Image)
    End Function

    Public Sub test()
        ' Shows whether a debugger is attached.
        MsgBox(System.Diagnostics.Debugger.IsAttached)

    End Sub

    ''' <summary>
    ''' Finds the edge feature named by Quale (SX, BOTTOM or DX), preparing the image as
    ''' ParseBitmap's non-fast path does, and returns its midpoint in image pixels with Y growing
    ''' downward. A failed licence check or no match gives (-100,-100).
    ''' </summary>
    Public Function ParseBitmapBordo(ByVal Quale As String, Optional ByVal DbgString As String = "") As Windows.Point
        If _CheckLicence() = False Then Return New Windows.Point(-100, -100)
        Dim FindOK As Boolean
        Dim bmp As Bitmap
        Dim fs As FileStream

        FindOK = True
        If _ReversedColor = "N" Then
            System.IO.File.Copy(_DirectoryPath & "\cam\click.bmp", _DirectoryPath & "\cam\Org.bmp", True)
            System.IO.File.Copy(_DirectoryPath & "\cam\click.bmp", _DirectoryPath & "\cam\click-.bmp", True)
            Dim nImg As System.Drawing.Image = System.Drawing.Image.FromFile(_DirectoryPath & "\cam\click-.bmp")
            Dim simg = InvertImage(nImg)
            nImg.Dispose()
            nImg = Nothing
            simg.Save(_DirectoryPath & "\cam\click.bmp")
            simg.Dispose()
            simg = Nothing
            'cambio colori
            fs = New FileStream(_DirectoryPath & "\cam\click.bmp", FileMode.Open)
            bmp = New Bitmap(fs)
            fs.Flush()
            fs.Close()
            fs = Nothing
            System.IO.File.Copy(_DirectoryPath & "\cam\click.bmp", _DirectoryPath & "\cam\Reversed.bmp", True)
            System.IO.File.Delete(_DirectoryPath & "\cam\click.bmp")
        Else
            fs = New FileStream(_DirectoryPath & "\cam\click.bmp", FileMode.Open)
            bmp = New Bitmap(fs)
            fs.Flush()
            fs.Close()
            fs = Nothing
        End If


        ' ***********  ESTRAE IL CROCINO DALLA BMP **********

        Dim midpoint As Windows.Point = FindMidPoint(bmp, Quale)
        bmp.Dispose()
        Return midpoint
    End Function


    Private Function FindMidPoint(ByVal bitmap As Bitmap, ByVal Quale As String) As Windows.Point
        Dim bmData As BitmapData = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), _
            ImageLockMode.ReadWrite, bitmap.PixelFormat)
        Dim filter As New ColorFiltering()

        ' A wider range than in FindSquare, so pixels with every channel up to 170 become
        ' background.
        filter.Red = New IntRange(0, 170)
        filter.Green = New IntRange(0, 170)
        filter.Blue = New IntRange(0, 170)

        filter.FillOutsideRange = False
        filter.ApplyInPlace(bmData)

        ' locate blobs
        Dim blobCounter As New BlobCounter()
        blobCounter.FilterBlobs = True
        blobCounter.MinHeight = 5
        blobCounter.MinWidth = 5
        blobCounter.ProcessImage(bmData)
        Dim blobs As Blob() = blobCounter.GetObjectsInformation()
        bitmap.UnlockBits(bmData)

        ' check for rectangles
        Dim shapeChecker As New SimpleShapeChecker()
        Dim i As Integer = 0, n As Integer = blobs.Length
        Dim cornerPoints As List(Of IntPoint) = New List(Of IntPoint)

        While i < n
            Dim edgePoints As List(Of IntPoint) = blobCounter.GetBlobsEdgePoints(blobs(i))
            If shapeChecker.IsConvexPolygon(edgePoints, cornerPoints) Then
                If cornerPoints.Count = 4 Then
                    ' fuoricentro stays True only when every corner lies within 10 px of a left or
                    ' right edge and also of a top or bottom edge, that is in the image's corner
                    ' zones; every case skips such shapes.
                    Dim fuoricentro As Boolean = True
                    For Each x In cornerPoints
                        If x.X > 10 And x.X < bitmap.Width - 10 Then
                            fuoricentro = False
                            Exit For
                        End If
                        If x.Y > 10 And x.Y < bitmap.Height - 10 Then
                            fuoricentro = False
                            Exit For
                        End If

                    Next
                    '< altrimenti se l'oggetto e' troppo al centro identifica dei quadrati falsi
                    Select Case Quale
                        Case "SX"
                            ' SX: the corner nearest the image's top-left must be within 10 px of
                            ' it. After removing it and the corner nearest the bottom-left, the
                            ' two remaining corners form the inner side, whose midpoint is
                            ' returned.
                            cornerPoints.Sort(Function(p1, p2) System.Math.Sqrt(p1.X ^ 2 + p1.Y ^ 2).CompareTo(System.Math.Sqrt(p2.X ^ 2 + p2.Y ^ 2)))
                            If (cornerPoints(0).X < 10) And (cornerPoints(0).Y < 10 And fuoricentro = False) Then
                                cornerPoints.RemoveAt(0)
                                cornerPoints.Sort(Function(p1 As IntPoint, p2 As IntPoint) System.Math.Sqrt(p1.X ^ 2 + (p1.Y - bitmap.Height) ^ 2).CompareTo(System.Math.Sqrt(p2.X ^ 2 + (p2.Y - bitmap.Height) ^ 2)))
                                cornerPoints.RemoveAt(0)
                                ' The sheet angle is computed only while AngoloFoglio is -1000, so
                                ' the first qualifying call sets it. An angle above 90 is folded
                                ' to 180 minus it with KAngolo 1, so 95 becomes 85; 80 stays as it
                                ' is with KAngolo -1.
                                If AngoloFoglio = -1000 Then
                                    KAngolo = -1
                                    AngoloFoglio = _AngleBetween(New System.Windows.Point(cornerPoints(0).X, cornerPoints(0).Y), New System.Windows.Point(cornerPoints(1).X, cornerPoints(1).Y))
                                    'imposto l'angolo con seno positivo
                                    If AngoloFoglio > 90 Then AngoloFoglio = 180 - AngoloFoglio : KAngolo = 1
                                End If
                                Return New Windows.Point((cornerPoints(0).X + cornerPoints(1).X) / 2, (cornerPoints(0).Y + cornerPoints(1).Y) / 2)
                            End If
                        ' BOTTOM: the corner nearest the bottom-left must be within 10 px of it;
                        ' that corner and the one nearest the bottom-right are removed.
                        Case "BOTTOM"
                            Dim corner2 As List(Of IntPoint) = New List(Of IntPoint)
                            corner2.InsertRange(0, cornerPoints)
                            cornerPoints.Sort(Function(p1 As IntPoint, p2 As IntPoint) System.Math.Sqrt(p1.X ^ 2 + (p1.Y - bitmap.Height) ^ 2).CompareTo(System.Math.Sqrt(p2.X ^ 2 + (p2.Y - bitmap.Height) ^ 2)))
                            If cornerPoints(0).X < 10 And (bitmap.Height - cornerPoints(0).Y) < 10 And fuoricentro = False Then
                                cornerPoints.RemoveAt(0)
                                cornerPoints.Sort(Function(p1 As IntPoint, p2 As IntPoint) System.Math.Sqrt((p1.X - bitmap.Width) ^ 2 + (p1.Y - bitmap.Height) ^ 2).CompareTo(System.Math.Sqrt((p2.X - bitmap.Width) ^ 2 + (p2.Y - bitmap.Height) ^ 2)))
                                cornerPoints.RemoveAt(0)
                                Return New Windows.Point((cornerPoints(0).X + cornerPoints(1).X) / 2, (cornerPoints(0).Y + cornerPoints(1).Y) / 2)
                            End If
                        ' DX: the corner nearest the bottom-right must be within 10 px of it; that
                        ' corner and the one nearest the top-right are removed.
                        Case "DX"
                            cornerPoints.Sort(Function(p1 As IntPoint, p2 As IntPoint) System.Math.Sqrt((p1.X - bitmap.Width) ^ 2 + (p1.Y - bitmap.Height) ^ 2).CompareTo(System.Math.Sqrt((p2.X - bitmap.Width) ^ 2 + (p2.Y - bitmap.Height) ^ 2)))
                            If (bitmap.Width - cornerPoints(0).X) < 10 And (bitmap.Height - cornerPoints(0).Y) < 10 And fuoricentro = False Then
                                cornerPoints.RemoveAt(0)
                                cornerPoints.Sort(Function(p1 As IntPoint, p2 As IntPoint) System.Math.Sqrt((p1.X - bitmap.Width) ^ 2 + p1.Y ^ 2).CompareTo(System.Math.Sqrt((p2.X - bitmap.Width) ^ 2 + p2.Y ^ 2)))
                                cornerPoints.RemoveAt(0)
                                Return New Windows.Point((cornerPoints(0).X + cornerPoints(1).X) / 2, (cornerPoints(0).Y + cornerPoints(1).Y) / 2)
                            End If
                    End Select
                End If
            End If
            i += 1
        End While
        ' (-100,-100) is the not-found value, the same one used for a failed licence check.
        Dim centro As New Windows.Point()
        centro.X = -100
        centro.Y = -100
        Return centro
    End Function

    Public Function RealPosition(ByVal posmacchina As System.Windows.Point, ByVal poscrocino As System.Windows.Point) As Windows.Point
        ' Camera offset plus machine position plus the mark's distance from the image centre in
        ' units. At 0.05 per pixel and width 1280, X 740 adds (740 - 640) * 0.05 = 5. Y is added
        ' because ParseBitmap already measures it from the bottom.
        Return New Windows.Point(_ConvertUM("mm", _UM, _MachineOffsetCamera.X) + posmacchina.X + (FromPixelToUM(CInt(poscrocino.X)) - FromPixelToUM(CInt(_RisoluzioneBMP.Width / 2))), _ConvertUM("mm", _UM, _MachineOffsetCamera.Y) + posmacchina.Y + FromPixelToUM(CInt(poscrocino.Y)) - FromPixelToUM(CInt(_RisoluzioneBMP.Height / 2)))
    End Function

    Public Function RealPositionBorders(ByVal posmacchina As System.Windows.Point, ByVal posbordo As System.Windows.Point) As Windows.Point
        ' As RealPosition, but the pixel Y is subtracted because FindMidPoint's Y grows downward.
        ' With height 480 and 0.05 per pixel, a border at Y 140 adds (240 - 140) * 0.05 = 5.
        Return New Windows.Point(_ConvertUM("mm", _UM, _MachineOffsetCamera.X) + posmacchina.X + (FromPixelToUM(CInt(posbordo.X)) - FromPixelToUM(CInt(_RisoluzioneBMP.Width / 2))), _ConvertUM("mm", _UM, _MachineOffsetCamera.Y) + posmacchina.Y - FromPixelToUM(CInt(posbordo.Y)) + FromPixelToUM(CInt(_RisoluzioneBMP.Height / 2)))
    End Function

End Class
