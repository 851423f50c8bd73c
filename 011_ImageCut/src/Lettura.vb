' Holds one reading: a list of PassElement items, a list of points, a starting point and an
' identifier.
Imports System.Collections.Generic
Imports VStudioWDLL
Imports Microsoft.Win32
Imports System.Windows


Public Class Lettura
    Public PassList As New List(Of PassElement)
    Public CMList As New List(Of Point)
    Public PosizionePrimoCrocinoPersort As New Point


    Public IdLettura As String

End Class
