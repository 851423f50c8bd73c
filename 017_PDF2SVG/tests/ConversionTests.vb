Imports System.Diagnostics
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer

' PDF2SVG is run as 011 and 004 run it: the exe with the PDF path, under Mono and Xvfb (the work runs in
' frmMain's Load, which ends the process). Its output lands beside the exe.
Public Class ConversionTests

    ''' <summary>
    ''' CodeBase is a file URI, so Uri.LocalPath turns it into a path; the folder is where
    ''' PDF2SVG.exe sits and where its output is looked for.
    ''' </summary>
    Private Shared ReadOnly ExeDir As String = Path.GetDirectoryName(New Uri(GetType(PDF2SVG.frmMain).Assembly.CodeBase).LocalPath)

    ''' <summary>
    ''' Each argument is a {width, height} pair and becomes one page carrying the same rectangle and
    ''' line, e.g. {595.5, 842} gives a single page of that size.
    ''' </summary>
    Private Shared Function MakePdf(ParamArray sizes As Double()()) As String
        Dim builder As New PdfDocumentBuilder()
        For Each s In sizes
            Dim page = builder.AddPage(s(0), s(1))
            page.DrawRectangle(New PdfPoint(10, 20), 100, 50, 1, False)
            page.DrawLine(New PdfPoint(10, 20), New PdfPoint(110, 70), 2)
        Next
        ' A GUID name keeps runs apart; RunPdf2Svg deletes the file when done.
        Dim pdf As String = Path.Combine(Path.GetTempPath(), "pdf2svg_" & Guid.NewGuid().ToString("N") & ".pdf")
        File.WriteAllBytes(pdf, builder.Build())
        Return pdf
    End Function

    Private Shared Sub RunPdf2Svg(pdf As String)
        ' A display of its own (Xvfb prints the number it took); both processes are ended here.
        Using xvfb = Process.Start(New ProcessStartInfo("Xvfb", "-displayfd 1 -screen 0 1024x768x24 -nolisten tcp") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Try
                ' With -displayfd 1, Xvfb writes the display number it picked to standard output
                ' once it is ready, so reading the first line both waits for the server and names
                ' it.
                Dim riga = xvfb.StandardOutput.ReadLineAsync()
                Assert.True(riga.Wait(20000), "Xvfb gave no display")
                Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(ExeDir, "PDF2SVG.exe") & """ """ & pdf & """")
                psi.UseShellExecute = False
                ' MONO_IOMAP=all lets Mono resolve paths regardless of case and backslashes.
                psi.EnvironmentVariables("MONO_IOMAP") = "all"
                psi.EnvironmentVariables("DISPLAY") = ":" & riga.Result.Trim()
                Using p = Process.Start(psi)
                    Dim finito As Boolean = p.WaitForExit(120000)
                    ' finito is taken before the kill, so a hung run is still reported as a
                    ' failure after being stopped.
                    If Not finito Then p.Kill() : p.WaitForExit(10000)
                    Assert.True(finito, "PDF2SVG did not end")
                End Using
            Finally
                xvfb.Kill()
                xvfb.WaitForExit(10000)
                File.Delete(pdf)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub OnePage_WritesImportSvgWithPageSizeAndMarker()
        ' Deleting first keeps a file from an earlier run from passing the test; File.Delete does
        ' nothing when the file is absent.
        Dim target As String = Path.Combine(ExeDir, "Import.svg")
        File.Delete(target)
        RunPdf2Svg(MakePdf({595.5, 842}))

        Dim lines As String() = File.ReadAllLines(target)
        Assert.StartsWith("<svg", lines(2))
        Assert.EndsWith(" width=""595.5"" height=""842"" > ", lines(2))
        Assert.Equal("<!-- VSTUDIO  # 595.5# 842# -->", lines.Last())
        ' The rewritten file is still an SVG document.
        Assert.Equal("svg", Xml.Linq.XDocument.Load(target).Root.Name.LocalName)
    End Sub

    <Fact>
    Public Sub SeveralPages_EachFileGetsItsOwnPageSize()
        ' Several pages are written as Import_1.SVG, Import_2.SVG and so on, so both are cleared
        ' before the run.
        For i As Integer = 1 To 2
            File.Delete(Path.Combine(ExeDir, "Import_" & i & ".SVG"))
        Next
        RunPdf2Svg(MakePdf({300, 200}, {400, 500}))

        Dim page1 As String() = File.ReadAllLines(Path.Combine(ExeDir, "Import_1.SVG"))
        Dim page2 As String() = File.ReadAllLines(Path.Combine(ExeDir, "Import_2.SVG"))
        Assert.EndsWith(" width=""300"" height=""200"" > ", page1(2))
        Assert.Equal("<!-- VSTUDIO  # 300# 200# -->", page1.Last())
        Assert.EndsWith(" width=""400"" height=""500"" > ", page2(2))
        Assert.Equal("<!-- VSTUDIO  # 400# 500# -->", page2.Last())
    End Sub

End Class
