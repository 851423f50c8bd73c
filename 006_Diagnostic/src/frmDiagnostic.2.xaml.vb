Imports System.Management 'Add reference manually
Partial Public Class frmDiagnostic
End Class
