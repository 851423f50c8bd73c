''' <summary>
''' Adds no members or event handlers of its own to the window.
''' </summary>
Public Class frmDXFLayer

End Class
