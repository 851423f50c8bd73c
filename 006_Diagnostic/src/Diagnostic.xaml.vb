Imports System.Threading.Thread
Imports System.IO.File
Imports System.Management
Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

    ''' <summary>
    ''' Each Label and Ellipse with the same number belong together, so Label6 captions Ellipse6;
    ''' keep the suffixes matched when adding or removing a light. The numbering here runs from 6 to
    ''' 25, so a new light pair would take the next free number rather than a gap.
    ''' </summary>
    Friend WithEvents Label6 As System.Windows.Controls.Label
    ''' <summary>
    ''' Because these fields are WithEvents, any Handles clause naming one is attached to whatever
    ''' object the field holds, and reassigning the field moves those handlers to the new control.
    ''' Renaming a field breaks every Handles clause that names it.
    ''' </summary>
    Friend WithEvents Ellipse6 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label7 As System.Windows.Controls.Label
    Friend WithEvents Ellipse7 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label8 As System.Windows.Controls.Label
    Friend WithEvents Ellipse8 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label9 As System.Windows.Controls.Label
    Friend WithEvents Ellipse9 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label10 As System.Windows.Controls.Label
    Friend WithEvents Ellipse10 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label11 As System.Windows.Controls.Label
    Friend WithEvents Ellipse11 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label12 As System.Windows.Controls.Label
    Friend WithEvents Ellipse12 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label13 As System.Windows.Controls.Label
    Friend WithEvents Ellipse13 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label14 As System.Windows.Controls.Label
    Friend WithEvents Ellipse14 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label15 As System.Windows.Controls.Label
    Friend WithEvents Ellipse15 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label16 As System.Windows.Controls.Label
    Friend WithEvents Ellipse16 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label17 As System.Windows.Controls.Label
    Friend WithEvents Ellipse17 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label18 As System.Windows.Controls.Label
    Friend WithEvents Ellipse18 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label19 As System.Windows.Controls.Label
    Friend WithEvents Ellipse19 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label20 As System.Windows.Controls.Label
    Friend WithEvents Ellipse20 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label21 As System.Windows.Controls.Label
    Friend WithEvents Ellipse21 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label22 As System.Windows.Controls.Label
    Friend WithEvents Ellipse22 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label23 As System.Windows.Controls.Label
    Friend WithEvents Ellipse23 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label24 As System.Windows.Controls.Label
    Friend WithEvents Ellipse24 As System.Windows.Shapes.Ellipse
    Friend WithEvents Label25 As System.Windows.Controls.Label
    Friend WithEvents Ellipse25 As System.Windows.Shapes.Ellipse
    ''' <summary>
    ''' Inputs are numbered separately from the lights, from 0 to 17. lblINV and lblDescr with the
    ''' same suffix form one input and its description, so the two lists must stay the same length
    ''' and in the same order.
    ''' </summary>
    Friend WithEvents lblINV0 As System.Windows.Controls.Label
    Friend WithEvents lblDescr0 As System.Windows.Controls.Label
    Friend WithEvents lblINV1 As System.Windows.Controls.Label
    Friend WithEvents lblDescr1 As System.Windows.Controls.Label
    Friend WithEvents lblINV2 As System.Windows.Controls.Label
    Friend WithEvents lblDescr2 As System.Windows.Controls.Label
    Friend WithEvents lblINV3 As System.Windows.Controls.Label
    Friend WithEvents lblDescr3 As System.Windows.Controls.Label
    Friend WithEvents lblINV4 As System.Windows.Controls.Label
    Friend WithEvents lblDescr4 As System.Windows.Controls.Label
    Friend WithEvents lblINV5 As System.Windows.Controls.Label
    Friend WithEvents lblDescr5 As System.Windows.Controls.Label
    Friend WithEvents lblINV6 As System.Windows.Controls.Label
    Friend WithEvents lblDescr6 As System.Windows.Controls.Label
    Friend WithEvents lblINV7 As System.Windows.Controls.Label
    Friend WithEvents lblDescr7 As System.Windows.Controls.Label
    Friend WithEvents lblINV8 As System.Windows.Controls.Label
    Friend WithEvents lblDescr8 As System.Windows.Controls.Label
    Friend WithEvents lblINV9 As System.Windows.Controls.Label
    Friend WithEvents lblDescr9 As System.Windows.Controls.Label
    Friend WithEvents lblINV10 As System.Windows.Controls.Label
    Friend WithEvents lblDescr10 As System.Windows.Controls.Label
    Friend WithEvents lblINV11 As System.Windows.Controls.Label
    Friend WithEvents lblDescr11 As System.Windows.Controls.Label
    Friend WithEvents lblINV12 As System.Windows.Controls.Label
    Friend WithEvents lblDescr12 As System.Windows.Controls.Label
    Friend WithEvents lblINV13 As System.Windows.Controls.Label
    Friend WithEvents lblDescr13 As System.Windows.Controls.Label
    Friend WithEvents lblINV14 As System.Windows.Controls.Label
    Friend WithEvents lblDescr14 As System.Windows.Controls.Label
    Friend WithEvents lblINV15 As System.Windows.Controls.Label
    Friend WithEvents lblDescr15 As System.Windows.Controls.Label
    Friend WithEvents lblINV16 As System.Windows.Controls.Label
    Friend WithEvents lblDescr16 As System.Windows.Controls.Label
    Friend WithEvents lblINV17 As System.Windows.Controls.Label
    Friend WithEvents lblDescr17 As System.Windows.Controls.Label

End Class
