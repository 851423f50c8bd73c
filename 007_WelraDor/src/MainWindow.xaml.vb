Imports VB = Microsoft.VisualBasic
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls.Primitives

Imports VStudioClass

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Dim MyEBSettings As VStudioClass.EBSettings
    Dim MyICSettings As VStudioClass.ICSettings
    ''' <summary>
    ''' As a Long this starts at zero, not at a machine limit. A fractional value stored through
    ''' CLng or an implicit conversion is rounded half to even: 2.5 becomes 2, 3.5 becomes 4.
    ''' </summary>
    Dim VelocitàMaxG0 As Long

    'Variabili Materiali

    'Variabile Aperture

    'Tools
    ''' <summary>
    ''' actualTool is a Tools while ActualDetTool is a ToolsDetail, the element type of
    ''' listaDetTools. The two are separate fields, so assigning one does not change the other.
    ''' </summary>
    Dim actualTool As Tools
    Dim ActualDetTool As ToolsDetail

    'Machine Parameters 


End Class
