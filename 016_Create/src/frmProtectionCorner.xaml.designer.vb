Partial Public Class frmProtectionCorner
    Inherits System.Windows.Window
    
    '''<summary>
    '''Controllo cboL1.
    '''</summary>
    Friend WithEvents cboL1 As System.Windows.Controls.ComboBox
    
    '''<summary>
    '''Controllo imgHelp.
    '''</summary>
    Friend WithEvents imgHelp As System.Windows.Controls.Image
    
    '''<summary>
    '''Controllo lblA.
    '''</summary>
    Friend WithEvents lblA As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo updA.
    '''</summary>
    Friend WithEvents updA As MyTextBox.UserControl1
    
    '''<summary>
    '''Controllo Label12.
    '''</summary>
    Friend WithEvents Label12 As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo lblB.
    '''</summary>
    Friend WithEvents lblB As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo updB.
    '''</summary>
    Friend WithEvents updB As MyTextBox.UserControl1
    
    '''<summary>
    '''Controllo Label2.
    '''</summary>
    Friend WithEvents Label2 As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo lblG.
    '''</summary>
    Friend WithEvents lblG As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo updG.
    '''</summary>
    Friend WithEvents updG As MyTextBox.UserControl1
    
    '''<summary>
    '''Controllo Label6.
    '''</summary>
    Friend WithEvents Label6 As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo imgCutTool.
    '''</summary>
    Friend WithEvents imgCutTool As System.Windows.Controls.Image
    
    '''<summary>
    '''Controllo cmdCutTool.
    '''</summary>
    Friend WithEvents cmdCutTool As System.Windows.Controls.Button
    
    '''<summary>
    '''Controllo lblCutT.
    '''</summary>
    Friend WithEvents lblCutT As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo imgCrTool.
    '''</summary>
    Friend WithEvents imgCrTool As System.Windows.Controls.Image
    
    '''<summary>
    '''Controllo cmdCreaseTool.
    '''</summary>
    Friend WithEvents cmdCreaseTool As System.Windows.Controls.Button
    
    '''<summary>
    '''Controllo lblCreaseT.
    '''</summary>
    Friend WithEvents lblCreaseT As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo cmdOk.
    '''</summary>
    Friend WithEvents cmdOk As System.Windows.Controls.Button
    
    '''<summary>
    '''Controllo cmdCancel.
    '''</summary>
    Friend WithEvents cmdCancel As System.Windows.Controls.Button
    
    '''<summary>
    '''Controllo updSP.
    '''</summary>
    Friend WithEvents updSP As MyTextBox.UserControl1
    
    '''<summary>
    '''Controllo Label1.
    '''</summary>
    Friend WithEvents Label1 As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo updL.
    '''</summary>
    Friend WithEvents updL As MyTextBox.UserControl1
    
    '''<summary>
    '''Controllo Label3.
    '''</summary>
    Friend WithEvents Label3 As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo updC.
    '''</summary>
    Friend WithEvents updC As MyTextBox.UserControl1
    
    '''<summary>
    '''Controllo Label4.
    '''</summary>
    Friend WithEvents Label4 As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo updX1.
    '''</summary>
    Friend WithEvents updX1 As MyTextBox.UserControl1
    
    '''<summary>
    '''Controllo Label5.
    '''</summary>
    Friend WithEvents Label5 As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo lblSp.
    '''</summary>
    Friend WithEvents lblSp As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo lblL.
    '''</summary>
    Friend WithEvents lblL As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo lblC.
    '''</summary>
    Friend WithEvents lblC As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo lblX1.
    '''</summary>
    Friend WithEvents lblX1 As System.Windows.Controls.Label
    
    '''<summary>
    '''Controllo updTick.
    '''</summary>
    Friend WithEvents updTick As MyTextBox.UserControl1
    
    '''<summary>
    '''Controllo lblTick.
    '''</summary>
    Friend WithEvents lblTick As System.Windows.Controls.Label
End Class
