''' <summary>
''' Shared numeric constants for drawing, snapping and curve point counts.
''' </summary>
Public Class Costanti
    Public Shared PEN_SIZE = 1.3
    ''' <summary>
    ''' Equals 180/π, the number of degrees in one radian.
    ''' </summary>
    Public Shared RADIANTE = 57.29577
    Public Shared TOLLERANZA_SNAP As Integer = 7
    Public Shared PUNTIARCO = 100
    Public Shared ELLIPSE_POINT = 400

End Class
