Imports System.Data.OleDb
Imports System.IO.Ports
Imports System.Globalization.CultureInfo
Imports VB = Microsoft.VisualBasic
Imports WinForms = System.Windows.Forms
Imports System.Net.Mail

Partial Public Class MainWindow
    Inherits Window

#Region "Variabili MainWindows"

#Region "Variabili per definire i controlli usati per il controllo dell'opacita' immagini"
    '--------------
    ' Dichiarazioni per ModificheVA
    '--------------

#End Region

#End Region

#Region "Metodi MainWindows"

#Region "Metodi Funzioni opacita' immagini"

    '-----------------------
    ' Funzioni modifiche VA
    '-----------------------


#End Region

#End Region

End Class
