Imports System.IO.Ports
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports System.Math
Imports System.Management
Imports Utility
Imports CrossCutting
Imports System.ServiceModel
Imports System.Windows.Interop
Imports Microsoft.Win32

Imports Ionic.Utils.Zip

Imports dorvoNix

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

#Region "from new part"
#End Region

End Class
