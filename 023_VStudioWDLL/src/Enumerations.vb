''' <summary>
''' Names 020 VDriver uses for the MessaggioLavorazione.Type codes the job sends (the same codes
''' 011's WMessaggioLavorazione.Show switches on): 1 layer start, 2 and 7 panel message, 3 and 4
''' tool messages, 8 cutting.
''' </summary>
Public Class Enumerations
    Public Enum TiposMM
        MPause = 1
        Standby = 2
        MBlade = 3
        MHead = 4
        LoggedIn = 7
        MStop = 8
    End Enum
End Class
