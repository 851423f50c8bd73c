' Each click on button1 appends AddFile's result to treeView1's items.
Imports System.Data.OleDb

Partial Class MainWindow
    Private Sub button1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles button1.Click
        treeView1.Items.Add(Me.AddFile())
    End Sub

End Class
