''' <summary>
''' Two holders of shared string codes, one for machine run states and one for event severities;
''' they are mutable fields rather than constants, so any code can reassign them.
''' </summary>
Friend NotInheritable Class Status
    Public Shared CriticalStop As String = "CRITICALSTOP"
    Public Shared Pause As String = "PAUSE"
    Public Shared Running As String = "RUNNING"
    Public Shared Stop_ As String = "STOP"
    Public Shared Idle As String = "IDLE"
    Public Shared Jogging As String = "JOGGING"
End Class

Friend NotInheritable Class EventTypes
    Public Shared Error_ As String = "ERROR"
    Public Shared Warning As String = "WARNING"
    Public Shared Info As String = "INFO"
End Class
