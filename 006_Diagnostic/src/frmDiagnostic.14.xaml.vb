Imports System
Imports System.IO.Ports
Imports System.Management
Imports System.Timers
Imports Ionic.Utils.Zip
Imports System.Windows.Threading
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Controls

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

#Region "Fields"
#End Region
End Class
