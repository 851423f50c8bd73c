' Copies the customer and order fields typed into this window into a one-row DataTable in dt, for
' the caller to read after the window closes.
Imports System.Windows

Public Class frmXMLInfo

    ''' <summary>
    ''' Remains Nothing if the window closes without OK.
    ''' </summary>
    Public dt As DataTable
    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        dt = New DataTable

        dt.Columns.Add("CustomerID")
        dt.Columns.Add("CustomerName")
        dt.Columns.Add("Address")
        dt.Columns.Add("OrderID")
        dt.Columns.Add("OrderDate")
        dt.Columns.Add("DueDate")
        dt.Columns.Add("Notes")

        ' Creates the single row that Rows(0) writes to; untyped columns hold every value as a
        ' string.
        dt.Rows.Add()

        dt.Rows(0)("CustomerID") = txtCustomerID.Text
        dt.Rows(0)("CustomerName") = txtCustomerName.Text
        dt.Rows(0)("Address") = txtCustomerAddress.Text
        dt.Rows(0)("OrderID") = txtNorder.Text
        dt.Rows(0)("OrderDate") = txtDate.Text
        dt.Rows(0)("DueDate") = txtDueDate.Text
        dt.Rows(0)("Notes") = txtNotes.Text

        Me.Close()
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub frmXMLInfo_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Lingua.ImpostaLingua(Me, Title)
    End Sub
End Class
