''' <summary>
''' Raises Evento for the window's event test (frmCutting: WithEvents testEventSource, DoWork2 calls test).
''' </summary>
Public Class TestEvent
    Public Event Evento(ByVal te As TestEvent, ByVal i As Boolean)

    Public Sub test(ByVal valore As Integer)
        RaiseEvent Evento(Me, valore > 0)
    End Sub
End Class
