' Loads a cutting design chosen in a file dialog or passed by name into the current job and draws
' it on the window's canvas. DXF, CF2, VXML and PDF files read through the in-app library are
' drawn by their own routines. Other non-SVG files are first turned into Import.svg by an external
' converter, signalled through a flag file. The SVG is then converted to XAML, scaled to the
' board's unit of measure and drawn group by group. Finally the registration mark positions are
' reduced to four ordered corners, either for the whole job or for each reading.
Option Explicit On
Option Infer Off
Imports System.Collections.Generic

Imports System.Printing
Imports System.Windows.Markup
Imports System.Windows.Xps
Imports System.IO.Packaging
Imports System.Windows.Xps.Packaging
Imports System.IO
Imports System.Windows
Imports System.Windows.Baml2006
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Xml
Imports System.Windows.Threading
Imports System.Web
Imports _0_WPFLibrary.XAMLUtility
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Net.Mail
Imports System.Xml.Serialization

Imports VStudioWDLL
Imports VStudioClass
Imports SharpVectors.Converters
Imports SharpVectors.Renderers.Wpf
Imports System.Windows.Controls.Primitives

Imports Calder.Data.Files
Imports Calder.Data.Binary.BinaryExpression.Options
Imports calder

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Caricamento file SVG/DXF/CF2/XML/PDF/VXML..."
    ''' <summary>
    ''' Loads a design as the current job. DXF, CF2, VXML and in-library PDF are drawn directly and
    ''' return early. Other formats become Import.svg and then follow the SVG path: SVG to XAML,
    ''' board size, cut groups, then ordering of the registration marks.
    ''' </summary>
    Private Sub OpenSVG(Rotated As Boolean, Optional NomeFile As String = "")
        Dim sfn As String
        Dim MyConverter As FileSvgConverter
        ' Drawing settings for the SVG-to-XAML conversion: text becomes geometry and the converted
        ' XAML carries no runtime references.
        Dim drawSettings As New WpfDrawingSettings
        drawSettings.IncludeRuntime = False
        drawSettings.TextAsGeometry = True
        drawSettings.OptimizePath = False
        ' An empty NomeFile means the user picks the file; any other value skips the dialog and
        ' the recent-files update.
        If NomeFile = "" Then
            Dim ofd As New System.Windows.Forms.OpenFileDialog
            ofd.Filter = "SVG files|*.SVG|DXF files|*.DXF|CFF2 files|*.CF2|Caldera files|*.XML|PDF files|*.PDF|Selnovel VXML files|*.VXML"
            ' The first line of RecentsImg.dat provides the dialog's starting folder and the
            ' filter selected by default.
            Dim fltrStoragePath As String = LavorazioneShared.PathSettings & "\" & "RecentsImg.dat"
            If System.IO.File.Exists(fltrStoragePath) Then
                Try
                    Dim fltrArray() As String = System.IO.File.ReadAllLines(fltrStoragePath)
                    ofd.InitialDirectory = fltrArray(0).Substring(0, fltrArray(0).LastIndexOf("\"))
                    ' Takes the text after the last dot and removes any "/n" marker, so
                    ' "D:\jobs\a.dxf/n" gives "DXF" and selects filter 2.
                    Dim ext As String = fltrArray(0).Substring(fltrArray(0).LastIndexOf(".") + 1).Replace("/n", "").ToUpper
                    Select Case ext
                        Case "SVG"
                            ofd.FilterIndex = 1
                        Case "DXF"
                            ofd.FilterIndex = 2
                        Case "CF2"
                            ofd.FilterIndex = 3
                        Case "XML"
                            ofd.FilterIndex = 4
                        Case "PDF"
                            ofd.FilterIndex = 5
                        Case "VXML"
                            ofd.FilterIndex = 6
                    End Select
                Catch ex As Exception
                    ' An unreadable first line, such as an empty file or a line with no backslash
                    ' that makes Substring throw, deletes the file so the next call falls back to
                    ' the default folder.
                    IO.File.Delete(fltrStoragePath)
                End Try
            Else
                ofd.InitialDirectory = CRSettings.SVGDefaultPath
            End If
            ofd.ShowDialog()
            If Keyboard.IsKeyDown(Key.LeftCtrl) Then
            End If
            ' A cancelled dialog leaves FileName empty; both that case and an unlisted extension
            ' set CancelImport and leave the job untouched. The "XML" test also matches ".VXML"
            ' names.
            If ofd.FileName = "" Or (Not ofd.FileName.ToUpper.EndsWith("SVG") And Not ofd.FileName.ToUpper.EndsWith("DXF") And Not ofd.FileName.ToUpper.EndsWith("CF2") And Not ofd.FileName.ToUpper.EndsWith("XML") And Not ofd.FileName.ToUpper.EndsWith("PDF") And Not ofd.FileName.ToUpper.EndsWith("VXML")) Then
                CancelImport = True
                Return
            End If
            sfn = ofd.FileName
            ' The recent entry records whether the file was opened rotated, with "/r" or "/n"
            ' appended to the path.
            If Rotated = True Then
                addTo10Recent(sfn & "/r")
            Else
                addTo10Recent(sfn & "/n")
            End If
        Else
            sfn = NomeFile
        End If
        ' Clears the readings, mark positions, canvas and job elements before any format is
        ' loaded. UNDO stays False until a path finishes.
        listaLetture.Clear()
        listaPosTeoricheCrocini.Clear()
        CanvasPP.Children.Clear()
        MyPassP.PassElements.Clear()
        MyPassP.FaceDownCut = False
        UNDO = False
        addStepToUndoRedoList(True)
        CrociniPosizioneRelativaAdAngoli.Clear()
        Dim sfile As String = sfn
        RegistraLastLoaded(sfn)
        ' Note that the "XML" test also matches VXML names, so every non-SVG format enters this
        ' block.
        If sfn.ToUpper.EndsWith("DXF") Or sfn.ToUpper.EndsWith("CF2") Or sfn.ToUpper.EndsWith("XML") Or sfn.ToUpper.EndsWith("PDF") Or sfn.ToUpper.EndsWith("VXML") Then
            Try
                ' Both files are deleted first, so the wait loop and the existence check below
                ' react only to output from this conversion.
                System.IO.File.Delete(My.Application.Info.DirectoryPath & "\semaforo.done")
                System.IO.File.Delete(My.Application.Info.DirectoryPath & "\Import.svg")
                If sfn.ToUpper.EndsWith("DXF") = True Then
                    LoadDXF(sfn)
                    SetZindex()
                    DeselectAll()
                    If Rotated = True Then
                        RuotaPass()
                        RicalcolaPosizioniTeoricheCrocini()
                    End If
                    UNDO = True
                    Try
                        ' sfile and sfn are still the same path here, so this shows the file name
                        ' without its folder.
                        dopNamePass.Content = sfile.Substring(sfn.LastIndexOf("\") + 1)
                        MyPassP.Info = sfile
                        Dima = False
                    Catch ex As Exception

                    End Try
                    AggiornacboSelectGroup()
                    AttivaLetturaBordi(False, False)
                    ' DXF and CF2 return here and never reach the SVG scaling and mark ordering
                    ' further down.
                    Return
                ElseIf sfn.ToUpper.EndsWith("VXML") = True Then
                    ' A job that already has elements is reset through the New menu handler before
                    ' the VXML import.
                    If MyPassP.PassElements.Count > 0 Then
                        mnuItemNew_Click(Me, Nothing)
                    End If
                    XMLImport(sfn)
                    AggiornaStatusBar()
                    Return
                ElseIf sfn.ToUpper.EndsWith("CF2") = True Then
                    LoadCF2(sfn)
                    SetZindex()
                    DeselectAll()
                    MyPassP.Info = sfn
                    Dima = False
                    If Rotated = True Then
                        RuotaPass()
                        RicalcolaPosizioniTeoricheCrocini()
                    End If
                    UNDO = True
                    Try
                        dopNamePass.Content = sfile.Substring(sfn.LastIndexOf("\") + 1)
                        MyPassP.Info = sfile
                        Dima = False
                    Catch ex As Exception

                    End Try
                    AggiornacboSelectGroup()
                    AttivaLetturaBordi(False, False)
                    Return
                ElseIf sfn.ToUpper.EndsWith("PDF") = True Then
                    ' The presence of this flag file in the application folder decides between
                    ' drawing the PDF in-process and converting it with the external PDF2SVG
                    ' program.
                    If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\" & "Use_0-LibreriaPDF.flg") Then
                        OpenPDF(Rotated, sfn, sfile)
                        AggiornaStatusBar()
                        Return
                    Else
                        ' The path is wrapped in double quotes so names with spaces reach PDF2SVG
                        ' as one argument. After the process exits, semaforo.done is written here,
                        ' so the wait loop below ends at once.
                        Dim psipdf As Process = Process.Start(My.Application.Info.DirectoryPath & "\PDF2SVG", Chr(34) & sfn & Chr(34))
                        psipdf.WaitForExit()
                        psipdf.Dispose()
                        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\semaforo.done", "")
                    End If
                Else
                    ' Only plain XML files get here; Cal2svg has to produce Import.svg, and the
                    ' loop below waits for its semaforo.done.
                    Cal2svg(sfn)
                End If
                ' Timer counts seconds, so the loop waits at most about 15 s for semaforo.done
                ' while pumping the dispatcher. After the timeout it goes on, and a conversion that
                ' left no Import.svg ends the import with a message.
                Dim timeout As Long = Microsoft.VisualBasic.DateAndTime.Timer
                While System.IO.File.Exists(My.Application.Info.DirectoryPath & "\semaforo.done") = False And Microsoft.VisualBasic.DateAndTime.Timer - timeout < 15
                    DoEvents(Me.Dispatcher)
                End While
                ' From here on sfn names the converted Import.svg, while sfile keeps the user's
                ' file for the job name and Info.
                sfn = My.Application.Info.DirectoryPath & "\Import.svg"
                If Not System.IO.File.Exists(sfn) Then
                    MsgBox("Import failed" & vbCrLf & "Filename:#" & sfile & "#", MsgBoxStyle.Critical)
                    Return
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                Return
            End Try
        End If
        'Altrimenti tratto il file SVG come un standard
        AttivaLetturaBordi(False, False)
        System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\LastFileType.dat", "S")
        MyConverter = New FileSvgConverter(drawSettings)
        Try
            ' When the first conversion throws, SanitizeSvg runs on the source and the retry
            ' converts FixedSVG.svg from the application folder; a second failure is not caught
            ' here.
            MyConverter.Convert(sfn, LavorazioneShared.PathSettings & "\app.xaml")
        Catch ex As Exception
            SanitizeSVGClass.SanitizeSvg(sfn)
            MyConverter.Convert(My.Application.Info.DirectoryPath & "\FixedSVG.svg", LavorazioneShared.PathSettings & "\app.xaml")
        End Try
        Dim CutNames As New List(Of String)
        Dim DoTheLines() As String = System.IO.File.ReadAllLines(LavorazioneShared.PathSettings & "\app.xaml")
        ' Gathers one entry for each DrawingGroup line in the XAML. Skipping the 8 characters of
        ' x:Name=" and cutting at the next quote turns x:Name="Cut_1" into Cut_1. Unnamed groups
        ' add "" so positions stay aligned.
        For i As Integer = 0 To DoTheLines.Length - 1
            If DoTheLines(i).Trim.StartsWith("<DrawingGroup") Then
                If DoTheLines(i).IndexOf("x:Name=") > 0 Then
                    Dim CutName As String = DoTheLines(i).Substring(DoTheLines(i).IndexOf("x:Name=") + 8)
                    CutName = CutName.Substring(0, CutName.IndexOf(""""))
                    CutNames.Add(CutName)
                Else
                    CutNames.Add("")
                End If
            End If
        Next
        ' Drops the first three DrawingGroup entries so that index StructIdx, reset to 0 below,
        ' refers to the later groups. The XAML must hold at least three groups or RemoveAt throws.
        CutNames.RemoveAt(0)
        CutNames.RemoveAt(0)
        CutNames.RemoveAt(0)
        StructIdx = 0
        'Carichiamo il disegno
        Dim xamlString As String = System.IO.File.ReadAllText(LavorazioneShared.PathSettings & "\app.xaml")
        Dim GrNames As List(Of String) = ExtractNamesFromXaml(xamlString)
        Dim xamlXmlReader As Xml.XmlReader = XmlReader.Create(New StringReader(xamlString))
        ' ODG holds the parsed drawing. Its first child's clip rectangle gives the board size, and
        ' that child's children are the groups drawn below.
        ODG = XamlReader.Load(xamlXmlReader)
        ' RotateCenterX only serves as a flag: 0 when the SVG text contains none of the three
        ' marker strings tested, 1 otherwise. The starting 100 is always overwritten.
        Dim RotateCenterX As Integer = 100
        Dim FileSVG As String = System.IO.File.ReadAllText(sfn)
        Dim Raitio As Double = 1
        If Not FileSVG.ToLower.Contains("adobe") And Not FileSVG.ToLower.Contains("onyx") And Not FileSVG.ToLower.Contains("vstudio") Then
            RotateCenterX = 0
            ' Uses the first height=" in the file and drops the closing quote plus a two-letter
            ' unit, so height="297mm" yields 297.
            Dim svgH As String = FileSVG.Substring(InStr(FileSVG, "height=") + 7)
            svgH = svgH.Substring(0, InStr(svgH, Chr(34)))
            svgH = svgH.Substring(0, svgH.Length - 3)
            Dim svgh_val As Double = Val(svgH.Replace(Chr(34), ""))
            ' Takes the last number of the viewBox, its height. With viewBox="0 0 595 842" and
            ' height 297mm, Raitio = 842 / 297 ≈ 2.835 units per mm.
            Dim svgVB As String = FileSVG.Substring(InStr(FileSVG, "viewBox=") + 8)
            svgVB = svgVB.Substring(0, InStr(svgVB, Chr(34)) - 1)
            svgVB = svgVB.Substring(InStrRev(svgVB, " "))
            Raitio = Val(svgVB.Replace(Chr(34), "")) / svgh_val
        Else
            RotateCenterX = 1
        End If
        Dim SizeRatio As Double = 1
        ' The unit is found by searching the whole file for mm", in" or cm". A later match
        ' overrides an earlier one, and no match or an unknown UM setting keeps SizeRatio at 1.
        If RotateCenterX = 0 Then
            Dim FileSVGCore As String = System.IO.File.ReadAllText(sfn)
            If FileSVGCore.Contains("mm" & Chr(34)) Then
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then
                    ' Example: Raitio 2.835 in a mm file with UM set to MM gives SizeRatio ≈
                    ' 0.3527, so a 595-unit width becomes about 210.
                    SizeRatio = 1 / Raitio
                End If
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then
                    SizeRatio = (1 / 25.4) / Raitio
                End If
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then
                    SizeRatio = 0.1 / Raitio
                End If
            End If
            If FileSVGCore.Contains("in" & Chr(34)) Then
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then
                    SizeRatio = 25.4 / Raitio
                End If
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then
                    SizeRatio = 1 / Raitio
                End If
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then
                    SizeRatio = 2.54 / Raitio
                End If
            End If
            If FileSVGCore.Contains("cm" & Chr(34)) Then
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then
                    SizeRatio = 10 / Raitio
                End If
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then
                    SizeRatio = (1 / 2.54) / Raitio
                End If
                If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then
                    SizeRatio = 1 / Raitio
                End If
            End If
        Else
            ' Files with a marker treat one unit as 1/72 inch (25.4 / 72 ≈ 0.3528 mm), divided by
            ' the configured ConvertFactor.
            SizeRatio = 25.4 / 72 / LavorazioneShared.VSettings.ConvertFactor
        End If
        ' The board size comes from the first child's clip rectangle, scaled and then formatted
        ' with the configured FormatString.
        MyPassP.Width = Format(CType(ODG.Children(0).clipgeometry, RectangleGeometry).Bounds.Width * SizeRatio, LavorazioneShared.VSettings.FormatString)
        MyPassP.Height = Format(CType(ODG.Children(0).clipgeometry, RectangleGeometry).Bounds.Height * SizeRatio, LavorazioneShared.VSettings.FormatString)
        lblMatWValue.Content = MyPassP.Width
        lblMatHValue.Content = MyPassP.Height
        Dim Decimals As Double

        ' Only files with the vstudio marker get a nonzero Decimals: the fractional part of the
        ' formatted clip height times SizeRatio, so 842.25 gives 0.25 × SizeRatio. Otherwise it
        ' stays 0.
        If FileSVG.ToLower.Contains("vstudio") Then
            Decimals = CDbl(Format(CType(ODG.Children(0).clipgeometry, RectangleGeometry).Bounds.Height, LavorazioneShared.VSettings.FormatString))
            Decimals = (Decimals - Math.Truncate(Decimals)) * SizeRatio
        End If
        CalcolaCanvasSize()
        DoEvents(Me.Dispatcher)
        ListaColoriSconosciuti.Clear()

        ' Each DrawingGroup advances CutGroup and is named "(n) name", or just n when the name is
        ' empty. IgnoraCuttingGroup blanks every name. Other drawings get no group, and a False
        ' result from DisegnaMulti stops the loop.
        For Each DGroup As Object In ODG.Children(0).children
            DoEvents(Me.Dispatcher)
            If TypeOf (DGroup) Is System.Windows.Media.DrawingGroup Then
                CutGroup += 1
                Dim GroupName As String
                If CutNames(StructIdx) <> "" Then
                    GroupName = "(" & CutGroup.ToString & ") " & CutNames(StructIdx)
                Else
                    GroupName = CutGroup.ToString
                End If
                If LavorazioneShared.VSettings.IgnoraCuttingGroup = True Then
                    GroupName = ""
                End If
                If DisegnaMulti(DGroup, RotateCenterX, SizeRatio, True, GroupName, Decimals, GrNames) = False Then Exit For
            Else
                If DisegnaMulti(DGroup, RotateCenterX, SizeRatio, True, "", Decimals, GrNames) = False Then Exit For
            End If
            AggiornacboSelectCutType()
        Next
        ' CutGroup is set back to 0 here, so the numbering of a later load starts again from 1.
        CutGroup = 0
        Dim bDisegnoPassMultiplo As Boolean = False
        ' More than one reading together with more than four marks means a multi-reading job: the
        ' global mark list is cleared and each reading keeps its own. Any other case discards the
        ' readings.
        If listaLetture.Count > 1 And listaPosTeoricheCrocini.Count > 4 Then
            bDisegnoPassMultiplo = True : listaPosTeoricheCrocini.Clear()
            If Rotated = True Then
                ' A rotated multi-reading job ends here, before the job name, Info and UNDO are
                ' updated.
                MsgBox("Lettura multipla ruotata non disponibile", MsgBoxStyle.Critical) : Return
            End If
        Else
            listaLetture.Clear()
        End If
        If Rotated = True Then
            ' Rotation moves the elements, so the mark list is rebuilt from elements with CutIndex
            ' -100 at their new positions.
            RuotaPass()
            listaPosTeoricheCrocini.Clear()
            For Each Piazzatura As PassElement In MyPassP.PassElements
                If Piazzatura.CutIndex = -100 Then
                    listaPosTeoricheCrocini.Add(New Point(Piazzatura.Position.X, Piazzatura.Position.Y))
                End If
            Next
        End If
        If bDisegnoPassMultiplo = True Then
            For Each aLettura As Lettura In listaLetture
                ' This distance sort is discarded, because the list is replaced by its
                ' bounding-box corners just below.
                aLettura.CMList.Sort(Function(p1 As Point, p2 As Point) (Math.Sqrt((p1.X ^ 2) + (p1.Y ^ 2))).CompareTo(Math.Sqrt((p2.X ^ 2) + (p2.Y ^ 2))))
                Dim MinX As Double = 100000
                Dim MaxX As Double = -100000
                Dim MinY As Double = 100000
                Dim MaxY As Double = -100000
                For Each acrocino As Point In aLettura.CMList
                    If acrocino.X < MinX Then MinX = acrocino.X
                    If acrocino.Y < MinY Then MinY = acrocino.Y
                    If acrocino.X > MaxX Then MaxX = acrocino.X
                    If acrocino.Y > MaxY Then MaxY = acrocino.Y
                Next
                Dim pMaxX_MaxY As New Point(MinX, MaxY)
                Dim pMaxX_MinY As New Point(MinX, MinY)
                Dim pMinX_MaxY As New Point(MaxX, MaxY)
                Dim pMinX_MinY As New Point(MaxX, MinY)
                aLettura.CMList.Clear()
                ' The corners go in the order (MinX,MinY), (MaxX,MinY), (MaxX,MaxY), (MinX,MaxY),
                ' whatever the variable names say. Marks (10,10), (200,12), (198,300), (8,305)
                ' become (8,10), (200,10), (200,305), (8,305).
                aLettura.CMList.Add(pMaxX_MinY) : aLettura.CMList.Add(pMinX_MinY) : aLettura.CMList.Add(pMinX_MaxY) : aLettura.CMList.Add(pMaxX_MaxY)
                aLettura.PosizionePrimoCrocinoPersort = pMaxX_MinY
            Next
            ' Readings are ordered by the distance of their (MinX,MinY) corner from the origin, so
            ' the reading nearest the origin comes first.
            listaLetture.Sort(Function(p1 As Lettura, p2 As Lettura) (Math.Sqrt((p1.PosizionePrimoCrocinoPersort.X ^ 2) + (p1.PosizionePrimoCrocinoPersort.Y ^ 2))).CompareTo(Math.Sqrt((p2.PosizionePrimoCrocinoPersort.X ^ 2) + (p2.PosizionePrimoCrocinoPersort.Y ^ 2))))
        Else
            ' With three or fewer marks the list stays in this distance order. With more, it is
            ' replaced by the four bounding-box corners, in the same order as for readings.
            listaPosTeoricheCrocini.Sort(Function(p1 As Point, p2 As Point) (Math.Sqrt((p1.X ^ 2) + (p1.Y ^ 2))).CompareTo(Math.Sqrt((p2.X ^ 2) + (p2.Y ^ 2))))
            If listaPosTeoricheCrocini.Count > 3 Then
                'Ordina i crocini da in basso a sinistra in modo antiorario
                Dim MinX As Double = 100000
                Dim MaxX As Double = -100000
                Dim MinY As Double = 100000
                Dim MaxY As Double = -100000
                For Each acrocino As Point In listaPosTeoricheCrocini
                    If acrocino.X < MinX Then MinX = acrocino.X
                    If acrocino.Y < MinY Then MinY = acrocino.Y
                    If acrocino.X > MaxX Then MaxX = acrocino.X
                    If acrocino.Y > MaxY Then MaxY = acrocino.Y
                Next
                Dim pMaxX_MaxY As New Point(MinX, MaxY)
                Dim pMaxX_MinY As New Point(MinX, MinY)
                Dim pMinX_MaxY As New Point(MaxX, MaxY)
                Dim pMinX_MinY As New Point(MaxX, MinY)
                listaPosTeoricheCrocini.Clear()
                listaPosTeoricheCrocini.Add(pMaxX_MinY) : listaPosTeoricheCrocini.Add(pMinX_MinY) : listaPosTeoricheCrocini.Add(pMinX_MaxY) : listaPosTeoricheCrocini.Add(pMaxX_MaxY)
            End If
        End If
        DeselectAll()

        AggiornaInterfaccia()
        AggiornacboSelectGroup()
        Try
            dopNamePass.Content = sfile.Substring(sfile.LastIndexOf("\") + 1)
            MyPassP.Info = sfile
            Dima = False
        Catch ex As Exception

        End Try
        ' UNDO becomes True only after the drawing and the job name are in place.
        UNDO = True
    End Sub
#End Region

End Class
