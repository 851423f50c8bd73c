Partial Public Class SceltaTemplate
    Inherits System.Windows.Window

End Class
