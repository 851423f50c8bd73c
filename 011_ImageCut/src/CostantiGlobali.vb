''' <summary>
''' Shared drawing settings: pen width, degrees per radian, curve point counts, snap tolerance.
''' </summary>
Module CostantiGlobali
    Public PEN_SIZE As Object = 1.3
    Public RADIANTE As Object = 57.29577
    Public Const PUNTIARCO As Integer = 100
    Public Const ELLIPSE_POINT As Integer = 400
    Public TOLLERANZA_SNAP As Integer = 7

End Module
