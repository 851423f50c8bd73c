Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Because these fields are WithEvents, any method in this partial class can bind to them with
    ''' a Handles clause. Renaming or removing a field breaks every such clause at compile time.
    ''' </summary>
    Friend WithEvents chkSnap As System.Windows.Controls.CheckBox
    Friend WithEvents lblPoly As System.Windows.Controls.Label
    Friend WithEvents GridPrincipale As System.Windows.Controls.Grid
    Friend WithEvents DockPanelStruct As System.Windows.Controls.DockPanel
    Friend WithEvents DockPanelBar As System.Windows.Controls.DockPanel
    Friend WithEvents cmdNone As System.Windows.Controls.Button
    Friend WithEvents cmdElimina As System.Windows.Controls.Button
    Friend WithEvents cmdUndo As System.Windows.Controls.Button
    Friend WithEvents cmdRedo As System.Windows.Controls.Button
    Friend WithEvents cmdUnione As System.Windows.Controls.Button
    Friend WithEvents imgU As System.Windows.Controls.Image
    Friend WithEvents cmdFMD As System.Windows.Controls.Button
    Friend WithEvents cmdNW1 As System.Windows.Controls.Button
    Friend WithEvents cmdNW2 As System.Windows.Controls.Button
    Friend WithEvents cmdNW As System.Windows.Controls.Button
    Friend WithEvents cmdN As System.Windows.Controls.Button
    Friend WithEvents cmdNE As System.Windows.Controls.Button
    Friend WithEvents cmdNE1 As System.Windows.Controls.Button
    Friend WithEvents cmdNE2 As System.Windows.Controls.Button
    Friend WithEvents cmdCanceW As System.Windows.Controls.Button
    Friend WithEvents cmdW As System.Windows.Controls.Button
    Friend WithEvents cmdStartP As System.Windows.Controls.Button
    Friend WithEvents Image1 As System.Windows.Controls.Image
    Friend WithEvents cmdE As System.Windows.Controls.Button
    Friend WithEvents cmdOKW As System.Windows.Controls.Button
    Friend WithEvents cmdSW2 As System.Windows.Controls.Button
    Friend WithEvents cmdSW1 As System.Windows.Controls.Button
    Friend WithEvents cmdSW As System.Windows.Controls.Button
    Friend WithEvents cmdS As System.Windows.Controls.Button
    Friend WithEvents cmdSE As System.Windows.Controls.Button
End Class
