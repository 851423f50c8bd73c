Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Windows.Xps.XpsDocumentWriter
Imports System.Windows.Xps
Imports System.Printing
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Partial Public Class SceltaTemplate
    Inherits System.Windows.Window
#Region "var"
#End Region
End Class
