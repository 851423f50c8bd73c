Option Strict On
Imports ZenviTroWDLL.PrinterAPI
Imports ZenviTroWDLL
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.IO.Pipes
Imports System.ServiceModel

Imports System.ServiceModel.Description
Imports System.Runtime.InteropServices


Imports Microsoft.Win32.SafeHandles
Imports System.Security.Permissions
Imports ZenviTroWDLL.PrinterAPI.API
Imports ZenviTroWDLL.VTESTConn

Imports System.Data.SqlClient




'aggiungo per inhibit

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmCutting
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' The return value of ShowWindow is whether the window was visible before the call, not
    ''' whether the call succeeded. hWnd must be a native window handle; for a WPF window that is
    ''' the WindowInteropHelper handle, which is zero until the window's source has been created.
    ''' </summary>
    <DllImport("user32.dll")> _
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    Private ControLoaded As Boolean
    Private LinguaImpostata As Boolean
    Public Initializing As Boolean
    'Dichiarazioni OTTOBRE 2019
    ''' <summary>
    ''' A default Color is all-zero ARGB, which is fully transparent. A brush made from colore
    ''' before it is assigned draws nothing.
    ''' </summary>
    Private colore As System.Windows.Media.Color
    ''' <summary>
    ''' Under Option Strict On a field typed Object allows no late-bound member calls or implicit
    ''' narrowing, so any use of ODG must first cast it to a concrete type with CType, DirectCast or
    ''' TryCast.
    ''' </summary>
    Private ODG As Object
    ''' <summary>
    ''' bw is not declared WithEvents, so a Handles bw.DoWork clause will not compile and handlers
    ''' must be attached with AddHandler. DoWork runs on a thread-pool thread, where touching any
    ''' control of this window throws InvalidOperationException. Work that has to reach the UI
    ''' belongs in ProgressChanged or RunWorkerCompleted, which are raised back on the UI thread
    ''' when RunWorkerAsync is called from it.
    ''' </summary>
    Private bw As BackgroundWorker
    ''' <summary>
    ''' The pipe server holds an operating-system handle until it is disposed. A blocking wait for a
    ''' client called on the UI thread would freeze the window, so such waits belong on another
    ''' thread.
    ''' </summary>
    Private pipeserver As NamedPipeServerStream
    'apr2020
    ''' <summary>
    ''' Both UltimaFotoBordo times start at Date.MinValue, so they compare equal until one of them
    ''' is first assigned.
    ''' </summary>
    Private UltimaFotoBordoOraRichiesta As Date
    Private UltimaFotoBordoOraPronta As Date
    ''' <summary>
    ''' UltimaFotoBordoMacchina, UltimaFotoBordoPixel and UltimaFotoBordoReale are structures that
    ''' start at (0,0). An unset point therefore cannot be told apart from a real reading at the
    ''' origin.
    ''' </summary>
    Private UltimaFotoBordoMacchina As System.Windows.Point
    Private UltimaFotoBordoPixel As System.Windows.Point
    Private UltimaFotoBordoReale As System.Windows.Point
    'chiodi ottobre2020
    ''' <summary>
    ''' 7 is the Win32 SW_SHOWMINNOACTIVE code for ShowWindow: the target window is minimised
    ''' without being activated, so keyboard focus stays on the currently active window.
    ''' </summary>
    Private Const SW_SHOWMINNOACTIVE As Integer = 7

    'dic apr2021

    ''' <summary>
    ''' These fields are assigned from the XAML elements with the same x:Name when the component is
    ''' connected. Renaming a field without renaming the element, or changing its type away from the
    ''' element's type, breaks that wiring: the field stays Nothing or the cast fails at load.
    ''' frmCutInterface is typed as this window class itself, so Handles clauses on it receive the
    ''' window's own events.
    ''' </summary>
    Friend WithEvents frmCutInterface As Global.SmartCut.frmCutting
    Friend WithEvents grdPrincipale As Global.System.Windows.Controls.Grid
    Friend WithEvents grdMain As Global.System.Windows.Controls.Grid
    Friend WithEvents Grid1 As Global.System.Windows.Controls.Grid
    Friend WithEvents cmdRoxy As Global.System.Windows.Controls.Button
    Friend WithEvents Image3 As Global.System.Windows.Controls.Image
    Friend WithEvents cmdOpen As Global.System.Windows.Controls.Button
    Friend WithEvents cmdBarCode As Global.System.Windows.Controls.Button
    Friend WithEvents Image7 As Global.System.Windows.Controls.Image
    Friend WithEvents cmdWizard As Global.System.Windows.Controls.Button
    Friend WithEvents cmdCreate As Global.System.Windows.Controls.Button
    Friend WithEvents cmdEasyBox As Global.System.Windows.Controls.Button
    Friend WithEvents cmdImageCut As Global.System.Windows.Controls.Button
    Friend WithEvents cmdSettings As Global.System.Windows.Controls.Button
    Friend WithEvents cmdPreset As Global.System.Windows.Controls.Button
    Friend WithEvents ellH1 As Global.System.Windows.Shapes.Ellipse
    Friend WithEvents ellH2 As Global.System.Windows.Shapes.Ellipse
    Friend WithEvents ellH3 As Global.System.Windows.Shapes.Ellipse
    Friend WithEvents Button10 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdExit As Global.System.Windows.Controls.Button
    Friend WithEvents ButtonDia As Global.System.Windows.Controls.Button
    Friend WithEvents cmdProve As Global.System.Windows.Controls.Button
    Friend WithEvents grdMainRight As Global.System.Windows.Controls.Grid
    Friend WithEvents tabcontrolLayer As Global.System.Windows.Controls.TabControl
    Friend WithEvents TabItemStation1 As Global.System.Windows.Controls.TabItem
    Friend WithEvents grdMainLeft As Global.System.Windows.Controls.Grid
    ''' <summary>
    ''' Station 1 has twelve layer rows, each made of the same six controls: lblN, cbxEnN, txtLN,
    ''' cmdMatN, cmdMDBN and cbxReverseN, with N from 1 to 12. Adding a layer means adding all six,
    ''' here and in the XAML.
    ''' </summary>
    Friend WithEvents lbl1 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn1 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL1 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat1 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB1 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse1 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl3 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn3 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL3 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat3 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB3 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse3 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl4 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn4 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL4 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat4 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB4 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse4 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl5 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn5 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL5 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat5 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB5 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse5 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl6 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn6 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL6 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat6 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB6 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse6 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl7 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn7 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL7 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat7 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB7 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse7 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl8 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn8 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL8 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat8 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB8 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse8 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl9 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn9 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL9 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat9 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB9 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse9 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl10 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn10 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL10 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat10 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB10 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse10 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl11 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn11 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL11 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat11 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB11 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse11 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl12 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn12 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL12 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat12 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB12 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse12 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents TabControlLeftMULTIEXT As Global.System.Windows.Controls.TabControl
    Friend WithEvents TabItemLext As Global.System.Windows.Controls.TabItem
    Friend WithEvents grdOutsideLeft As Global.System.Windows.Controls.Grid
    Friend WithEvents Image6 As Global.System.Windows.Controls.Image
    Friend WithEvents chkTrimFirstL As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lblDistances As Global.System.Windows.Controls.Label
    Friend WithEvents lblDistX As Global.System.Windows.Controls.Label
    Friend WithEvents lblDistY As Global.System.Windows.Controls.Label
    Friend WithEvents lblToolOutside As Global.System.Windows.Controls.Label
    Friend WithEvents imgOutsideTool As Global.System.Windows.Controls.Image
    Friend WithEvents Button2 As Global.System.Windows.Controls.Button
    Friend WithEvents AroundL As Global.System.Windows.Controls.ComboBoxItem
    Friend WithEvents LinearL As Global.System.Windows.Controls.ComboBoxItem
    Friend WithEvents LModeL As Global.System.Windows.Controls.ComboBoxItem
    Friend WithEvents LModeLLT As Global.System.Windows.Controls.ComboBoxItem
    Friend WithEvents BevelledL As Global.System.Windows.Controls.ComboBoxItem
    Friend WithEvents lblMode As Global.System.Windows.Controls.Label
    Friend WithEvents lblMatDimL As Global.System.Windows.Controls.Label
    Friend WithEvents TabItemLMulti As Global.System.Windows.Controls.TabItem
    Friend WithEvents grdMultipleLeft As Global.System.Windows.Controls.Grid
    Friend WithEvents lblMatSize1 As Global.System.Windows.Controls.Label
    Friend WithEvents lblMatSizeX1 As Global.System.Windows.Controls.Label
    Friend WithEvents lblMatSizeY1 As Global.System.Windows.Controls.Label
    Friend WithEvents updDistMulti1 As Global.MyTextBox.UserControl1
    Friend WithEvents Label1 As Global.System.Windows.Controls.Label
    Friend WithEvents cmdClearMulti As Global.System.Windows.Controls.Button
    Friend WithEvents chkNotRotateL As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lblNpezziMultL As Global.System.Windows.Controls.Label
    Friend WithEvents updNpezziMultL As Global.MyTextBox.UserControl1
    Friend WithEvents cmdSetMultiL As Global.System.Windows.Controls.Button
    Friend WithEvents grpCutOnlyL As Global.System.Windows.Controls.GroupBox
    Friend WithEvents GridFilter As Global.System.Windows.Controls.Grid
    ''' <summary>
    ''' Only nine layer images exist per station, imgL1 to imgL9, against twelve layer rows. Their
    ''' order of declaration here has no effect.
    ''' </summary>
    Friend WithEvents imgL1 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL9 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL8 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL7 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL6 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL5 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL4 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL3 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL2 As Global.System.Windows.Controls.Image
    Friend WithEvents TabItemStation2 As Global.System.Windows.Controls.TabItem
    Friend WithEvents grdMainRightt As Global.System.Windows.Controls.Grid
    ''' <summary>
    ''' Station 2 repeats the twelve layer rows with a _2 suffix. Each control is a separate
    ''' instance from its station-1 counterpart.
    ''' </summary>
    Friend WithEvents lbl1_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn1_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL1_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat1_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB1_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse1_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl2_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn2_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL2_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat2_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB2_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse2_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl3_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn3_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL3_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat3_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB3_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse3_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl4_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn4_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL4_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat4_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB4_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse4_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl5_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn5_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL5_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat5_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB5_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse5_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl6_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn6_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL6_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat6_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB6_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse6_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl7_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn7_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL7_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat7_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB7_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse7_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl8_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn8_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL8_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat8_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB8_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse8_2 As Global.System.Windows.Controls.CheckBox
    ''' <summary>
    ''' This station-2 label is named lbl9__2, with two underscores, unlike every other station-2
    ''' name, which has one. Code or XAML that builds or looks up names by pattern must allow for
    ''' it.
    ''' </summary>
    Friend WithEvents lbl9__2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn9_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL9_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat9_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB9_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse9_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl10_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn10_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL10_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat10_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB10_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse10_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl11_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn11_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL11_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat11_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB11_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse11_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lbl12_2 As Global.System.Windows.Controls.Label
    Friend WithEvents cbxEn12_2 As Global.System.Windows.Controls.CheckBox
    Friend WithEvents txtL12_2 As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmdMat12_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cmdMDB12_2 As Global.System.Windows.Controls.Button
    Friend WithEvents cbxReverse12_2 As Global.System.Windows.Controls.CheckBox
    ''' <summary>
    ''' The right-hand outside and multiple tabs mirror the left-hand ones, but the names do not
    ''' follow one rule: grdOutsideRighe against grdOutsideLeft, cbxOutsideCut1 against
    ''' cbxOutsidecut, Label5 and Label6 against lblDistX and lblDistY, Button1 against Button2, and
    ''' Button11 against cmdClearMulti. A change to one side needs its counterpart found by role,
    ''' not by name.
    ''' </summary>
    Friend WithEvents TabControlRightMULTIEXT As Global.System.Windows.Controls.TabControl
    Friend WithEvents TabItemRext As Global.System.Windows.Controls.TabItem
    Friend WithEvents grdOutsideRighe As Global.System.Windows.Controls.Grid
    Friend WithEvents chkTrimFirstR As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lblDistances1 As Global.System.Windows.Controls.Label
    Friend WithEvents Label5 As Global.System.Windows.Controls.Label
    Friend WithEvents Label6 As Global.System.Windows.Controls.Label
    Friend WithEvents lblToolOutside1 As Global.System.Windows.Controls.Label
    Friend WithEvents imgOutsideTool1 As Global.System.Windows.Controls.Image
    Friend WithEvents Button1 As Global.System.Windows.Controls.Button
    Friend WithEvents AroundR As Global.System.Windows.Controls.ComboBoxItem
    Friend WithEvents LinearR As Global.System.Windows.Controls.ComboBoxItem
    Friend WithEvents LModeR As Global.System.Windows.Controls.ComboBoxItem
    Friend WithEvents LModeRLT As Global.System.Windows.Controls.ComboBoxItem
    Friend WithEvents BevelledR As Global.System.Windows.Controls.ComboBoxItem
    Friend WithEvents lblMode1 As Global.System.Windows.Controls.Label
    Friend WithEvents lblMatDimR As Global.System.Windows.Controls.Label
    Friend WithEvents TabItemRMulti As Global.System.Windows.Controls.TabItem
    Friend WithEvents grdMultipleRight As Global.System.Windows.Controls.Grid
    Friend WithEvents chkNotRotateR As Global.System.Windows.Controls.CheckBox
    Friend WithEvents lblMatSize2 As Global.System.Windows.Controls.Label
    Friend WithEvents lblMatSizeX2 As Global.System.Windows.Controls.Label
    Friend WithEvents lblMatSizeY2 As Global.System.Windows.Controls.Label
    Friend WithEvents updDistMulti2 As Global.MyTextBox.UserControl1
    Friend WithEvents Label2 As Global.System.Windows.Controls.Label
    Friend WithEvents Button11 As Global.System.Windows.Controls.Button
    Friend WithEvents lblNpezziMultR As Global.System.Windows.Controls.Label
    Friend WithEvents updNpezziMultR As Global.MyTextBox.UserControl1
    Friend WithEvents cmdSetMultiR As Global.System.Windows.Controls.Button
    Friend WithEvents grpCutOnlyR As Global.System.Windows.Controls.GroupBox
    ''' <summary>
    ''' Station 2 has the same nine layer images with a _2 suffix.
    ''' </summary>
    Friend WithEvents imgL1_2 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL2_2 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL3_2 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL4_2 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL5_2 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL6_2 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL7_2 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL8_2 As Global.System.Windows.Controls.Image
    Friend WithEvents imgL9_2 As Global.System.Windows.Controls.Image
    Friend WithEvents grdDraw As Global.System.Windows.Controls.Grid
    Friend WithEvents grdRighelli As Global.System.Windows.Controls.Grid
    Friend WithEvents leftRuler As Global.MyTextBox.MyRulerLav
    Friend WithEvents BottomRuler As Global.MyTextBox.MyRulerLav
    Friend WithEvents rightRuler As Global.MyTextBox.MyRulerLav
    Friend WithEvents grdAlertProf As Global.System.Windows.Controls.Grid
    Friend WithEvents image8 As Global.System.Windows.Controls.Image
    Friend WithEvents lblAlertProf As Global.System.Windows.Controls.TextBlock
    Friend WithEvents image9 As Global.System.Windows.Controls.Image
    Friend WithEvents grdAlertCaricatore As Global.System.Windows.Controls.Grid
    Friend WithEvents imgAlertCaricatoreSx As Global.System.Windows.Controls.Image
    Friend WithEvents lblAlertCaricatore As Global.System.Windows.Controls.TextBlock
    Friend WithEvents imgAlertCaricatoreDx As Global.System.Windows.Controls.Image
    ''' <summary>
    ''' A Canvas does no layout of its own: each child appears at the position set by its
    ''' Canvas.Left and Canvas.Top values, so drawing code must compute every coordinate itself.
    ''' </summary>
    Friend WithEvents canvasPP As Global.System.Windows.Controls.Canvas
    Friend WithEvents grpCuttingProperty As Global.System.Windows.Controls.GroupBox
    Friend WithEvents grdCutMode As Global.System.Windows.Controls.Grid
    ''' <summary>
    ''' WPF radio buttons in the same parent panel form one exclusive group unless a GroupName is
    ''' set, so checking one of these three unchecks the other two.
    ''' </summary>
    Friend WithEvents rdbManual As Global.System.Windows.Controls.RadioButton
    Friend WithEvents rdbAuto As Global.System.Windows.Controls.RadioButton
    Friend WithEvents Grid6 As Global.System.Windows.Controls.Grid
    Friend WithEvents cmdPool As Global.System.Windows.Controls.Button
    Friend WithEvents Button7 As Global.System.Windows.Controls.Button
    Friend WithEvents Image5 As Global.System.Windows.Controls.Image
    Friend WithEvents cmdLifeSaver As Global.System.Windows.Controls.Button
    Friend WithEvents cmdOrd As Global.System.Windows.Controls.Button
    Friend WithEvents imgOrd As Global.System.Windows.Controls.Image
    Friend WithEvents cmdExtDir As Global.System.Windows.Controls.Button
    Friend WithEvents imgExtDir As Global.System.Windows.Controls.Image
    Friend WithEvents cmdTagli As Global.System.Windows.Controls.Button
    Friend WithEvents cmdOrigin As Global.System.Windows.Controls.Button
    Friend WithEvents cmdProtezione As Global.System.Windows.Controls.Button
    Friend WithEvents cmdBArClamp As Global.System.Windows.Controls.Button
    Friend WithEvents imgBc As Global.System.Windows.Controls.Image
    Friend WithEvents BorderAreaMessaggi As Global.System.Windows.Controls.Border
    Friend WithEvents grdAreaMessaggi As Global.System.Windows.Controls.Grid
    ''' <summary>
    ''' TabItemAbbassa and the later TabItemVuoto, TabItemAspiratore, TabItemAttesaVuoto,
    ''' TabItemError, TabItemConnection, TabItemMessLav, TabItemIniLav and TabItemSplash are all
    ''' declared as Grid, so only Grid and Panel members can be used on them, and casting them to
    ''' TabItem fails.
    ''' </summary>
    Friend WithEvents TabItemAbbassa As Global.System.Windows.Controls.Grid
    Friend WithEvents grdAbbassa As Global.System.Windows.Controls.Grid
    Friend WithEvents grdAbbassa2 As Global.System.Windows.Controls.Grid
    Friend WithEvents Image11 As Global.System.Windows.Controls.Image
    Friend WithEvents grdAbbassa3 As Global.System.Windows.Controls.Grid
    Friend WithEvents lblAbb1 As Global.System.Windows.Controls.Label
    Friend WithEvents cmdOkAbb As Global.System.Windows.Controls.Button
    Friend WithEvents Button3 As Global.System.Windows.Controls.Button
    Friend WithEvents grdAbbassa4 As Global.System.Windows.Controls.Grid
    Friend WithEvents Image22 As Global.System.Windows.Controls.Image
    Friend WithEvents TabItemVuoto As Global.System.Windows.Controls.Grid
    Friend WithEvents grdVuoto As Global.System.Windows.Controls.Grid
    Friend WithEvents grdVuoto2 As Global.System.Windows.Controls.Grid
    Friend WithEvents ImageV1 As Global.System.Windows.Controls.Image
    Friend WithEvents grdVuoto3 As Global.System.Windows.Controls.Grid
    Friend WithEvents lblVuoto As Global.System.Windows.Controls.Label
    Friend WithEvents cmdOkVuoto As Global.System.Windows.Controls.Button
    Friend WithEvents cmdProsegui As Global.System.Windows.Controls.Button
    Friend WithEvents grdVuoto4 As Global.System.Windows.Controls.Grid
    Friend WithEvents ImageV2 As Global.System.Windows.Controls.Image
    Friend WithEvents TabItemAspiratore As Global.System.Windows.Controls.Grid
    Friend WithEvents grdAsp As Global.System.Windows.Controls.Grid
    Friend WithEvents grdAsp2 As Global.System.Windows.Controls.Grid
    Friend WithEvents ImageA1 As Global.System.Windows.Controls.Image
    Friend WithEvents grdAsp3 As Global.System.Windows.Controls.Grid
    Friend WithEvents lblAsp As Global.System.Windows.Controls.Label
    Friend WithEvents cmdOkAsp As Global.System.Windows.Controls.Button
    Friend WithEvents grdAsp4 As Global.System.Windows.Controls.Grid
    Friend WithEvents ImageA2 As Global.System.Windows.Controls.Image
    Friend WithEvents TabItemAttesaVuoto As Global.System.Windows.Controls.Grid
    Friend WithEvents grdAttesaVuoto As Global.System.Windows.Controls.Grid
    Friend WithEvents grdAttesaVuoto2 As Global.System.Windows.Controls.Grid
    Friend WithEvents ImageAV1 As Global.System.Windows.Controls.Image
    Friend WithEvents grdAttesaVuoto3 As Global.System.Windows.Controls.Grid
    Friend WithEvents lblAttesaVuoto As Global.System.Windows.Controls.Label
    Friend WithEvents cmdOkAttesaVuoto As Global.System.Windows.Controls.Button
    Friend WithEvents grdAttesaVuoto4 As Global.System.Windows.Controls.Grid
    Friend WithEvents ImageAV2 As Global.System.Windows.Controls.Image
    Friend WithEvents TabItemError As Global.System.Windows.Controls.Grid
    Friend WithEvents grdError As Global.System.Windows.Controls.Grid
    Friend WithEvents Grid2 As Global.System.Windows.Controls.Grid
    Friend WithEvents Image1 As Global.System.Windows.Controls.Image
    Friend WithEvents Grid3 As Global.System.Windows.Controls.Grid
    Friend WithEvents lblErr1 As Global.System.Windows.Controls.Label
    Friend WithEvents lblErr2 As Global.System.Windows.Controls.Label
    Friend WithEvents cmdReset As Global.System.Windows.Controls.Button
    Friend WithEvents Image10 As Global.System.Windows.Controls.Image
    Friend WithEvents Grid4 As Global.System.Windows.Controls.Grid
    Friend WithEvents Image2 As Global.System.Windows.Controls.Image
    Friend WithEvents TabItemConnection As Global.System.Windows.Controls.Grid
    Friend WithEvents Grid5 As Global.System.Windows.Controls.Grid
    Friend WithEvents lblConnect As Global.System.Windows.Controls.Label
    Friend WithEvents lblConnect2 As Global.System.Windows.Controls.Label
    Friend WithEvents cmdConnect As Global.System.Windows.Controls.Button
    Friend WithEvents imgMes1 As Global.System.Windows.Controls.Image
    Friend WithEvents TabItemMessLav As Global.System.Windows.Controls.Grid
    Friend WithEvents grdMessAll As Global.System.Windows.Controls.Grid
    Friend WithEvents grdMessCenter As Global.System.Windows.Controls.Grid
    Friend WithEvents lstvMess As Global.System.Windows.Controls.ListView
    Friend WithEvents cmdStart As Global.System.Windows.Controls.Button
    Friend WithEvents Image4 As Global.System.Windows.Controls.Image
    Friend WithEvents imgLaySx As Global.System.Windows.Controls.Image
    Friend WithEvents imgLaydx As Global.System.Windows.Controls.Image
    Friend WithEvents imgRoxy As Global.System.Windows.Controls.Image
    Friend WithEvents Image12 As Global.System.Windows.Controls.Image
    Friend WithEvents cmdStop As Global.System.Windows.Controls.Button
    Friend WithEvents cmdStopFP As Global.System.Windows.Controls.Button
    Friend WithEvents cmdStopFF As Global.System.Windows.Controls.Button
    Friend WithEvents imgStopFF As Global.System.Windows.Controls.Image
    Friend WithEvents lblRev1 As Global.System.Windows.Controls.Label
    Friend WithEvents lblRev2 As Global.System.Windows.Controls.Label
    Friend WithEvents lblLaySx As Global.System.Windows.Controls.Label
    Friend WithEvents lblLayDx As Global.System.Windows.Controls.Label
    Friend WithEvents lblMessVarie As Global.System.Windows.Controls.Label
    Friend WithEvents grdMessLeft As Global.System.Windows.Controls.Grid
    Friend WithEvents cmdChangeBlade As Global.System.Windows.Controls.Button
    ''' <summary>
    ''' Slider.Value is a Double, and under Option Strict it needs an explicit conversion before it
    ''' is used as an Integer.
    ''' </summary>
    Friend WithEvents sldSpeedControl As Global.System.Windows.Controls.Slider
    Friend WithEvents lblSpeedControl As Global.System.Windows.Controls.Label
    Friend WithEvents imgMoltTempi As Global.System.Windows.Controls.Image
    Friend WithEvents imgGauge As Global.System.Windows.Controls.Image
    Friend WithEvents Separator4 As Global.System.Windows.Controls.Separator
    Friend WithEvents cmdToLeft As Global.System.Windows.Controls.Button
    Friend WithEvents cmdToRight As Global.System.Windows.Controls.Button
    Friend WithEvents cmdCambioTesta As Global.System.Windows.Controls.Button
    Friend WithEvents cmdTo0Y As Global.System.Windows.Controls.Button
    Friend WithEvents cmdUpY As Global.System.Windows.Controls.Button
    Friend WithEvents cmdBlocOFF As Global.System.Windows.Controls.Button
    Friend WithEvents imgBlocOnOff As Global.System.Windows.Controls.Image
    Friend WithEvents lblPressione As Global.System.Windows.Controls.Label
    Friend WithEvents grdMessRight As Global.System.Windows.Controls.Grid
    Friend WithEvents grdContatori As Global.System.Windows.Controls.Grid
    Friend WithEvents lblCounterL As Global.System.Windows.Controls.Label
    Friend WithEvents lblCounterR As Global.System.Windows.Controls.Label
    Friend WithEvents lblCounterPezziL As Global.System.Windows.Controls.Label
    Friend WithEvents lblCounterPezziR As Global.System.Windows.Controls.Label
    Friend WithEvents lblCounterPezziErrati As Global.System.Windows.Controls.Label
    Friend WithEvents lblRedo As Global.System.Windows.Controls.Label

End Class
