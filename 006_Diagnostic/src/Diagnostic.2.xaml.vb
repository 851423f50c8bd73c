Imports System.IO.Ports
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports System.Math
Imports System.Management
Imports Utility
Imports CrossCutting
Imports System.ServiceModel
Imports System.Windows.Interop
Imports Microsoft.Win32

Imports Ionic.Utils.Zip

Imports dorvoNix

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

#Region "from new part"
    ''' <summary>
    ''' WithEvents lets methods of this class handle these controls' events through Handles clauses.
    ''' Removing it from a field breaks every such clause at compile time. Assigning a different
    ''' control to a field moves those handlers to the new object.
    ''' </summary>
    Friend WithEvents lblINV18 As System.Windows.Controls.Label
    Friend WithEvents lblDescr18 As System.Windows.Controls.Label
    Friend WithEvents lblINV19 As System.Windows.Controls.Label
    Friend WithEvents lblDescr19 As System.Windows.Controls.Label
    Friend WithEvents lblINV20 As System.Windows.Controls.Label
    Friend WithEvents lblDescr20 As System.Windows.Controls.Label
    Friend WithEvents lblINV21 As System.Windows.Controls.Label
    Friend WithEvents lblDescr21 As System.Windows.Controls.Label
    Friend WithEvents lblINV22 As System.Windows.Controls.Label
    Friend WithEvents lblDescr22 As System.Windows.Controls.Label
    Friend WithEvents lblINV23 As System.Windows.Controls.Label
    Friend WithEvents lblDescr23 As System.Windows.Controls.Label
    Friend WithEvents lblINV24 As System.Windows.Controls.Label
    Friend WithEvents lblDescr24 As System.Windows.Controls.Label
    Friend WithEvents lblINV25 As System.Windows.Controls.Label
    Friend WithEvents lblDescr25 As System.Windows.Controls.Label
    Friend WithEvents Label26 As System.Windows.Controls.Label
    Friend WithEvents Label27 As System.Windows.Controls.Label
    Friend WithEvents Label28 As System.Windows.Controls.Label
    Friend WithEvents Label29 As System.Windows.Controls.Label
    Friend WithEvents Label30 As System.Windows.Controls.Label
    Friend WithEvents Label31 As System.Windows.Controls.Label
    ''' <summary>
    ''' Indexes 26 to 31 are declared only as a Label, an lblINV label and an Ellipse, with no
    ''' lblDescr partner. Code that walks the lblDescr series by number cannot assume every index
    ''' exists.
    ''' </summary>
    Friend WithEvents lblINV26 As System.Windows.Controls.Label
    Friend WithEvents lblINV27 As System.Windows.Controls.Label
    Friend WithEvents lblINV28 As System.Windows.Controls.Label
    Friend WithEvents lblINV29 As System.Windows.Controls.Label
    Friend WithEvents lblINV30 As System.Windows.Controls.Label
    Friend WithEvents lblINV31 As System.Windows.Controls.Label
    Friend WithEvents Ellipse26 As System.Windows.Shapes.Ellipse
    Friend WithEvents Ellipse27 As System.Windows.Shapes.Ellipse
    Friend WithEvents Ellipse28 As System.Windows.Shapes.Ellipse
    Friend WithEvents Ellipse29 As System.Windows.Shapes.Ellipse
    Friend WithEvents Ellipse30 As System.Windows.Shapes.Ellipse
    Friend WithEvents Ellipse31 As System.Windows.Shapes.Ellipse
    Friend WithEvents grpMachineStatus As System.Windows.Controls.GroupBox
    Friend WithEvents lblVStatus As System.Windows.Controls.Label
    Friend WithEvents ElliStatus As System.Windows.Shapes.Ellipse
    Friend WithEvents lblVManual As System.Windows.Controls.Label
    Friend WithEvents cmdReset As System.Windows.Controls.Button
    Friend WithEvents lblRetrievingData As System.Windows.Controls.Label
    Friend WithEvents elliData As System.Windows.Shapes.Ellipse
    Friend WithEvents groOutput As System.Windows.Controls.GroupBox
    ''' <summary>
    ''' sldOut0 to sldOut9 are ten separate fields, not an array, so adding an output needs its own
    ''' field. WPF clamps a Slider's Value into its Minimum to Maximum range, so an out-of-range
    ''' value set from code is limited rather than rejected.
    ''' </summary>
    Friend WithEvents sldOut0 As System.Windows.Controls.Slider
    Friend WithEvents Label32 As System.Windows.Controls.Label
    Friend WithEvents Label33 As System.Windows.Controls.Label
    Friend WithEvents Label34 As System.Windows.Controls.Label
    Friend WithEvents Label35 As System.Windows.Controls.Label
    Friend WithEvents sldOut1 As System.Windows.Controls.Slider
    Friend WithEvents sldOut2 As System.Windows.Controls.Slider
    Friend WithEvents sldOut3 As System.Windows.Controls.Slider
    Friend WithEvents sldOut4 As System.Windows.Controls.Slider
    Friend WithEvents sldOut5 As System.Windows.Controls.Slider
    Friend WithEvents sldOut6 As System.Windows.Controls.Slider
    Friend WithEvents sldOut7 As System.Windows.Controls.Slider
    Friend WithEvents sldOut8 As System.Windows.Controls.Slider
    Friend WithEvents sldOut9 As System.Windows.Controls.Slider
    Friend WithEvents lblDescr32 As System.Windows.Controls.Label
#End Region

End Class
