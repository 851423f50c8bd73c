Imports System.Xml.Serialization
''' <summary>
''' Cutting statistics: one record per cutting cycle (Lavorazione.Cut), grouped by month and day,
''' kept in DataRecording.xml in the settings' DataRecordingPath (backed up by 008 with the
''' statistics).
''' </summary>
Public Class DataRecording
    Public Property Months As New List(Of DataRecordingMonth)

    Shared Function FileName() As String
        Return LavorazioneShared.VSettings.DataRecordingPath & "\DataRecording.xml"
    End Function

    ''' <summary>
    ''' If the file is missing, this returns an empty record.
    ''' </summary>
    Shared Function ReadXML() As DataRecording
        Dim dr As New DataRecording
        If File.Exists(FileName) Then
            Dim ser As New XmlSerializer(GetType(DataRecording))
            Using fs As FileStream = File.Open(FileName, FileMode.Open)
                dr = ser.Deserialize(fs)
            End Using
        End If
        Return dr
    End Function

    Public Sub WriteXML()
        Directory.CreateDirectory(LavorazioneShared.VSettings.DataRecordingPath)
        Dim ser As New XmlSerializer(GetType(DataRecording))
        Using fs As FileStream = File.Create(FileName)
            ser.Serialize(fs, Me)
        End Using
    End Sub
End Class

Public Class DataRecordingMonth
    Public Property Month As String
    Public Property Days As New List(Of DataRecordingDay)

    Public Sub New()
    End Sub

    Public Sub New(ByVal MonthNumber As Integer)
        Month = MonthName(MonthNumber)
    End Sub
End Class

Public Class DataRecordingDay
    Public Property DayOfMonth As Integer
    Public Property Cycles As New List(Of DataRecordingCuttingCycle)

    Public Sub New()
    End Sub

    Public Sub New(ByVal Day As Integer)
        DayOfMonth = Day
    End Sub
End Class

Public Class DataRecordingCuttingCycle
    Public Property StartTime As Date = Now
    Public Property EndTime As String
    ''' <summary>"COMPLETED", "EMERGENCY", "ERROR", ...</summary>
    Public Property EndMode As String
    ''' <summary>Seconds from StartTime to the end of the cycle.</summary>
    Public Property CuttingTime As Long
    Public Property CuttingTimePerPiece As Double
    Public Property Pieces As Long
    Public Property Projects As New List(Of DataRecordingProject)
End Class
