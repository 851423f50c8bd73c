Imports System.Data.SqlClient
Imports System.Printing
Imports System.Drawing.Printing
Partial Public Class SceltaTemplate
    Inherits System.Windows.Window


End Class
