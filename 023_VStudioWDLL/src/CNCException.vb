''' <summary>
''' Machine error raised by the command layer (LavorazioneShared) and by the hosts (002, 011, 020).
''' Code is the error number; Message is the controller's reply or detail text; Posizioni the axis
''' positions read when the error was found. -1000 is the operator's stop and reads "Stopped".
''' </summary>
Public Class CNCException
    Inherits Exception

    Public ReadOnly Property Code As Integer
    Public ReadOnly Property Posizioni As String

    Public Sub New(ByVal Code As Integer, Optional ByVal Risposta As String = "", Optional ByVal Posizioni As String = "")
        MyBase.New(Risposta)
        Me.Code = Code
        Me.Posizioni = Posizioni
    End Sub

    ''' <summary>
    ''' The text shown to the operator: "Stopped" for -1000, else the error number with the
    ''' positions or text given with it.
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            If Code = -1000 Then Return "Stopped"
            If Posizioni = "" Then Return "CNC Error " & Code
            Return "CNC Error " & Code & " " & Posizioni
        End Get
    End Property
End Class
