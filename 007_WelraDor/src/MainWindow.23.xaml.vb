Imports System.Xml, System.Data.SqlClient, System.Data, System.Linq, System.IO, System.Text, System.Deployment.Application, System.Windows.Threading, System.Windows.Navigation, System.Net, System.Threading
Imports SelnovelSL.WPFSupports, Microsoft.Win32, System.Windows, System.Windows.Controls, System.Collections.ObjectModel, System.Text.RegularExpressions, Dorlenix.WPFSupports, System.Windows.Media, System.Windows.Media.Animation
Imports Dorlenix.WPFSupports.StringTools
Imports Dorlenix.WPFSupports.VFWStyles, System.Linq.Expressions

Partial Public Class MainWindow : Inherits System.Windows.Window
#Region "Properties"

#End Region
End Class
