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

    Dim BloccaEventoSelChange As Boolean

#Region "Varibili Copia/incolla"

#End Region

#Region "Varibili Resize"
#End Region

#Region "Variabili Undo Redo"

#End Region

#Region "Varibili per il cambiamento della proprietà dei tools"

    Dim _listaDistanze As List(Of Double)

#End Region


    Dim PercentX As Double
    Dim PercentY As Double

    Dim clickDiDestro As Boolean

    ''' <summary>
    ''' A Long is 64-bit. Under VB's default checked arithmetic, converting it to a 32-bit Integer
    ''' such as StructIdx throws OverflowException for values above 2,147,483,647.
    ''' </summary>
    Dim CutGroup As Long
    Dim StructIdx As Integer


    ''' <summary>
    ''' Typed as Object, so reaching members of the loaded drawing needs either a cast or late
    ''' binding. Option Strict On rejects late binding, and otherwise a missing member fails only at
    ''' run time.
    ''' </summary>
    Dim LoadedDrawing As Object
    ''' <summary>
    ''' Color is a structure, so until it is assigned all four channels are 0. That includes alpha
    ''' 0, which draws nothing visible.
    ''' </summary>
    Dim colore As Media.Color

    ''' <summary>
    ''' PathGeometry is a Freezable. Once frozen it cannot be changed and any change throws, so a
    ''' frozen geometry held here has to be cloned before it is edited.
    ''' </summary>
    Dim _previousGeometry As PathGeometry
    Dim PrevNoStroke As Boolean


#End Region

    ''' <summary>
    ''' A WithEvents field lets methods bind to its events with a Handles clause. Assigning a new
    ''' object to it detaches those handlers from the old object and attaches them to the new one,
    ''' and setting it to Nothing detaches them. The Global prefix starts name lookup at the root
    ''' namespace, so a nested EasyBox name cannot shadow the type.
    ''' </summary>
    Friend WithEvents Selnovel_Designer_Suite As Global.EasyBox.MainWindow
    
    Friend WithEvents grdMain As Global.System.Windows.Controls.Grid
    
    Friend WithEvents DockPanelMenu As Global.System.Windows.Controls.DockPanel
    
    Friend WithEvents mnuFile As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemNew As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemOpen As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemSave As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemSaveAs As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemImport As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemImportSvg As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemVXMLImport As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemVXMLExport As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuBarCode As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemRecent As Global.System.Windows.Controls.MenuItem
    
    ''' <summary>
    ''' Exit is a reserved keyword, so this field must always be written in brackets as [Exit]. That
    ''' includes every reference to it and any Handles clause that names it.
    ''' </summary>
    Friend WithEvents [Exit] As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuEdit As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemUndo As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemRedo As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemDelete As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemSelAll As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemTools As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemMaximizeL As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemMaximize As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemMaximizeR As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuSetCutIndex As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuBevelCut As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemRestorePenColor As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemStartingPoint As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemhelp As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemIndex As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents mnuItemabout As Global.System.Windows.Controls.MenuItem
    
    Friend WithEvents DockPanelBarraStato As Global.System.Windows.Controls.DockPanel
    
    Friend WithEvents BarraDiStato As Global.System.Windows.Controls.Primitives.StatusBar
    
    Friend WithEvents dopShape As Global.System.Windows.Controls.Primitives.StatusBarItem
    
    Friend WithEvents dopSelShape As Global.System.Windows.Controls.Primitives.StatusBarItem
    
    Friend WithEvents dopNamePass As Global.System.Windows.Controls.Primitives.StatusBarItem
    
    Friend WithEvents cmdZoom As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdZoomP As Global.System.Windows.Controls.Button
    
    Friend WithEvents sldZoom As Global.System.Windows.Controls.Slider
    
    Friend WithEvents cmdZoomM As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdFrDx As Global.System.Windows.Controls.Button
    
    Friend WithEvents Image13 As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdFrSx As Global.System.Windows.Controls.Button
    
    Friend WithEvents GridPrincipale As Global.System.Windows.Controls.Grid
    
    Friend WithEvents DockSepPreferiti_ToolBar As Global.System.Windows.Controls.DockPanel
    
    Friend WithEvents DockSepToolBar_AreaLavoro As Global.System.Windows.Controls.DockPanel
    
    Friend WithEvents DockSepAreaLavoro_Proprieta As Global.System.Windows.Controls.DockPanel
    
    Friend WithEvents GridToolBar As Global.System.Windows.Controls.Grid
    
    Friend WithEvents DockPanelToggle As Global.System.Windows.Controls.DockPanel
    
    Friend WithEvents cmdContainsInt As Global.System.Windows.Controls.Button
    
    Friend WithEvents imgContainsInt As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdSingleClick As Global.System.Windows.Controls.Button
    
    Friend WithEvents imgSingleClick As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdSendToPool As Global.System.Windows.Controls.Button
    
    Friend WithEvents imgSendToPool As Global.System.Windows.Controls.Image
    
    Friend WithEvents DockPanelTool As Global.System.Windows.Controls.DockPanel
    
    Friend WithEvents cmdCut As Global.System.Windows.Controls.Button
    
    Friend WithEvents imgCut As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdSendToNesting As Global.System.Windows.Controls.Button
    
    Friend WithEvents imgSendToNesting As Global.System.Windows.Controls.Image
    
    Friend WithEvents GridToolBar2 As Global.System.Windows.Controls.Grid
    
    Friend WithEvents DockPanelTool2 As Global.System.Windows.Controls.DockPanel
    
    Friend WithEvents cmdUndo As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdRedo As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdElimina As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdRuota As Global.System.Windows.Controls.Button
    
    Friend WithEvents Image1 As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdSquare As Global.System.Windows.Controls.Button
    
    Friend WithEvents imgSquare As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdCutIdx As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdBevel As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdHMirror As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdDuplica As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdDelTwins As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdUnione As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdJoinPath As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdStartP As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdPathOptimization As Global.System.Windows.Controls.Button
    
    Friend WithEvents DockPanelAreaLavoro As Global.System.Windows.Controls.DockPanel
    
    Friend WithEvents GridRighello As Global.System.Windows.Controls.Grid
    
    Friend WithEvents TopRuler As Global.MyTextBox.MyRuler
    
    Friend WithEvents ScrollView As Global.EasyBox.WPFDemo.DragScrollViewer
    
    Friend WithEvents BottomRuler As Global.MyTextBox.MyRuler
    
    Friend WithEvents leftRuler As Global.MyTextBox.MyRuler
    
    Friend WithEvents RightRuler As Global.MyTextBox.MyRuler
    
    Friend WithEvents GridProprietà As Global.System.Windows.Controls.Grid
    
    Friend WithEvents TabControlProprieta As Global.System.Windows.Controls.TabControl
    
    Friend WithEvents tabitemProp As Global.System.Windows.Controls.TabItem
    
    Friend WithEvents grpCuttingProperty As Global.System.Windows.Controls.GroupBox
    
    Friend WithEvents LayerComboBox As Global.System.Windows.Controls.ComboBox
    
    Friend WithEvents imgL1 As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdL1 As Global.System.Windows.Controls.Button
    
    Friend WithEvents lblToolCode As Global.System.Windows.Controls.Label
    
    Friend WithEvents GrpSelElementDim As Global.System.Windows.Controls.GroupBox
    
    Friend WithEvents lblNum As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblOpeningW As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblOpeningH As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblOpeningWValue As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblOpeningHValue As Global.System.Windows.Controls.Label
    
    Friend WithEvents grpMatDinension As Global.System.Windows.Controls.GroupBox
    
    Friend WithEvents lblMatW As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblMatH As Global.System.Windows.Controls.Label
    
    Friend WithEvents grpSelElementPos As Global.System.Windows.Controls.GroupBox
    
    Friend WithEvents lblPosUValue As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblPosRValue As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblPosBValue As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblPosLValue As Global.System.Windows.Controls.Label
    
    Friend WithEvents TabItemNoSelect As Global.System.Windows.Controls.TabItem
    
    Friend WithEvents Grid1 As Global.System.Windows.Controls.Grid
    
    Friend WithEvents Label11 As Global.System.Windows.Controls.Label
    
    Friend WithEvents TabControl1 As Global.System.Windows.Controls.TabControl
    
    Friend WithEvents tabItemNotes As Global.System.Windows.Controls.TabItem
    
    Friend WithEvents tabControlBordi As Global.System.Windows.Controls.TabControl
    
    Friend WithEvents tabItembordi As Global.System.Windows.Controls.TabItem
    
    Friend WithEvents updTopB As Global.MyTextBox.UserControl1
    
    Friend WithEvents updBottomB As Global.MyTextBox.UserControl1
    
    Friend WithEvents updLeftB As Global.MyTextBox.UserControl1
    
    Friend WithEvents updRightB As Global.MyTextBox.UserControl1
    
    Friend WithEvents lblTopB As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblBottomB As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblLeftB As Global.System.Windows.Controls.Label
    
    Friend WithEvents lblRightB As Global.System.Windows.Controls.Label
    
    Friend WithEvents GridPreferiti_Strumenti As Global.System.Windows.Controls.Grid
    
    Friend WithEvents TabSelection As Global.System.Windows.Controls.TabControl
    
    Friend WithEvents TabItemSelection As Global.System.Windows.Controls.TabItem
    
    Friend WithEvents lstCutType As Global.System.Windows.Controls.ListBox
    
    Friend WithEvents lstNone As Global.System.Windows.Controls.ListBoxItem
    
    Friend WithEvents grpPrecisionSelection As Global.System.Windows.Controls.GroupBox
    
    Friend WithEvents chkPrecisionSelection As Global.System.Windows.Controls.CheckBox
    
    Friend WithEvents Rectangle1 As Global.System.Windows.Shapes.Rectangle
    
    Friend WithEvents lblPrecision As Global.System.Windows.Controls.Label
    
    Friend WithEvents rdbSmall As Global.System.Windows.Controls.RadioButton
    
    Friend WithEvents rdbMedium As Global.System.Windows.Controls.RadioButton
    
    Friend WithEvents rdbLarge As Global.System.Windows.Controls.RadioButton
    
    Friend WithEvents Rectangle2 As Global.System.Windows.Shapes.Rectangle
    
    Friend WithEvents Rectangle3 As Global.System.Windows.Shapes.Rectangle
    
    Friend WithEvents Rectangle4 As Global.System.Windows.Shapes.Rectangle
    
    Friend WithEvents grpMultipeSelection As Global.System.Windows.Controls.GroupBox
    
    Friend WithEvents rdbIntersect As Global.System.Windows.Controls.RadioButton
    
    Friend WithEvents rdbContains As Global.System.Windows.Controls.RadioButton
    
    Friend WithEvents TabItemStruct As Global.System.Windows.Controls.TabItem
    
    Friend WithEvents lstGroup As Global.System.Windows.Controls.ListBox
    
    Friend WithEvents cmdResetStruct As Global.System.Windows.Controls.Button
    
    Friend WithEvents TabItemCutIndex As Global.System.Windows.Controls.TabItem
    
    Friend WithEvents lstCutIndex As Global.System.Windows.Controls.ListBox
    
    Friend WithEvents cmdSu As Global.System.Windows.Controls.Button
    
    Friend WithEvents imgPortaSu As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdGiu As Global.System.Windows.Controls.Button
    
    Friend WithEvents imgPortaGiu As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdDel1CutIdx As Global.System.Windows.Controls.Button
    
    Friend WithEvents imgIxxeP As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdDelCutIdx As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdMagnet As Global.System.Windows.Controls.Button
    
    Friend WithEvents imgMagnet As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdOKCutIdx As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdCancelCutIdx As Global.System.Windows.Controls.Button
    
    Friend WithEvents TabItemBevelCut As Global.System.Windows.Controls.TabItem
    
    Friend WithEvents cmdOKBevelCut As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdSwap As Global.System.Windows.Controls.Button
    
    Friend WithEvents ImageSwap As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdFrSx2 As Global.System.Windows.Controls.Button
    
    Friend WithEvents Image2 As Global.System.Windows.Controls.Image
    
    Friend WithEvents cmdFrDx2 As Global.System.Windows.Controls.Button
    
    Friend WithEvents Image3 As Global.System.Windows.Controls.Image
    
    Friend WithEvents chkVCutAlignment As Global.System.Windows.Controls.CheckBox
    
    Friend WithEvents tabControlBoxManagement As Global.System.Windows.Controls.TabControl
    
    Friend WithEvents tabItemBoxManagement As Global.System.Windows.Controls.TabItem
    
    Friend WithEvents cmdImportM3 As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdOpenFile As Global.System.Windows.Controls.Button
    
    Friend WithEvents cmdLaunchM3 As Global.System.Windows.Controls.Button
    
    Friend WithEvents Button1 As Global.System.Windows.Controls.Button
    
    Friend WithEvents Button2 As Global.System.Windows.Controls.Button

End Class
