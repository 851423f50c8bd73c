' Imports a cutting layout into the main window's canvas from an SVG, DXF, CF2, SAI PLT, PDF or
' VXML file, either chosen in a file dialog or passed in by path. DXF, CF2 and VXML files go to
' their own loaders and return early. PDF is turned into Import.svg by the external PDF2SVG
' program and PLT is passed to Sai2Plt, and both then wait for a semaforo.done marker in the
' application folder. PLT results are loaded through CaricaClipArt. SVG input, whether direct or
' converted, is translated to XAML by SharpVectors, loaded as a DrawingGroup, scaled into the
' user's unit of measure and drawn group by group through Disegna.
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Windows
Imports System.Collections.Generic
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Net.Mail
Imports System.IO
Imports System.IO.Ports
Imports System.Xml
Imports System.Printing
Imports VStudioClass
Imports _0_WPFLibrary

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' An empty FileToOpen means the user is asked through the dialog; otherwise the given path is
    ''' loaded directly and the recent list is not updated, though RegistraLastLoaded still records
    ''' it.
    ''' </summary>
    Private Sub OpenSVG(ByVal Rotated As Boolean, ByVal FileToOpen As String)

        Dim UseGeneric As Boolean = False


        ' Text is converted to geometry so it imports as drawable outlines; these settings serve
        ' both the plain and the sanitized conversion attempt.
        Dim MySvgSettings As New SharpVectors.Renderers.Wpf.WpfDrawingSettings
        MySvgSettings.IncludeRuntime = False
        MySvgSettings.TextAsGeometry = True
        MySvgSettings.OptimizePath = False

        Dim dlg As New System.Windows.Forms.OpenFileDialog()

        ' The FilterIndex values chosen below are the 1-based positions of the entries in this
        ' list, so reordering it changes which filter is preselected.
        dlg.Filter = "SVG files|*.SVG|DXF files|*.DXF|CF2 files|*.CF2|SAI files|*.PLT|PDF files|*.PDF|Selnovel VXML files|*.VXML"


        ' The first line of RecentsEb.dat is taken as the most recent file, and its folder and
        ' extension preselect the dialog's directory and filter.
        Dim filepath As String = PathSettings & "\RecentsEb.dat"
        If System.IO.File.Exists(filepath) Then
            Try
                Dim linesarray As String() = File.ReadAllLines(filepath)
                dlg.InitialDirectory = linesarray(0).Substring(0, linesarray(0).LastIndexOf("\"))
                ' Example: D:\jobs\a.PLTS gives folder D:\jobs and extension PLTS, which selects
                ' the SAI filter (index 4), since PLT files enter the recent list with an extra S.
                Dim currentExt As String = linesarray(0).Substring(linesarray(0).LastIndexOf(".") + 1).Replace("/n", "").ToUpper
                Select Case currentExt
                    Case "SVG"
                        dlg.FilterIndex = 1
                    Case "DXF"
                        dlg.FilterIndex = 2
                    Case "CF2"
                        dlg.FilterIndex = 3
                    Case "XML", "PLTS"
                        dlg.FilterIndex = 4
                    Case "PDF"
                        dlg.FilterIndex = 5
                    Case "VXML"
                        dlg.FilterIndex = 6
                End Select
            Catch ex As Exception
                ' An empty recents file, or a first line without a backslash, makes the indexing
                ' throw; the file is then deleted, so the next call falls back to the default
                ' import path.
                File.Delete(filepath)
            End Try
        Else
            dlg.InitialDirectory = VariabiliGlobali.EBSetting.ImportDefaultPath
        End If


        Dim FileResult As String = FileToOpen
        If FileToOpen = "" Then
            dlg.ShowDialog()
            ' Cancelling leaves FileName empty. Any other extension also exits, before the canvas
            ' is cleared below.
            If dlg.FileName = "" Or (Not (dlg.FileName.ToUpper.EndsWith("SVG") Or dlg.FileName.ToUpper.EndsWith("DXF") Or dlg.FileName.ToUpper.EndsWith("CF2") Or dlg.FileName.ToUpper.EndsWith("PLT") Or dlg.FileName.ToUpper.EndsWith("PDF") Or dlg.FileName.ToUpper.EndsWith("VXML"))) Then
                Exit Sub
            Else
                FileResult = dlg.FileName
                If FileResult.ToUpper.EndsWith(".PLT") Then
                    ' The added S matches the PLTS case used when the recent list is read back.
                    addTo10Recent(FileResult + "S")
                Else
                    addTo10Recent(FileResult)
                End If
            End If
        End If
        ' The current layout is discarded before any loader runs, and UNDO stays False until a
        ' loading path sets it back.
        CanvasPP.Children.Clear()
        MyPassP.PassElements.Clear()
        UNDO = False
        addStepToUndoRedoList(True)

        RegistraLastLoaded(FileResult)

        Dim stringherinaIniziale As String = FileResult
        If (FileResult.ToUpper.EndsWith("DXF") Or FileResult.ToUpper.EndsWith("CF2") Or FileResult.ToUpper.EndsWith("PLT") Or FileResult.ToUpper.EndsWith("PDF") Or FileResult.ToUpper.EndsWith("VXML")) Then


            ' Both outputs are removed first, so the wait loop below only sees a marker and an
            ' Import.svg from this run.
            File.Delete(My.Application.Info.DirectoryPath & "\semaforo.done")
            File.Delete(My.Application.Info.DirectoryPath & "\Import.svg")
            If (FileResult.ToUpper.EndsWith("DXF")) Then
                ' DXF and CF2 are drawn directly by their loaders, so these paths return without
                ' using the marker wait or the SVG pipeline.
                LoadDXF(FileResult)
                SetZindex()
                DeselectAll()
                ' Info first takes the dialog's file name, which is empty when FileToOpen was
                ' supplied, and is then overwritten with the full path in the Try.
                MyPassP.Info = dlg.FileName.ToString
                UNDO = True
                Try
                    dopNamePass.Content = stringherinaIniziale.Substring(stringherinaIniziale.LastIndexOf("\") + 1)
                    MyPassP.Info = stringherinaIniziale
                Catch
                End Try
                AggiornacboSelectGroup()
                Exit Sub
            ElseIf (FileResult.ToUpper.EndsWith("PLT")) Then
                ' UseGeneric sends this path past the SVG converter to CaricaClipArt once the wait
                ' loop ends.
                Sai2Plt(FileResult, My.Application.Info.DirectoryPath)
                UseGeneric = True
            ElseIf (FileResult.ToUpper.EndsWith("VXML")) Then
                If MyPassP.PassElements.Count > 0 Then
                    mnuItemNew_Click(Me, Nothing)
                End If
                XMLImport(FileResult)
                DeselectAll()
                MyPassP.Info = dlg.FileName.ToString
                Try
                    dopNamePass.Content = stringherinaIniziale.Substring(stringherinaIniziale.LastIndexOf("\") + 1)
                    MyPassP.Info = stringherinaIniziale
                Catch
                End Try
                AggiornaStatusBar()
                Exit Sub
            ElseIf (FileResult.ToUpper.EndsWith("PDF")) Then
                ' The quotes keep a path with spaces as one argument; the marker is written only
                ' after PDF2SVG exits, so the wait loop ends at once.
                Dim proc1 As Process = Process.Start(My.Application.Info.DirectoryPath & "\PDF2SVG", Chr(34) & FileResult & Chr(34))
                proc1.WaitForExit()
                proc1.Dispose()
                File.WriteAllText(My.Application.Info.DirectoryPath & "\semaforo.done", "")
            Else

                LoadCF2(FileResult)
                SetZindex()
                DeselectAll()
                MyPassP.Info = dlg.FileName.ToString
                UNDO = True
                Try
                    dopNamePass.Content = stringherinaIniziale.Substring(stringherinaIniziale.LastIndexOf("\") + 1)
                    MyPassP.Info = stringherinaIniziale
                Catch
                End Try
                AggiornacboSelectGroup()
                Exit Sub

            End If
            ' Polls for up to about 15 seconds, pumping the dispatcher so the window keeps
            ' responding. On timeout, loading goes on with whatever Import.svg holds.
            Dim t0 As Long = Timer
            Do Until File.Exists(My.Application.Info.DirectoryPath & "\semaforo.done") Or Timer - t0 >= 15
                DoEvents(Me.Dispatcher)
            Loop
            ' From here FileResult names the converted Import.svg, while the pass name below still
            ' uses the original path kept in stringherinaIniziale.
            FileResult = My.Application.Info.DirectoryPath & "\Import.svg"
        End If
        If UseGeneric Then
            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            CalcolaCanvasSize()
            ' PLT imports clear the canvas again and load Import.PLT from the application folder
            ' as clip art.
            CaricaClipArt(My.Application.Info.DirectoryPath & "\Import.PLT")
            SetZindex()
            AggiornaInterfaccia()
            AggiornacboSelectGroup()
            Exit Sub
        End If


        Dim converter = New SharpVectors.Converters.FileSvgConverter(MySvgSettings)

        ' If SharpVectors rejects the file, SanitizeSvg rewrites it and FixedSVG.svg is converted
        ' instead; a second failure is not caught here.
        Try
            converter.Convert(FileResult, PathSettings & "\app.xaml")
        Catch ex As Exception
            SanitizeSVGClass.SanitizeSvg(FileResult)
            converter.Convert(My.Application.Info.DirectoryPath & "\FixedSVG.svg", PathSettings & "\app.xaml")
        End Try

        ' One entry is collected per DrawingGroup line of the generated XAML, in document order:
        ' its x:Name value, or an empty string when it has none.
        Dim listaNomi As New List(Of String)
        Dim defarray As String() = File.ReadAllLines(PathSettings & "\app.xaml")
        For nnn = 0 To defarray.Length - 1
            If defarray(nnn).Trim.StartsWith("<DrawingGroup") Then
                If defarray(nnn).IndexOf("x:Name=") > 0 Then
                    ' Adding 8 skips x:Name= plus the opening quote, and the name ends at the next
                    ' quote. Example: x:Name="Layer1" gives Layer1.
                    Dim nome As String = defarray(nnn).Substring(defarray(nnn).IndexOf("x:Name=") + 8)
                    nome = nome.Substring(0, nome.IndexOf(Chr(34)))
                    listaNomi.Add(nome)
                Else

                    listaNomi.Add("")

                End If

            End If
        Next
        ' The first three DrawingGroup entries are dropped so the StructIdx lookup starts past
        ' them; fewer than three groups makes RemoveAt throw.
        listaNomi.RemoveAt(0)
        listaNomi.RemoveAt(0)
        listaNomi.RemoveAt(0)
        StructIdx = 0

        Dim xamlContent = File.ReadAllText(PathSettings & "\app.xaml")
        Dim allnames As New List(Of String)
        ' allnames holds every name found in the XAML text and is handed to each Disegna call.
        allnames = XAMLUtility.ExtractNamesFromXaml(xamlContent)
        Dim xamlTextReader As New StringReader(xamlContent)
        Dim svgXmlReader = XmlReader.Create(xamlTextReader)
        LoadedDrawing = System.Windows.Markup.XamlReader.Load(svgXmlReader)

        Dim Visual As Integer = 100
        Dim ImportedRatio As Double = 1
        Dim MyContent As String = File.ReadAllText(FileResult)
        ' Files containing adobe or vstudio anywhere, in any case, take the fixed scale below; any
        ' other file must carry a height attribute and a viewBox, whose ratio gives user units per
        ' physical unit.
        If MyContent.ToLower.Contains("adobe") Or MyContent.ToLower.Contains("vstudio") Then
            Visual = 1
        Else
            Visual = 0
            ' InStr is 1-based, so adding 7 lands just past the opening quote. The slice keeps up
            ' to and including the closing quote, and dropping three characters removes the quote
            ' and a two-letter unit. Example: height="210mm" gives 210.
            Dim MyImportedHeight As String = MyContent.Substring(InStr(MyContent, "height=") + 7)
            MyImportedHeight = MyImportedHeight.Substring(0, InStr(MyImportedHeight, Chr(34)))
            MyImportedHeight = MyImportedHeight.Substring(0, MyImportedHeight.Length - 3)
            Dim MyValueImported = Val(MyImportedHeight.Replace(Chr(34), ""))

            ' The last space-separated viewBox value is its height. Example: viewBox="0 0 793.7
            ' 1122.5" gives 1122.5, so ImportedRatio is 1122.5 / 210, about 5.345.
            Dim MyCutString As String = MyContent.Substring(InStr(MyContent, "viewBox=") + 8)
            MyCutString = MyCutString.Substring(0, InStr(MyCutString, Chr(34)) - 1)
            MyCutString = MyCutString.Substring(InStrRev(MyCutString, " "))
            ImportedRatio = Val(MyCutString.Replace(Chr(34), "")) / MyValueImported
        End If


        ' Fattore converts SVG user units into the unit in VSettings.UM. The checks run in order,
        ' so a later match (cm over in over mm) wins, and with no match it stays 1. Example: ratio
        ' 5.345 with an mm file and MM setting gives about 0.187, turning 1122.5 units back into
        ' 210 mm.
        Dim Fattore As Double = 1
        If Visual = 0 Then
            Dim SVGContent As String = File.ReadAllText(FileResult)
            If SVGContent.Contains("mm" & Chr(34)) Then
                If VSettings.UM.ToUpper = "MM" Then Fattore = 1 / ImportedRatio
                If VSettings.UM.ToUpper = "INCH" Then Fattore = (1 / 25.4) / ImportedRatio
                If VSettings.UM.ToUpper = "CM" Then Fattore = (1 / 10) / ImportedRatio
            End If
            If SVGContent.Contains("in" & Chr(34)) Then
                If VSettings.UM.ToUpper = "MM" Then Fattore = 25.4 / ImportedRatio
                If VSettings.UM.ToUpper = "INCH" Then Fattore = 1 / ImportedRatio
                If VSettings.UM.ToUpper = "CM" Then Fattore = 2.54 / ImportedRatio
            End If
            If SVGContent.Contains("cm" & Chr(34)) Then
                If VSettings.UM.ToUpper = "MM" Then Fattore = 10 / ImportedRatio
                If VSettings.UM.ToUpper = "INCH" Then Fattore = (1 / 2.54) / ImportedRatio
                If VSettings.UM.ToUpper = "CM" Then Fattore = 1 / ImportedRatio
            End If
        Else
            Fattore = 0.35277777777777775 / VSettings.ConvertFactor
        End If


        ' The material size is the clip rectangle of the first child, scaled by Fattore and
        ' formatted with FormatString.
        MyPassP.Width = Format(CType(LoadedDrawing.Children(0).clipgeometry, RectangleGeometry).Bounds.Width * Fattore, VSettings.FormatString)
        MyPassP.Height = Format(CType(LoadedDrawing.Children(0).clipgeometry, RectangleGeometry).Bounds.Height * Fattore, VSettings.FormatString)

        lblMatWValue.Content = MyPassP.Width
        lblMatHValue.Content = MyPassP.Height
        Dim ah As Double = 0
        If MyContent.ToLower.Contains("vstudio") Then
            ' For vstudio files ah keeps only the fractional part of the unscaled height, then
            ' scales it. Example: height 297.4 with Fattore 1 gives 0.4.
            ah = Format(CType(LoadedDrawing.Children(0).clipgeometry, RectangleGeometry).Bounds.Height, VSettings.FormatString)
            ah = (ah - Math.Truncate(ah)) * Fattore
        End If


        CalcolaCanvasSize()
        DoEvents(Me.Dispatcher)
        ListaColoriSconosciuti.Clear()
        ' Children are drawn in order, with the dispatcher pumped between them. Each DrawingGroup
        ' is a cutting group numbered by CutGroup and labelled "(n) name", or just "n" when
        ' unnamed, and IgnoraCuttingGroup blanks the label. A False from Disegna stops the import
        ' early.
        For Each F1 In LoadedDrawing.Children(0).children
            DoEvents(Me.Dispatcher)

            If TypeOf F1 Is DrawingGroup Then
                CutGroup += 1
                Dim SVGName As String
                If Not listaNomi.Item(StructIdx) = "" Then
                    SVGName = "(" & CutGroup.ToString & ") " & listaNomi.Item(StructIdx)
                Else
                    SVGName = CutGroup.ToString
                End If
                If VSettings.IgnoraCuttingGroup Then SVGName = ""
                If Not Disegna(F1, Visual, Fattore, SVGName, ah, allnames) Then Exit For

            Else

                If Not Disegna(F1, Visual, Fattore, "", ah, allnames) Then Exit For
            End If
            AggiornacboSelectCutType()

        Next
        ' CutGroup restarts at 0 so the next import numbers its groups from 1 again.
        CutGroup = 0

        AggiornacboSelectGroup()
        Try
            ' The label shows only the file name after the last backslash, while Info keeps the
            ' full original path rather than Import.svg.
            dopNamePass.Content = stringherinaIniziale.Substring(stringherinaIniziale.LastIndexOf("\") + 1)
            MyPassP.Info = stringherinaIniziale
        Catch
        End Try


        UNDO = True
    End Sub


End Class
