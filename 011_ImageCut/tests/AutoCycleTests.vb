''' <summary>
''' The automatic cycle with the sheet feeder keeps its job list in cicloauto.dat (read at start-up into the work-list
''' grid, written on every add/edit/remove) and the finished cycles in StoricoCicli.xml (TerminaCicloAuto adds
''' CurrentDatiCiclo to WorkingCycleHistory and writes it; cmdInfoCiclo opens it).
''' </summary>
Public Class AutoCycleTests
    <Fact>
    Public Sub JobListReadsBackAfterRestart()
        ' A new GUID in the file name keeps this file apart from the program's own cicloauto.dat
        ' and from parallel runs, and the Finally deletes it even when an assertion fails.
        Dim f As String = Path.Combine(Path.GetTempPath(), "cicloauto_" & Guid.NewGuid().ToString("N") & ".dat")
        Try
            Dim lista As New List(Of CicloAutomatico) From {
                New CicloAutomatico With {.N = 1, .Path = "C:\jobs\a.svg", .Qty = 5, .Done = 2},
                New CicloAutomatico With {.N = 2, .Path = "C:\jobs\b.pdf", .Qty = 1, .Done = 0}}
            ' The first job is written with Done 2 of Qty 5, so the read-back checks that partial
            ' progress survives along with the job list.
            CicloAutomatico.WriteToFile(f, lista)
            Dim letta = CicloAutomatico.ReadFromFile(f)
            Assert.Equal(2, letta.Count)
            Assert.Equal("C:\jobs\a.svg", letta(0).Path)
            ' FileName is never set in the list that is written, so "a.svg" must come from Path,
            ' either when the file is read or inside the property itself.
            Assert.Equal("a.svg", letta(0).FileName)
            Assert.Equal(5, letta(0).Qty)
            Assert.Equal(2, letta(0).Done)
            ' The second entry keeps its N and comes back second, so the file keeps the order of
            ' the list.
            Assert.Equal(2, letta(1).N)
        Finally
            File.Delete(f)
        End Try
    End Sub

    <Fact>
    Public Sub FinishedCycleIsKeptInHistoryWithItsProjects()
        ' WriteXML takes no path, so it writes to the fixed location that the Finally deletes,
        ' replacing whatever history was there.
        Dim h As New WorkingCycleHistory
        Dim ciclo As New DatiCiclo With {.WorkCycleID = "20261214-101500", .StartDate = "14/12/2026", .StartTime = "10:15",
                                          .StopDate = "14/12/2026", .StopTime = "11:00", .Result = "FINISHED"}
        ciclo.ListaProgetti.Add(New ProgettoDelCiclo With {.WorkCycleID = ciclo.WorkCycleID, .ProjectName = "C:\jobs\a.svg", .Done = 4, .Waste = 1})
        h.ListaCicli.Add(ciclo)
        h.WriteXML()
        Try
            ' ReadXML is Shared and returns a new history, so these checks see what came back from
            ' the file and not the instance h.
            Dim letta = WorkingCycleHistory.ReadXML()
            Assert.Single(letta.ListaCicli)
            Assert.Equal("FINISHED", letta.ListaCicli(0).Result)
            Assert.Equal("20261214-101500", letta.ListaCicli(0).WorkCycleID)
            Assert.Single(letta.ListaCicli(0).ListaProgetti)
            Assert.Equal(4, letta.ListaCicli(0).ListaProgetti(0).Done)
            Assert.Equal(1, letta.ListaCicli(0).ListaProgetti(0).Waste)
        Finally
            File.Delete(My.Application.Info.DirectoryPath & "\StoricoCicli.xml")
        End Try
    End Sub

    <Fact>
    Public Sub TruncatedHistoryFileCanBeRewrittenAfterFailedRead()
        Dim f As String = Path.GetDirectoryName(GetType(WorkingCycleHistory).Assembly.Location) & "\StoricoCicli.xml"
        ' The text stops inside an element, so the file is not well-formed XML.
        File.WriteAllText(f, "<?xml version=""1.0"" encoding=""utf-8""?><WorkingCycleHistory><WorkingCycle><WorkCycleID>2026")
        Try
            ' ThrowsAny accepts any exception type, because the test only needs the read to fail.
            Assert.ThrowsAny(Of Exception)(Function() WorkingCycleHistory.ReadXML())
            Dim h As New WorkingCycleHistory
            h.ListaCicli.Add(New DatiCiclo With {.WorkCycleID = "20261214-101500", .Result = "NOT FINISHED"})
            ' The next read finds exactly one cycle, so WriteXML must replace the damaged file
            ' completely rather than add to it.
            h.WriteXML()
            Dim letta = WorkingCycleHistory.ReadXML()
            Assert.Single(letta.ListaCicli)
            Assert.Equal("NOT FINISHED", letta.ListaCicli(0).Result)
        Finally
            File.Delete(f)
        End Try
    End Sub
End Class
