Option Strict On
Option Explicit On

Imports System.Windows.Threading
Imports System.IO.Ports
Imports Microsoft.Win32
Imports Ionic.Utils.Zip
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Windows


Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

#Region "declaration"


#End Region

End Class
