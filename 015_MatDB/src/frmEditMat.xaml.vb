Imports VStudioClass
Imports System.Windows



<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmEditMat
    Inherits System.Windows.Window

    ''' <summary>
    ''' Public, so a caller can set the record from outside the window. It holds Nothing until
    ''' assigned, and reading a member through it before then raises NullReferenceException.
    ''' </summary>
    Public CurrentMat As Mat

    ''' <summary>
    ''' Starts as Nothing. It is a separate reference, so assigning it neither adds an item to
    ''' listaCutPar nor removes one.
    ''' </summary>
    Private CurrentCutPar As CuttingParameter
    Private InibisciComboSelChanged As Boolean
    Private DaPagCorrections As Boolean
    Private DaSave As Boolean

    ''' <summary>
    ''' Every control below is Friend WithEvents, so a Handles clause on one of them binds to
    ''' whatever control the field holds at the time. Assigning a different control moves those
    ''' handlers to it, and while a field is Nothing its Handles-bound handlers never run.
    ''' </summary>
    Friend WithEvents cmdSaveExit As System.Windows.Controls.Button
    Friend WithEvents cmdExitWithoutSaving As System.Windows.Controls.Button
    Friend WithEvents cmdSave As System.Windows.Controls.Button
    Friend WithEvents TabMain As System.Windows.Controls.TabControl
    Friend WithEvents TabItemMatProp As System.Windows.Controls.TabItem
    Friend WithEvents Rectangle1 As System.Windows.Shapes.Rectangle
    Friend WithEvents lblMatCode As System.Windows.Controls.Label
    Friend WithEvents txtMatCode As MyTextBox.PowerTextBox
    Friend WithEvents lblBrand As System.Windows.Controls.Label
    Friend WithEvents txtBrand As MyTextBox.PowerTextBox
    Friend WithEvents lblDescr As System.Windows.Controls.Label
    Friend WithEvents txtDescr As MyTextBox.PowerTextBox
    Friend WithEvents lblColor As System.Windows.Controls.Label
    Friend WithEvents txtColor As MyTextBox.PowerTextBox
    Friend WithEvents lblNotes As System.Windows.Controls.Label
    Friend WithEvents lblThickness As System.Windows.Controls.Label
    Friend WithEvents updThickness As MyTextBox.UserControl1
    Friend WithEvents lblHeadPressure As System.Windows.Controls.Label
    Friend WithEvents updHeadPressure As MyTextBox.UserControl1
    Friend WithEvents lblBladeTimingDelay As System.Windows.Controls.Label
    Friend WithEvents updBladeTimingDelay As MyTextBox.UserControl1
    Friend WithEvents lblFirstPassPercent As System.Windows.Controls.Label
    Friend WithEvents updFirstPassPercent As MyTextBox.UserControl1
    Friend WithEvents Label11 As System.Windows.Controls.Label
    Friend WithEvents updThicknessUM As MyTextBox.UserControl1
    Friend WithEvents txtNote As System.Windows.Controls.TextBox
    Friend WithEvents TabItemFeeder As System.Windows.Controls.TabItem
    Friend WithEvents grdFeeder As System.Windows.Controls.Grid
    Friend WithEvents chkBascula As System.Windows.Controls.CheckBox
    Friend WithEvents chkSeparatore As System.Windows.Controls.CheckBox
    Friend WithEvents updQuotaCarico As MyTextBox.UserControl1
    Friend WithEvents updTempoInversione As MyTextBox.UserControl1
    Friend WithEvents updTempoDiscesa As MyTextBox.UserControl1
    Friend WithEvents updInerziaSensore As MyTextBox.UserControl1
    Friend WithEvents lblQuotaCarico As System.Windows.Controls.Label
    Friend WithEvents lblInerzia As System.Windows.Controls.Label
    Friend WithEvents lblTempoDiscesa As System.Windows.Controls.Label
    Friend WithEvents lblTempoInversione As System.Windows.Controls.Label
    Friend WithEvents Label2 As System.Windows.Controls.Label
    Friend WithEvents Label4 As System.Windows.Controls.Label
    Friend WithEvents Label5 As System.Windows.Controls.Label
    Friend WithEvents Label6 As System.Windows.Controls.Label
    Friend WithEvents updSfoglia As MyTextBox.UserControl1
    Friend WithEvents lblSfoglia As System.Windows.Controls.Label
    Friend WithEvents Label7 As System.Windows.Controls.Label
    Friend WithEvents tcDetails As System.Windows.Controls.TabControl
    Friend WithEvents TabItemPar As System.Windows.Controls.TabItem
    Friend WithEvents Grid1 As System.Windows.Controls.Grid
    Friend WithEvents DataGridDettaglio As System.Windows.Controls.DataGrid
    Friend WithEvents dtgTools As System.Windows.Controls.DataGridTextColumn
    Friend WithEvents Label1 As System.Windows.Controls.Label
    Friend WithEvents lblCurrentParameter As System.Windows.Controls.Label
    Friend WithEvents cmdNewDet As System.Windows.Controls.Button
    Friend WithEvents cmdDeleteDet As System.Windows.Controls.Button
    Friend WithEvents cmdCopyMat As System.Windows.Controls.Button
    Friend WithEvents imgToolIcon As System.Windows.Controls.Image
    Friend WithEvents tabCuttingP As System.Windows.Controls.TabControl
    Friend WithEvents TabItem1 As System.Windows.Controls.TabItem
    Friend WithEvents grdPag1 As System.Windows.Controls.Grid
    Friend WithEvents lblExternalAdjustmentX As System.Windows.Controls.Label
    Friend WithEvents updExternalAdjustmentX As MyTextBox.UserControl1
    Friend WithEvents lblExternalAdjustmentY As System.Windows.Controls.Label
    Friend WithEvents updExternalAdjustmentY As MyTextBox.UserControl1
    Friend WithEvents brdH As System.Windows.Controls.Border
    Friend WithEvents imgHelp As System.Windows.Controls.Image
    Friend WithEvents lblHeadDepthOffset As System.Windows.Controls.Label
    Friend WithEvents updHeadDepthOffset As MyTextBox.UserControl1
    Friend WithEvents lblPerforating As System.Windows.Controls.Label
    Friend WithEvents updPerforatingCutL As MyTextBox.UserControl1
    Friend WithEvents updPerforatingSpaceL As MyTextBox.UserControl1
    Friend WithEvents lblExternalAdjustmentXFD As System.Windows.Controls.Label
    Friend WithEvents updExternalAdjustmentXFD As MyTextBox.UserControl1
    Friend WithEvents lblExternalAdjustmentYFD As System.Windows.Controls.Label
    Friend WithEvents updExternalAdjustmentYFD As MyTextBox.UserControl1
    Friend WithEvents lblBladeCode As System.Windows.Controls.Label
    ''' <summary>
    ''' This and cbxBladeCode are separate WithEvents fields, so a handler bound to one does not
    ''' fire for changes on the other.
    ''' </summary>
    Friend WithEvents cbxBladeCodeOld As System.Windows.Controls.ComboBox
    Friend WithEvents updBladeDepthOffset As MyTextBox.UserControl1
    Friend WithEvents TabItem2 As System.Windows.Controls.TabItem
    Friend WithEvents grdPag2 As System.Windows.Controls.Grid
    Friend WithEvents chkUseSlow As System.Windows.Controls.CheckBox
    Friend WithEvents chkDisableSlow As System.Windows.Controls.CheckBox
    Friend WithEvents lblLamaBassa As System.Windows.Controls.Label
    Friend WithEvents updLamaBassa As MyTextBox.UserControl1
    Friend WithEvents lblLamaAlta As System.Windows.Controls.Label
    Friend WithEvents updLamaAlta As MyTextBox.UserControl1
    Friend WithEvents lblTestaBassa As System.Windows.Controls.Label
    Friend WithEvents updTestaBassa As MyTextBox.UserControl1
    Friend WithEvents lblTestaAlta As System.Windows.Controls.Label
    Friend WithEvents UpdTestaAlta As MyTextBox.UserControl1
    Friend WithEvents lblLamaBassaCorner As System.Windows.Controls.Label
    Friend WithEvents updLamaBassaCorner As MyTextBox.UserControl1
    Friend WithEvents TabItem3 As System.Windows.Controls.TabItem
    Friend WithEvents grdPag3 As System.Windows.Controls.Grid
    Friend WithEvents dgrdToolCorr As System.Windows.Controls.DataGrid
    Friend WithEvents TabItem4 As System.Windows.Controls.TabItem
    Friend WithEvents grdPag4 As System.Windows.Controls.Grid
    Friend WithEvents cboCutTypeT As System.Windows.Controls.ComboBox
    Friend WithEvents cboSideT As System.Windows.Controls.ComboBox
    Friend WithEvents cbxBladeCode As System.Windows.Controls.ComboBox
    Friend WithEvents lblCutTypeT As System.Windows.Controls.Label
    Friend WithEvents lblSideT As System.Windows.Controls.Label
    Friend WithEvents lblBladeCodeNew As System.Windows.Controls.Label
    Friend WithEvents Rectangle6 As System.Windows.Shapes.Rectangle
    Friend WithEvents brdH3 As System.Windows.Controls.Border
    Friend WithEvents imgHelp3 As System.Windows.Controls.Image
    Friend WithEvents cmdCopyMDBC As System.Windows.Controls.Button
    Friend WithEvents cmdPasteMDBC As System.Windows.Controls.Button
    Friend WithEvents tabGroup As System.Windows.Controls.TabControl
    Friend WithEvents tabItemCorr As System.Windows.Controls.TabItem
    Friend WithEvents grdAdj As System.Windows.Controls.Grid
    Friend WithEvents lblStartAdjustment As System.Windows.Controls.Label
    Friend WithEvents updStartAdjustment As MyTextBox.UserControl1
    Friend WithEvents lblEndAdjustment As System.Windows.Controls.Label
    Friend WithEvents updEndAdjustment As MyTextBox.UserControl1
    Friend WithEvents lblInternalAdjustmentX As System.Windows.Controls.Label
    Friend WithEvents updInternalAdjustmentX As MyTextBox.UserControl1
    Friend WithEvents updInternalAdjustmentY As MyTextBox.UserControl1
    Friend WithEvents lblTipCorrection As System.Windows.Controls.Label
    Friend WithEvents updTipCorrection As MyTextBox.UserControl1
    Friend WithEvents updAt94 As MyTextBox.UserControl1
    Friend WithEvents lblAt94 As System.Windows.Controls.Label
    Friend WithEvents updCoilForce As MyTextBox.UserControl1
    Friend WithEvents lblCoilForce As System.Windows.Controls.Label
    Friend WithEvents tabItemSpeed As System.Windows.Controls.TabItem
    Friend WithEvents grdSpeed As System.Windows.Controls.Grid
    Friend WithEvents lblSpeedReduction As System.Windows.Controls.Label
    Friend WithEvents updSpeedReduction As MyTextBox.UserControl1
    Friend WithEvents lblVel1 As System.Windows.Controls.Label
    Friend WithEvents updVelSfonda As MyTextBox.UserControl1
    Friend WithEvents updVelRotaz As MyTextBox.UserControl1
    Friend WithEvents lblVel2 As System.Windows.Controls.Label
    Friend WithEvents updVelLinear As MyTextBox.UserControl1
    Friend WithEvents updVelMisto As MyTextBox.UserControl1
    Friend WithEvents updVelObliqui As MyTextBox.UserControl1
    Friend WithEvents lblLastSpeed As System.Windows.Controls.Label
    Friend WithEvents updLastLinear As MyTextBox.UserControl1
    Friend WithEvents updLastRadial As MyTextBox.UserControl1
    Friend WithEvents updLastDiagonal As MyTextBox.UserControl1
    Friend WithEvents tabItemSet As System.Windows.Controls.TabItem
    Friend WithEvents grdSet As System.Windows.Controls.Grid
    Friend WithEvents lblKnobDepth As System.Windows.Controls.Label
    Friend WithEvents updKnobDepth As MyTextBox.UserControl1
    Friend WithEvents updVCut As MyTextBox.UserControl1
    Friend WithEvents lblVCutOff As System.Windows.Controls.Label
    Friend WithEvents updHeadKnobDepth As MyTextBox.UserControl1
    Friend WithEvents lblBladeExitRotation As System.Windows.Controls.Label
    Friend WithEvents updBladeExitRotation As MyTextBox.UserControl1
    Friend WithEvents lblBottomOffset As System.Windows.Controls.Label
    Friend WithEvents updBottomOffset As MyTextBox.UserControl1
    Friend WithEvents lblOffsetZCWCorner As System.Windows.Controls.Label
    Friend WithEvents updOffsetZCWCorner As MyTextBox.UserControl1
    Friend WithEvents updOffsetZCCWCorner As MyTextBox.UserControl1
    Friend WithEvents lblOffsetZCWNoCorner As System.Windows.Controls.Label
    Friend WithEvents updOffsetZCWNoCorner As MyTextBox.UserControl1
    Friend WithEvents updOffsetZCCWNoCorner As MyTextBox.UserControl1
    Friend WithEvents lblPassaggi As System.Windows.Controls.Label
    Friend WithEvents updPassaggi As MyTextBox.UserControl1
    Friend WithEvents chkConventional As System.Windows.Controls.CheckBox
    Friend WithEvents updLastThick As MyTextBox.UserControl1
    Friend WithEvents lblLastThick As System.Windows.Controls.Label
    Friend WithEvents lblHeadCorrection As System.Windows.Controls.Label
    Friend WithEvents updHeadCorrection As MyTextBox.UserControl1
    Friend WithEvents lblOffsetQuotaAria As System.Windows.Controls.Label
    Friend WithEvents updOffsetQuotaAria As MyTextBox.UserControl1
    Friend WithEvents updCleanOffset As MyTextBox.UserControl1
    Friend WithEvents lblCleanOffset As System.Windows.Controls.Label
    Friend WithEvents TabItemCol As System.Windows.Controls.TabItem
    Friend WithEvents dgrdLstCol As System.Windows.Controls.DataGrid
    Friend WithEvents cmdEdit As System.Windows.Controls.Button
    Friend WithEvents Image5 As System.Windows.Controls.Image
    Friend WithEvents cmdPlus As System.Windows.Controls.Button
    Friend WithEvents Image6 As System.Windows.Controls.Image
    Friend WithEvents cmdDelete As System.Windows.Controls.Button
    Friend WithEvents Image7 As System.Windows.Controls.Image

End Class
