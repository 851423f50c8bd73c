' Declares part of the WPF window frmCutting, with a dispatcher timer, a twelve-slot string array
' and a WPassepartout built from two zeros, and a constructor that builds the XAML-defined
' controls.
#Region "Imports"
Imports System.Windows.Threading
Imports System.Windows.Markup
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.XPath

Imports VB = Microsoft.VisualBasic
Imports VSDraw = VStudioWDLL.VSDraw

Imports System.ServiceModel
Imports SmartCut.BasicHttpbinding

Imports Microsoft.Win32

Imports VStudioWDLL
Imports VBRuntime
Imports System.Windows
Imports System.Windows.Controls

Imports System


Imports SharpVectors.Converters
Imports SharpVectors.Runtime


Imports WPFLibrary.ActionControlWPF
#End Region

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' A DispatcherTimer raises Tick on the UI thread, but only once it is started.
    ''' </summary>
    Private tmrHotFolder As New DispatcherTimer


    ''' <summary>
    ''' New String(11) gives twelve elements, indices 0 to 11, each Nothing until assigned.
    ''' </summary>
    Private lstUtensiliSVG() As String = New String(11) {}




    Public passToSave As New WPassepartout(0, 0) 'passepartout corrente

    ''' <summary>
    ''' InitializeComponent creates the XAML controls, so code that uses them must come after it.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

    End Sub

End Class
