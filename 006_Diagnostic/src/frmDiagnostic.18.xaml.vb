Imports Microsoft.Win32
Imports System.ServiceModel
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports System.Windows
Imports System.Windows.Markup
Imports Ionic.Utils.Zip
Imports VB6 = Microsoft.VisualBasic.Compatibility
Imports System.Math
Imports VecTorSharp.GCode
Imports VecTorSharp.Common

''' <summary>
''' frmDiagnostic.xaml 
''' </summary>
Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

End Class
