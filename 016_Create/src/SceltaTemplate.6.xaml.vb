Partial Public Class SceltaTemplate
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

End Class
