' Declares private instance fields of the WPF main window, which hold their values for as long as
' the window instance exists.
Imports System.Windows.Threading
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Shapes
Imports EasyBox.WPFDemo
Imports System.Windows.Media.Effects
Imports System.Windows.Ink
Imports VStudioClass
Imports System.Security.Permissions
Imports SharpVectors.Renderers.Wpf
Imports SharpVectors.Dom.Svg
Imports SharpVectors.Dom.Events
Imports SharpVectors.Converters
Imports System.Printing
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports Microsoft.VisualBasic


Partial Public Class MainWindow
    Inherits Window

#Region "Variabili Globali"

    Dim SelectedGuideLine As String

    ''' <summary>
    ''' A Boolean field starts as False until code sets it.
    ''' </summary>
    Dim BloccaEventoSelChange As Boolean

#Region "Varibili Copia/incolla"

#End Region

#Region "Varibili Resize"
#End Region

#Region "Variabili Undo Redo"

#End Region

#Region "Varibili per il cambiamento della proprietà dei tools"

    ''' <summary>
    ''' Only declared here, so the list is Nothing until a List instance is assigned; calling
    ''' members on it before then throws NullReferenceException.
    ''' </summary>
    Dim _listaDistanze As List(Of Double)

#End Region


    Dim PercentX As Double
    Dim PercentY As Double

    Dim clickDiDestro As Boolean

    Dim CutGroup As Long
    Dim StructIdx As Integer


    Dim LoadedDrawing As Object
    ''' <summary>
    ''' Color is a structure, so before assignment every channel, alpha included, is zero, giving
    ''' transparent black.
    ''' </summary>
    Dim colore As Media.Color

    ''' <summary>
    ''' Starts as Nothing until a geometry is assigned.
    ''' </summary>
    Dim _previousGeometry As PathGeometry
    Dim PrevNoStroke As Boolean


#End Region


End Class
