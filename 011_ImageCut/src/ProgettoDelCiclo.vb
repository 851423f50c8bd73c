''' <summary>
''' Links a work cycle ID to a project name, with its done and waste counts.
''' </summary>
Public Class ProgettoDelCiclo
    Public Property WorkCycleID As String = ""
    Public Property ProjectName As String = ""
    Public Property Done As Long
    Public Property Waste As Long

End Class
