Imports System.Windows.Threading
Imports System.Windows
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports System.IO.Ports
Imports System.Data.SqlClient
Imports Diagnostic.StaticClass
Imports System.Windows.Controls

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

End Class
