Option Strict On
Option Explicit On

Imports System.Windows.Threading
Imports System.IO.Ports
Imports Microsoft.Win32
Imports Ionic.Utils.Zip
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Windows


Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

#Region "declaration"

    ''' <summary>
    ''' Because these are WithEvents fields, any Handles clause in this class follows whichever
    ''' control is currently assigned to the field. Assigning a different control moves those
    ''' handlers to it, and setting the field to Nothing stops them firing.
    ''' </summary>
    Friend WithEvents lblDescr33 As System.Windows.Controls.Label

    Friend WithEvents lblDescr34 As System.Windows.Controls.Label

    Friend WithEvents lblDescr35 As System.Windows.Controls.Label

    Friend WithEvents EllipseU6 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU7 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU8 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU9 As System.Windows.Shapes.Ellipse

    ''' <summary>
    ''' This is the only CheckBox declared in this form.
    ''' </summary>
    Friend WithEvents chkEV2 As System.Windows.Controls.CheckBox

    Friend WithEvents Label41 As System.Windows.Controls.Label

    Friend WithEvents Label42 As System.Windows.Controls.Label

    Friend WithEvents Label43 As System.Windows.Controls.Label

    Friend WithEvents Label44 As System.Windows.Controls.Label

    Friend WithEvents Label45 As System.Windows.Controls.Label

    Friend WithEvents Label46 As System.Windows.Controls.Label

    Friend WithEvents Label47 As System.Windows.Controls.Label

    Friend WithEvents Label48 As System.Windows.Controls.Label

    ''' <summary>
    ''' WPF raises slider events such as ValueChanged on the UI thread, so handlers attached through
    ''' these fields run there. Slow work inside those handlers blocks the window.
    ''' </summary>
    Friend WithEvents sldOut10 As System.Windows.Controls.Slider

    Friend WithEvents sldOut11 As System.Windows.Controls.Slider

    Friend WithEvents sldOut12 As System.Windows.Controls.Slider

    Friend WithEvents sldOut13 As System.Windows.Controls.Slider

    Friend WithEvents sldOut14 As System.Windows.Controls.Slider

    Friend WithEvents sldOut15 As System.Windows.Controls.Slider

    Friend WithEvents sldOut16 As System.Windows.Controls.Slider

    Friend WithEvents sldOut17 As System.Windows.Controls.Slider

    Friend WithEvents lblDescr36 As System.Windows.Controls.Label

    Friend WithEvents lblDescr37 As System.Windows.Controls.Label

    Friend WithEvents lblDescr38 As System.Windows.Controls.Label

    Friend WithEvents lblDescr39 As System.Windows.Controls.Label

    Friend WithEvents lblDescr40 As System.Windows.Controls.Label

    Friend WithEvents lblDescr41 As System.Windows.Controls.Label

    Friend WithEvents lblDescr42 As System.Windows.Controls.Label

    Friend WithEvents lblDescr43 As System.Windows.Controls.Label

    Friend WithEvents EllipseU10 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU11 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU12 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU13 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU14 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU15 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU16 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU17 As System.Windows.Shapes.Ellipse

    ''' <summary>
    ''' Declaration order here has no effect, so EllipseU3 sitting ahead of EllipseU0 to EllipseU2
    ''' changes nothing.
    ''' </summary>
    Friend WithEvents EllipseU3 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU0 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU1 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU2 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU4 As System.Windows.Shapes.Ellipse

    Friend WithEvents EllipseU5 As System.Windows.Shapes.Ellipse

    Friend WithEvents Label49 As System.Windows.Controls.Label

    Friend WithEvents Label50 As System.Windows.Controls.Label

    Friend WithEvents Label51 As System.Windows.Controls.Label

    Friend WithEvents Label52 As System.Windows.Controls.Label

    Friend WithEvents Label53 As System.Windows.Controls.Label

    Friend WithEvents Label54 As System.Windows.Controls.Label

    Friend WithEvents lblDescr44 As System.Windows.Controls.Label

    Friend WithEvents lblDescr45 As System.Windows.Controls.Label

    Friend WithEvents lblDescr46 As System.Windows.Controls.Label

    Friend WithEvents lblDescr47 As System.Windows.Controls.Label

    Friend WithEvents lblDescr48 As System.Windows.Controls.Label

    Friend WithEvents lblDescr49 As System.Windows.Controls.Label

#End Region

End Class
