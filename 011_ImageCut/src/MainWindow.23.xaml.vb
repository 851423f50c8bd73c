' Imports a cutting layout from a DXF, CF2, VXML, XML, PDF or SVG file and repeats it as a grid of
' copies on the sheet. DXF, CF2 and VXML files go to their own loaders. XML and PDF files are
' first turned into Import.svg by an external step, and every SVG is converted to XAML with
' SharpVectors, scaled to the current unit and drawn element by element. Afterwards the cropmark
' positions filled in while loading are reduced to a bounding rectangle, and one Lettura per copy
' is built with cropmarks and pass elements shifted by that copy's offset. The method clears and
' then refills shared state: VariabiliGlobali.MyPassP, listaPosTeoricheCrocini, listaLetture and
' the canvas.
Imports System.Windows.Controls.Primitives

Imports System.Windows.Media.Effects
Imports _0_WPFLibrary
Imports _0_WPFLibrary.DrawingWpfUtility
Imports System.Runtime.InteropServices

Imports System.Drawing.Imaging

Imports VStudioClass.EnumClass
Imports System.Windows.Threading
Imports System.Windows.Media.Media3D
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Xps.Serialization
Imports System.Windows.Documents
Imports System.IO.Path
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Text

Imports VStudioWDLL.VSLib
Imports SharpVectors
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL.PluginManager
Imports System.Windows.Ink
Imports System.Xml
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports VStudioClass.SharedLingua
Imports VStudioClass
Imports System.Media
Imports VStudioClassFW4
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Imports VStudioWDLL.Lavorazione
Imports VStudioWDLL.GlobalPath


Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' With DoppioFoglio set, the dialog is skipped and a fixed two-copy layout is used: one
    ''' column, two rows, the gap taken from the two sheet positions in ICSetting.
    ''' </summary>
    Private Sub OpenSVG_DIMA(Optional DoppioFoglio As Boolean = False)
        Dim lw, lh As Double


        Dim settings As Renderers.Wpf.WpfDrawingSettings = New Renderers.Wpf.WpfDrawingSettings()

        settings.IncludeRuntime = False
        ' Text in the SVG is rendered as geometry, so it reaches the drawing loop as paths like
        ' any other shape.
        settings.TextAsGeometry = True

        settings.OptimizePath = False
        Dim filename As String

        Dim FDD As New frmDIMA
        ' A cancelled dialog sets CancelImport and returns before any state is touched.
        If Not DoppioFoglio Then
            FDD.ShowDialog()
            If Not FDD.ok Then
                CancelImport = True
                Exit Sub
            End If
        Else
            ' In the two-sheet case the file is the last project, and the pieces are laid out as 1
            ' column by 2 rows.
            FDD.Path = VariabiliGlobali.LastProject
            FDD.Colonne = 1
            FDD.NumeroPezzi = 2
            FDD.Righe = 2
        End If
        filename = FDD.Path


        ' Only these extensions pass. A .vxml name also ends in XML, which is why the VXML branch
        ' is tested before the plain XML one.
        If Not FDD.Path.ToUpper.EndsWith("DXF") And Not FDD.Path.ToUpper.EndsWith("SVG") And Not FDD.Path.ToUpper.EndsWith(".VXML") And Not FDD.Path.ToUpper.EndsWith(".XML") And Not FDD.Path.ToUpper.EndsWith("CF2") And Not FDD.Path.ToUpper.EndsWith("PDF") Then
            MsgBox("Invalid file format" & vbCrLf & "Filename:#" & filename & "#", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' The previous import's readings, cropmarks, canvas and pass elements are cleared before
        ' loading. UNDO stays False until a loader has finished.
        listaLetture.Clear()
        VariabiliGlobali.listaPosTeoricheCrocini.Clear()

        CanvasPP.Children.Clear()

        VariabiliGlobali.MyPassP.PassElements.Clear()

        VariabiliGlobali.UNDO = False
        addStepToUndoRedoList(True)
        addTo10Recent(filename & "/n")


        If FDD.Path.ToUpper.EndsWith("DXF") Then
            LoadDXF(filename)
            SetZindex()

            DeselectAll()
            ' Only the text after the last backslash is shown; a name with no backslash is shown
            ' whole, because LastIndexOf returns -1.
            dopNamePass.Content = filename.Substring(filename.LastIndexOf("\") + 1)

            VariabiliGlobali.UNDO = True
            lw = VariabiliGlobali.MyPassP.Width
            lh = VariabiliGlobali.MyPassP.Height
            If DoppioFoglio Then
                ' The gap is the distance between the two sheet origins minus one copy's size. For
                ' example, X=10, X2=400 and a width of 300 give SpazioX=90.
                FDD.SpazioX = VariabiliGlobali.ICSetting.PosizioneFoglioX2 - VariabiliGlobali.ICSetting.PosizioneFoglioX - lw
                FDD.SpazioY = VariabiliGlobali.ICSetting.PosizioneFoglioY2 - VariabiliGlobali.ICSetting.PosizioneFoglioY - lh
            End If
            ' The sheet grows to hold the whole grid: width times columns plus the gaps between
            ' them. For example, 300 wide with 2 columns and a gap of 20 gives 620. Format rounds
            ' through VSettings.FormatString.
            VariabiliGlobali.MyPassP.Width = Format(VariabiliGlobali.MyPassP.Width * FDD.Colonne + (FDD.Colonne - 1) * FDD.SpazioX, VSettings.FormatString)
            VariabiliGlobali.MyPassP.Height = Format(VariabiliGlobali.MyPassP.Height * FDD.Righe + (FDD.Righe - 1) * FDD.SpazioY, VSettings.FormatString)

        ElseIf FDD.Path.ToUpper.EndsWith("CF2") Then
            LoadCF2(filename)

            SetZindex()

            DeselectAll()
            dopNamePass.Content = filename.Substring(filename.LastIndexOf("\") + 1)


            VariabiliGlobali.UNDO = True
            lw = VariabiliGlobali.MyPassP.Width
            lh = VariabiliGlobali.MyPassP.Height
            If DoppioFoglio Then
                FDD.SpazioX = VariabiliGlobali.ICSetting.PosizioneFoglioX2 - VariabiliGlobali.ICSetting.PosizioneFoglioX - lw
                FDD.SpazioY = VariabiliGlobali.ICSetting.PosizioneFoglioY2 - VariabiliGlobali.ICSetting.PosizioneFoglioY - lh
            End If
            VariabiliGlobali.MyPassP.Width = Format(VariabiliGlobali.MyPassP.Width * FDD.Colonne + (FDD.Colonne - 1) * FDD.SpazioX, VSettings.FormatString)
            VariabiliGlobali.MyPassP.Height = Format(VariabiliGlobali.MyPassP.Height * FDD.Righe + (FDD.Righe - 1) * FDD.SpazioY, VSettings.FormatString)


        ElseIf FDD.Path.ToUpper.EndsWith("VXML") Then
            XMLImport(filename)

            SetZindex()

            DeselectAll()
            dopNamePass.Content = filename.Substring(filename.LastIndexOf("\") + 1)


            VariabiliGlobali.UNDO = True
            lw = VariabiliGlobali.MyPassP.Width
            lh = VariabiliGlobali.MyPassP.Height
            If DoppioFoglio Then
                FDD.SpazioX = VariabiliGlobali.ICSetting.PosizioneFoglioX2 - VariabiliGlobali.ICSetting.PosizioneFoglioX - lw
                FDD.SpazioY = VariabiliGlobali.ICSetting.PosizioneFoglioY2 - VariabiliGlobali.ICSetting.PosizioneFoglioY - lh

            End If
            VariabiliGlobali.MyPassP.Width = Format(VariabiliGlobali.MyPassP.Width * FDD.Colonne + (FDD.Colonne - 1) * FDD.SpazioX, VSettings.FormatString)
            VariabiliGlobali.MyPassP.Height = Format(VariabiliGlobali.MyPassP.Height * FDD.Righe + (FDD.Righe - 1) * FDD.SpazioY, VSettings.FormatString)

        Else

            ' Conversion of an XML file. Old marker and output files are deleted first, so a
            ' leftover file cannot end the wait early or be read as this import's result.
            If FDD.Path.ToUpper.EndsWith("XML") Then

                IO.File.Delete(My.Application.Info.DirectoryPath & "\semaforo.done")
                IO.File.Delete(My.Application.Info.DirectoryPath & "\Import.svg")

                Cal2svg(FDD.Path)
                Dim tempo As Long = DateAndTime.Timer
                ' Waits up to 15 seconds for semaforo.done while pumping the dispatcher so the UI
                ' stays responsive. On a timeout, the missing Import.svg is caught by the
                ' existence check below.
                While Not IO.File.Exists(My.Application.Info.DirectoryPath & "\semaforo.done") And DateAndTime.Timer - tempo < 15
                    DoEvents(Me.Dispatcher)
                End While
                ' Every later step reads the converted SVG, not the XML.
                filename = My.Application.Info.DirectoryPath & "\Import.svg"

            End If
            If filename.ToUpper.EndsWith("PDF") Then
                ' As in the XML branch, an Import.svg left by an earlier import is removed first.
                IO.File.Delete(My.Application.Info.DirectoryPath & "\Import.svg")
                ' Runs PDF2SVG on the quoted path and blocks until it exits. The marker file is
                ' then written to match the state the XML branch leaves.
                Using pdfProc As Process = Process.Start(My.Application.Info.DirectoryPath & "\PDF2SVG", Chr(34) & filename & Chr(34))
                    pdfProc.WaitForExit()
                End Using
                filename = My.Application.Info.DirectoryPath & "\Import.svg"
                IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\semaforo.done", "")
            End If
            ' A conversion that left no Import.svg ends the import with a message.
            If Not IO.File.Exists(filename) Then
                MsgBox("Import failed" & vbCrLf & "Filename:#" & FDD.Path & "#", MsgBoxStyle.Critical)
                Exit Sub
            End If
            Dim converter As New SharpVectors.Converters.FileSvgConverter(settings)

            Try
                ' SharpVectors writes the XAML to app.xaml in PathSettings. If it throws, the SVG
                ' goes through SanitizeSvg and the conversion is retried on FixedSVG.svg from the
                ' application folder. A second failure is not caught.
                converter.Convert(filename, PathSettings & "\app.xaml")
            Catch ex As Exception

                SanitizeSVGClass.SanitizeSvg(filename)
                converter.Convert(My.Application.Info.DirectoryPath & "\FixedSVG.svg", PathSettings & "\app.xaml")

            End Try
            Dim listaNomiGroup As New List(Of String)


            ' Collects the x:Name of every DrawingGroup line in the generated XAML, or an empty
            ' string for an unnamed group. The +8 skips over x:Name=" and its opening quote.
            Dim la() As String = IO.File.ReadAllLines(PathSettings & "\app.xaml")
            For fg As Integer = 0 To la.Length - 1
                If la(fg).Trim.StartsWith("<DrawingGroup") Then
                    If la(fg).IndexOf("x:Name=") > 0 Then
                        Dim name As String = la(fg).Substring(la(fg).IndexOf("x:Name=") + 8)
                        name = name.Substring(0, name.IndexOf(Chr(34)))
                        listaNomiGroup.Add(name)
                    Else
                        listaNomiGroup.Add("")
                    End If
                End If
            Next
            ' The first three DrawingGroup entries are dropped, so the list lines up with the
            ' groups the drawing loop names. StructIdx is the index used for that lookup.
            listaNomiGroup.RemoveAt(0)
            listaNomiGroup.RemoveAt(0)
            listaNomiGroup.RemoveAt(0)
            StructIdx = 0

            Dim XAMLStripped = System.IO.File.ReadAllText(PathSettings & "\app.xaml")
            Dim listaNomi As List(Of String) = XAMLUtility.ExtractNamesFromXaml(XAMLStripped)
            Dim xr As XmlReader = XmlReader.Create(New IO.StringReader(XAMLStripped))

            ' ODG holds the whole converted drawing. Its first child carries the clip rectangle
            ' and the elements that get drawn.
            ODG = System.Windows.Markup.XamlReader.Load(xr)
            Dim mode As Integer = 100
            Dim lines = System.IO.File.ReadAllText(filename)

            Dim pollice As Double = 1
            ' A file that contains none of the three marker words is read as a generic SVG (mode
            ' 0), and its scale comes from its height and viewBox. Otherwise mode 1 uses a fixed
            ' point-based scale.
            If Not lines.ToLower.Contains("adobe") And Not lines.ToLower.Contains("onyx") And Not lines.ToLower.Contains("vstudio") Then


                mode = 0


                ' Takes the text after height=" up to and including the closing quote, then cuts
                ' the last three characters (a two-letter unit and the quote). For example,
                ' height="297mm" gives 297.
                Dim h = lines.Substring(InStr(lines, "height=") + 7)
                h = h.Substring(0, InStr(h, Chr(34)))
                h = h.Substring(0, h.Length - 3)
                Dim mh As Double = Val(h.Replace(Chr(34), ""))

                ' Takes the last number of the viewBox, which is its height in user units. For
                ' example, viewBox="0 0 595 842" gives 842, so pollice = 842/297 ≈ 2.835 user
                ' units per file unit.
                Dim cc = lines.Substring(InStr(lines, "viewBox=") + 8)
                cc = cc.Substring(0, InStr(cc, Chr(34)) - 1)
                cc = cc.Substring(InStrRev(cc, " "))

                pollice = Val(cc.Replace(Chr(34), "")) / mh

            Else

                mode = 1

            End If


            Dim Correzone As Double = 1
            If mode = 0 Then
                Dim myContenuto As String = System.IO.File.ReadAllText(filename)

                ' Correzone turns user units into the unit set in VSettings.UM. For example, an mm
                ' file shown in MM gets 1/2.835 ≈ 0.3527. When several unit strings occur, the
                ' last matching check wins. With no match, Correzone stays 1.
                If myContenuto.Contains("mm" & Chr(34)) Then
                    If VSettings.UM.ToUpper = "MM" Then Correzone = 1 / pollice
                    If VSettings.UM.ToUpper = "INCH" Then Correzone = (1 / 25.4) / pollice
                    If VSettings.UM.ToUpper = "CM" Then Correzone = (1 / 10) / pollice
                End If
                If myContenuto.Contains("in" & Chr(34)) Then
                    If VSettings.UM.ToUpper = "MM" Then Correzone = 25.4 / pollice
                    If VSettings.UM.ToUpper = "INCH" Then Correzone = 1 / pollice
                    If VSettings.UM.ToUpper = "CM" Then Correzone = (25.4 / 10) / pollice
                End If
                If myContenuto.Contains("cm" & Chr(34)) Then
                    If VSettings.UM.ToUpper = "MM" Then Correzone = 10 / pollice
                    If VSettings.UM.ToUpper = "INCH" Then Correzone = (10 / 25.4) / pollice
                    If VSettings.UM.ToUpper = "CM" Then Correzone = 1 / pollice
                End If
            Else
                ' In mode 1, coordinates are taken as points: 25.4/72 ≈ 0.3528 mm per point,
                ' divided by VSettings.ConvertFactor.
                Correzone = (25.4 / 72) / VSettings.ConvertFactor
            End If
            ' One copy's size is the clip rectangle of the first child, scaled into the working
            ' unit.
            lw = Format(CType(ODG.Children(0).clipgeometry, RectangleGeometry).Bounds.Width * Correzone, VSettings.FormatString)
            lh = Format(CType(ODG.Children(0).clipgeometry, RectangleGeometry).Bounds.Height * Correzone, VSettings.FormatString)

            Dim SmallNumQuad As Double
            ' Only for files with the third marker word: the fractional part of the raw clip
            ' width, scaled by Correzone, is passed to DisegnaMulti. For example, a width of
            ' 595.25 gives 0.25 × Correzone.
            If lines.ToLower.Contains("vstudio") Then
                SmallNumQuad = Format(CType(ODG.Children(0).clipgeometry, RectangleGeometry).Bounds.Width, VSettings.FormatString)
                SmallNumQuad = (SmallNumQuad - Math.Truncate(SmallNumQuad)) * Correzone
            End If


            If DoppioFoglio Then
                FDD.SpazioX = VariabiliGlobali.ICSetting.PosizioneFoglioX2 - VariabiliGlobali.ICSetting.PosizioneFoglioX - lw
                FDD.SpazioY = VariabiliGlobali.ICSetting.PosizioneFoglioY2 - VariabiliGlobali.ICSetting.PosizioneFoglioY - lh

            End If


            ' The sheet is set to a single copy's size before drawing, so CalcolaCanvasSize scales
            ' the canvas for one copy. It is widened to the full grid after the loop.
            VariabiliGlobali.MyPassP.Width = lw
            VariabiliGlobali.MyPassP.Height = lh
            lblMatWValue.Content = VariabiliGlobali.MyPassP.Width
            lblMatHValue.Content = VariabiliGlobali.MyPassP.Height
            CalcolaCanvasSize()

            DoEvents(Me.Dispatcher)

            VariabiliGlobali.ListaColoriSconosciuti.Clear()

            ' DispatcherDoEvents runs between elements to keep the UI live. Each DrawingGroup gets
            ' a cutting-group name such as "(3) Outline", or just "3" when unnamed, or "" when
            ' IgnoraCuttingGroup is set. A False from DisegnaMulti stops the whole loop.
            For Each Kem As Object In ODG.Children(0).children
                DoEvents(Me.Dispatcher)
                If TypeOf (Kem) Is DrawingGroup Then
                    Dim groupNamer As String
                    CutGroup += 1
                    If listaNomiGroup(StructIdx) <> "" Then
                        groupNamer = "(" & CutGroup.ToString & ") " & listaNomiGroup(StructIdx)
                    Else
                        groupNamer = CutGroup.ToString
                    End If
                    If VSettings.IgnoraCuttingGroup Then groupNamer = ""
                    If Not DisegnaMulti(Kem, mode, Correzone, True, groupNamer, SmallNumQuad, listaNomi) Then Exit For
                Else
                    If Not DisegnaMulti(Kem, mode, Correzone, False, "", SmallNumQuad, listaNomi) Then Exit For
                End If

                AggiornacboSelectCutType()
            Next


            ' The group counter is reset so the next import numbers its groups from 1 again.
            CutGroup = 0
            VariabiliGlobali.MyPassP.Width = Format(lw * FDD.Colonne + (FDD.Colonne - 1) * FDD.SpazioX, VSettings.FormatString)
            VariabiliGlobali.MyPassP.Height = Format(lh * FDD.Righe + (FDD.Righe - 1) * FDD.SpazioY, VSettings.FormatString)


        End If
        lblMatWValue.Content = VariabiliGlobali.MyPassP.Width
        lblMatHValue.Content = VariabiliGlobali.MyPassP.Height
        ' A file is rejected if more than one reading was produced, or if it has one to three
        ' cropmarks. Zero cropmarks is allowed and marks a single-send import. These early exits
        ' leave the loaded drawing in place.
        If listaLetture.Count > 1 Then
            MsgBox(MLingua("10000", "Invalid File too mani croopmarks"), MsgBoxStyle.Critical)
            Exit Sub
        End If
        listaLetture.Clear()
        If VariabiliGlobali.listaPosTeoricheCrocini.Count < 4 And VariabiliGlobali.listaPosTeoricheCrocini.Count <> 0 Then
            MsgBox(MLingua("10000", "Invalid File too few cropmark"), MsgBoxStyle.Critical)
            Exit Sub
        End If
        Dim MandaSingolo As Boolean = False
        If VariabiliGlobali.listaPosTeoricheCrocini.Count = 0 Then MandaSingolo = True


        VariabiliGlobali.listaPosTeoricheCrocini.Sort(Function(p1, p2) (Math.Sqrt(p1.X ^ 2 + p1.Y ^ 2).CompareTo(Math.Sqrt(p2.X ^ 2 + p2.Y ^ 2))))

        Dim minx, maxx, miny, maxy As Double

        ' The bounds start at ±100000 sentinels. With no cropmarks they stay unchanged, so the
        ' four corners are built from those values.
        minx = 100000
        maxx = -100000
        miny = 100000
        maxy = -100000

        'ricavo il rettangolo
        For Each p As Point In VariabiliGlobali.listaPosTeoricheCrocini
            If p.X < minx Then minx = p.X
            If p.Y < miny Then miny = p.Y
            If p.X > maxx Then maxx = p.X
            If p.Y > maxy Then maxy = p.Y
        Next

        Dim bot_left, top_left, top_right, bot_right As Point

        bot_left = New Point(minx, maxy)
        top_left = New Point(minx, miny)
        top_right = New Point(maxx, maxy)
        bot_right = New Point(maxx, miny)

        VariabiliGlobali.listaPosTeoricheCrocini.Clear()

        ' The corners are stored in a fixed order: (minx,miny), (maxx,miny), (maxx,maxy),
        ' (minx,maxy). Index 0 is the reference for each copy's first cropmark.
        VariabiliGlobali.listaPosTeoricheCrocini.Add(top_left)
        VariabiliGlobali.listaPosTeoricheCrocini.Add(bot_right)
        VariabiliGlobali.listaPosTeoricheCrocini.Add(top_right)
        VariabiliGlobali.listaPosTeoricheCrocini.Add(bot_left)



        Dim lsitaPoint As New List(Of Point)
        ' Copy offsets, starting with the original at (0,0). Cell (row 1, column 1) is skipped
        ' below so it is not added twice, and no more than NumeroPezzi offsets are kept.
        lsitaPoint.Add(New Point(0, 0))



        ' Rows are walked in a serpentine: odd rows left to right, even rows right to left. The
        ' last row, when it is even, is reversed only if NumeroPezzi fills whole rows. For
        ' example, 2 rows, 3 columns and 5 pieces give columns 1,2,3 in row 1, then columns 1,2 in
        ' row 2.
        For Idiag As Integer = 1 To FDD.Righe
            If Idiag Mod 2 <> 0 Then
                For idc As Integer = 1 To FDD.Colonne
                    If lsitaPoint.Count < FDD.NumeroPezzi Then
                        If Not (Idiag = 1) Or Not (idc = 1) Then
                            ' The offset is (column−1)·(lw+SpazioX) horizontally and
                            ' (row−1)·(lh+SpazioY) vertically.
                            lsitaPoint.Add(New Point((idc - 1) * lw + (idc - 1) * FDD.SpazioX, (Idiag - 1) * lh + (Idiag - 1) * FDD.SpazioY))
                        End If
                    End If

                Next

            Else
                If Not Idiag = FDD.Righe Then
                    For idc As Integer = FDD.Colonne To 1 Step -1
                        If lsitaPoint.Count < FDD.NumeroPezzi Then
                            If Not (Idiag = 1) Or Not (idc = 1) Then
                                lsitaPoint.Add(New Point((idc - 1) * lw + (idc - 1) * FDD.SpazioX, (Idiag - 1) * lh + (Idiag - 1) * FDD.SpazioY))
                            End If
                        End If

                    Next
                Else
                    If FDD.NumeroPezzi Mod FDD.Colonne = 0 Then
                        For idc As Integer = FDD.Colonne To 1 Step -1
                            If lsitaPoint.Count < FDD.NumeroPezzi Then
                                If Not (Idiag = 1) Or Not (idc = 1) Then
                                    lsitaPoint.Add(New Point((idc - 1) * lw + (idc - 1) * FDD.SpazioX, (Idiag - 1) * lh + (Idiag - 1) * FDD.SpazioY))
                                End If
                            End If
                        Next
                    Else
                        For idc As Integer = 1 To FDD.Colonne
                            If lsitaPoint.Count < FDD.NumeroPezzi Then
                                If Not (Idiag = 1) Or Not (idc = 1) Then
                                    lsitaPoint.Add(New Point((idc - 1) * lw + (idc - 1) * FDD.SpazioX, (Idiag - 1) * lh + (Idiag - 1) * FDD.SpazioY))
                                End If
                            End If

                        Next
                    End If

                End If
            End If

        Next
        Dim icr As Integer = 0
        For Each fp As Point In lsitaPoint
            Dim l As New Lettura
            ' Each reading gets the four cropmark corners moved by the copy's offset, with corner
            ' 0 also kept as PosizionePrimoCrocinoPersort.
            l.PosizionePrimoCrocinoPersort = New Point(VariabiliGlobali.listaPosTeoricheCrocini(0).X + fp.X, VariabiliGlobali.listaPosTeoricheCrocini(0).Y + fp.Y)

            For c As Integer = 0 To 3
                l.CMList.Add(New Point(VariabiliGlobali.listaPosTeoricheCrocini(c).X + fp.X, VariabiliGlobali.listaPosTeoricheCrocini(c).Y + fp.Y))
            Next

            For Each PE As PassElement In VariabiliGlobali.MyPassP.PassElements
                ' Each element is rebuilt from its first path geometry, shifted by the offset. Its
                ' first aperture's layer, cut type and tool code are carried over, along with
                ' CutIndex and Name.
                Dim MyGeo As PathGeometry = _0_WPFLibrary.TrasformGeo.AddValToPoint(CType(PE.ObjTemplate, _0_WPFLibrary.V000).PathGeo(0).Clone(), fp.X, fp.Y)
                Dim lgeo As New List(Of PathGeometry)
                lgeo.Add(MyGeo)
                Dim LV As New _0_WPFLibrary.V000(lgeo)
                Dim layerList As New List(Of Short)
                layerList.Add(PE.Apertures(0).Layer)
                Dim cutTypeList As New List(Of EnumClass.TypeOfCut)
                cutTypeList.Add(PE.Apertures(0).CutType)
                Dim utensileList As New List(Of String)
                utensileList.Add(PE.Apertures(0).UtensileCode)
                Dim lpe As New PassElement(LV, layerList, cutTypeList, utensileList, True, Nothing)
                lpe.CutIndex = PE.CutIndex
                lpe.Name = PE.Name
                If Not VSettings.IgnoraCuttingGroup Then
                    Try
                        ' Copies are kept apart by adding 1000 per copy index, so group 3 on the
                        ' third copy becomes 2003. If the addition throws, the group is copied
                        ' unchanged.
                        lpe.Apertures(0).CuttingGroup = PE.Apertures(0).CuttingGroup + (1000 * icr)
                    Catch ex As Exception
                        lpe.Apertures(0).CuttingGroup = PE.Apertures(0).CuttingGroup
                    End Try
                Else
                    lpe.Apertures(0).CuttingGroup = ""
                End If
                l.PassList.Add(lpe)
                lgeo.Clear()
                MyGeo = Nothing
            Next

            listaLetture.Add(l)

            icr += 1
        Next


        VariabiliGlobali.listaPosTeoricheCrocini.Clear()


        ' The sheet's elements are replaced by all copies' elements in reading order, so the
        ' canvas and element list then show the whole grid.
        VariabiliGlobali.MyPassP.PassElements.Clear()
        CanvasPP.Children.Clear()

        For Each l As Lettura In listaLetture


            For Each k As PassElement In l.PassList
                VariabiliGlobali.MyPassP.PassElements.Add(k)
            Next

        Next

        DeselectAll()
        CalcolaCanvasSize()
        AggiornaInterfaccia()
        AggiornacboSelectGroup()
        ' Each copy gets a translucent light-blue rectangle, tagged "R" and placed at ZIndex
        ' −10000 behind the cut paths. Its top is the screen y of the copy minus its on-screen
        ' height.
        For Each pn As Point In lsitaPoint
            Dim rc As New Rectangle
            rc.Tag = "R"
            rc.Width = FunzioniGrafiche.XVideo(lw, CanvasPP, VariabiliGlobali.MyPassP.Width) + 1
            rc.Height = FunzioniGrafiche.YVideoTop(lh, CanvasPP, VariabiliGlobali.MyPassP.Height) + 1
            rc.Fill = New SolidColorBrush(Colors.LightBlue)
            rc.Stroke = New SolidColorBrush(Colors.Black)
            rc.StrokeThickness = CostantiGlobali.PEN_SIZE
            rc.Opacity = 0.2
            Me.CanvasPP.Children.Add(rc)
            Canvas.SetLeft(rc, FunzioniGrafiche.XVideo(pn.X, CanvasPP, VariabiliGlobali.MyPassP.Width))
            Canvas.SetTop(rc, FunzioniGrafiche.YVideo(pn.Y, CanvasPP, VariabiliGlobali.MyPassP.Height) - FunzioniGrafiche.YVideoTop(lh, CanvasPP, VariabiliGlobali.MyPassP.Height))
            Panel.SetZIndex(rc, -10000)
        Next
        If DoppioFoglio Then
            ' In two-sheet mode, columns, pieces and both gaps are saved to LastDima.dat,
            ' separated by semicolons. Str puts a leading space before positive numbers.
            IO.File.WriteAllText(PathSettings & "\LastDima.dat", Str(FDD.Colonne) & ";" & Str(FDD.NumeroPezzi) & ";" & Str(FDD.SpazioX) & ";" & Str(FDD.SpazioY))
        End If

        ' Without cropmarks the readings are dropped, while the replicated elements stay on the
        ' sheet.
        If MandaSingolo Then
            listaLetture.Clear()
        End If
        ' The label now shows the full path, replacing the short name set by the loader branches.
        dopNamePass.Content = filename
        VariabiliGlobali.Dima = True
        VariabiliGlobali.UNDO = True


    End Sub

End Class
