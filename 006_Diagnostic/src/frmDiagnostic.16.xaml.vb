Imports System
Imports Microsoft.Win32
Imports System.ServiceModel
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls

Imports Ionic.Utils.Zip

Imports DiagnosticClass.DgnDbClass.DBDgnClass

Imports Diagnostic.XML_DGN
Imports Diagnostic.XML_SMART
Imports Diagnostic.StatisticheClass
Imports Diagnostic.GrpTaskClass


Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

    'Dichiarazione componenti Xaml per VS
End Class
