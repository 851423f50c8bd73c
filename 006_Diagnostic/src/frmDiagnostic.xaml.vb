' Declares state for a WPF window partial class: a slider reference, the last command string and
' two double values.
#Region "Imports"
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.ServiceModel
Imports Diagnostic.OmronFinsClass

#End Region


Partial Public Class frmDiagnostic
    Inherits System.Windows.Window


#Region "Variable"
    Dim sliderON As Slider
    Private lastcommand As String
    Dim GiriX As Double
    Dim GiriY As Double

#End Region

End Class
