' Shared helpers for a cutting-plotter style program. They validate tool codes, cut types and
' layers against a tool list, convert millimetre figures into the working unit, and turn a
' two-point bulge arc into a list of sampled points. They also include plane-geometry helpers,
' cut-type colour and code mappings, and folder copy and zip routines. ConvertUM loads the shared
' LocalSettings on first use, and Arc2PointsAndBulge calls it to pick its point spacing, so
' settings.xml must be reachable before the first arc is built unless LocalSettings has already
' been assigned.
Imports System.Windows
Imports System.IO.Packaging
Imports System.IO
Namespace VStudioClass
Public Class Utility
    ''' <summary>
    ''' Cached settings shared by every caller; ConvertUM fills it from settings.xml when it is
    ''' still Nothing, so assigning it beforehand skips that file lookup.
    ''' </summary>
    Public Shared LocalSettings As Setting
    Public Shared Function ToolValido(ByVal ToolCode As String, ByVal ListaTool As List(Of Tools)) As Boolean
        ' Only the part before the first dash is matched, so "TPENGOLD-PEN001" is checked as
        ' "TPENGOLD"; a code without a dash is used whole.
        ToolCode = ToolCode.Split("-")(0)
        For Each tool In ListaTool
            If tool.ToolCode = ToolCode Then Return True
        Next
        Return False
    End Function

    Public Shared Function GetAccessoryCodeByToolCode(ByVal ToolCode As String) As String
        ' Returns everything after the first dash, e.g. "TFOLDBROWN-CREAS32.1mm" gives
        ' "CREAS32.1mm"; codes with no dash give an empty string.
        If ToolCode.Contains("-") = False Then Return ""
        Return ToolCode.Substring(ToolCode.IndexOf("-") + 1)
    End Function

    Public Shared Function LavorazioneValida(ByVal TipoLav As Integer) As Boolean
        If Not IsNumeric(TipoLav) Then Return False
        ' The integer is accepted only if it equals the numeric value of a member declared in
        ' EnumClass.TypeOfCut.
        If Not System.Enum.IsDefined(GetType(EnumClass.TypeOfCut), TipoLav) Then Return False
        Return True

    End Function

    Public Shared Function ToolELavCongrui(ByVal ToolCode As String, ByVal TipoLav As Integer, ByVal ListaTool As List(Of Tools)) As Boolean
        ' The accessory suffix is removed as in ToolValido so that the base tool is found in the
        ' list.
        ToolCode = ToolCode.Split("-")(0)
        For Each t In ListaTool
            ' The first tool whose code matches decides the answer; if none matches, the loop ends
            ' and the function returns the Boolean default False.
            If t.ToolCode = ToolCode Then
                If Utility.CanCut(t, CType(TipoLav, EnumClass.TypeOfCut)) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Next
    End Function

    Public Shared Function LayerValido(ByVal Layer As Integer) As Boolean
        If Not IsNumeric(Layer) Then Return False
        ' Accepted layers are 1 through 9 inclusive; zero and negatives are rejected.
        If Layer <= 0 Then Return False
        If Layer > 9 Then Return False
        Return True
    End Function

    Public Shared Function ConvertUM(ByVal UnitToConvert As String, ByVal Value As Double) As Double
        ' Lazy load: under a debugger the file is taken from VirtualApplicationPath three folders
        ' above the application directory, otherwise from the settings folder next to the
        ' executing assembly.
        If LocalSettings Is Nothing Then
            If System.Diagnostics.Debugger.IsAttached Then
                LocalSettings = New Setting(System.IO.Directory.GetParent(System.IO.Directory.GetParent(System.IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName & "\VirtualApplicationPath\settings\settings.xml")
            Else
                LocalSettings = New Setting(GetAppPath() + "\settings\settings.xml")
            End If
        End If
        With LocalSettings
            ' Each case turns the value into millimetres and divides by ConvertFactor, the
            ' millimetres per working unit. The result is rounded through Format with FormatString
            ' and parsed back. With ConvertFactor 25.4, "mm" and 10 give about 0.3937 before
            ' formatting. An unit name not listed reaches the end and returns 0.
            Select Case UnitToConvert.ToLower
                Case "inch"
                    Return CDbl(Format(25.4 / .ConvertFactor * Value, .FormatString))
                Case "mm"
                    Return CDbl(Format(1 / .ConvertFactor * Value, .FormatString))
                Case "cm", "Cm"
                    Return CDbl(Format(10 / .ConvertFactor * Value, .FormatString))
            End Select
        End With
    End Function

    ''' <summary>
    ''' Returns the folder of the executing assembly without a trailing separator.
    ''' </summary>
    Private Shared Function GetAppPath() As String
        Dim Tmp As String
        Dim i As Integer
        Tmp = System.Reflection.Assembly.GetExecutingAssembly.Location
        i = Tmp.Length - 1
        ' Walks backwards from the last character until a backslash or forward slash is found; the
        ' text before it is the folder.
        While Not (Tmp.Substring(i, 1) = "\" Or Tmp.Substring(i, 1) = "/")
            i = i - 1
        End While
        Tmp = Tmp.Substring(0, i)
        Return Tmp
    End Function

    Public Shared Function CanCut(ByVal t As Tools, ByVal cuttype As EnumClass.TypeOfCut) As Boolean
        ' TypesOfCut is a comma-separated list; each entry is compared as text with the numeric
        ' value of cuttype, so entries must be bare numbers like "3" to match.
        If t.TypesOfCut.Split(",").Contains(CInt(cuttype)) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Shared Function FileNameValido(ByVal s As String) As String
        ' Each character not allowed in Windows file names is mapped to a fixed substitute, and
        ' dots too, so "a/b.c" becomes "a_b+c".
        Return s.Replace("\", "#").Replace("/", "_").Replace(":", "2").Replace("*", "x").Replace("?", "^").Replace("""", "'").Replace("<", "[").Replace(">", "]").Replace("|", "!").Replace(".", "+")
    End Function


    Public Shared Function ConvertiToolCode(ByVal tc As String) As String
        Dim s As String() = tc.Split("-")


        ' Only a code split into exactly two parts whose second part is numeric and starts with
        ' "0" is rewritten; anything else is returned unchanged. Such a code with a prefix not
        ' listed here, or a TFOLDBROWN suffix outside 001 to 009, falls through and returns
        ' Nothing.
        If s.Count = 2 AndAlso IsNumeric(s(1)) AndAlso s(1).StartsWith("0") Then
            Select Case s(0)
                Case "TVCYAN"
                    ' The number keeps its leading zeros, so "TVCYAN-001" becomes "TVCYAN-TV001".
                    Return "TVCYAN-TV" + s(1)
                Case "TPENGOLD"
                    Return "TPENGOLD-PEN" + s(1)
                Case "TMARKGOLD"
                    Return "TMARKGOLD-MK" + s(1)
                Case "TPLOTGOLD"
                    Return "TPLOTGOLD-PL" + s(1)
                Case "TEMBVIOLET"
                    ' Suffixes other than 001 to 003 fall back to EMB01, e.g. "TEMBVIOLET-007"
                    ' gives "TEMBVIOLET-EMB01".
                    Select Case s(1)
                        Case "001"
                            Return "TEMBVIOLET-EMB01"
                        Case "002"
                            Return "TEMBVIOLET-EMB02"
                        Case "003"
                            Return "TEMBVIOLET-EMB03"
                        Case Else
                            Return "TEMBVIOLET-EMB01"
                    End Select
                Case "TFOLDBROWN"
                    Select Case s(1)
                        Case "001"
                            Return "TFOLDBROWN-CREAS01"
                        Case "002"
                            Return "TFOLDBROWN-CREAS1.5"
                        Case "003"
                            Return "TFOLDBROWN-CREAS02"
                        Case "004"
                            Return "TFOLDBROWN-CREAS32.PERF_S"
                        Case "005"
                            Return "TFOLDBROWN-CREAS32.PERF_M"
                        Case "006"
                            Return "TFOLDBROWN-CREAS32.1mm"
                        Case "007"
                            Return "TFOLDBROWN-CREAS32.2mm"
                        Case "008"
                            Return "TFOLDBROWN-CREAS32.NOCREST"
                        Case "009"
                            Return "TFOLDBROWN-CREAS32.CUT"
                    End Select

            End Select

        Else
            Return tc

        End If

    End Function


    ''' <summary>
    ''' Polar to Cartesian with the angle in degrees. A negative arrotondamento means no rounding,
    ''' otherwise both coordinates are rounded to that many decimals. Centre (0,0), radius 10 and 90
    ''' degrees give (0,10) when rounded to 4 decimals.
    ''' </summary>
    Public Shared Function getPointAtAngle(ByVal ptCenter As Windows.Point, ByVal dblRadius As Double, ByVal dblAtAngle As Double, Optional ByVal arrotondamento As Integer = -1) As Windows.Point


        Dim x, y As Double


        x = ptCenter.X + dblRadius * Math.Cos(dblAtAngle / 180 * Math.PI)
        y = ptCenter.Y + dblRadius * Math.Sin(dblAtAngle / 180 * Math.PI)
        If arrotondamento >= 0 Then

            x = Math.Round(x, arrotondamento)
            y = Math.Round(y, arrotondamento)

        End If
        Return New Windows.Point(x, y)

    End Function

    ''' <summary>
    ''' trova il punto dell'ellisse di ascissa e ordinata(raggi) given (in coordinate con origine in (0,0)) corrispondente all'angolo rispetto all'originale
    ''' </summary>
    ''' <param name="X">ascissa</param>
    ''' <param name="Y">ordinata</param>
    ''' <param name="angle">angolo</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function EllipsPointAt35(ByVal X As Double, ByVal Y As Double, ByVal angle As Double) As Windows.Point
        Dim radAngle As Double
        Dim dblLato As Double
        Dim p As New Windows.Point
        radAngle = angle * Math.PI / 180
        ' X and Y are full axis lengths, halved to the semi-axes a and b; the polar radius is
        ' a*b/sqrt(a^2-(a^2-b^2)cos^2). With X=20, Y=10 this gives 10 at 0 degrees and 5 at 90
        ' degrees.
        dblLato = (X / 2) * Math.Abs(Y / 2) / (Math.Sqrt((Math.Pow((X / 2), 2)) - ((Math.Pow((X / 2), 2) - Math.Pow(Math.Abs(Y / 2), 2)) * Math.Pow(Math.Cos(radAngle), 2))))
        p.X = dblLato * Math.Cos(radAngle)
        p.Y = dblLato * Math.Sin(radAngle)
        Return p
    End Function

    Public Shared Function Distanza(ByVal p1 As Windows.Point, ByVal p2 As Windows.Point) As Single
        ' Computed in Double but returned as Single, so the result keeps about seven significant
        ' digits.
        Return Math.Sqrt(Math.Pow((p1.X - p2.X), 2) + Math.Pow((p1.Y - p2.Y), 2))
    End Function

    ''' <summary>
    ''' Bulge is the tangent of a quarter of the included angle, and its sign sets the turning
    ''' direction. Example: (0,0) to (10,0) with bulge 1 gives radius 5*(2/2)=5. The centre shift is
    ''' 0, so the centre is (5,0) and the arc is a semicircle. The list is empty when both points
    ''' coincide.
    ''' </summary>
    Public Shared Function Arc2PointsAndBulge(ByVal p1 As Point, ByVal p2 As Point, ByVal Bulge As Double) As List(Of Point)
        Dim center As New Windows.Point()

        Dim OppositeNormalPoint As New Windows.Point()


        Dim DistanzaPunti As Double
        Dim RaggioArco, Sin, Cos, differenzaY, differenzaX As Double

        DistanzaPunti = Utility.Distanza(p1, p2)
        If DistanzaPunti = 0 Then Return New List(Of Point)
        Dim ConstK As Double = DistanzaPunti / 2
        ' Radius from half-chord K and bulge: K*(1+b^2)/|2b|.
        RaggioArco = ConstK * ((1 + (Bulge ^ 2)) / Math.Abs(2 * Bulge))
        Dim deltaSpostamentoCentro As Double
        ' Signed distance from the chord midpoint to the centre along the chord normal; it is zero
        ' for a semicircle (|b|=1).
        deltaSpostamentoCentro = ConstK * ((1 - Bulge ^ 2) / (2 * Bulge))
        differenzaX = p2.X - p1.X
        differenzaY = p2.Y - p1.Y
        Sin = differenzaY / DistanzaPunti
        Cos = differenzaX / DistanzaPunti
        ' Two candidate centres are placed symmetrically on either side of the chord; the checks
        ' below pick one.
        center.X = (-Sin * deltaSpostamentoCentro) + (p1.X + p2.X) / 2
        center.Y = (Cos * deltaSpostamentoCentro) + (p1.Y + p2.Y) / 2
        OppositeNormalPoint.X = (Sin * deltaSpostamentoCentro) + (p1.X + p2.X) / 2
        OppositeNormalPoint.Y = (-Cos * deltaSpostamentoCentro) + (p1.Y + p2.Y) / 2

        Dim v1 As New Windows.Vector(1, 0)

        Dim vDirezioneP1 As New Windows.Vector(-1, 0)
        Dim vDirezioneP2 As New Windows.Vector(2, 0)
        Dim v2 As New Windows.Vector(p1.X - center.X, p1.Y - center.Y)
        Dim v3 As New Windows.Vector(p2.X - center.X, p2.Y - center.Y)
        Dim Start As Double
        Dim Stop_ As Double
        Dim Sweep As Double
        ' AngleBetween returns degrees in (-180,180], normalised here to 0..360; Start is the
        ' direction to p2 and Stop_ to p1 from the first candidate centre.
        Start = Windows.Vector.AngleBetween(v1, v3)
        Stop_ = Windows.Vector.AngleBetween(v1, v2)
        If Start < 0 Then Start += 360
        If Stop_ < 0 Then Stop_ += 360
        Dim PuntoMedioArco As Windows.Point
        ' For a clockwise arc (negative bulge), |bulge| above 1 means a sweep over 180 degrees.
        ' The centre whose measured sweep agrees with that is kept as PuntoMedioArco.
        If Bulge < 0 Then
            If Stop_ > Start Then
                Sweep = Stop_ - Start
            Else
                Sweep = Stop_ + (360 - Start)
            End If
            If Bulge < -1 Then
                If Sweep > 180 Then
                    PuntoMedioArco = New Windows.Point(center.X, center.Y)
                Else
                    PuntoMedioArco = New Windows.Point(OppositeNormalPoint.X, OppositeNormalPoint.Y)
                End If
            Else
                If Sweep > 180 Then
                    PuntoMedioArco = New Windows.Point(OppositeNormalPoint.X, OppositeNormalPoint.Y)
                Else
                    PuntoMedioArco = New Windows.Point(center.X, center.Y)
                End If
            End If
        End If

        ' Same selection for the counterclockwise case, with the sweep measured the other way
        ' round.
        If Bulge > 0 Then
            If Stop_ > Start Then
                Sweep = Start + (360 - Stop_)
            Else
                Sweep = Start - Stop_
            End If
            If Bulge > 1 Then
                If Sweep > 180 Then
                    PuntoMedioArco = New Windows.Point(center.X, center.Y)
                Else
                    PuntoMedioArco = New Windows.Point(OppositeNormalPoint.X, OppositeNormalPoint.Y)
                End If
            Else
                If Sweep > 180 Then
                    PuntoMedioArco = New Windows.Point(OppositeNormalPoint.X, OppositeNormalPoint.Y)
                Else
                    PuntoMedioArco = New Windows.Point(center.X, center.Y)
                End If
            End If
        End If
        Dim Start2 As Double
        Dim Stop2 As Double
        ' Start and end angles are measured again from the chosen centre, and the sweep is
        ' recomputed in the arc's own direction.
        Start2 = Windows.Vector.AngleBetween(v1, New Windows.Vector(p1.X - PuntoMedioArco.X, p1.Y - PuntoMedioArco.Y))
        If Start2 < 0 Then Start2 += 360
        Stop2 = Windows.Vector.AngleBetween(v1, New Windows.Vector(p2.X - PuntoMedioArco.X, p2.Y - PuntoMedioArco.Y))
        If Stop2 < 0 Then Stop2 += 360

        If Bulge < 0 Then
            If Start2 > Stop2 Then
                Sweep = Start2 - Stop2
            Else
                Sweep = Start2 + (360 - Stop2)
            End If
        End If
        If Bulge > 0 Then
            If Start2 > Stop2 Then
                Sweep = Stop2 + (360 - Start2)
            Else
                Sweep = Stop2 - Start2
            End If
        End If
        Dim pList As New List(Of Point)
        Dim Perimetro As Double
        Perimetro = (2 * Math.PI * RaggioArco) * (Sweep / 360) 'perimetro dell'arco
        Dim DistanzaTraPuntiArco As Double ' distanza minima tra i punti dell'arco
        ' Spacing between sampled points grows with arc length. It is 0.5 mm under 5 mm, 1 mm up
        ' to 300, 2 mm up to 500 and 3 mm beyond, each converted to the working unit.
        If Perimetro < Utility.ConvertUM("mm", 5) Then
            DistanzaTraPuntiArco = Utility.ConvertUM("mm", 0.5)
        ElseIf Perimetro >= Utility.ConvertUM("mm", 5) AndAlso Perimetro <= Utility.ConvertUM("mm", 300) Then
            DistanzaTraPuntiArco = Utility.ConvertUM("mm", 1)
        ElseIf Perimetro >= Utility.ConvertUM("mm", 300.000000001) AndAlso Perimetro <= Utility.ConvertUM("mm", 500) Then
            DistanzaTraPuntiArco = Utility.ConvertUM("mm", 2)
        ElseIf Perimetro > Utility.ConvertUM("mm", 500) Then
            DistanzaTraPuntiArco = Utility.ConvertUM("mm", 3)
        Else
            DistanzaTraPuntiArco = Utility.ConvertUM("mm", 1)
        End If
        Dim PuntiSuArco As Integer
        ' è la distanza tra il numero dei punti lungo l'arco
        PuntiSuArco = Int(Perimetro / DistanzaTraPuntiArco) + 1
        ' At least four points are produced, so even a tiny arc yields three segments.
        If PuntiSuArco < 4 Then PuntiSuArco = 4

        Dim delta As Double ' delta è la gradazione che deve avere ogni spostamento sull'arco per rispettare la distanza minima tra punti
        delta = Sweep / (PuntiSuArco - 1)

        ' Negative bulge steps the angle clockwise from Start2.
        If Bulge < 0 Then delta = -delta

        ' All points but the last are stepped from Start2. The last is placed exactly at Stop2 so
        ' rounding in delta cannot leave a gap at p2. Every point is rounded to 4 decimals.
        For i As Integer = 0 To PuntiSuArco - 2
            pList.Add(getPointAtAngle(New Windows.Point(PuntoMedioArco.X, PuntoMedioArco.Y), RaggioArco, Start2 + (delta * (i)), 4))
        Next
        pList.Add(getPointAtAngle(New Windows.Point(PuntoMedioArco.X, PuntoMedioArco.Y), RaggioArco, Stop2, 4))

        Return pList
    End Function

    Public Shared Sub test()
        ' Shows the application's assembly name in a message box.
        MsgBox(My.Application.Info.AssemblyName)
    End Sub
    Public Shared Function pointSubtract(ByVal p1 As Windows.Point, ByVal p2 As Windows.Point) As Windows.Point
        Return New Windows.Point(p1.X - p2.X, p1.Y - p2.Y)
    End Function

    Public Shared Function TypeOfCutTOColor(ByVal ToC As EnumClass.TypeOfCut) As System.Drawing.Color
        Select Case ToC
            ' normalCut and CropMark share black; any cut type not listed is drawn gray.
            Case EnumClass.TypeOfCut.normalCut
                Return System.Drawing.Color.Black
            Case EnumClass.TypeOfCut.ReverseCut
                Return System.Drawing.Color.Brown

            Case EnumClass.TypeOfCut.VGroove
                Return System.Drawing.Color.Orange
            Case EnumClass.TypeOfCut.Decoration
                Return System.Drawing.Color.Blue
            Case EnumClass.TypeOfCut.Creasing
                Return System.Drawing.Color.Red
            Case EnumClass.TypeOfCut.Debossing
                Return System.Drawing.Color.Magenta
            Case EnumClass.TypeOfCut.InnerCut
                Return System.Drawing.Color.Green
            Case EnumClass.TypeOfCut.HalfCut
                Return System.Drawing.Color.FromArgb(255, 226, 235, 15)
            Case EnumClass.TypeOfCut.PerforatingCut
                Return System.Drawing.Color.Indigo
            Case EnumClass.TypeOfCut.VCut
                Return System.Drawing.Color.Cyan
            Case EnumClass.TypeOfCut.OscillatingCut
                Return System.Drawing.Color.Pink
            Case EnumClass.TypeOfCut.BevelCut
                Return System.Drawing.Color.FromArgb(255, 202, 172, 239)
            Case EnumClass.TypeOfCut.KissCut
                Return System.Drawing.Color.FromArgb(255, 180, 180, 180)
            Case EnumClass.TypeOfCut.CropMark
                Return System.Drawing.Color.Black
            Case Else
                Return System.Drawing.Color.Gray

        End Select

    End Function

    Public Shared Function SPCodeToTypeOfCut(ByVal SPCode As Integer) As EnumClass.TypeOfCut
        ' Codes 6 and 9 both map to HalfCut; any code outside 1 to 13 reaches the end and returns
        ' the enum's zero value.
        Select Case SPCode
            Case 1
                Return EnumClass.TypeOfCut.normalCut
            Case 2
                Return EnumClass.TypeOfCut.InnerCut
            Case 3
                Return EnumClass.TypeOfCut.Creasing
            Case 4
                Return EnumClass.TypeOfCut.Decoration
            Case 5
                Return EnumClass.TypeOfCut.PerforatingCut
            Case 6
                Return EnumClass.TypeOfCut.HalfCut
            Case 7
                Return EnumClass.TypeOfCut.BevelCut
            Case 8
                Return EnumClass.TypeOfCut.Debossing
            Case 9
                Return EnumClass.TypeOfCut.HalfCut
            Case 10
                Return EnumClass.TypeOfCut.OscillatingCut
            Case 11
                Return EnumClass.TypeOfCut.VCut
            Case 12
                Return EnumClass.TypeOfCut.KissCut
            Case 13
                Return EnumClass.TypeOfCut.Drop 'Tratteggiata gialla = drop punching
                '13 è la tratteggiata gialla che più rappresenta il drop punching, ma il drop è la lavorazione finale
            Case Else
        End Select

    End Function

    Public Shared Sub ZipCartella(ByVal cartella As String, ByVal zipDest As String)
        ' An existing archive is removed first so the package is always built from scratch.
        If File.Exists(zipDest) Then
            File.Delete(zipDest)
        End If
        ' Part names are paths relative to cartella with forward slashes and a leading slash, so
        ' "C:\a\sub\f.txt" under "C:\a" becomes "/sub/f.txt". cartella must therefore be given
        ' without a trailing separator.
        Dim createPartUri As Func(Of String, String, Uri) =
             Function(basePath As String, filePath As String) New Uri(("/" + filePath.Substring(basePath.Length + 1).Replace("\", "/")), UriKind.Relative)

        ' An Open Packaging Conventions package is a zip archive; the packaging library adds its
        ' own content-types entry next to the files.
        Using package As Package = System.IO.Packaging.Package.Open(zipDest, FileMode.Create)
            For Each fileName As String In Directory.GetFiles(cartella, "*.*", SearchOption.AllDirectories)
                Dim partUri As Uri = createPartUri(cartella, fileName)
                ' Each file becomes a part with an empty content type and maximum compression,
                ' including files in every subfolder.
                Dim packagePart As PackagePart = package.CreatePart(partUri, "", CompressionOption.Maximum)

                Using fileStream As New FileStream(fileName, FileMode.Open, FileAccess.Read), _
                    partStream As Stream = packagePart.GetStream()
                    ' Contents are streamed in 4 KB blocks until Read returns 0, so large files
                    ' are never held in memory whole.
                    Dim bytes As Byte() = New Byte(4095) {}
                    Dim numBytes As Integer = fileStream.Read(bytes, 0, bytes.Length)
                    Do While numBytes > 0
                        partStream.Write(bytes, 0, numBytes)
                        numBytes = fileStream.Read(bytes, 0, bytes.Length)
                    Loop
                End Using
            Next
        End Using
    End Sub

    Public Shared Sub DirectoryCopy(ByVal sourceDirName As String, ByVal destDirName As String, ByVal copySubDirs As Boolean)

        Dim dir As DirectoryInfo = New DirectoryInfo(sourceDirName)

        ' If the source directory does not exist, exit.
        If dir.Exists = False Then
            Exit Sub
        End If

        ' The subfolder list is taken before the destination is created, so a destination made
        ' inside the source is not among the folders copied.
        Dim dirs() As DirectoryInfo = dir.GetDirectories()

        ' If the destination directory does not exist, create it.
        If Not Directory.Exists(destDirName) Then
            Directory.CreateDirectory(destDirName)
        End If
        ' Get the file contents of the directory to copy.
        Dim files() As FileInfo = dir.GetFiles()

        For Each file As FileInfo In files
            ' Create the path to the new location.
            Dim temppath As String = Path.Combine(destDirName, file.Name)

            ' Copy the file.
            file.CopyTo(temppath, True)

        Next file

        ' If copySubDirs is true, copy the subdirectories.
        If copySubDirs Then
            For Each subdir As DirectoryInfo In dirs
                ' Create subdir.
                Dim temppath As String = Path.Combine(destDirName, subdir.Name)

                ' Copy the subdirectories.
                DirectoryCopy(subdir.FullName, temppath, copySubDirs)
            Next subdir
        End If

    End Sub

    Public Shared Function PointsEqual(ByVal p1 As Windows.Point, ByVal p2 As Windows.Point, Optional tol As Double = 0.0001) As Boolean
        ' Each coordinate must differ by strictly less than tol; with the default 0.0001, points
        ' 0.0001 apart on one axis are not equal.
        Return Math.Abs(p1.X - p2.X) < tol AndAlso Math.Abs(p1.Y - p2.Y) < tol
    End Function

    ''' <summary>
    ''' Direction from p1 to p2 in degrees 0 to 360, counted with Y pointing down, so straight down
    ''' in Y is 270 and straight up is 90. Coincident points give 0. Example: p1 (0,0), p2 (1,1)
    ''' gives atan 45 degrees and 360-45 = 315.
    ''' </summary>
    Public Shared Function Direzione(ByVal p1 As Point, ByVal p2 As Point) As Double

        If p2.X = p1.X Then
            If p2.Y > p1.Y Then
                Direzione = 270
            End If
            If p2.Y < p1.Y Then
                Direzione = 90
            End If
        End If

        If p2.Y = p1.Y Then
            If p2.X >= p1.X Then
                Direzione = 0
            End If
            If p2.X < p1.X Then
                Direzione = 180
            End If
        End If

        If p2.X = p1.X And p2.Y = p1.Y Then
            Direzione = 0
        End If
        Dim alfa As Double
        ' The slope angle is needed only when neither coordinate is shared; the axis cases above
        ' already set the result.
        If Not p1.X = p2.X And Not p1.Y = p2.Y Then
            alfa = Math.Atan((p2.Y - p1.Y) / (p2.X - p1.X))
        End If

        'prendo il primo secondo e quarto quadrante
        If p2.Y > p1.Y And p2.X > p1.X Then
            Direzione = 360 - alfa * 180 / Math.PI
        End If
        If p2.Y < p1.Y And p2.X > p1.X Then
            Direzione = -(alfa * 180 / Math.PI)
        End If
        If p2.Y < p1.Y And p2.X < p1.X Then
            ' Atan alone cannot tell opposite quadrants apart; adding 180 places points to the
            ' left. For dy=1, dx=-1, atan is -45 and the result is 225.
            Direzione = 180 - alfa * 180 / Math.PI
        End If
        If p2.Y > p1.Y And p2.X < p1.X Then
            Direzione = 180 - alfa * 180 / Math.PI
        End If

    End Function

    Public Shared Function StessaRettaStessaDirezione(ByVal p1 As Windows.Point, ByVal p2 As Windows.Point, ByVal p3 As Windows.Point) As Boolean
        ' When all three share the same X, the segments lie on one vertical line and only their
        ' directions are compared.
        If p1.X = p2.X And p2.X = p3.X Then
            If Direzione(p1, p2) = Direzione(p2, p3) Then
                Return True
            Else
                Return False
            End If
        End If
        Dim AngoloP1P2 As Double
        ' Slopes are rounded to 4 decimals so near-parallel segments from floating-point
        ' coordinates compare equal.
        AngoloP1P2 = Math.Round((p2.Y - p1.Y) / (p2.X - p1.X), 4)
        Dim AngoloP2P3 As Double
        AngoloP2P3 = Math.Round((p3.Y - p2.Y) / (p3.X - p2.X), 4)
        If AngoloP1P2 = AngoloP2P3 Then
            Dim X As Double
            ' The Y-intercepts of all three points under the shared slope must match. That places
            ' them on one line, and equal directions then rule out a reversal at p2.
            X = Math.Round(p1.Y - AngoloP1P2 * p1.X, 4)
            Dim y As Double
            y = Math.Round(p2.Y - AngoloP1P2 * p2.X, 4)
            Dim z As Double
            z = Math.Round(p3.Y - AngoloP1P2 * p3.X, 4)

            If X = y And y = z Then
                If Direzione(p1, p2) = Direzione(p2, p3) Then Return True
            End If
        End If
        Return False

    End Function

End Class

End Namespace
