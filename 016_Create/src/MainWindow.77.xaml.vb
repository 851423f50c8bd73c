Imports System
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Annotations
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports VB = Microsoft.VisualBasic
Imports VStudioClass
Imports System.Drawing
Imports System.Data.OleDb
Imports System.Windows.Input.Keyboard
Imports pco
Imports System.Windows.Forms.SendKeys

Partial Public Class MainWindow
    Inherits Window


#Region "CustomVariables"

#End Region


End Class
