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
    ''' <summary>
    ''' Declared with Dim, which at class level is Private. It is not WithEvents, so events of the
    ''' slider held here cannot be bound through this field with a Handles clause.
    ''' </summary>
    Dim sliderON As Slider
    ''' <summary>
    ''' Nothing until first assigned. VB's = and &lt;&gt; treat Nothing as equal to "", but calling
    ''' a String member such as Trim or Length on it throws.
    ''' </summary>
    Private lastcommand As String
    ''' <summary>
    ''' GiriX and GiriY both start at 0.0.
    ''' </summary>
    Dim GiriX As Double
    Dim GiriY As Double

#End Region

    Friend WithEvents lblSmartCut As Controls.Label
    Friend WithEvents lblEasyBox As Controls.Label
    Friend WithEvents lblDiagnostic As Controls.Label
    Friend WithEvents lblMatDB As Controls.Label
    Friend WithEvents lblSetting As Controls.Label
    Friend WithEvents lblVstudio As Controls.Label
    Friend WithEvents lblVCreate As Controls.Label
    Friend WithEvents lblVSmartCut As Controls.Label
    Friend WithEvents lblVEasyBox As Controls.Label
    Friend WithEvents lblVDiagnostic As Controls.Label
    Friend WithEvents lblVMatDB As Controls.Label
    Friend WithEvents lblVSetting As Controls.Label
    Friend WithEvents lblVVstudio As Controls.Label
    Friend WithEvents lblImageCut As Controls.Label
    Friend WithEvents lblVImageCut As Controls.Label
    Friend WithEvents lblVDriver As Controls.Label
    Friend WithEvents lblVVDriver As Controls.Label
    Friend WithEvents grpFirmware As Controls.GroupBox
    Friend WithEvents lblPLC As Controls.Label
    Friend WithEvents lblFW As Controls.Label
    Friend WithEvents lblMIR As Controls.Label
    Friend WithEvents lblVPLC As Controls.Label
    Friend WithEvents lblVFW As Controls.Label
    Friend WithEvents lblVMIR As Controls.Label
    Friend WithEvents grpMail As Controls.GroupBox
    Friend WithEvents lblCompanyName As Controls.Label
    Friend WithEvents lblSubject As Controls.Label
    Friend WithEvents lblNotes As Controls.Label
    Friend WithEvents txtCompany As Controls.TextBox
    Friend WithEvents txtSubject As Controls.TextBox
    Friend WithEvents txtNotes As Controls.TextBox
    Friend WithEvents cmdSend As Controls.Button
    Friend WithEvents lblSendTo As Controls.Label
    Friend WithEvents txtInviaA As Controls.TextBox
    Friend WithEvents lblMail As Controls.Label
    Friend WithEvents txtMail As Controls.TextBox
    Friend WithEvents grpCreateZip As Controls.GroupBox
    Friend WithEvents lblPath As Controls.Label
    Friend WithEvents txtExportPath As Controls.TextBox
    Friend WithEvents cmdPath As Controls.Button
    Friend WithEvents cmdCreateZIP As Controls.Button
    Friend WithEvents grpDLL As Controls.GroupBox
    Friend WithEvents lblComCNC As Controls.Label
    Friend WithEvents lblVComCNC As Controls.Label
    Friend WithEvents lblintrp32 As Controls.Label
    Friend WithEvents lblVintrp32 As Controls.Label
    Friend WithEvents grpDongle As Controls.GroupBox
    Friend WithEvents Label38 As Controls.Label
    Friend WithEvents Label39 As Controls.Label
    Friend WithEvents Label40 As Controls.Label
    Friend WithEvents lblMatricolaDongle As Controls.Label
    Friend WithEvents lblTipoLic As Controls.Label
    Friend WithEvents lstModuli As Controls.ListBox
    Friend WithEvents cmdKeyRep As Controls.Button
    Friend WithEvents grpRemoteSupport As Controls.GroupBox
    Friend WithEvents cmdRemoteSupport As Controls.Button
    Friend WithEvents tabItemSatatus As Controls.TabItem
    Friend WithEvents grdMachineStatus As Controls.Grid
    Friend WithEvents grpInput As Controls.GroupBox
    ''' <summary>
    ''' Inputs are declared as 32 numbered pairs, label0 and Label1 to Label31, with Ellipse0 to
    ''' Ellipse31. The numbers run 0 to 31 with no gap. label0 is lower-case, and because VB names
    ''' are case-insensitive, no separate Label0 can be declared beside it.
    ''' </summary>
    Friend WithEvents label0 As Controls.Label
    Friend WithEvents Ellipse0 As Shapes.Ellipse
    Friend WithEvents Label1 As Controls.Label
    Friend WithEvents Ellipse1 As Shapes.Ellipse
    Friend WithEvents Label2 As Controls.Label
    Friend WithEvents Ellipse2 As Shapes.Ellipse
    Friend WithEvents Label3 As Controls.Label
    Friend WithEvents Ellipse3 As Shapes.Ellipse
    Friend WithEvents Label4 As Controls.Label
    Friend WithEvents Ellipse4 As Shapes.Ellipse
    Friend WithEvents Label5 As Controls.Label
    Friend WithEvents Ellipse5 As Shapes.Ellipse
    Friend WithEvents sldOut18 As Controls.Slider
    Friend WithEvents sldOut19 As Controls.Slider
    Friend WithEvents sldOut20 As Controls.Slider
    Friend WithEvents sldOut21 As Controls.Slider
    Friend WithEvents sldOut22 As Controls.Slider
    Friend WithEvents Slider6 As Controls.Slider
    Friend WithEvents EllipseU20 As Shapes.Ellipse
    Friend WithEvents EllipseU21 As Shapes.Ellipse
    Friend WithEvents EllipseU22 As Shapes.Ellipse
    Friend WithEvents EllipseU23 As Shapes.Ellipse
    Friend WithEvents Label55 As Controls.Label
    Friend WithEvents Label56 As Controls.Label
    Friend WithEvents Label57 As Controls.Label
    Friend WithEvents Label58 As Controls.Label
    Friend WithEvents Label59 As Controls.Label
    Friend WithEvents Label60 As Controls.Label
    Friend WithEvents Label61 As Controls.Label
    Friend WithEvents Label62 As Controls.Label
    Friend WithEvents sldOut24 As Controls.Slider
    Friend WithEvents Slider8 As Controls.Slider
    Friend WithEvents sldOut26 As Controls.Slider
    Friend WithEvents sldOut27 As Controls.Slider
    Friend WithEvents sldOut28 As Controls.Slider
    Friend WithEvents sldOut29 As Controls.Slider
    Friend WithEvents sldOut30 As Controls.Slider
    Friend WithEvents sldOut31 As Controls.Slider
    Friend WithEvents lblDescr50 As Controls.Label
    Friend WithEvents lblDescr51 As Controls.Label
    Friend WithEvents lblDescr52 As Controls.Label
    Friend WithEvents lblDescr53 As Controls.Label
    Friend WithEvents lblDescr54 As Controls.Label
    Friend WithEvents lblDescr55 As Controls.Label
    Friend WithEvents lblDescr56 As Controls.Label
    Friend WithEvents lblDescr57 As Controls.Label
    Friend WithEvents EllipseU24 As Shapes.Ellipse
    Friend WithEvents EllipseU25 As Shapes.Ellipse
    Friend WithEvents EllipseU26 As Shapes.Ellipse
    Friend WithEvents EllipseU27 As Shapes.Ellipse
    Friend WithEvents EllipseU28 As Shapes.Ellipse
    Friend WithEvents EllipseU29 As Shapes.Ellipse
    Friend WithEvents EllipseU30 As Shapes.Ellipse
    Friend WithEvents EllipseU31 As Shapes.Ellipse
    Friend WithEvents EllipseU18 As Shapes.Ellipse
    Friend WithEvents EllipseU19 As Shapes.Ellipse
    Friend WithEvents Label71 As Controls.Label
    Friend WithEvents Label72 As Controls.Label
    Friend WithEvents Label73 As Controls.Label
    Friend WithEvents Label74 As Controls.Label
    Friend WithEvents Label75 As Controls.Label
    Friend WithEvents Label76 As Controls.Label
    Friend WithEvents lblDescr58 As Controls.Label
    Friend WithEvents lblDescr59 As Controls.Label
    Friend WithEvents lblDescr60 As Controls.Label
    Friend WithEvents lblDescr61 As Controls.Label
    Friend WithEvents lblDescr62 As Controls.Label
    Friend WithEvents lblDescr63 As Controls.Label
    Friend WithEvents sldOut23 As Controls.Slider
    Friend WithEvents sldOut25 As Controls.Slider
    Friend WithEvents grpMotorStepRatio As Controls.GroupBox
    Friend WithEvents LabelX As Controls.Label
    Friend WithEvents LabelY As Controls.Label
    ''' <summary>
    ''' Text is a String, so any number read from these boxes needs parsing. Text typed by hand can
    ''' be empty or non-numeric.
    ''' </summary>
    Friend WithEvents txtMSRX As Controls.TextBox
    Friend WithEvents txtMSRY As Controls.TextBox
    Friend WithEvents cmdLeggiMSR As Controls.Button
    Friend WithEvents cmdScriviMSR As Controls.Button
    Friend WithEvents grpTastierino As Controls.GroupBox
    Friend WithEvents cmdLeft As Controls.Button
    Friend WithEvents cmdUp As Controls.Button
    Friend WithEvents cmdRight As Controls.Button
    Friend WithEvents cmdZPiu As Controls.Button
    Friend WithEvents cmdDown As Controls.Button
    Friend WithEvents Image1 As Controls.Image
    Friend WithEvents cmdZMeno As Controls.Button
    Friend WithEvents lblQuoteX As Controls.Label
    Friend WithEvents lblQuoteY As Controls.Label
    Friend WithEvents lblQuoteZ As Controls.Label
    Friend WithEvents lblX As Controls.Label
    Friend WithEvents Label36 As Controls.Label
    Friend WithEvents Label37 As Controls.Label
    Friend WithEvents cmdWPiu As Controls.Button
    Friend WithEvents cmdWMeno As Controls.Button
    Friend WithEvents lblW2 As Controls.Label
    Friend WithEvents lblW As Controls.Label
    Friend WithEvents cmdCPiu As Controls.Button
    Friend WithEvents cmdCMeno As Controls.Button
    Friend WithEvents lblQuoteC As Controls.Label
    Friend WithEvents lblC As Controls.Label
    Friend WithEvents cmdUmeno As Controls.Button
    Friend WithEvents cmdUPiu As Controls.Button
    Friend WithEvents lblQuoteU As Controls.Label
    Friend WithEvents lblU As Controls.Label
    Friend WithEvents cmdVMeno As Controls.Button
    Friend WithEvents cmdVPiu As Controls.Button
    Friend WithEvents lblQuoteV As Controls.Label
    Friend WithEvents lblV As Controls.Label
    Friend WithEvents grpMachine As Controls.GroupBox
    Friend WithEvents lblSerial As Controls.Label
    Friend WithEvents lblModello As Controls.Label
    Friend WithEvents lblVSerial As Controls.Label
    Friend WithEvents lblVModello As Controls.Label
    Friend WithEvents lblVX As Controls.Label
    Friend WithEvents lblVVX As Controls.Label
    Friend WithEvents lblVY As Controls.Label
    Friend WithEvents lblVVY As Controls.Label
    Friend WithEvents lblVZ As Controls.Label
    Friend WithEvents lblVVZ As Controls.Label
    Friend WithEvents lblMirror As Controls.Label
    Friend WithEvents grpSensor As Controls.GroupBox
    Friend WithEvents EllipseS0 As Shapes.Ellipse
    Friend WithEvents EllipseS1 As Shapes.Ellipse
    Friend WithEvents EllipseS2 As Shapes.Ellipse
    Friend WithEvents EllipseS3 As Shapes.Ellipse
    Friend WithEvents EllipseS4 As Shapes.Ellipse
    Friend WithEvents EllipseS5 As Shapes.Ellipse
    Friend WithEvents EllipseS6 As Shapes.Ellipse
    Friend WithEvents lblS0 As Controls.Label
    ''' <summary>
    ''' Label50s, Label52s and so on up to Label62s differ from the Label50 to Label62 fields
    ''' declared above only by the trailing s. They are separate fields, so dropping the suffix
    ''' silently addresses a different control.
    ''' </summary>
    Friend WithEvents Label50s As Controls.Label
    Friend WithEvents lblS1 As Controls.Label
    Friend WithEvents Label52s As Controls.Label
    Friend WithEvents lblS2 As Controls.Label
    Friend WithEvents Label54s As Controls.Label
    Friend WithEvents lblS3 As Controls.Label
    Friend WithEvents Label56s As Controls.Label
    Friend WithEvents lblS4 As Controls.Label
    Friend WithEvents Label58s As Controls.Label
    Friend WithEvents lblS5 As Controls.Label
    Friend WithEvents Label60s As Controls.Label
    Friend WithEvents lblS6 As Controls.Label
    Friend WithEvents Label62s As Controls.Label
    Friend WithEvents lblDescr26 As Controls.Label
    Friend WithEvents lblDescr27 As Controls.Label
    Friend WithEvents lblDescr28 As Controls.Label
    Friend WithEvents lblDescr29 As Controls.Label
    Friend WithEvents lblDescr30 As Controls.Label
    Friend WithEvents lblDescr31 As Controls.Label
    Friend WithEvents tabItemCalibra As Controls.TabItem
    Friend WithEvents grdCalibration As Controls.Grid
    Friend WithEvents cmdM52 As Controls.Button
    Friend WithEvents cmdTasta As Controls.Button
    Friend WithEvents cmdOffsetTast As Controls.Button
    Friend WithEvents cmdFresaturaPiano As Controls.Button
    Friend WithEvents cmdBattutaDestra As Controls.Button
    Friend WithEvents tabItemTerm As Controls.TabItem
    Friend WithEvents grdTerminal As Controls.Grid
    Friend WithEvents txtCommand As Controls.TextBox
    Friend WithEvents cmdInvio As Controls.Button
    Friend WithEvents lblCommand As Controls.Label
    Friend WithEvents lstTerminal As Controls.ListBox
    Friend WithEvents cmdClear As Controls.Button
    Friend WithEvents imgWait As Controls.Image
    Friend WithEvents tabItemStat As Controls.TabItem
    Friend WithEvents grdStat As Controls.Grid
    Friend WithEvents TabControl2 As Controls.TabControl
    Friend WithEvents tbiPag1 As Controls.TabItem
    Friend WithEvents dgrdCounter As Controls.DataGrid
    Friend WithEvents lblFilter As Controls.Label
    Friend WithEvents lblEntitie As Controls.Label
    Friend WithEvents lblTotal As Controls.Label
    Friend WithEvents lblPartial As Controls.Label
    ''' <summary>
    ''' Each counter row has four labels sharing a stem, with the suffixes T, TC, TP and TS. The
    ''' stems are X, Y, Z, W, V, U, C, XY, Time and Done, plus XYTH2. Each row has one reset button
    ''' named after its stem, such as cmdResetXDist, cmdResetTime and cmdResetXYDistH2.
    ''' </summary>
    Friend WithEvents lblVT As Controls.Label
    Friend WithEvents lblUT As Controls.Label
    Friend WithEvents lblCT As Controls.Label
    Friend WithEvents lblWT As Controls.Label
    Friend WithEvents lblZT As Controls.Label
    Friend WithEvents lblYT As Controls.Label
    Friend WithEvents lblXT As Controls.Label
    Friend WithEvents lblXYT As Controls.Label
    Friend WithEvents lblTimeT As Controls.Label
    Friend WithEvents lblDoneT As Controls.Label
    Friend WithEvents lblCTC As Controls.Label
    Friend WithEvents lblUTC As Controls.Label
    Friend WithEvents lblVTC As Controls.Label
    Friend WithEvents lblWTC As Controls.Label
    Friend WithEvents lblZTC As Controls.Label
    Friend WithEvents lblYTC As Controls.Label
    Friend WithEvents lblXTC As Controls.Label
    Friend WithEvents lblXYTC As Controls.Label
    Friend WithEvents lblTimeTC As Controls.Label
    Friend WithEvents lblDoneTC As Controls.Label
    Friend WithEvents lblCTP As Controls.Label
    Friend WithEvents lblUTP As Controls.Label
    Friend WithEvents lblVTP As Controls.Label
    Friend WithEvents lblWTP As Controls.Label
    Friend WithEvents lblZTP As Controls.Label
    Friend WithEvents lblYTP As Controls.Label
    Friend WithEvents lblXTP As Controls.Label
    Friend WithEvents lblXYTP As Controls.Label
    Friend WithEvents lblTimeTP As Controls.Label
    Friend WithEvents lblDoneTP As Controls.Label
    Friend WithEvents lblCTS As Controls.Label
    Friend WithEvents lblUTS As Controls.Label
    Friend WithEvents lblVTS As Controls.Label
    Friend WithEvents lblWTS As Controls.Label
    Friend WithEvents lblZTS As Controls.Label
    Friend WithEvents lblYTS As Controls.Label
    Friend WithEvents lblXTS As Controls.Label
    Friend WithEvents lblXYTS As Controls.Label
    Friend WithEvents lblTimeTS As Controls.Label
    Friend WithEvents lblDoneTS As Controls.Label
    Friend WithEvents cmdResetDone As Controls.Button
    Friend WithEvents cmdResetTime As Controls.Button
    Friend WithEvents cmdResetXYDist As Controls.Button
    Friend WithEvents cmdResetXDist As Controls.Button
    Friend WithEvents cmdResetYDist As Controls.Button
    Friend WithEvents cmdResetZDist As Controls.Button
    Friend WithEvents cmdResetWDist As Controls.Button
    Friend WithEvents cmdResetVDist As Controls.Button
    Friend WithEvents cmdResetUDist As Controls.Button
    Friend WithEvents cmdResetCDist As Controls.Button
    Friend WithEvents lblXYTH2 As Controls.Label
    Friend WithEvents lblXYTCH2 As Controls.Label
    Friend WithEvents lblXYTPH2 As Controls.Label
    Friend WithEvents lblXYTSH2 As Controls.Label
    Friend WithEvents cmdResetXYDistH2 As Controls.Button
    Friend WithEvents lblFrom As Controls.Label
    Friend WithEvents lblTO As Controls.Label
    Friend WithEvents cmdFilter As Controls.Button
    Friend WithEvents Button1 As Controls.Button
    ''' <summary>
    ''' SelectedDate is Nullable(Of DateTime) and is Nothing until a date is picked or set. A date
    ''' picked in the calendar has a time of day of zero. A record stamped day D at 14:00 is
    ''' therefore later than a To value of day D at 00:00, and an inclusive upper bound has to cover
    ''' the whole day. The two pickers do not force From to come before To.
    ''' </summary>
    Friend WithEvents dtpFrom As Controls.DatePicker
    Friend WithEvents dtpTo As Controls.DatePicker
    Friend WithEvents tbiPag2 As Controls.TabItem
    Friend WithEvents dgrdCounter2 As Controls.DataGrid
    Friend WithEvents lblFilter2 As Controls.Label
    Friend WithEvents lblEntitie2 As Controls.Label
    Friend WithEvents lblTotal2 As Controls.Label
    Friend WithEvents lblPartial2 As Controls.Label
    ''' <summary>
    ''' The YV counters follow the same four-suffix pattern, numbered 1 to 32, and each has its own
    ''' cmdResetYVn button. YV1 to YV16 are declared after tbiPag2, and YV17 to YV32 after tbiPag3.
    ''' </summary>
    Friend WithEvents lblYV8T As Controls.Label
    Friend WithEvents lblYV7T As Controls.Label
    Friend WithEvents lblYV6T As Controls.Label
    Friend WithEvents lblYV5T As Controls.Label
    Friend WithEvents lblYV4T As Controls.Label
    Friend WithEvents lblYV3T As Controls.Label
    Friend WithEvents lblYV2T As Controls.Label
    Friend WithEvents lblYV1T As Controls.Label
    Friend WithEvents lblYV8TC As Controls.Label
    Friend WithEvents lblYV7TC As Controls.Label
    Friend WithEvents lblYV6TC As Controls.Label
    Friend WithEvents lblYV5TC As Controls.Label
    Friend WithEvents lblYV4TC As Controls.Label
    Friend WithEvents lblYV3TC As Controls.Label
    Friend WithEvents lblYV2TC As Controls.Label
    Friend WithEvents lblYV1TC As Controls.Label
    Friend WithEvents lblYV8TP As Controls.Label
    Friend WithEvents lblYV7TP As Controls.Label
    Friend WithEvents lblYV6TP As Controls.Label
    Friend WithEvents lblYV5TP As Controls.Label
    Friend WithEvents lblYV4TP As Controls.Label
    Friend WithEvents lblYV3TP As Controls.Label
    Friend WithEvents lblYV2TP As Controls.Label
    Friend WithEvents lblYV1TP As Controls.Label
    Friend WithEvents cmdResetYV1 As Controls.Button
    Friend WithEvents cmdResetYV2 As Controls.Button
    Friend WithEvents cmdResetYV3 As Controls.Button
    Friend WithEvents cmdResetYV4 As Controls.Button
    Friend WithEvents cmdResetYV5 As Controls.Button
    Friend WithEvents cmdResetYV6 As Controls.Button
    Friend WithEvents cmdResetYV7 As Controls.Button
    Friend WithEvents cmdResetYV8 As Controls.Button
    Friend WithEvents lblYV8TS As Controls.Label
    Friend WithEvents lblYV7TS As Controls.Label
    Friend WithEvents lblYV6TS As Controls.Label
    Friend WithEvents lblYV5TS As Controls.Label
    Friend WithEvents lblYV4TS As Controls.Label
    Friend WithEvents lblYV3TS As Controls.Label
    Friend WithEvents lblYV2TS As Controls.Label
    Friend WithEvents lblYV1TS As Controls.Label
    Friend WithEvents lblYV16T As Controls.Label
    Friend WithEvents lblYV15T As Controls.Label
    Friend WithEvents lblYV14T As Controls.Label
    Friend WithEvents lblYV13T As Controls.Label
    Friend WithEvents lblYV12T As Controls.Label
    Friend WithEvents lblYV11T As Controls.Label
    Friend WithEvents lblYV10T As Controls.Label
    Friend WithEvents lblYV9T As Controls.Label
    Friend WithEvents lblYV16TC As Controls.Label
    Friend WithEvents lblYV15TC As Controls.Label
    Friend WithEvents lblYV14TC As Controls.Label
    Friend WithEvents lblYV13TC As Controls.Label
    Friend WithEvents lblYV12TC As Controls.Label
    Friend WithEvents lblYV11TC As Controls.Label
    Friend WithEvents lblYV10TC As Controls.Label
    Friend WithEvents lblYV9TC As Controls.Label
    Friend WithEvents lblYV16TP As Controls.Label
    Friend WithEvents lblYV15TP As Controls.Label
    Friend WithEvents lblYV14TP As Controls.Label
    Friend WithEvents lblYV13TP As Controls.Label
    Friend WithEvents lblYV12TP As Controls.Label
    Friend WithEvents lblYV11TP As Controls.Label
    Friend WithEvents lblYV10TP As Controls.Label
    Friend WithEvents lblYV9TP As Controls.Label
    Friend WithEvents cmdResetYV9 As Controls.Button
    Friend WithEvents cmdResetYV10 As Controls.Button
    Friend WithEvents cmdResetYV11 As Controls.Button
    Friend WithEvents cmdResetYV12 As Controls.Button
    Friend WithEvents cmdResetYV13 As Controls.Button
    Friend WithEvents cmdResetYV14 As Controls.Button
    Friend WithEvents cmdResetYV15 As Controls.Button
    Friend WithEvents cmdResetYV16 As Controls.Button
    Friend WithEvents lblYV16TS As Controls.Label
    Friend WithEvents lblYV15TS As Controls.Label
    Friend WithEvents lblYV14TS As Controls.Label
    Friend WithEvents lblYV13TS As Controls.Label
    Friend WithEvents lblYV12TS As Controls.Label
    Friend WithEvents lblYV11TS As Controls.Label
    Friend WithEvents lblYV10TS As Controls.Label
    Friend WithEvents lblYV9TS As Controls.Label
    Friend WithEvents lblDa As Controls.Label
    Friend WithEvents lblTo2 As Controls.Label
    Friend WithEvents cmdFilter2 As Controls.Button
    Friend WithEvents cmdRestart2 As Controls.Button
    ''' <summary>
    ''' Same Nothing and zero-time rules as dtpFrom and dtpTo.
    ''' </summary>
    Friend WithEvents dtpFrom2 As Controls.DatePicker
    Friend WithEvents dtpTo2 As Controls.DatePicker
    Friend WithEvents tbiPag3 As Controls.TabItem
    Friend WithEvents dgrdCounter3 As Controls.DataGrid
    Friend WithEvents lblFilter3 As Controls.Label
    Friend WithEvents lblEntitie3 As Controls.Label
    Friend WithEvents lblTotal3 As Controls.Label
    Friend WithEvents lblPartial3 As Controls.Label
    Friend WithEvents lblYV24T As Controls.Label
    Friend WithEvents lblYV23T As Controls.Label
    Friend WithEvents lblYV22T As Controls.Label
    Friend WithEvents lblYV21T As Controls.Label
    Friend WithEvents lblYV20T As Controls.Label
    Friend WithEvents lblYV19T As Controls.Label
    Friend WithEvents lblYV18T As Controls.Label
    Friend WithEvents lblYV17T As Controls.Label
    Friend WithEvents lblYV24TC As Controls.Label
    Friend WithEvents lblYV23TC As Controls.Label
    Friend WithEvents lblYV22TC As Controls.Label
    Friend WithEvents lblYV21TC As Controls.Label
    Friend WithEvents lblYV20TC As Controls.Label
    Friend WithEvents lblYV19TC As Controls.Label
    Friend WithEvents lblYV18TC As Controls.Label
    Friend WithEvents lblYV17TC As Controls.Label
    Friend WithEvents lblYV24TP As Controls.Label
    Friend WithEvents lblYV23TP As Controls.Label
    Friend WithEvents lblYV22TP As Controls.Label
    Friend WithEvents lblYV21TP As Controls.Label
    Friend WithEvents lblYV20TP As Controls.Label
    Friend WithEvents lblYV19TP As Controls.Label
    Friend WithEvents lblYV18TP As Controls.Label
    Friend WithEvents lblYV17TP As Controls.Label
    Friend WithEvents cmdResetYV17 As Controls.Button
    Friend WithEvents cmdResetYV18 As Controls.Button
    Friend WithEvents cmdResetYV19 As Controls.Button
    Friend WithEvents cmdResetYV20 As Controls.Button
    Friend WithEvents cmdResetYV21 As Controls.Button
    Friend WithEvents cmdResetYV22 As Controls.Button
    Friend WithEvents cmdResetYV23 As Controls.Button
    Friend WithEvents cmdResetYV24 As Controls.Button
    Friend WithEvents lblYV24TS As Controls.Label
    Friend WithEvents lblYV23TS As Controls.Label
    Friend WithEvents lblYV22TS As Controls.Label
    Friend WithEvents lblYV21TS As Controls.Label
    Friend WithEvents lblYV20TS As Controls.Label
    Friend WithEvents lblYV19TS As Controls.Label
    Friend WithEvents lblYV18TS As Controls.Label
    Friend WithEvents lblYV17TS As Controls.Label
    Friend WithEvents lblYV32T As Controls.Label
    Friend WithEvents lblYV31T As Controls.Label
    Friend WithEvents lblYV30T As Controls.Label
    Friend WithEvents lblYV29T As Controls.Label
    Friend WithEvents lblYV28T As Controls.Label
    Friend WithEvents lblYV27T As Controls.Label
    Friend WithEvents lblYV26T As Controls.Label
    Friend WithEvents lblYV25T As Controls.Label
    Friend WithEvents lblYV32TC As Controls.Label
    Friend WithEvents lblYV31TC As Controls.Label
    Friend WithEvents lblYV30TC As Controls.Label
    Friend WithEvents lblYV29TC As Controls.Label
    Friend WithEvents lblYV28TC As Controls.Label
    Friend WithEvents lblYV27TC As Controls.Label
    Friend WithEvents lblYV26TC As Controls.Label
    Friend WithEvents lblYV25TC As Controls.Label
    Friend WithEvents lblYV32TP As Controls.Label
    Friend WithEvents lblYV31TP As Controls.Label
    Friend WithEvents lblYV30TP As Controls.Label
    Friend WithEvents lblYV29TP As Controls.Label
    Friend WithEvents lblYV28TP As Controls.Label
    Friend WithEvents lblYV27TP As Controls.Label
    Friend WithEvents lblYV26TP As Controls.Label
    Friend WithEvents lblYV25TP As Controls.Label
    Friend WithEvents cmdResetYV25 As Controls.Button
    Friend WithEvents cmdResetYV26 As Controls.Button
    Friend WithEvents cmdResetYV27 As Controls.Button
    Friend WithEvents cmdResetYV28 As Controls.Button
    Friend WithEvents cmdResetYV29 As Controls.Button
    Friend WithEvents cmdResetYV30 As Controls.Button
    Friend WithEvents cmdResetYV31 As Controls.Button
    Friend WithEvents cmdResetYV32 As Controls.Button
    Friend WithEvents lblYV32TS As Controls.Label
    Friend WithEvents lblYV31TS As Controls.Label
    Friend WithEvents lblYV30TS As Controls.Label
    Friend WithEvents lblYV29TS As Controls.Label
    Friend WithEvents lblYV28TS As Controls.Label
    Friend WithEvents lblYV27TS As Controls.Label
    Friend WithEvents lblYV26TS As Controls.Label
    Friend WithEvents lblYV25TS As Controls.Label
    Friend WithEvents Label493 As Controls.Label
    Friend WithEvents lblTo3 As Controls.Label
    Friend WithEvents cmdFilter3 As Controls.Button
    Friend WithEvents cmdRestart3 As Controls.Button
    ''' <summary>
    ''' Same Nothing and zero-time rules as dtpFrom and dtpTo.
    ''' </summary>
    Friend WithEvents dtpFrom3 As Controls.DatePicker
    Friend WithEvents dtpTo3 As Controls.DatePicker
    Friend WithEvents tabItemAdv As Controls.TabItem
    Friend WithEvents grpUtility As Controls.GroupBox
    Friend WithEvents Button3 As Controls.Button
    Friend WithEvents cmdRestoreStatistiche As Controls.Button
    Friend WithEvents GroupBox1 As Controls.GroupBox
    Friend WithEvents lblBarriere As Controls.Label
    Friend WithEvents lblOnOffB As Controls.Label
    Friend WithEvents cmdOnOffB As Controls.Button
    Friend WithEvents lblSensoreH1 As Controls.Label
    Friend WithEvents lblOnOffH1 As Controls.Label
    Friend WithEvents cmdOnOffH1 As Controls.Button
    Friend WithEvents lblSensoreH2 As Controls.Label
    Friend WithEvents lblOnOffH2 As Controls.Label
    Friend WithEvents cmdOnOffH2 As Controls.Button
    Friend WithEvents lblTappeti As Controls.Label
    Friend WithEvents lblOnOffT As Controls.Label
    Friend WithEvents cmdOnOffT As Controls.Button
    Friend WithEvents lblCaricatore As Controls.Label
    Friend WithEvents lblOnOffSist As Controls.Label
    Friend WithEvents cmdOnOffSist As Controls.Button
    Friend WithEvents lblDoppia As Controls.Label
    Friend WithEvents lblDoppiaOnOff As Controls.Label
    Friend WithEvents cmdDoppia As Controls.Button
    Friend WithEvents cmdNOC As Controls.Button
    Friend WithEvents lblNOC As Controls.Label
    Friend WithEvents lblFresa As Controls.Label
    Friend WithEvents lblOnOffFresa As Controls.Label
    Friend WithEvents cmdOnOffFresa As Controls.Button
End Class
