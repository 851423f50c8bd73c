Partial Public Class SceltaTemplate
    Inherits System.Windows.Window
    
    Friend WithEvents GroupBox135 As System.Windows.Controls.GroupBox
    
    Friend WithEvents X027 As System.Windows.Controls.Canvas
    
    Friend WithEvents Labe136 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox136 As System.Windows.Controls.GroupBox
    
    Friend WithEvents X028 As System.Windows.Controls.Canvas
    
    Friend WithEvents Labe137 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox137 As System.Windows.Controls.GroupBox
    
    Friend WithEvents X029 As System.Windows.Controls.Canvas
    
    Friend WithEvents Labe138 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox138 As System.Windows.Controls.GroupBox
    
    Friend WithEvents X030 As System.Windows.Controls.Canvas
    
    Friend WithEvents Labe139 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox139 As System.Windows.Controls.GroupBox
    
    Friend WithEvents X031 As System.Windows.Controls.Canvas
    
    Friend WithEvents Labe140 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox140 As System.Windows.Controls.GroupBox
    
    Friend WithEvents X032 As System.Windows.Controls.Canvas
    
    Friend WithEvents Labe141 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox141 As System.Windows.Controls.GroupBox
    
    Friend WithEvents X033 As System.Windows.Controls.Canvas
    
    Friend WithEvents Labe142 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox142 As System.Windows.Controls.GroupBox
    
    Friend WithEvents X034 As System.Windows.Controls.Canvas
    
    Friend WithEvents Labe143 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox143 As System.Windows.Controls.GroupBox
    
    Friend WithEvents X035 As System.Windows.Controls.Canvas
    
    Friend WithEvents Labe144 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox144 As System.Windows.Controls.GroupBox
    
    Friend WithEvents X036 As System.Windows.Controls.Canvas
    
    Friend WithEvents Labe145 As System.Windows.Controls.Label
    
    Friend WithEvents Cancel4 As System.Windows.Controls.Button
    
    Friend WithEvents TabItemWizard As System.Windows.Controls.TabItem
    
    Friend WithEvents grdWizard As System.Windows.Controls.Grid
    
    Friend WithEvents GroupBox209 As System.Windows.Controls.GroupBox
    
    Friend WithEvents P001 As System.Windows.Controls.Canvas
    
    Friend WithEvents Image1 As System.Windows.Controls.Image
    
    Friend WithEvents Label210 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox210 As System.Windows.Controls.GroupBox
    
    Friend WithEvents P002 As System.Windows.Controls.Canvas
    
    Friend WithEvents Image2 As System.Windows.Controls.Image
    
    Friend WithEvents Label211 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox211 As System.Windows.Controls.GroupBox
    
    Friend WithEvents P003 As System.Windows.Controls.Canvas
    
    Friend WithEvents Image3 As System.Windows.Controls.Image
    
    Friend WithEvents Label212 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox212 As System.Windows.Controls.GroupBox
    
    Friend WithEvents P004 As System.Windows.Controls.Canvas
    
    Friend WithEvents Image4 As System.Windows.Controls.Image
    
    Friend WithEvents Label213 As System.Windows.Controls.Label
    
    Friend WithEvents GroupBox213 As System.Windows.Controls.GroupBox
End Class
