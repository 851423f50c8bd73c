''' <summary>
''' One working cycle of the automatic feeder: its ID, start and stop, how it ended and the projects
''' cut in it. Kept in StoricoCicli.xml through WorkingCycleHistory.
''' </summary>
<Serializable()> _
Public Class DatiCiclo
    Public Property WorkCycleID As String = ""
    Public Property StartDate As String = ""
    Public Property StartTime As String = ""
    Public Property StopDate As String = ""
    Public Property StopTime As String = ""
    Public Property Result As String = ""
    Public Property ListaProgetti As New List(Of ProgettoDelCiclo)

End Class
