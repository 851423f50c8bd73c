Imports System.Data.OleDb
Imports System.Math
Imports System.Windows.Media.Media3D
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
Imports System.Windows.ResourceDictionary
Imports System.Windows.Threading
Imports System.Drawing.Imaging

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Declaration"

#End Region

End Class
