''' <summary>
''' Interaction logic for frmXMLInfo.xaml
''' </summary>
Partial Public Class frmXMLInfo
    ''' <summary>
    ''' Set only when OK is pressed, so it keeps its earlier value if the window is closed with the
    ''' close button.
    ''' </summary>
    Public dt As DataTable
    Private _Note As String

    ''' <summary>
    ''' Read on load to prefill the fields, in the same "TAG: value" line format that OK writes to
    ''' the global notes.
    ''' </summary>
    Public Property Note() As String
        Get
            Return _Note
        End Get
        Set(ByVal value As String)
            _Note = value
        End Set
    End Property


    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click


        ' A new table on each OK press, so rows never pile up. Columns added by name alone are
        ' String columns, so dates are stored as the raw text.
        dt = New DataTable

        dt.Columns.Add("CustomerID")
        dt.Columns.Add("CustomerName")
        dt.Columns.Add("Address")
        dt.Columns.Add("OrderID")
        dt.Columns.Add("OrderDate")
        dt.Columns.Add("DueDate")
        dt.Columns.Add("Notes")
        ' Row 0 is the only row, and the assignments below depend on it.
        dt.Rows.Add()

        dt.Rows.Item(0)("CustomerID") = txtCustomerID.Text
        dt.Rows.Item(0)("CustomerName") = txtCustomerName.Text
        dt.Rows.Item(0)("Address") = txtCustomerAddress.Text
        dt.Rows.Item(0)("OrderID") = txtNorder.Text
        dt.Rows.Item(0)("OrderDate") = txtDate.Text
        dt.Rows.Item(0)("DueDate") = txtDueDate.Text
        dt.Rows.Item(0)("Notes") = txtNotes.Text

        ' Each field becomes a tagged line joined with CrLf, and the untagged free notes come
        ' last, which is the shape the Loaded handler parses back.
        VariabiliGlobali.MyPassP.Notes = "ORDER: " & txtNorder.Text & ControlChars.NewLine & _
                        "ORDERDATE: " & txtDate.Text & ControlChars.NewLine & _
                        "CUSTOMERID: " & txtCustomerID.Text & ControlChars.NewLine & _
                        "CUSTOMER: " & txtCustomerName.Text & ControlChars.NewLine & _
                        "ADDRESS: " & txtCustomerAddress.Text & ControlChars.NewLine & _
                        "DUEDATE: " & txtDueDate.Text & ControlChars.NewLine & _
                        txtNotes.Text

        Me.Close()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub frmXMLInfo_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Call Lingua.ImpostaLingua(Me, Me.Title)

        ' Removing Lf and splitting on Cr breaks CrLf text into lines. For example, "ORDER: 5",
        ' CrLf, "hello", CrLf, "world" gives "ORDER: 5", "hello" and "world".
        Dim SingleNote() As String = Note.Replace(ControlChars.Lf, "").Split(ControlChars.Cr)

        For iCount As Integer = 0 To SingleNote.Count - 1
            ' The colon in each prefix stops ORDER: from matching ORDERDATE: lines and CUSTOMER:
            ' from matching CUSTOMERID: lines.
            If SingleNote(iCount).StartsWith("ORDER:") Then

                Me.txtNorder.Text = SingleNote(iCount).Replace("ORDER: ", "")

            ElseIf SingleNote(iCount).StartsWith("ORDERDATE:") Then

                Me.txtDate.Text = SingleNote(iCount).Replace("ORDERDATE: ", "")

            ElseIf SingleNote(iCount).StartsWith("CUSTOMERID:") Then

                Me.txtCustomerID.Text = SingleNote(iCount).Replace("CUSTOMERID: ", "")

            ElseIf SingleNote(iCount).StartsWith("CUSTOMER:") Then

                Me.txtCustomerName.Text = SingleNote(iCount).Replace("CUSTOMER: ", "")

            ElseIf SingleNote(iCount).StartsWith("ADDRESS:") Then

                Me.txtCustomerAddress.Text = SingleNote(iCount).Replace("ADDRESS: ", "")

            ElseIf SingleNote(iCount).StartsWith("DUEDATE:") Then

                Me.txtDueDate.Text = SingleNote(iCount).Replace("DUEDATE: ", "")

            Else

                ' Untagged lines are joined with spaces and trimmed, so the example above gives
                ' txtNotes the value "hello world".
                Me.txtNotes.Text = (Me.txtNotes.Text.ToString & " " & SingleNote(iCount)).ToString.Trim

            End If

        Next
    End Sub


End Class
