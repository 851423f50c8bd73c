Imports System.IO.Ports
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Net.Mail
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Math
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Markup
Imports SharpVectors.Converters
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region "Fields 4"

#End Region

End Class
