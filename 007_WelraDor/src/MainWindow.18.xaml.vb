Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports VStudioClass
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Security.Permissions
Imports System.Windows.Markup
Imports System.Windows.Controls

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
