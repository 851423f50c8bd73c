' Declares the private fields of the WPF main window, and imports WPF shape, animation, effect,
' document and threading types plus several project namespaces so they can be used unqualified.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Threading.Thread
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Controls
Imports System.Windows.Controls.ControlTemplate
Imports System.Windows.Documents
Imports System.Windows.Threading
Imports _0_WPFLibrary
Imports VStudioClass
Imports MyTextBox
Imports Create.WPFDemo

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private SelectedGuideLine As String

    ''' <summary>
    ''' Typed as the base Shape class, so any WPF shape can be stored here.
    ''' </summary>
    Private rubberBand As Shape

    Private PreviousRotation As Double

    Private PercentX As Double
    Private PercentY As Double
    Private clickDiDestro As Boolean
    Private colore As Color
    Private PelementCASVG As PassElement
    Private NewpelCASVG As Boolean
    ''' <summary>
    ''' Dim at class level declares a Private field, like the fields above.
    ''' </summary>
    Dim LayerGroup As Long
    Private ODG As Object

End Class
