Imports System.IO.Packaging
Imports System.Net.Mail
Imports System.Windows.Markup.XamlReader
Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Printing
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CrystalDecisions.ReportSource
Imports System.IO.File
Imports System.Windows.Media.Animation
Imports System.Drawing.Drawing2D
Imports MSCalTextboxLib
Imports Create_Signature
Imports System.Threading.Thread
Imports SharpVectors.Converters
Imports SharpVectors.Renderers
Imports SharpVectors.Renderers.Wpf
Imports System.Windows.Xps.Packaging

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
