Imports System.Threading.Thread
Imports System.IO.File
Imports System.Management
Partial Public Class frmDiagnostic
    Inherits System.Windows.Window


End Class
