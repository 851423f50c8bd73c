''' <summary>
''' Program-wide constants and fields; untyped PEN_SIZE and RADIANTE are Object, not Double.
''' </summary>
Module CostantiGlobali
    Public Const PUNTIARCO As Integer = 100
    Public Const ELLIPSE_POINT As Integer = 400
    Public PEN_SIZE = 1.3
    Public RADIANTE = 57.29577
    Public TOLLERANZA_SNAP As Integer = 3
    Public TOLLERANZA_SNAP_PX As Integer = 7
    Public Const ImageSoloLayerZero As Boolean = True
End Module
