Partial Public Class Application


End Class
