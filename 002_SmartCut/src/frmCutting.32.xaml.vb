Imports VStudioClass
Imports System.Windows.Markup
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports VStudioWDLL
Imports System.IO.Pipes

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Variabili del prodotto"

#Region "Variabili a vuoto"
    ''' <summary>
    ''' Dim at class level makes this field private to frmCutting, yet visible from every partial
    ''' file of the class; each new window starts with it False.
    ''' </summary>
    Dim GestioneChange As Boolean = False
#End Region

#Region "Lavorazioni"
#End Region


#End Region

#Region "XAML variables"
#End Region

End Class
