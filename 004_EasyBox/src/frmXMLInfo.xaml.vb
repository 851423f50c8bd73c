' Copies the customer and order fields typed into this window into a new single-row table in
' OrderData, then closes the window; pressing Close instead leaves OrderData unchanged.
Imports System.Windows
Public Class CustomerOrderWindow
    ''' <summary>
    ''' Stays Nothing until OK is pressed; each press replaces it with a fresh table.
    ''' </summary>
    Public OrderData As DataTable
    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        OrderData = New DataTable
        OrderData.Columns.Add("CustomerID")
        OrderData.Columns.Add("CustomerName")
        OrderData.Columns.Add("Address")

        OrderData.Columns.Add("OrderID")
        OrderData.Columns.Add("OrderDate")
        OrderData.Columns.Add("DueDate")
        OrderData.Columns.Add("Notes")

        ' Adds one empty row, so Rows(0) exists for the assignments below; all columns are untyped
        ' and default to String.
        OrderData.Rows.Add()

        OrderData.Rows(0)("CustomerID") = txtCustomerID.Text
        OrderData.Rows(0)("CustomerName") = txtCustomerName.Text
        OrderData.Rows(0)("Address") = txtCustomerAddress.Text

        OrderData.Rows(0)("OrderID") = txtNorder.Text
        OrderData.Rows(0)("OrderDate") = txtDate.Text
        OrderData.Rows(0)("DueDate") = txtDueDate.Text
        OrderData.Rows(0)("Notes") = txtNotes.Text
        Me.Close()
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub frmXMLInfo_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
    End Sub
End Class
