' Imports SVG, DXF and CF2 artwork into the editor canvas, and maps stroke colours to cut types
' and tools. OpenSVG replaces the current pass with a file's drawing and sizes the pass from the
' SVG clip rectangle. OpenCliPartSVG adds a file's shapes to the existing pass and centres them.
' Both convert SVG to XAML through SharpVectors, derive a scale factor from the SVG's height and
' viewBox or from a fixed constant, and then hand each top-level drawing to a per-element drawing
' routine. Both record an undo step and then keep UNDO False until the import ends. Colour lookups
' read Pen*.ini lists on every call and fall back to dialogs when no list matches.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Forms
Imports System.Xml
Imports VStudioClass.PagetClass
Imports VStudioClass.SanitizeSVGClass
Imports VStudioClass.EnumClass
Imports VStudioClass.OggettoClass
Imports System.Printing
Imports VStudioClass.My.Resources

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Adds a file's shapes to the current pass without clearing it. With United True, everything
    ''' is drawn into PelementCASVG as one element; with United False, the drawn shapes are grouped
    ''' afterwards. In both cases the new content ends up centred on the pass.
    ''' </summary>
    Private Sub OpenCliPartSVG(ByVal FileToOpen As String, ByVal United As Boolean)
        Dim x As Integer
        DeselectAll()
        ' Clears all eleven entries (0 to 10) of lstUtensiliSVG before the new content is drawn.
        For x = 0 To 10
            lstUtensiliSVG(x) = ""
        Next
        ' The undo step is recorded before the canvas changes. UNDO stays False until the end, and
        ' the early Exit Sub below also sets it back to True.
        UNDO = False
        addStepToUndoRedoList(True)

        Dim SvgSettings = New SharpVectors.Renderers.Wpf.WpfDrawingSettings()
        SvgSettings.IncludeRuntime = False
        ' TextAsGeometry turns SVG text into path outlines, so text reaches the drawing routine as
        ' geometry.
        SvgSettings.TextAsGeometry = True
        SvgSettings.OptimizePath = False

        Dim mySVGtoImport = FileToOpen
        ' DXF and CF2 files are converted into Import.SVG in the application folder. The old
        ' Import.SVG and the semaforo.done marker are deleted first, so a marker left from an
        ' earlier run cannot end the wait early. The extension test is case-insensitive.
        If mySVGtoImport.ToUpper.EndsWith("DXF") Or mySVGtoImport.ToUpper.EndsWith("CF2") Then
            IO.File.Delete(My.Application.Info.DirectoryPath & "\semaforo.done")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\Import.SVG")
            If mySVGtoImport.ToUpper.EndsWith("DXF") Then
                Dxf2Svg(mySVGtoImport, My.Application.Info.DirectoryPath)
            Else
                Cf22Svg(mySVGtoImport, My.Application.Info.DirectoryPath)
            End If
            ' Polls for semaforo.done for up to 15 seconds of DateAndTime.Timer, pumping the
            ' dispatcher with DoEvents so the window keeps responding while the conversion runs.
            Dim waittime As Long = CLng(DateAndTime.Timer)
            While Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\semaforo.done")) And (DateAndTime.Timer - waittime < 15)
                DoEvents(Me.Dispatcher)
            End While
            ' If no marker appears within the limit, the import is abandoned with UNDO restored;
            ' the undo step already recorded stays.
            If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\semaforo.done")) Then UNDO = True : Exit Sub
            ' From here on, the generated SVG is processed exactly like a file that was SVG from
            ' the start.
            mySVGtoImport = My.Application.Info.DirectoryPath & "\Import.SVG"
        End If

        Dim convSvgFile = New SharpVectors.Converters.FileSvgConverter(SvgSettings)
        ' If SharpVectors throws on the raw file, SanitizeSvg is run on it and the conversion is
        ' retried from FixedSVG.svg in the application folder; a second failure propagates.
        ' SVGData below is still read from the unsanitised file.
        Try
            convSvgFile.Convert(mySVGtoImport, PathSettings & "\app.xaml")
        Catch ex As Exception
            SanitizeSvg(mySVGtoImport)
            convSvgFile.Convert(My.Application.Info.DirectoryPath & "\FixedSVG.svg", PathSettings & "\app.xaml")
        End Try

        Dim aFile As String = IO.File.ReadAllText(PathSettings & "\app.xaml")
        ' The loaded root is used late-bound: its Children(0) holds the top-level drawings
        ' iterated below.
        Dim OggettoWPFRoot = XamlReader.Load(XmlReader.Create(New System.IO.StringReader(aFile)))
        Dim WSize As Integer = 100
        Dim FTR As Double = 1
        Dim SVGData As String = IO.File.ReadAllText(mySVGtoImport)
        ' Files whose text contains "adobe" in any letter case skip the header parsing (WSize 1)
        ' and use a fixed factor. All other files (WSize 0) get a factor from the height attribute
        ' and the viewBox, so the initial value 100 is always replaced.
        If Not (SVGData.ToLower.Contains("adobe")) Then
            WSize = 0
            ' InStr is 1-based, so +7 lands just past the opening quote of the first height=. The
            ' text is then cut at the closing quote and its last three characters are dropped,
            ' which are a two-letter unit plus the quote: height="100mm" gives 100.
            Dim HwPos As String = SVGData.Substring(InStr(SVGData, "height=") + 7)

            HwPos = HwPos.Substring(0, InStr(HwPos, """"))
            HwPos = HwPos.Substring(0, HwPos.Length - 3)
            Dim DimensionHInSVG As Double = Val(HwPos.Replace("""", ""))
            ' Same approach on viewBox: cut at its closing quote and keep only the text after the
            ' last space, which is the fourth viewBox number. With viewBox="0 0 200 400" and
            ' height="100mm", FTR = 400 / 100 = 4.
            Dim vbHW As String = SVGData.Substring(InStr(SVGData, "viewBox=") + 8)
            vbHW = vbHW.Substring(0, InStr(vbHW, """") - 1)
            vbHW = vbHW.Substring(InStrRev(vbHW, " "))
            Dim DimensionWvbInSVG As Double = Val(vbHW.Replace("""", ""))
            FTR = DimensionWvbInSVG / DimensionHInSVG
        Else
            WSize = 1
        End If

        ' altroFTR scales viewBox units to the unit named by VSettings.UM. In the example above,
        ' an mm file with MM selected gives 1 / 4 = 0.25, so 400 viewBox units become 100. Inch
        ' and cm use 1/25.4, 25.4, 10 and their relatives, each divided by the same FTR.
        Dim altroFTR As Double = 1
        If WSize = 0 Then
            Dim INITSVGData As String = IO.File.ReadAllText(mySVGtoImport)
            ' Each check looks for the unit followed by a quote anywhere in the file, not only in
            ' height. When several match, the later block overwrites: cm wins over in, which wins
            ' over mm. If none match, or UM is not MM, INCH or CM, altroFTR stays 1.
            If INITSVGData.Contains("mm" & Chr(34)) Then
                If VSettings.UM.ToUpper = "MM" Then altroFTR = 1 / FTR
                If VSettings.UM.ToUpper = "INCH" Then altroFTR = 0.03937007874015748 / FTR
                If VSettings.UM.ToUpper = "CM" Then altroFTR = 0.1 / FTR
            End If
            If INITSVGData.Contains("in" & Chr(34)) Then
                If VSettings.UM.ToUpper = "MM" Then altroFTR = 25.4 / FTR
                If VSettings.UM.ToUpper = "INCH" Then altroFTR = 1 / FTR
                If VSettings.UM.ToUpper = "CM" Then altroFTR = 2.54 / FTR
            End If
            If INITSVGData.Contains("cm" & Chr(34)) Then
                If VSettings.UM.ToUpper = "MM" Then altroFTR = 10 / FTR
                If VSettings.UM.ToUpper = "INCH" Then altroFTR = 0.39370078740157477 / FTR
                If VSettings.UM.ToUpper = "CM" Then altroFTR = 1 / FTR
            End If
        Else
            ' Files mentioning adobe use a constant divided by VSettings.ConvertFactor instead of
            ' the header ratio.
            altroFTR = 0.35277777777777775 / VSettings.ConvertFactor
        End If
        DoEvents(Me.Dispatcher)
        Dim primoFoglio As Object
        NewpelCASVG = True
        ' Each top-level drawing goes to DisegnaCliPartSVG with the same WSize and factor. A False
        ' return skips the remaining drawings, but the placement code below still runs.
        For Each primoFoglio In OggettoWPFRoot.Children(0).children
            DoEvents(Me.Dispatcher)
            If Not DisegnaCliPartSVG(primoFoglio, WSize, altroFTR, United) Then Exit For
        Next
        Dim A As Double
        Dim b As Double
        If United Then
            ' In United mode the accumulated PelementCASVG is drawn once and appended to the pass.
            ' The last canvas child is then centred from its size in real units: pass width 500
            ' and shape width 100 give A = (500 - 100) / 2 = 200.
            PelementCASVG.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
            MyPassP.PassElements.Add(PelementCASVG)
            A = (MyPassP.Width - XReal(DrGr(CanvasPP.Children(CanvasPP.Children.Count - 1)).Bounds.Width, CanvasPP, MyPassP.Width)) / 2
            b = (MyPassP.Height - YRealTop(DrGr(CanvasPP.Children(CanvasPP.Children.Count - 1)).Bounds.Height, CanvasPP, MyPassP.Height)) / 2
            PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), New Point(A, b))
        Else
            ' Otherwise the separately drawn shapes are grouped through cmdGroup_Click, and the
            ' last canvas child is centred the same way.
            cmdGroup_Click(Me, Nothing)
            Dim PosX As Double = (MyPassP.Width - XReal(DrGr(CanvasPP.Children(CanvasPP.Children.Count - 1)).Bounds.Width, CanvasPP, MyPassP.Width)) / 2
            Dim PosY As Double = (MyPassP.Height - YRealTop(DrGr(CanvasPP.Children(CanvasPP.Children.Count - 1)).Bounds.Height, CanvasPP, MyPassP.Height)) / 2
            PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), New Point(PosX, PosY))
        End If
        ' Z-order, selection and interface are refreshed and AutoSize(False) runs before UNDO is
        ' restored.
        SetZindex()
        DeselectAll()
        AggiornaInterfaccia()
        AutoSize(False)
        ' UNDO is set back to True at the end of the import, or earlier when the conversion does not finish.
        UNDO = True
    End Sub
    ''' <summary>
    ''' Opens a file as a new pass. It first asks to replace a non-empty pass and picks the file. It
    ''' then either hands DXF or CF2 to LoadDXF or LoadCF2, or converts the SVG and sizes the pass
    ''' from it. An empty FileToOpen shows a dialog. IsBox allows DXF and CF2 in that dialog and
    ''' skips SetZindex at the end.
    ''' </summary>
    Private Sub OpenSVG(ByVal Rotated As Boolean, ByVal FileToOpen As String, ByVal IsBox As Boolean)
        Dim x As Integer
        For x = 0 To 10
            lstUtensiliSVG(x) = ""
        Next
        ' When the pass already has elements, menuItem4_Click handles replacing it. If
        ' NewPassCancelled is then set, the method leaves before UNDO is touched.
        If MyPassP.PassElements.Count > 0 Then
            menuItem4_Click(Me, Nothing)
            If NewPassCancelled Then Exit Sub
        End If
        UNDO = False
        addStepToUndoRedoList(True)

        Dim SvgSettings = New SharpVectors.Renderers.Wpf.WpfDrawingSettings()
        SvgSettings.IncludeRuntime = False
        SvgSettings.TextAsGeometry = True
        SvgSettings.OptimizePath = False
        Dim openFileDialog1 As New OpenFileDialog
        If IsBox Then
            openFileDialog1.Filter = "SVG files|*.SVG|DXF files|*.DXF|CF2 files|*.CF2"
        Else
            openFileDialog1.Filter = "SVG files|*.SVG"
        End If
        openFileDialog1.InitialDirectory = VSettings.DefaultPLTPath

        Dim mySVGopened As String
        ' An empty name (dialog cancelled) or one not ending in SVG, DXF or CF2 aborts with UNDO
        ' restored. A name passed in FileToOpen skips this check.
        If FileToOpen = "" Then
            openFileDialog1.ShowDialog()
            mySVGopened = openFileDialog1.FileName
            If mySVGopened = "" Or (Not (mySVGopened.ToUpper.EndsWith("SVG") Or mySVGopened.ToUpper.EndsWith("DXF") Or mySVGopened.ToUpper.EndsWith("CF2"))) Then UNDO = True : Exit Sub
        Else
            mySVGopened = FileToOpen
        End If
        ' The file is registered as last loaded before any parsing, so it is registered even if
        ' the import later fails.
        RegistraLastLoaded(mySVGopened)

        ' Each DXF or CF2 branch loads the file directly, restores UNDO and ends the method.
        ' Before that, it shows the part of the path after the last backslash in dopNamePass; the
        ' Try ignores any failure there.
        If mySVGopened.ToUpper.EndsWith("DXF") Or mySVGopened.ToUpper.EndsWith("CF2") Then
            IO.File.Delete(My.Application.Info.DirectoryPath & "\semaforo.done")
            IO.File.Delete(My.Application.Info.DirectoryPath & "\Import.SVG")
            If mySVGopened.ToUpper.EndsWith("DXF") Then
                LoadDXF(mySVGopened)
                SetZindex()
                DeselectAll()
                MyPassP.Info = mySVGopened.ToString
                UNDO = True
                Try
                    dopNamePass.Content = mySVGopened.Substring(mySVGopened.LastIndexOf("\") + 1)
                    MyPassP.Info = mySVGopened
                Catch ex As Exception

                End Try
                Exit Sub
            Else
                LoadCF2(mySVGopened)
                SetZindex()
                DeselectAll()
                MyPassP.Info = mySVGopened.ToString
                UNDO = True
                Try
                    dopNamePass.Content = mySVGopened.Substring(mySVGopened.LastIndexOf("\") + 1)
                    MyPassP.Info = mySVGopened
                Catch ex As Exception

                End Try
                Exit Sub
            End If
        End If
        ' Same conversion, with the sanitising retry, as in OpenCliPartSVG.
        Dim convSvgFile = New SharpVectors.Converters.FileSvgConverter(SvgSettings)
        Try
            convSvgFile.Convert(mySVGopened, PathSettings & "\app.xaml")
        Catch ex As Exception
            SanitizeSvg(mySVGopened)
            convSvgFile.Convert(My.Application.Info.DirectoryPath & "\FixedSVG.svg", PathSettings & "\app.xaml")
        End Try

        Dim aFile As String = IO.File.ReadAllText(PathSettings & "\app.xaml")
        ' Layer names are taken from the XAML text before it is loaded, and the loaded root is
        ' kept in ODG.
        Dim LayerNamesSVG = _0_WPFLibrary.XAMLUtility.ExtractNamesFromXaml(aFile)
        Dim xmlFile = XmlReader.Create(New System.IO.StringReader(aFile))
        ODG = XamlReader.Load(xmlFile)
        Dim WSize As Integer = 100
        Dim FTR As Double = 1
        ' The factor is computed exactly as in OpenCliPartSVG: the height and viewBox ratio with
        ' the unit markers, or the constant for files mentioning adobe.
        Dim SVGData As String = IO.File.ReadAllText(mySVGopened)
        If Not (SVGData.ToLower.Contains("adobe")) Then
            WSize = 0
            Dim HwPos As String = SVGData.Substring(InStr(SVGData, "height=") + 7)

            HwPos = HwPos.Substring(0, InStr(HwPos, """"))
            HwPos = HwPos.Substring(0, HwPos.Length - 3)
            Dim DimensionHInSVG As Double = Val(HwPos.Replace("""", ""))
            Dim vbHW As String = SVGData.Substring(InStr(SVGData, "viewBox=") + 8)
            vbHW = vbHW.Substring(0, InStr(vbHW, """") - 1)
            vbHW = vbHW.Substring(InStrRev(vbHW, " "))
            Dim DimensionWvbInSVG As Double = Val(vbHW.Replace("""", ""))
            FTR = DimensionWvbInSVG / DimensionHInSVG
        Else
            WSize = 1
        End If
        Dim altroFTR As Double = 1
        If WSize = 0 Then
            Dim INITSVGData As String = IO.File.ReadAllText(mySVGopened)
            If INITSVGData.Contains("mm" & Chr(34)) Then
                If VSettings.UM.ToUpper = "MM" Then altroFTR = 1 / FTR
                If VSettings.UM.ToUpper = "INCH" Then altroFTR = 0.03937007874015748 / FTR
                If VSettings.UM.ToUpper = "CM" Then altroFTR = 0.1 / FTR
            End If
            If INITSVGData.Contains("in" & Chr(34)) Then
                If VSettings.UM.ToUpper = "MM" Then altroFTR = 25.4 / FTR
                If VSettings.UM.ToUpper = "INCH" Then altroFTR = 1 / FTR
                If VSettings.UM.ToUpper = "CM" Then altroFTR = 2.54 / FTR
            End If
            If INITSVGData.Contains("cm" & Chr(34)) Then
                If VSettings.UM.ToUpper = "MM" Then altroFTR = 10 / FTR
                If VSettings.UM.ToUpper = "INCH" Then altroFTR = 0.39370078740157477 / FTR
                If VSettings.UM.ToUpper = "CM" Then altroFTR = 1 / FTR
            End If
        Else
            altroFTR = 0.35277777777777775 / VSettings.ConvertFactor
        End If

        ' The pass size is the first child's clip rectangle multiplied by altroFTR and formatted
        ' with VSettings.FormatString. A clip width of 400 with altroFTR 0.25 gives Width 100. The
        ' cast throws if the clip is not a RectangleGeometry.
        MyPassP.Width = Format((CType(ODG.Children(0).clipgeometry, System.Windows.Media.RectangleGeometry).Bounds.Width * altroFTR), VSettings.FormatString)
        MyPassP.Height = Format((CType(ODG.Children(0).clipgeometry, System.Windows.Media.RectangleGeometry).Bounds.Height * altroFTR), VSettings.FormatString)

        updMatW.Text = MyPassP.Width
        updMatH.Text = MyPassP.Height
        MyPassP.isBox = IsBox
        ' The canvas is sized for the new pass before any element is drawn.
        CalcolaCanvasSize()
        DoEvents(Me.Dispatcher)
        Dim primoFoglio As Object
        For Each primoFoglio In ODG.Children(0).children
            DoEvents(Me.Dispatcher)
            ' Each DrawingGroup among the top-level children gets its own layer number, counted up
            ' from LayerGroup; other drawings go to GetMaxLayer(). A False return from Disegna
            ' stops the loop.
            If TypeOf (primoFoglio) Is System.Windows.Media.DrawingGroup Then
                LayerGroup += 1
                If Not Disegna(primoFoglio, WSize, altroFTR, CInt(LayerGroup), LayerNamesSVG) Then Exit For
            Else
                If Not Disegna(primoFoglio, WSize, altroFTR, GetMaxLayer(), LayerNamesSVG) Then Exit For
            End If
        Next
        ' LayerGroup is reset so the next import numbers its groups from 1 again.
        LayerGroup = 0
        DeselectAll()

        ' Box imports keep the z-order produced while drawing; other imports get SetZindex.
        If Not IsBox Then
            SetZindex()
        End If

        AggiornaInterfaccia()

        UNDO = True
    End Sub
    ''' <summary>
    ''' Each of the following checks reads one Pen*.ini file from the application folder on every
    ''' call. It then tests whether the file text contains the colour string as a plain substring. A
    ''' missing file means no match.
    ''' </summary>
    Private Function IsNormalCut(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBlack.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsCreasing(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenRed.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenRed.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsInnerCut(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenGreen.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsDecor(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBlue.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsHalfCut(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenYellow.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsReverseCut(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBrown.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsVCut(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenCyan.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsDebossing(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenMagenta.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsVGroove(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenOrange.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsOscillatingCut(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenPink.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenPink.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsPerforatingCut(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenIndigo.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsBevelCut(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenViolet.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsKissCut(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenGray.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenGray.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    Private Function IsDrop(Colore As String) As Boolean
        If Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenRed2.ini")) Then Return False
        Dim elencocolori = IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini")
        If elencocolori.Contains(Colore) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Tests the colour's string form against each pen list in a fixed order, so a colour listed in
    ''' several files takes the first match, from Normal through to Drop. With no match, frmPenColor
    ''' is opened with the colour and its TipoLavorazione is returned.
    ''' </summary>
    Public Function ConvertColorCodeInTypeOfCut(ByVal Colore As System.Windows.Media.Color) As VStudioClass.EnumClass.TypeOfCut
        If IsNormalCut(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.Normal
        If IsCreasing(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.Creasing
        If IsInnerCut(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.InnerCut
        If IsDecor(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.Decor
        If IsHalfCut(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.HalfCut
        If IsReverseCut(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.RevCutBrown
        If IsVCut(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.Vcut
        If IsDebossing(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.Debossing
        If IsVGroove(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.Vgroove
        If IsOscillatingCut(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.OscillatingCut
        If IsPerforatingCut(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.PerforatingCut
        If IsBevelCut(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.BevelCut
        If IsKissCut(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.KissCut
        If IsDrop(Colore.ToString) Then Return VStudioClass.EnumClass.TypeOfCut.Drop

        Dim Dialog = New frmPenColor
        Dialog.open(Colore.ToString)
        Return Dialog.TipoLavorazione
    End Function
    ''' <summary>
    ''' A "?" from ToolForTypeOfCut means no tool is mapped for this cut type. The SceltaTool dialog
    ''' is then shown with the default tool code as OldTool, and an empty choice falls back to that
    ''' default code.
    ''' </summary>
    Public Function GetToolDefaultPerTipoTaglio(ByVal tipoTaglio As VStudioClass.EnumClass.TypeOfCut) As String
        Dim ret As String = FunzioniGeneriche.ToolForTypeOfCut(tipoTaglio)
        If ret = "?" Then
            Dim UI As New SceltaTool
            UI.OldTool = FunzioniGeneriche.GetDefautlToolCode
            UI.TipoDiTaglio = tipoTaglio
            UI.ShowDialog()
            ret = UI.ChosenCode
            If ret = "" Then ret = FunzioniGeneriche.GetDefautlToolCode
        End If
        Return ret
    End Function
End Class
