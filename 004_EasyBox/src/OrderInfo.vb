''' <summary>
''' Order data for the VXML export (MainWindow.13 mnuItemVXMLExport): asked for in CustomerOrderWindow
''' (frmXMLInfo). dt stays Nothing when the window is closed without OK, and the export keeps its "-" values.
''' </summary>
Public Class OrderInfo
    Public dt As DataTable

    Public Sub New()
        Dim frm As New CustomerOrderWindow
        frm.ShowDialog()
        dt = frm.OrderData
    End Sub
End Class
