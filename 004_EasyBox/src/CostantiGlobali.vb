' Holds module-wide values; RADIANTE equals 180/π, so multiplying radians by it yields degrees.
Option Strict On
Module CostantiGlobali
    Public PEN_SIZE As Object = 1.8
    Public Const PUNTIARCO As Integer = 100
    Public Const ELLIPSE_POINT As Integer = 400
    Public RADIANTE As Object = 180 / Math.PI
    Public TOLLERANZA_SNAP As Integer = 7
End Module
