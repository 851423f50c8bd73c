Partial Public Class MainWindow
    Inherits System.Windows.Window
    
    Friend WithEvents cmdRoxy As System.Windows.Controls.Button
    
    Friend WithEvents cmdCut As System.Windows.Controls.Button
    
    Friend WithEvents imgCut As System.Windows.Controls.Image
    
    Friend WithEvents cmdCutDir As System.Windows.Controls.Button
    
    Friend WithEvents imgCutDir As System.Windows.Controls.Image
    
    Friend WithEvents DockPanelToggle As System.Windows.Controls.DockPanel
    
    Friend WithEvents cmdContainsInt As System.Windows.Controls.Button
    
    Friend WithEvents imgContainsInt As System.Windows.Controls.Image
    
    Friend WithEvents cmdSingleClick As System.Windows.Controls.Button
    
    Friend WithEvents imgSingleClick As System.Windows.Controls.Image
    
    Friend WithEvents GridToolBar2 As System.Windows.Controls.Grid
    
    Friend WithEvents DockPanelTool As System.Windows.Controls.DockPanel
    
    Friend WithEvents cmdUndo As System.Windows.Controls.Button
    
    Friend WithEvents cmdRedo As System.Windows.Controls.Button
    
    Friend WithEvents cmdElimina As System.Windows.Controls.Button
    
    Friend WithEvents cmdLine As System.Windows.Controls.Button
    
    Friend WithEvents cmdSquare As System.Windows.Controls.Button
    
    Friend WithEvents imgSquare As System.Windows.Controls.Image
    
    Friend WithEvents cmdCutIdx As System.Windows.Controls.Button
    
    Friend WithEvents cmdBevel As System.Windows.Controls.Button
    
    Friend WithEvents cmdCMSet As System.Windows.Controls.Button
    
    Friend WithEvents cmdHMirror As System.Windows.Controls.Button
    
    Friend WithEvents cmdOutline As System.Windows.Controls.Button
    
    Friend WithEvents cmdDuplica As System.Windows.Controls.Button
    
    Friend WithEvents cmdDelTwins As System.Windows.Controls.Button
    
    Friend WithEvents cmdUnione As System.Windows.Controls.Button
    
    Friend WithEvents cmdJoinPath As System.Windows.Controls.Button
    
    Friend WithEvents cmdStartP As System.Windows.Controls.Button
    
    Friend WithEvents DockPanelAreaLavoro As System.Windows.Controls.DockPanel
    
    Friend WithEvents GridRighello As System.Windows.Controls.Grid
    
    Friend WithEvents TopRuler As MyTextBox.MyRuler
    
    Friend WithEvents ScrollView As ImageCut.WPFDemo.DragScrollViewer
    
    Friend WithEvents CanvasPP As System.Windows.Controls.Canvas
    
    Friend WithEvents BottomRuler As MyTextBox.MyRuler
    
    Friend WithEvents leftRuler As MyTextBox.MyRuler
    
    Friend WithEvents RightRuler As MyTextBox.MyRuler
    
    Friend WithEvents GridProprietà As System.Windows.Controls.Grid
    
    Friend WithEvents TabControlProprieta As System.Windows.Controls.TabControl
    
    Friend WithEvents tabitemProp As System.Windows.Controls.TabItem
    
    Friend WithEvents grpCuttingProperty As System.Windows.Controls.GroupBox
    
    Friend WithEvents cboL1 As System.Windows.Controls.ComboBox
    
    Friend WithEvents imgL1 As System.Windows.Controls.Image
    
    Friend WithEvents cmdL1 As System.Windows.Controls.Button
    
    Friend WithEvents lblToolCode As System.Windows.Controls.Label
    
    Friend WithEvents GrpSelElementDim As System.Windows.Controls.GroupBox
    
    Friend WithEvents lblOpeningW As System.Windows.Controls.Label
    
    Friend WithEvents lblNum As System.Windows.Controls.Label
    
    Friend WithEvents lblOpeningH As System.Windows.Controls.Label
    
    Friend WithEvents lblOpeningWValue As System.Windows.Controls.Label
    
    Friend WithEvents lblOpeningHValue As System.Windows.Controls.Label
    
    Friend WithEvents cmdScale As System.Windows.Controls.Button
End Class
