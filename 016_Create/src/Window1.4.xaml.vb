Imports System.Data.SqlClient
Imports System.Windows.Controls.Primitives
Imports System.Drawing.Color
Imports System.Data.Common
Imports System.Xml.XPath
Imports System.Windows.Controls

Imports Selnovel_Designer_Suite
Imports System.IO 'Importo libreria per lettura file testuale
Imports System.Collections.ObjectModel ' Importo libreria per elenco dinamico file 
Imports Microsoft.Win32 'import libreria gestione file
Imports System.Windows.DependencyProperty
Imports System.Windows.Media.Imaging 'libreria rica fmt 
Imports System.Printing
Imports SharpVectors.Converters   '----Api Rastering from SVG to PNG
Imports SharpVectors.Rendering.Wpf
Imports VectorDesignerDll.VectorClass.MainWindow
Imports XamlConverter
Imports System.CodeDom.Compiler

Imports Create.Classes
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Inside this class the name Selnovel_Designer_Suite resolves to this field, not to the
    ''' imported namespace of the same name, so a use of that namespace here has to be qualified.
    ''' The field's type is this same window class. As a WithEvents field, any Handles clause on it
    ''' follows whichever MainWindow instance is assigned to it.
    ''' </summary>
    Friend WithEvents Selnovel_Designer_Suite As MainWindow
    ''' <summary>
    ''' Every field in this class is Friend WithEvents, so any code in the assembly can reach it.
    ''' Assigning a new control to a field detaches the Handles-clause handlers from the old control
    ''' and attaches them to the new one. Assigning Nothing leaves them attached to nothing.
    ''' Renaming a field means renaming every Handles clause and reference that uses it.
    ''' </summary>
    Friend WithEvents grdMain As System.Windows.Controls.Grid
    Friend WithEvents DockPanelMenu As System.Windows.Controls.DockPanel
    Friend WithEvents mnuItemNew As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemOpen As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemSave As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemSaveAs As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemSVG As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemPassSVG As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemFU2 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemBatchFU2 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemPrint As System.Windows.Controls.MenuItem
    Friend WithEvents mnuBarCode As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemExportPLT As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemVXMLImport As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemVXMLExport As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemRecent As System.Windows.Controls.MenuItem
    ''' <summary>
    ''' Exit is a reserved word, so this field must be written in brackets, as [Exit], everywhere it
    ''' is used, including in a Handles clause.
    ''' </summary>
    Friend WithEvents [Exit] As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemUndo As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemRedo As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemCut2 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemCopy As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemPaste As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemSelAll As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemDel As System.Windows.Controls.MenuItem
    Friend WithEvents mnuInsTemplate As System.Windows.Controls.MenuItem
    Friend WithEvents mnuAlignAndDist As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCenter As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCenterHorizAx As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCenterVertAx As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCenterLTR As System.Windows.Controls.MenuItem
    Friend WithEvents mnuAlignLeft As System.Windows.Controls.MenuItem
    Friend WithEvents mnuAlignRight As System.Windows.Controls.MenuItem
    Friend WithEvents mnuAlignTop As System.Windows.Controls.MenuItem
    Friend WithEvents mnuAlignBottom As System.Windows.Controls.MenuItem
    Friend WithEvents mnuAlignHoriz As System.Windows.Controls.MenuItem
    Friend WithEvents mnuAlignVert As System.Windows.Controls.MenuItem
    Friend WithEvents mnuOrder As System.Windows.Controls.MenuItem
    Friend WithEvents mnuSendTop As System.Windows.Controls.MenuItem
    Friend WithEvents mnuSendBottom As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCombine As System.Windows.Controls.MenuItem
    Friend WithEvents mnuGroup As System.Windows.Controls.MenuItem
    Friend WithEvents mnuUngroup As System.Windows.Controls.MenuItem
    Friend WithEvents mnuShaping As System.Windows.Controls.MenuItem
    Friend WithEvents mnuWeld As System.Windows.Controls.MenuItem
    Friend WithEvents mnuIntersect As System.Windows.Controls.MenuItem
    Friend WithEvents mnuTrimTB As System.Windows.Controls.MenuItem
    Friend WithEvents mnuTrimBT As System.Windows.Controls.MenuItem
    Friend WithEvents mnuOutline As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemTools As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemCutIndex As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemCutIndexReset As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemRuler As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemRestorePenColor As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemWindow As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemMaximizeL As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemMaximize As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemMaximizeR As System.Windows.Controls.MenuItem
    Friend WithEvents mnuLifeSaver As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemhelp As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemIndex As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemabout As System.Windows.Controls.MenuItem
    Friend WithEvents DockPanelBarraStato As System.Windows.Controls.DockPanel
    Friend WithEvents BarraDiStato As System.Windows.Controls.Primitives.StatusBar
    Friend WithEvents dopStretchDimension As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents dopSpacing As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents dopShape As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents dopSelShape As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents dopNamePass As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents cmdZoom As System.Windows.Controls.Button
    Friend WithEvents cmdZoomP As System.Windows.Controls.Button
    Friend WithEvents sldZoom As System.Windows.Controls.Slider
    Friend WithEvents cmdZoomM As System.Windows.Controls.Button
    Friend WithEvents cmdFrDx As System.Windows.Controls.Button
    Friend WithEvents Image13 As System.Windows.Controls.Image
    Friend WithEvents cmdFrSx As System.Windows.Controls.Button
    Friend WithEvents GridPrincipale As System.Windows.Controls.Grid
    Friend WithEvents DockSepPreferiti_ToolBar As System.Windows.Controls.DockPanel
    Friend WithEvents DockSepToolBar_AreaLavoro As System.Windows.Controls.DockPanel
    Friend WithEvents DockPanelTool3 As System.Windows.Controls.DockPanel
    Friend WithEvents cmdCut As System.Windows.Controls.Button
    Friend WithEvents imgCut As System.Windows.Controls.Image
    Friend WithEvents cmdSendToPool As System.Windows.Controls.Button
    Friend WithEvents imgSendToPool As System.Windows.Controls.Image
    Friend WithEvents cmdSendToNesting As System.Windows.Controls.Button
    Friend WithEvents imgSendToNesting As System.Windows.Controls.Image
    Friend WithEvents cmdRetPos As System.Windows.Controls.Button
    Friend WithEvents imgRetPos As System.Windows.Controls.Image
    Friend WithEvents DockPanelTool2 As System.Windows.Controls.DockPanel
    Friend WithEvents cmdRuler As System.Windows.Controls.Button
    Friend WithEvents RulerImage As System.Windows.Controls.Image
    Friend WithEvents cmdOutline As System.Windows.Controls.Button
    Friend WithEvents OutlineImage As System.Windows.Controls.Image
    Friend WithEvents cmdLargeVGroove As System.Windows.Controls.Button
    Friend WithEvents LVGImage As System.Windows.Controls.Image
    Friend WithEvents FloatImage As System.Windows.Controls.Image
    Friend WithEvents cmdRealView As System.Windows.Controls.Button
    Friend WithEvents RealViewImage As System.Windows.Controls.Image
    Friend WithEvents DockSepAreaLavoro_Proprieta As System.Windows.Controls.DockPanel
    Friend WithEvents GridToolBar As System.Windows.Controls.Grid
    Friend WithEvents DockPanelToggle As System.Windows.Controls.DockPanel
    ''' <summary>
    ''' The fields from here to cmdPrecisionSelection are ToggleButtons, not Buttons. Their state is
    ''' read from IsChecked, which is a Nullable(Of Boolean).
    ''' </summary>
    Friend WithEvents cmdReferencedLayer As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents imgRefLayer As System.Windows.Controls.Image
    Friend WithEvents cmdAutoSize As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents Image1 As System.Windows.Controls.Image
    Friend WithEvents cmdSnapToBorder As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents ToggleButton1Image As System.Windows.Controls.Image
    Friend WithEvents cmdAutoZI As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents AutoZIImage As System.Windows.Controls.Image
    Friend WithEvents cmdCont As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents ContainsImage As System.Windows.Controls.Image
    Friend WithEvents cmdLabel As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents LabelImage As System.Windows.Controls.Image
    Friend WithEvents cmdFillMode As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents FilModeImage As System.Windows.Controls.Image
    Friend WithEvents cmdWire As System.Windows.Controls.Primitives.ToggleButton
    Friend WithEvents cmdCopy As System.Windows.Controls.Button
    Friend WithEvents Image4 As System.Windows.Controls.Image
    Friend WithEvents cmdPaste As System.Windows.Controls.Button
    Friend WithEvents Image8 As System.Windows.Controls.Image
    Friend WithEvents cmdElimina As System.Windows.Controls.Button
    Friend WithEvents cmdUndo As System.Windows.Controls.Button
    Friend WithEvents cmdRedo As System.Windows.Controls.Button
    Friend WithEvents cmdGroup As System.Windows.Controls.Button
    Friend WithEvents cmdRotatePAss As System.Windows.Controls.Button
    Friend WithEvents imgRotatePass As System.Windows.Controls.Image
    Friend WithEvents cmdUnione As System.Windows.Controls.Button
    Friend WithEvents DockPanelAreaLavoro As System.Windows.Controls.DockPanel
    Friend WithEvents GridRighello As System.Windows.Controls.Grid
    Friend WithEvents ScrollView As Create.WPFDemo.DragScrollViewer
    ''' <summary>
    ''' This field name contains the accented letter à. The file must be saved in an encoding that
    ''' keeps it, or the name stops matching its references.
    ''' </summary>
    Friend WithEvents GridProprietà As System.Windows.Controls.Grid
    Friend WithEvents tabitemProp As System.Windows.Controls.TabItem
    Friend WithEvents lblNum As System.Windows.Controls.Label
    Friend WithEvents lblOpeningW As System.Windows.Controls.Label
    Friend WithEvents lblOpeningH As System.Windows.Controls.Label
    ''' <summary>
    ''' Numeric entries across this window share the type MyTextBox.UserControl1. How they parse,
    ''' limit or step values is defined by that type, not here.
    ''' </summary>
    Friend WithEvents updOpeningW As MyTextBox.UserControl1
    Friend WithEvents updOpeningH As MyTextBox.UserControl1
    Friend WithEvents cboDefOpenSizes As System.Windows.Controls.ComboBox
    Friend WithEvents lblTemplate As System.Windows.Controls.Label
    Friend WithEvents cmdChangeTemplate As System.Windows.Controls.Button
    Friend WithEvents grpLayers As System.Windows.Controls.GroupBox
    Friend WithEvents grdLayers As System.Windows.Controls.Grid
    ''' <summary>
    ''' Each of the nine layers has one updL, chkL, imgL, cmdL, cboL and txtL field with the same
    ''' digit. The declaration order used for these sets (1, then 9 down to 2) has no effect. When a
    ''' layer is added or removed, keep all six sets matched.
    ''' </summary>
    Friend WithEvents updL1 As MyTextBox.UserControl1
    Friend WithEvents updL2 As MyTextBox.UserControl1
    Friend WithEvents updL3 As MyTextBox.UserControl1
    Friend WithEvents updL4 As MyTextBox.UserControl1
    Friend WithEvents updL5 As MyTextBox.UserControl1
    Friend WithEvents updL6 As MyTextBox.UserControl1
    Friend WithEvents updL7 As MyTextBox.UserControl1
    Friend WithEvents updL8 As MyTextBox.UserControl1
    Friend WithEvents updL9 As MyTextBox.UserControl1
    Friend WithEvents chkL1 As System.Windows.Controls.CheckBox
    Friend WithEvents chkL9 As System.Windows.Controls.CheckBox
    Friend WithEvents chkL8 As System.Windows.Controls.CheckBox
    Friend WithEvents chkL7 As System.Windows.Controls.CheckBox
    Friend WithEvents chkL6 As System.Windows.Controls.CheckBox
    Friend WithEvents chkL5 As System.Windows.Controls.CheckBox
    Friend WithEvents chkL4 As System.Windows.Controls.CheckBox
    Friend WithEvents chkL3 As System.Windows.Controls.CheckBox
    Friend WithEvents chkL2 As System.Windows.Controls.CheckBox
    Friend WithEvents imgL1 As System.Windows.Controls.Image
    Friend WithEvents imgL9 As System.Windows.Controls.Image
    Friend WithEvents imgL8 As System.Windows.Controls.Image
    Friend WithEvents imgL7 As System.Windows.Controls.Image
    Friend WithEvents imgL6 As System.Windows.Controls.Image
    Friend WithEvents imgL5 As System.Windows.Controls.Image
    Friend WithEvents imgL4 As System.Windows.Controls.Image
    Friend WithEvents imgL3 As System.Windows.Controls.Image
    Friend WithEvents imgL2 As System.Windows.Controls.Image
    Friend WithEvents cmdL9 As System.Windows.Controls.Button
    Friend WithEvents cmdL8 As System.Windows.Controls.Button
    Friend WithEvents cmdL7 As System.Windows.Controls.Button
    Friend WithEvents cmdL6 As System.Windows.Controls.Button
    Friend WithEvents cmdL5 As System.Windows.Controls.Button
    Friend WithEvents cmdL4 As System.Windows.Controls.Button
    Friend WithEvents cmdL3 As System.Windows.Controls.Button
    Friend WithEvents cmdL2 As System.Windows.Controls.Button
    Friend WithEvents cmdL1 As System.Windows.Controls.Button
    Friend WithEvents cboL1 As System.Windows.Controls.ComboBox
    Friend WithEvents cboL9 As System.Windows.Controls.ComboBox
    Friend WithEvents cboL8 As System.Windows.Controls.ComboBox
    Friend WithEvents cboL7 As System.Windows.Controls.ComboBox
    Friend WithEvents cboL6 As System.Windows.Controls.ComboBox
    Friend WithEvents cboL5 As System.Windows.Controls.ComboBox
    Friend WithEvents cboL4 As System.Windows.Controls.ComboBox
    Friend WithEvents cboL3 As System.Windows.Controls.ComboBox
    Friend WithEvents cboL2 As System.Windows.Controls.ComboBox
    Friend WithEvents txtL1 As System.Windows.Controls.TextBox
    Friend WithEvents txtL9 As System.Windows.Controls.TextBox
    Friend WithEvents txtL8 As System.Windows.Controls.TextBox
    Friend WithEvents txtL7 As System.Windows.Controls.TextBox
    Friend WithEvents txtL6 As System.Windows.Controls.TextBox
    Friend WithEvents txtL5 As System.Windows.Controls.TextBox
    Friend WithEvents txtL4 As System.Windows.Controls.TextBox
    Friend WithEvents txtL3 As System.Windows.Controls.TextBox
    Friend WithEvents txtL2 As System.Windows.Controls.TextBox
    Friend WithEvents lblTextInt As System.Windows.Controls.Label
    Friend WithEvents lblTextExt As System.Windows.Controls.Label
    Friend WithEvents cbxSingleProportional As System.Windows.Controls.CheckBox
    Friend WithEvents cmdSwapOpening As System.Windows.Controls.Button
    Friend WithEvents imgSwapOpening As System.Windows.Controls.Image
    Friend WithEvents rdbMisureL As System.Windows.Controls.RadioButton
    Friend WithEvents rdbMisureR As System.Windows.Controls.RadioButton
    Friend WithEvents imgMeasureL As System.Windows.Controls.Image
    Friend WithEvents imgMeasureR As System.Windows.Controls.Image
    Friend WithEvents tabitemPar As System.Windows.Controls.TabItem
    Friend WithEvents grpParam As System.Windows.Controls.GroupBox
    Friend WithEvents lblP1 As System.Windows.Controls.Label
    Friend WithEvents lblP2 As System.Windows.Controls.Label
    Friend WithEvents lblP3 As System.Windows.Controls.Label
    Friend WithEvents lblP4 As System.Windows.Controls.Label
    Friend WithEvents lblP5 As System.Windows.Controls.Label
    Friend WithEvents lblP6 As System.Windows.Controls.Label
    Friend WithEvents lblP7 As System.Windows.Controls.Label
    Friend WithEvents lblP8 As System.Windows.Controls.Label
    Friend WithEvents lblP9 As System.Windows.Controls.Label
    ''' <summary>
    ''' UpdP1 to UpdP9 pair by digit with lblP1 to lblP9, cmdP1 to cmdP9 and imgH1 to imgH9. The
    ''' tenth row uses updP10, lblP10, cmdP10 and imgH10, declared further down.
    ''' </summary>
    Friend WithEvents UpdP1 As MyTextBox.UserControl1
    Friend WithEvents UpdP2 As MyTextBox.UserControl1
    Friend WithEvents UpdP3 As MyTextBox.UserControl1
    Friend WithEvents UpdP4 As MyTextBox.UserControl1
    Friend WithEvents UpdP5 As MyTextBox.UserControl1
    Friend WithEvents UpdP6 As MyTextBox.UserControl1
    Friend WithEvents UpdP7 As MyTextBox.UserControl1
    Friend WithEvents UpdP8 As MyTextBox.UserControl1
    Friend WithEvents UpdP9 As MyTextBox.UserControl1
    Friend WithEvents lblNoPar As System.Windows.Controls.Label
    Friend WithEvents cmdP1 As System.Windows.Controls.Button
    Friend WithEvents cmdP2 As System.Windows.Controls.Button
    Friend WithEvents cmdP3 As System.Windows.Controls.Button
    Friend WithEvents cmdP4 As System.Windows.Controls.Button
    Friend WithEvents cmdP5 As System.Windows.Controls.Button
    Friend WithEvents cmdP6 As System.Windows.Controls.Button
    Friend WithEvents cmdP7 As System.Windows.Controls.Button
    Friend WithEvents cmdP8 As System.Windows.Controls.Button
    Friend WithEvents cmdP9 As System.Windows.Controls.Button
    Friend WithEvents imgH1 As System.Windows.Controls.Image
    Friend WithEvents imgH2 As System.Windows.Controls.Image
    Friend WithEvents imgH3 As System.Windows.Controls.Image
    Friend WithEvents imgH4 As System.Windows.Controls.Image
    Friend WithEvents imgH5 As System.Windows.Controls.Image
    Friend WithEvents imgH6 As System.Windows.Controls.Image
    Friend WithEvents imgH7 As System.Windows.Controls.Image
    Friend WithEvents imgH8 As System.Windows.Controls.Image
    Friend WithEvents imgH9 As System.Windows.Controls.Image
    ''' <summary>
    ''' updP10 starts lower-case, unlike UpdP1 to UpdP9. Visual Basic names ignore case, so code may
    ''' refer to it either way. Because of that, a second field named UpdP10 would clash with this
    ''' one. The tenth parameter row is declared apart from the first nine, and its label, button
    ''' and image follow here.
    ''' </summary>
    Friend WithEvents updP10 As MyTextBox.UserControl1
    Friend WithEvents lblP10 As System.Windows.Controls.Label
    Friend WithEvents cmdP10 As System.Windows.Controls.Button
    Friend WithEvents imgH10 As System.Windows.Controls.Image
    Friend WithEvents grpCorners As System.Windows.Controls.GroupBox
    Friend WithEvents grdCorners As System.Windows.Controls.Grid
    ''' <summary>
    ''' The four corners match by digit across ImgC, cmdC, txtC and cmdDelC.
    ''' </summary>
    Friend WithEvents ImgC1 As System.Windows.Controls.Image
    Friend WithEvents cmdC1 As System.Windows.Controls.Button
    Friend WithEvents ImgC2 As System.Windows.Controls.Image
    Friend WithEvents cmdC2 As System.Windows.Controls.Button
    Friend WithEvents ImgC3 As System.Windows.Controls.Image
    Friend WithEvents cmdC3 As System.Windows.Controls.Button
    Friend WithEvents ImgC4 As System.Windows.Controls.Image
    Friend WithEvents cmdC4 As System.Windows.Controls.Button
    Friend WithEvents cmdDelC1 As System.Windows.Controls.Button
    Friend WithEvents cmdDelC2 As System.Windows.Controls.Button
    Friend WithEvents cmdDelC3 As System.Windows.Controls.Button
    Friend WithEvents cmdDelC4 As System.Windows.Controls.Button
    Friend WithEvents chkAllCorner As System.Windows.Controls.CheckBox
    Friend WithEvents updCornerStrip As MyTextBox.UserControl1
    Friend WithEvents cmdCornerSample As System.Windows.Controls.Button
    Friend WithEvents lblCornerStrip As System.Windows.Controls.Label
    Friend WithEvents tabitemCutPro As System.Windows.Controls.TabItem
    Friend WithEvents lblCutSpeed As System.Windows.Controls.Label
    Friend WithEvents txtCutSpeed As System.Windows.Controls.TextBox
    Friend WithEvents Label10 As System.Windows.Controls.Label
    Friend WithEvents TextBox2 As System.Windows.Controls.TextBox
    Friend WithEvents CheckBox1 As System.Windows.Controls.CheckBox
    Friend WithEvents lblCutIndex As System.Windows.Controls.Label
    Friend WithEvents updCutIndex As MyTextBox.UserControl1
    Friend WithEvents lblOvalOvercut As System.Windows.Controls.Label
    Friend WithEvents updOvalOvercut As MyTextBox.UserControl1
    Friend WithEvents TabItemGrouop As System.Windows.Controls.TabItem
    Friend WithEvents GrdRif As System.Windows.Controls.Grid
    Friend WithEvents lblGrpWidth As System.Windows.Controls.Label
    Friend WithEvents lblGrpHeight As System.Windows.Controls.Label
    Friend WithEvents lblNumG As System.Windows.Controls.Label
    Friend WithEvents cmdChangeCutPropertyMulti As System.Windows.Controls.Button
    Friend WithEvents cmdChangeTemplateMulti As System.Windows.Controls.Button
    Friend WithEvents cmdChangeDimensionMulti As System.Windows.Controls.Button
    Friend WithEvents cmdChangeToolMulti As System.Windows.Controls.Button
    Friend WithEvents cmdChangeLayerMulti As System.Windows.Controls.Button
    Friend WithEvents TabItemNoSelect As System.Windows.Controls.TabItem
    Friend WithEvents Label11 As System.Windows.Controls.Label
    Friend WithEvents tabitemMP As System.Windows.Controls.TabItem
    Friend WithEvents lblMatW As System.Windows.Controls.Label
    Friend WithEvents lblMatH As System.Windows.Controls.Label
    Friend WithEvents cboDefMatSize As System.Windows.Controls.ComboBox
    Friend WithEvents grpBorders As System.Windows.Controls.GroupBox
    Friend WithEvents lblTopB As System.Windows.Controls.Label
    Friend WithEvents lblBottomB As System.Windows.Controls.Label
    Friend WithEvents lblLeftB As System.Windows.Controls.Label
    Friend WithEvents lblRightB As System.Windows.Controls.Label
    Friend WithEvents cmdSwapMat As System.Windows.Controls.Button
    Friend WithEvents Image11 As System.Windows.Controls.Image
    Friend WithEvents tabItemNotes As System.Windows.Controls.TabItem
    Friend WithEvents txtNotes As System.Windows.Controls.TextBox
    Friend WithEvents GridPreferiti_Strumenti As System.Windows.Controls.Grid
    Friend WithEvents GroupBox1 As System.Windows.Controls.GroupBox
    Friend WithEvents updPosUBottom As MyTextBox.UserControl1
    Friend WithEvents updPosU As MyTextBox.UserControl1
    Friend WithEvents updPosRBottom As MyTextBox.UserControl1
    Friend WithEvents updPosR As MyTextBox.UserControl1
    Friend WithEvents grp As System.Windows.Controls.GroupBox
    Friend WithEvents cmdCenter As System.Windows.Controls.Button
    Friend WithEvents Image7 As System.Windows.Controls.Image
    Friend WithEvents cmdCenterV As System.Windows.Controls.Button
    Friend WithEvents cmdCenterO As System.Windows.Controls.Button
    Friend WithEvents cmdCentertlr As System.Windows.Controls.Button
    Friend WithEvents Image12 As System.Windows.Controls.Image
    Friend WithEvents cmdAlignTop As System.Windows.Controls.Button
    Friend WithEvents imgAlignTop As System.Windows.Controls.Image
    Friend WithEvents cmdAlignRight As System.Windows.Controls.Button
    Friend WithEvents cmdAlignBot As System.Windows.Controls.Button
    Friend WithEvents cmdAlignLeft As System.Windows.Controls.Button
    Friend WithEvents cmdAlignO As System.Windows.Controls.Button
    Friend WithEvents cmdAlignV As System.Windows.Controls.Button
    Friend WithEvents grpSpacing As System.Windows.Controls.GroupBox
    Friend WithEvents grdSpacing As System.Windows.Controls.Grid
    Friend WithEvents cmdHSpacing As System.Windows.Controls.Button
    Friend WithEvents imgHSpace As System.Windows.Controls.Image
    Friend WithEvents cmdVSpacing As System.Windows.Controls.Button
    Friend WithEvents imgVSpace As System.Windows.Controls.Image
    Friend WithEvents updSpacing As MyTextBox.UserControl1
    Friend WithEvents cboSpacingMode As System.Windows.Controls.ComboBox
    ''' <summary>
    ''' The three spacing modes are held as fields, so a selection can be compared with the item
    ''' itself. That comparison keeps working if the items are reordered inside cboSpacingMode.
    ''' </summary>
    Friend WithEvents cbiProportionaleSpacing As System.Windows.Controls.ComboBoxItem
    Friend WithEvents cbiBordersSpacing As System.Windows.Controls.ComboBoxItem
    Friend WithEvents cbiCentersSpacing As System.Windows.Controls.ComboBoxItem
    Friend WithEvents grpClipArt As System.Windows.Controls.GroupBox
    Friend WithEvents cmdClipArt As System.Windows.Controls.Button
    Friend WithEvents grpArray As System.Windows.Controls.GroupBox
    Friend WithEvents cmdArray As System.Windows.Controls.Button
    Friend WithEvents grpCutIndex As System.Windows.Controls.GroupBox
    Friend WithEvents cmdCutIndex As System.Windows.Controls.Button
    Friend WithEvents tabItemArray As System.Windows.Controls.TabItem
    Friend WithEvents grdArrayAperture As System.Windows.Controls.Grid
    Friend WithEvents cmdCloseArray As System.Windows.Controls.Button
    Friend WithEvents grpArrayProperty As System.Windows.Controls.GroupBox
    Friend WithEvents lblNFigArray As System.Windows.Controls.Label
    Friend WithEvents lblNrighe As System.Windows.Controls.Label
    Friend WithEvents lblNColonne As System.Windows.Controls.Label
    Friend WithEvents updNFigureArray As MyTextBox.UserControl1
    Friend WithEvents updNColonne As MyTextBox.UserControl1
    Friend WithEvents updNRighe As MyTextBox.UserControl1
    Friend WithEvents imgWait As System.Windows.Controls.Image
    Friend WithEvents grpArraySpacing As System.Windows.Controls.GroupBox
    Friend WithEvents lblSapceXArrray As System.Windows.Controls.Label
    Friend WithEvents updSpaceXArray As MyTextBox.UserControl1
    Friend WithEvents lblSapceYArrray As System.Windows.Controls.Label
    Friend WithEvents updSpaceYArray As MyTextBox.UserControl1
    Friend WithEvents cmdCancelArray As System.Windows.Controls.Button
    Friend WithEvents grpRotate As System.Windows.Controls.GroupBox
    Friend WithEvents updrotate As MyTextBox.UserControl1
    Friend WithEvents sldRotate As System.Windows.Controls.Slider
    Friend WithEvents cmdRotate90 As System.Windows.Controls.Button
    Friend WithEvents ImageRotate90 As System.Windows.Controls.Image
    Friend WithEvents cmdRotate180 As System.Windows.Controls.Button
    Friend WithEvents Image5 As System.Windows.Controls.Image
    Friend WithEvents cmdRotate270 As System.Windows.Controls.Button
    Friend WithEvents Image6 As System.Windows.Controls.Image
    Friend WithEvents grpFunOp As System.Windows.Controls.GroupBox
    Friend WithEvents cmdEllFanOp As System.Windows.Controls.Button
    Friend WithEvents cmdHFanOp As System.Windows.Controls.Button
    Friend WithEvents chkRadial As System.Windows.Controls.CheckBox
    Friend WithEvents rbFanUp As System.Windows.Controls.RadioButton
    Friend WithEvents Image66 As System.Windows.Controls.Image
    Friend WithEvents rbFanDn As System.Windows.Controls.RadioButton
    Friend WithEvents Image14 As System.Windows.Controls.Image
    Friend WithEvents grpMirro As System.Windows.Controls.GroupBox
    Friend WithEvents cmdMirrO As System.Windows.Controls.Button
    Friend WithEvents cmdMirrV As System.Windows.Controls.Button
    Friend WithEvents grpMerge As System.Windows.Controls.GroupBox
    Friend WithEvents cmdTrimTop As System.Windows.Controls.Button
    Friend WithEvents Image3 As System.Windows.Controls.Image
    Friend WithEvents cmdUnion As System.Windows.Controls.Button
    Friend WithEvents Image2 As System.Windows.Controls.Image
    Friend WithEvents cmdIntersect As System.Windows.Controls.Button
    Friend WithEvents Image9 As System.Windows.Controls.Image
    Friend WithEvents cmdTrimBottom As System.Windows.Controls.Button
    Friend WithEvents Image10 As System.Windows.Controls.Image
    Friend WithEvents cmdSu As System.Windows.Controls.Button
    Friend WithEvents imgPortaSu As System.Windows.Controls.Image
    Friend WithEvents cmdGiu As System.Windows.Controls.Button
    Friend WithEvents imgPortaGiu As System.Windows.Controls.Image
    Friend WithEvents cmdDel1CutIdx As System.Windows.Controls.Button
    Friend WithEvents imgIxxeP As System.Windows.Controls.Image
    Friend WithEvents cmdDelCutIdx As System.Windows.Controls.Button
    Friend WithEvents cmdMagnet As System.Windows.Controls.Button
    Friend WithEvents imgMagnet As System.Windows.Controls.Image
    Friend WithEvents cmdOKCutIdx As System.Windows.Controls.Button
    Friend WithEvents cmdCancelCutIdx As System.Windows.Controls.Button
    Friend WithEvents tabImage1 As System.Windows.Controls.Image
    Friend WithEvents tabitemP2 As System.Windows.Controls.TabItem
    Friend WithEvents tabImage2 As System.Windows.Controls.Image
    Friend WithEvents lblFontFamily As System.Windows.Controls.Label
    Friend WithEvents lblFont As System.Windows.Controls.Label
    Friend WithEvents cmdSplitText As System.Windows.Controls.Button
    Friend WithEvents cmdText As System.Windows.Controls.Button
    Friend WithEvents cmdConvertV000 As System.Windows.Controls.Button
    Friend WithEvents tabitemTrasp As System.Windows.Controls.TabItem
    Friend WithEvents grpTrasp As System.Windows.Controls.GroupBox
    Friend WithEvents imge1 As System.Windows.Controls.Image
    Friend WithEvents imgei1 As System.Windows.Controls.Image
    Friend WithEvents imge2 As System.Windows.Controls.Image
    Friend WithEvents imgei2 As System.Windows.Controls.Image
    Friend WithEvents imge3 As System.Windows.Controls.Image
    Friend WithEvents imgei3 As System.Windows.Controls.Image
    Friend WithEvents imge4 As System.Windows.Controls.Image
    Friend WithEvents imgei4 As System.Windows.Controls.Image
    Friend WithEvents imge5 As System.Windows.Controls.Image
    Friend WithEvents imgei5 As System.Windows.Controls.Image
    Friend WithEvents imge6 As System.Windows.Controls.Image
    Friend WithEvents imgei6 As System.Windows.Controls.Image
    Friend WithEvents imge7 As System.Windows.Controls.Image
    Friend WithEvents imgei7 As System.Windows.Controls.Image
    Friend WithEvents imge8 As System.Windows.Controls.Image
    Friend WithEvents imgei8 As System.Windows.Controls.Image
    Friend WithEvents imge9 As System.Windows.Controls.Image
    Friend WithEvents imgei9 As System.Windows.Controls.Image
    Friend WithEvents lbl1 As System.Windows.Controls.Label
    Friend WithEvents lbl2 As System.Windows.Controls.Label
    Friend WithEvents lbl3 As System.Windows.Controls.Label
    Friend WithEvents lbl4 As System.Windows.Controls.Label
    Friend WithEvents lbl5 As System.Windows.Controls.Label
    Friend WithEvents lbl6 As System.Windows.Controls.Label
    Friend WithEvents lbl7 As System.Windows.Controls.Label
    Friend WithEvents lbl8 As System.Windows.Controls.Label
    Friend WithEvents lbl9 As System.Windows.Controls.Label
    Friend WithEvents TabItemPreferiti As System.Windows.Controls.TabItem
    ''' <summary>
    ''' Each of the ten favourite slots has a canvas canP with its own ContextMenu mnuCanP holding
    ''' exactly two items, item1 and item2. Adding a slot needs all four fields with the new digit.
    ''' </summary>
    Friend WithEvents canP1 As System.Windows.Controls.Canvas
    Friend WithEvents mnuCanP1 As System.Windows.Controls.ContextMenu
    Friend WithEvents mnuCanP1item1 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCanP1item2 As System.Windows.Controls.MenuItem
    Friend WithEvents canP2 As System.Windows.Controls.Canvas
    Friend WithEvents mnuCanP2 As System.Windows.Controls.ContextMenu
    Friend WithEvents mnuCanP2item1 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCanP2item2 As System.Windows.Controls.MenuItem
    Friend WithEvents canP3 As System.Windows.Controls.Canvas
    Friend WithEvents mnuCanP3 As System.Windows.Controls.ContextMenu
    Friend WithEvents mnuCanP3item1 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCanP3item2 As System.Windows.Controls.MenuItem
    Friend WithEvents canP4 As System.Windows.Controls.Canvas
    Friend WithEvents mnuCanP4 As System.Windows.Controls.ContextMenu
    Friend WithEvents mnuCanP4item1 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCanP4item2 As System.Windows.Controls.MenuItem
    Friend WithEvents canP5 As System.Windows.Controls.Canvas
    Friend WithEvents mnuCanP5 As System.Windows.Controls.ContextMenu
    Friend WithEvents mnuCanP5item1 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCanP5item2 As System.Windows.Controls.MenuItem
    Friend WithEvents canP6 As System.Windows.Controls.Canvas
    Friend WithEvents mnuCanP6 As System.Windows.Controls.ContextMenu
    Friend WithEvents mnuCanP6item1 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCanP6item2 As System.Windows.Controls.MenuItem
    Friend WithEvents canP7 As System.Windows.Controls.Canvas
    Friend WithEvents mnuCanP7 As System.Windows.Controls.ContextMenu
    Friend WithEvents mnuCanP7item1 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCanP7item2 As System.Windows.Controls.MenuItem
    Friend WithEvents canP8 As System.Windows.Controls.Canvas
    Friend WithEvents mnuCanP8 As System.Windows.Controls.ContextMenu
    Friend WithEvents mnuCanP8item1 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCanP8item2 As System.Windows.Controls.MenuItem
    Friend WithEvents canP9 As System.Windows.Controls.Canvas
    Friend WithEvents mnuCanP9 As System.Windows.Controls.ContextMenu
    Friend WithEvents mnuCanP9item1 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCanP9item2 As System.Windows.Controls.MenuItem
    Friend WithEvents canP10 As System.Windows.Controls.Canvas
    Friend WithEvents mnuCanP10 As System.Windows.Controls.ContextMenu
    Friend WithEvents mnuCanP10item1 As System.Windows.Controls.MenuItem
    Friend WithEvents mnuCanP10item2 As System.Windows.Controls.MenuItem
    Friend WithEvents cmdAllTemplate As System.Windows.Controls.Button
    Friend WithEvents cmdProve As System.Windows.Controls.Button

End Class
