' Partial WPF window class holding a Mat, a CuttingParameter and three Boolean flags.
Imports VStudioClass
Imports System.Windows



Partial Public Class frmEditMat
    Inherits System.Windows.Window

    ''' <summary>
    ''' Public, so callers outside the window can read or assign it.
    ''' </summary>
    Public CurrentMat As Mat

    Private CurrentCutPar As CuttingParameter
    Private InibisciComboSelChanged As Boolean
    Private DaPagCorrections As Boolean
    Private DaSave As Boolean


End Class
