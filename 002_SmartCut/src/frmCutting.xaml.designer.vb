Partial Public Class frmCutting
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    '''<summary>
    '''updPezziRedo control.
    '''</summary>
    Friend WithEvents updPezziRedo As Global.MyTextBox.UserControl1

    '''<summary>
    '''updRoxyOgni control.
    '''</summary>
    Friend WithEvents updRoxyOgni As Global.MyTextBox.UserControl1

    '''<summary>
    '''lblRoxy control.
    '''</summary>
    Friend WithEvents lblRoxy As Global.System.Windows.Controls.Label

    '''<summary>
    '''Separator3 control.
    '''</summary>
    Friend WithEvents Separator3 As Global.System.Windows.Controls.Separator

    '''<summary>
    '''lblCounter control.
    '''</summary>
    Friend WithEvents lblCounter As Global.System.Windows.Controls.Label

    '''<summary>
    '''imgSheet control.
    '''</summary>
    Friend WithEvents imgSheet As Global.System.Windows.Controls.Image

    '''<summary>
    '''lblSheetsC control.
    '''</summary>
    Friend WithEvents lblSheetsC As Global.System.Windows.Controls.Label

    '''<summary>
    '''grdSpessore control.
    '''</summary>
    Friend WithEvents grdSpessore As Global.System.Windows.Controls.Grid

    '''<summary>
    '''TabItemIniLav control.
    '''</summary>
    Friend WithEvents TabItemIniLav As Global.System.Windows.Controls.Grid

    '''<summary>
    '''GrdCut control.
    '''</summary>
    Friend WithEvents GrdCut As Global.System.Windows.Controls.Grid

    '''<summary>
    '''txtQR control.
    '''</summary>
    Friend WithEvents txtQR As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''cmdStartCut control.
    '''</summary>
    Friend WithEvents cmdStartCut As Global.System.Windows.Controls.Button

    '''<summary>
    '''lblMachineName control.
    '''</summary>
    Friend WithEvents lblMachineName As Global.System.Windows.Controls.Label

    '''<summary>
    '''grpAdvanced control.
    '''</summary>
    Friend WithEvents grpAdvanced As Global.System.Windows.Controls.GroupBox

    '''<summary>
    '''txtL1Bis control.
    '''</summary>
    Friend WithEvents txtL1Bis As Global.System.Windows.Controls.TextBox

    '''<summary>
    '''Button4 control.
    '''</summary>
    Friend WithEvents Button4 As Global.System.Windows.Controls.Button

    '''<summary>
    '''lblMaterial control.
    '''</summary>
    Friend WithEvents lblMaterial As Global.System.Windows.Controls.Label

    '''<summary>
    '''lblCutOnly control.
    '''</summary>
    Friend WithEvents lblCutOnly As Global.System.Windows.Controls.Label

    '''<summary>
    '''cboCutOnlyLBis control.
    '''</summary>
    Friend WithEvents cboCutOnlyLBis As Global.System.Windows.Controls.ComboBox

    '''<summary>
    '''cmdRoxy2 control.
    '''</summary>
    Friend WithEvents cmdRoxy2 As Global.System.Windows.Controls.Button

    '''<summary>
    '''grpChangeCmd control.
    '''</summary>
    Friend WithEvents grpChangeCmd As Global.System.Windows.Controls.GroupBox

    '''<summary>
    '''grdChangeCmd control.
    '''</summary>
    Friend WithEvents grdChangeCmd As Global.System.Windows.Controls.Grid

    '''<summary>
    '''cmdUnlock2 control.
    '''</summary>
    Friend WithEvents cmdUnlock2 As Global.System.Windows.Controls.Button

    '''<summary>
    '''cmdChangeBlade2 control.
    '''</summary>
    Friend WithEvents cmdChangeBlade2 As Global.System.Windows.Controls.Button

    '''<summary>
    '''cmdToLeft2 control.
    '''</summary>
    Friend WithEvents cmdToLeft2 As Global.System.Windows.Controls.Button

    '''<summary>
    '''cmdToRight2 control.
    '''</summary>
    Friend WithEvents cmdToRight2 As Global.System.Windows.Controls.Button

    '''<summary>
    '''cmdCambioTesta2 control.
    '''</summary>
    Friend WithEvents cmdCambioTesta2 As Global.System.Windows.Controls.Button

    '''<summary>
    '''cmdTo0Y2 control.
    '''</summary>
    Friend WithEvents cmdTo0Y2 As Global.System.Windows.Controls.Button

    '''<summary>
    '''cmdUpY2 control.
    '''</summary>
    Friend WithEvents cmdUpY2 As Global.System.Windows.Controls.Button

    '''<summary>
    '''cmdTastierino control.
    '''</summary>
    Friend WithEvents cmdTastierino As Global.System.Windows.Controls.Button

    '''<summary>
    '''imgAdvanced control.
    '''</summary>
    Friend WithEvents imgAdvanced As Global.System.Windows.Controls.Image

    '''<summary>
    '''cmdVuoto control.
    '''</summary>
    Friend WithEvents cmdVuoto As Global.System.Windows.Controls.Button

    '''<summary>
    '''imgVuoto control.
    '''</summary>
    Friend WithEvents imgVuoto As Global.System.Windows.Controls.Image

    '''<summary>
    '''cmdReader control.
    '''</summary>
    Friend WithEvents cmdReader As Global.System.Windows.Controls.Button

    '''<summary>
    '''imgReaderV control.
    '''</summary>
    Friend WithEvents imgReaderV As Global.System.Windows.Controls.Image

    '''<summary>
    '''lblBar control.
    '''</summary>
    Friend WithEvents lblBar As Global.System.Windows.Controls.Label

    '''<summary>
    '''imgChange control.
    '''</summary>
    Friend WithEvents imgChange As Global.System.Windows.Controls.Image

    '''<summary>
    '''cmdResume control.
    '''</summary>
    Friend WithEvents cmdResume As Global.System.Windows.Controls.Button

    '''<summary>
    '''lblApMode control.
    '''</summary>
    Friend WithEvents lblApMode As Global.System.Windows.Controls.Label

    '''<summary>
    '''chkCaricaAuto control.
    '''</summary>
    Friend WithEvents chkCaricaAuto As Global.System.Windows.Controls.CheckBox

    '''<summary>
    '''updSheets control.
    '''</summary>
    Friend WithEvents updSheets As Global.MyTextBox.UserControl1

    '''<summary>
    '''cmdRicalcolaFogli control.
    '''</summary>
    Friend WithEvents cmdRicalcolaFogli As Global.System.Windows.Controls.Button

    '''<summary>
    '''imgRicalcolaFogli control.
    '''</summary>
    Friend WithEvents imgRicalcolaFogli As Global.System.Windows.Controls.Image

    '''<summary>
    '''cmdConfigFeeder control.
    '''</summary>
    Friend WithEvents cmdConfigFeeder As Global.System.Windows.Controls.Button

    '''<summary>
    '''ImageCongFeed control.
    '''</summary>
    Friend WithEvents ImageCongFeed As Global.System.Windows.Controls.Image

    '''<summary>
    '''lblSheets control.
    '''</summary>
    Friend WithEvents lblSheets As Global.System.Windows.Controls.Label

    '''<summary>
    '''TabItemSplash control.
    '''</summary>
    Friend WithEvents TabItemSplash As Global.System.Windows.Controls.Grid

    '''<summary>
    '''grdSplash control.
    '''</summary>
    Friend WithEvents grdSplash As Global.System.Windows.Controls.Grid

    '''<summary>
    '''Label3 control.
    '''</summary>
    Friend WithEvents Label3 As Global.System.Windows.Controls.Label

    '''<summary>
    '''InitializeComponent
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/SmartCut;component/frmcutting.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)

    End Sub

    Private _contentLoaded As Boolean
End Class
