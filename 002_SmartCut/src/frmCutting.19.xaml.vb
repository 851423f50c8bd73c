' Turns an SVG file into a pass and saves it as a VDS file. SharpVectors first renders the SVG to
' an app.xaml file, which is then reloaded as a WPF drawing. A scale factor worked out from the
' raw SVG text is used to size the pass, and each child of the first drawing group goes to Disegna
' with that factor. The shared passToSave and lstUtensiliSVG are reset at the start, and the
' return value is the path of the saved file.
Imports System.IO
Imports System.Text
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Xml
Imports VStudioClass
Imports VStudioClass.SanitizeSVGClass
Imports _0_WPFLibrary.XAMLUtility
Imports _0_WPFLibrary

Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL.WattrezzaturaExt
Imports VStudioWDLL.WDepCache
Imports VStudioWDLL.WProgettoExt


Partial Public Class frmCutting
    Inherits System.Windows.Window

    '
    '

    Private Function convertiSVG(ByVal FileToLoad As String) As String
        passToSave.PassElements.Clear()
        Dim i As Integer
        ' Blanks the 11 entries at indices 0 to 10, so lstUtensiliSVG must hold at least that
        ' many.
        For i = 0 To 10
            lstUtensiliSVG(i) = "" ' Svuota la lista degli utensili
        Next
        '
        Dim settings As New SharpVectors.Renderers.Wpf.WpfDrawingSettings
        settings.IncludeRuntime = False
        ' Text is rendered as geometry, so it reaches Disegna as paths.
        settings.TextAsGeometry = True
        settings.OptimizePath = False
        Dim Filename = FileToLoad
        Dim mConverter As New SharpVectors.Converters.FileSvgConverter(settings)
        Try
            mConverter.Convert(Filename, PathSettings & "\app.xaml")
        Catch ex As Exception
            ' If the first conversion throws, SanitizeSvg runs and the conversion is retried on
            ' FixedSVG.svg in the application folder; a second failure is not caught.
            SanitizeSvg(Filename)
            mConverter.Convert(My.Application.Info.DirectoryPath & "\FixedSVG.svg", PathSettings & "\app.xaml")
        End Try

        Dim s As String = File.ReadAllText(PathSettings & "\app.xaml")
        ' The layer names are read from the XAML text before it is loaded and are passed on to
        ' every Disegna call.
        Dim lstPath As List(Of String) = XAMLUtility.ExtractNamesFromXaml(s) ' carica in una lista l'elenco dei layer
        Dim reader As XmlReader = XmlReader.Create(New StringReader(s))
        SvgDrawing = XamlReader.Load(reader)
        Dim Illustrator As Integer = 100 '0= Affinity 1= Adobe
        Dim ConvertFactorSVG As Double = 1.0
        Dim s2 As String = File.ReadAllText(Filename)
        ' A file whose text lacks "adobe" takes the Affinity branch, where ConvertFactorSVG is the
        ' viewBox height divided by the height attribute.
        If s2.ToLower.Contains("adobe") = False Then
            Illustrator = 0
            'Ricava il rapporto di conversione da questo
            Dim tmp As String = s2.Substring(InStr(s2, "height=") + 7)
            '
            tmp = tmp.Substring(0, InStr(tmp, """"))
            ' Drops the closing quote and a two-letter unit, so height="150mm" gives 150.
            tmp = tmp.Substring(0, tmp.Length - 3)
            Dim hh As Double = Val(tmp.Replace("""", ""))
            tmp = s2.Substring(InStr(s2, "viewBox=") + 8)
            tmp = tmp.Substring(0, InStr(tmp, """") - 1)
            ' Keeps the text after the last space, so viewBox="0 0 1000 2464.5" gives 2464.5, and
            ' ConvertFactorSVG becomes 2464.5/150 = 16.43.
            tmp = tmp.Substring(InStrRev(tmp, " "))
            Dim vv As Double = Val(tmp.Replace("""", ""))
            ' hh = 2464.5 : vv rappresenta l' altezza del foglio in mm : es 150.000
            ConvertFactorSVG = vv / hh
        Else
            Illustrator = 1
        End If
        Dim ConvertFactor As Double = 1.0
        '
        If Illustrator = 0 Then
            ' Nel caso di affinity bisogna capire quale e' l'unita di misura del file e se è diversa dall unita di misura
            ' dell'app,convertire.
            ' Ricavare rapporto
            Dim sFile As String = File.ReadAllText(Filename)
            ' The unit checks run in this order, so a later match wins. If nothing matches, or UM
            ' is none of MM, INCH or CM, the factor stays 1. With mm and MM, 1/16.43 maps viewBox
            ' units back to millimetres.
            If sFile.Contains("mm""") Then
                If VSettings.UM.ToUpper = "MM" Then ConvertFactor = 1 / ConvertFactorSVG
                If VSettings.UM.ToUpper = "INCH" Then ConvertFactor = 1 / (25.4) / ConvertFactorSVG
                If VSettings.UM.ToUpper = "CM" Then ConvertFactor = 0.1 / ConvertFactorSVG
            End If
            If sFile.Contains("in""") Then
                If VSettings.UM.ToUpper = "MM" Then ConvertFactor = 25.4 / ConvertFactorSVG
                If VSettings.UM.ToUpper = "INCH" Then ConvertFactor = 1.0 / ConvertFactorSVG
                If VSettings.UM.ToUpper = "CM" Then ConvertFactor = 2.54 / ConvertFactorSVG
            End If
            If sFile.Contains("cm""") Then
                If VSettings.UM.ToUpper = "MM" Then ConvertFactor = 10.0 / ConvertFactorSVG
                If VSettings.UM.ToUpper = "INCH" Then ConvertFactor = 0.39370078740157477 / ConvertFactorSVG
                If VSettings.UM.ToUpper = "CM" Then ConvertFactor = 1.0 / ConvertFactorSVG
            End If
        Else
            ' 0.35277… is 25.4/72, the millimetres in one point.
            ConvertFactor = 0.35277777777777775 / VSettings.ConvertFactor
        End If
        '
        passToSave.Width = (Format(CType(SvgDrawing.Children(0).clipgeometry, RectangleGeometry).Bounds.Width * ConvertFactor, VSettings.FormatString))
        passToSave.Height = (Format(CType(SvgDrawing.Children(0).clipgeometry, RectangleGeometry).Bounds.Height * ConvertFactor, VSettings.FormatString))
        '
        DoEvents(Dispatcher)
        For Each o In SvgDrawing.Children(0).children ' Carica il Nodo da leggere a tutti i layer trovati
            DoEvents(Dispatcher)
            ' Conversion stops at the first element for which Disegna returns False; the pass is
            ' still saved.
            If Disegna(o, Illustrator, ConvertFactor, lstPath) = False Then
                Exit For
            End If
        Next
        passToSave.isBox = True
        passToSave.Info = FileToLoad
        ' A fixed file name is used, so each call overwrites the previous result.
        Salva(PathSettings & "\AppPassSVG.VDS", passToSave)
        Return PathSettings & "\AppPassSVG.VDS"
    End Function
End Class
