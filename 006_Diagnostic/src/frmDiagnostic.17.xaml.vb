Option Explicit On
Imports System.Data.SqlClient
Imports System.Management
Imports Ionic.Utils.Zip
Imports Microsoft.Win32

Imports System.Windows.Threading




Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

End Class
