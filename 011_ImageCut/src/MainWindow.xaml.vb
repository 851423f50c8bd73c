Imports System.Windows.Markup
Imports Microsoft.Win32
Imports System.IO.Pipes
Imports MyTextBox
Imports System.Drawing.Printing
Imports System.Windows.Threading
Imports SharpVectors.Converters
Imports SharpVectors.Renderers
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.Media
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Dim SelectedGuideLine As String

    'Serve per bloccare l'evento SelectionChanged per la combo, quando vogliamo cambiare la selezione
    'da codice
    Dim BloccaEventoSelChange As Boolean


#Region "Mover Variables"
    ' Used in mover methods
    ''' <summary>
    ''' These flags start False, so each state counts as not active until code sets it.
    ''' </summary>
    Dim LetturaQRinCorso As Boolean
    Dim EndInSmartCutEseguito As Boolean
    Dim PausaFineFoglio As Boolean

    Dim CamAttiva As Boolean
    Const ANG_CONT_TRATTO = 30
#End Region
    Dim CancelImport As Boolean

    ''' <summary>
    ''' DoWork for these workers runs on a thread-pool thread, so it must not touch WPF controls
    ''' directly. ProgressChanged and RunWorkerCompleted come back to the UI thread only when
    ''' RunWorkerAsync was called from that thread. The one As clause types both names as
    ''' BackgroundWorker.
    ''' </summary>
    Dim bw, bwCam As BackgroundWorker

    ''' <summary>
    ''' The shared As clause makes both fields Double, starting at 0.
    ''' </summary>
    Dim PercentX, PercentY As Double
    Dim clickDiDestro As Boolean
    Dim XReale, YReale As Double

    ''' <summary>
    ''' Integer fields start at zero, so until something is assigned this reads as "no operation".
    ''' </summary>
    Private UltimaOperazione As Integer '0 nessuna operazione, 1 spostamento crocini, 2 Letture

    ''' <summary>
    ''' Point is a structure, so these fields never hold Nothing. Before assignment they read (0,0),
    ''' which is the same value as a position really set at the origin.
    ''' </summary>
    Dim posCrocino1, posCrocino2, posCrocino3, posCrocino4 As Point

    ''' <summary>
    ''' These are structures as well, so an unassigned machine position also reads (0,0).
    ''' </summary>
    Dim posMacchina1, posMacchina2, posMacchina3, posMacchina4 As Point
    Dim OffsetMultiXmm, OffsetMultiYmm As Double


    ''' <summary>
    ''' Key.None has the value 0, so this field reads Key.None until the first key is stored.
    ''' </summary>
    Dim precTasto As Key

    ''' <summary>
    ''' Color is a structure, so until assigned all four channels are zero, which draws as fully
    ''' transparent.
    ''' </summary>
    Dim colore As System.Windows.Media.Color

    Dim CutGroup As Long
    Dim StructIdx As Integer

    Dim pipeserverCAM As NamedPipeServerStream

    Dim LetturaBordiON, LetturaCornerON As Boolean
    Dim SoloLetturaCrocini As Boolean

    Dim posM As Point
    Dim Mirrored As Boolean

    ''' <summary>
    ''' WithEvents lets methods in any part of this partial class handle these controls' events
    ''' through a Handles clause. Assigning another object to one of these fields moves those
    ''' handlers to the new object. Setting a field to Nothing detaches them, so each field must
    ''' keep pointing at the live control.
    ''' </summary>
    Friend WithEvents Selnovel_Designer_Suite As MainWindow
    Friend WithEvents grdMain As System.Windows.Controls.Grid
    Friend WithEvents DockPanelMenu As System.Windows.Controls.DockPanel
    Friend WithEvents mnuFile As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemNew As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemSave As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemSaveAs As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemImport As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemSVG As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemSVGDIMA As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemSVGRot As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemRecent As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemVXMLImport As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemVXMLExport As System.Windows.Controls.MenuItem
    Friend WithEvents mnuBarCode As System.Windows.Controls.MenuItem
    Friend WithEvents mnuQRCode As System.Windows.Controls.MenuItem
    Friend WithEvents imgCancelQR As System.Windows.Controls.Image
    Friend WithEvents mnuTemplate As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemCover As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemIntern As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemJapan As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemCube As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemExit As System.Windows.Controls.MenuItem
    Friend WithEvents mnuEdit As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemUndo As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemRedo As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemDelete As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemSelAll As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemTools As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemMaximizeL As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemMaximize As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemMaximizeR As System.Windows.Controls.MenuItem
    Friend WithEvents mnuSetCutIndex As System.Windows.Controls.MenuItem
    Friend WithEvents mnuBevelCut As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemRestorePenColor As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemRestoreCropColor As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemCropmarkSettings As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemCutOutCropmarks As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemStartingPoint As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemFirstCropmarkPosition As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemhelp As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemIndex As System.Windows.Controls.MenuItem
    Friend WithEvents mnuItemabout As System.Windows.Controls.MenuItem
    Friend WithEvents DockPanelBarraStato As System.Windows.Controls.DockPanel
    Friend WithEvents BarraDiStato As System.Windows.Controls.Primitives.StatusBar
    Friend WithEvents dopStretchDimension As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents dopSpacing As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents dopShape As System.Windows.Controls.Primitives.StatusBarItem
    Friend WithEvents dopSelShape As System.Windows.Controls.Primitives.StatusBarItem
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
    Friend WithEvents DockSepAreaLavoro_Proprieta As System.Windows.Controls.DockPanel
    Friend WithEvents GridToolBar As System.Windows.Controls.Grid
    Friend WithEvents DockPanelCut As System.Windows.Controls.DockPanel
    Friend WithEvents grpMatDinension As System.Windows.Controls.GroupBox
    Friend WithEvents lblMatW As System.Windows.Controls.Label
    Friend WithEvents lblMatH As System.Windows.Controls.Label
    Friend WithEvents grpSelElementPos As System.Windows.Controls.GroupBox
    Friend WithEvents lblPosUValue As System.Windows.Controls.Label
    Friend WithEvents lblPosRValue As System.Windows.Controls.Label
    Friend WithEvents lblPosBValue As System.Windows.Controls.Label
    Friend WithEvents lblPosLValue As System.Windows.Controls.Label
    Friend WithEvents Button1 As System.Windows.Controls.Button
    Friend WithEvents TabItemNoSelect As System.Windows.Controls.TabItem
    Friend WithEvents Grid1 As System.Windows.Controls.Grid
    Friend WithEvents Label11 As System.Windows.Controls.Label
    Friend WithEvents TabControl1 As System.Windows.Controls.TabControl
    Friend WithEvents tabItemLstLAv As System.Windows.Controls.TabItem
    Friend WithEvents cmdEditList As System.Windows.Controls.Button
    Friend WithEvents Image5 As System.Windows.Controls.Image
    Friend WithEvents cmdPlusList As System.Windows.Controls.Button
    Friend WithEvents Image6 As System.Windows.Controls.Image
    Friend WithEvents cmdMinusList As System.Windows.Controls.Button
    Friend WithEvents Image7 As System.Windows.Controls.Image
    Friend WithEvents cmddnList As System.Windows.Controls.Button
    Friend WithEvents ImageUp As System.Windows.Controls.Image
    Friend WithEvents cmdupList As System.Windows.Controls.Button
    Friend WithEvents ImageDn As System.Windows.Controls.Image
    Friend WithEvents cmdConfigFeeder As System.Windows.Controls.Button
    Friend WithEvents ImageCongFeed As System.Windows.Controls.Image
    Friend WithEvents cmdInfoCiclo As System.Windows.Controls.Button
    Friend WithEvents ImageInfo As System.Windows.Controls.Image
    Friend WithEvents tabItemNotes As System.Windows.Controls.TabItem
    Friend WithEvents txtNotes As System.Windows.Controls.TextBox
    Friend WithEvents GridPreferiti_Strumenti As System.Windows.Controls.Grid
    Friend WithEvents TabSelection As System.Windows.Controls.TabControl
    Friend WithEvents TabItemSelection As System.Windows.Controls.TabItem
    Friend WithEvents grpPrecisionSelection As System.Windows.Controls.GroupBox
    Friend WithEvents chkPrecisionSelection As System.Windows.Controls.CheckBox
    Friend WithEvents Rectangle1 As System.Windows.Shapes.Rectangle
    Friend WithEvents lblPrecision As System.Windows.Controls.Label
    Friend WithEvents rdbSmall As System.Windows.Controls.RadioButton
    Friend WithEvents rdbMedium As System.Windows.Controls.RadioButton
    Friend WithEvents rdbLarge As System.Windows.Controls.RadioButton
    Friend WithEvents Rectangle2 As System.Windows.Shapes.Rectangle
    Friend WithEvents Rectangle3 As System.Windows.Shapes.Rectangle
    Friend WithEvents Rectangle4 As System.Windows.Shapes.Rectangle
    Friend WithEvents grpMultipeSelection As System.Windows.Controls.GroupBox
    Friend WithEvents rdbIntersect As System.Windows.Controls.RadioButton
    Friend WithEvents rdbContains As System.Windows.Controls.RadioButton
    Friend WithEvents lstCutType As System.Windows.Controls.ListBox
    Friend WithEvents lstCropMark As System.Windows.Controls.ListBoxItem
    Friend WithEvents lstNone As System.Windows.Controls.ListBoxItem
    Friend WithEvents TabItemStruct As System.Windows.Controls.TabItem
    Friend WithEvents grdStruct As System.Windows.Controls.Grid
    Friend WithEvents lstGroup As System.Windows.Controls.ListBox
    Friend WithEvents cmdResetStruct As System.Windows.Controls.Button
    Friend WithEvents TabItemCutIndex As System.Windows.Controls.TabItem
    Friend WithEvents lstCutIndex As System.Windows.Controls.ListBox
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
    Friend WithEvents TabItemBevelCut As System.Windows.Controls.TabItem
    Friend WithEvents chkVCutAlignment As System.Windows.Controls.CheckBox
    Friend WithEvents cmdOKBevelCut As System.Windows.Controls.Button
    Friend WithEvents cmdSwap As System.Windows.Controls.Button
    Friend WithEvents ImageSwap As System.Windows.Controls.Image
    Friend WithEvents cmdFrSx2 As System.Windows.Controls.Button
    Friend WithEvents Image2 As System.Windows.Controls.Image
    Friend WithEvents cmdFrDx2 As System.Windows.Controls.Button
    Friend WithEvents Image3 As System.Windows.Controls.Image
    Friend WithEvents TabItemPad As System.Windows.Controls.TabItem
    Friend WithEvents Rectangle5 As System.Windows.Shapes.Rectangle
    Friend WithEvents cmdLeft As System.Windows.Controls.Button
    Friend WithEvents cmdRight As System.Windows.Controls.Button
    Friend WithEvents cmdUp As System.Windows.Controls.Button
    Friend WithEvents cmdDown As System.Windows.Controls.Button
    Friend WithEvents Image1 As System.Windows.Controls.Image
    Friend WithEvents cmdFound As System.Windows.Controls.Button
    Friend WithEvents cmdAbort As System.Windows.Controls.Button
    Friend WithEvents tabControlCutScript As System.Windows.Controls.TabControl
    Friend WithEvents tabItemBoxManagement As System.Windows.Controls.TabItem
    Friend WithEvents cmdStartCutScript As System.Windows.Controls.Button
    Friend WithEvents imgDisconnected As System.Windows.Controls.Image
    Friend WithEvents imgConnected As System.Windows.Controls.Image
    Friend WithEvents imgConnecting As System.Windows.Controls.Image
    Friend WithEvents lblConnection1 As System.Windows.Controls.Label
    Friend WithEvents lblConnection2 As System.Windows.Controls.Label
    Friend WithEvents lblMess As System.Windows.Controls.Label
    Friend WithEvents cmdStartWebCam As System.Windows.Controls.Button
    Friend WithEvents ImageCam As System.Windows.Controls.Image
    Friend WithEvents cmdDirectImport As System.Windows.Controls.Button
    Friend WithEvents cmdReload As System.Windows.Controls.Button
    Friend WithEvents ImageRipSVG As System.Windows.Controls.Image
    Friend WithEvents cmdRepeat As System.Windows.Controls.Button
    Friend WithEvents ImageRip As System.Windows.Controls.Image
    Friend WithEvents lblMatThicknessTitle As System.Windows.Controls.Label
    Friend WithEvents lblMatThickness As System.Windows.Controls.Label
    Friend WithEvents cmdSetMatThickness As System.Windows.Controls.Button
    Friend WithEvents imgSet As System.Windows.Controls.Image
    Friend WithEvents cmdQR As System.Windows.Controls.Button
    Friend WithEvents ImageQR As System.Windows.Controls.Image
    Friend WithEvents cmdAuto As System.Windows.Controls.Button
    Friend WithEvents Image4 As System.Windows.Controls.Image
    Friend WithEvents cmdTerminaCiclo As System.Windows.Controls.Button
    Friend WithEvents imgCicloAutoON As System.Windows.Shapes.Rectangle
    Friend WithEvents cmdPausaCiclo As System.Windows.Controls.Button
    Friend WithEvents imgPausaCiclo As System.Windows.Controls.Image
    Friend WithEvents Button3 As System.Windows.Controls.Button
    Friend WithEvents Button4 As System.Windows.Controls.Button
    Friend WithEvents cboAutoMode As System.Windows.Controls.ComboBox
    Friend WithEvents chkDualSheet As System.Windows.Controls.CheckBox
    Friend WithEvents StackPanelFUFS As System.Windows.Controls.StackPanel
    Friend WithEvents optFU As System.Windows.Controls.RadioButton
    Friend WithEvents optFD As System.Windows.Controls.RadioButton
    Friend WithEvents StackPanelModo As System.Windows.Controls.StackPanel
    Friend WithEvents optStandard As System.Windows.Controls.RadioButton
    Friend WithEvents optBorderOnly As System.Windows.Controls.RadioButton
    Friend WithEvents Rectangle6 As System.Windows.Shapes.Rectangle
    Friend WithEvents optPrepare As System.Windows.Controls.RadioButton
    Friend WithEvents Button2 As System.Windows.Controls.Button
    Friend WithEvents ButtonTest As System.Windows.Controls.Button
    Friend WithEvents cmdFlash As System.Windows.Controls.Button
    Friend WithEvents imgFlash As System.Windows.Controls.Image

End Class
