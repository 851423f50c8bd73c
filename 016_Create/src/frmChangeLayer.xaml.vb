' Implements a modal dialog for editing a list of up to nine layers, each row holding a check box,
' a layer number, a reveal value and a cut type chosen in a combo box. A caller runs open with the
' current lists, which fills the rows and blocks in ShowDialog, then reads ok and the three public
' lists that cmdOk_Click rebuilds from the checked rows. Check-box clicks keep the checked rows a
' contiguous run starting at row 1, and numbering and visibility follow from that. Every row
' control is reached through LayerGetObject, so most property access is late-bound.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Create.VariabiliGlobali
Imports VStudioClass.EnumClass

Partial Public Class frmChangeLayer

    ''' <summary>
    ''' Results read by the caller after open returns; cmdOk_Click clears and refills all three
    ''' lists, so they are only meaningful when ok is True.
    ''' </summary>
    Public lstLivelli As New List(Of Short)
    Public lstReveal As New List(Of Double)
    Public lstTipiTaglio As New List(Of TypeOfCut)
    ''' <summary>
    ''' Set only by cmdOk_Click; closing by Cancel, by losing activation or by the window's close
    ''' button leaves it False.
    ''' </summary>
    Public ok As Boolean = False

    Public Sub New()

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Row md+1 receives lstLiv(md) and lstTagl(md), so lstTagl needs at least as many items as
    ''' lstLiv, and more than nine layers makes LayerGetObject return Nothing and the late-bound
    ''' call fail. Assigning SelectedIndex here also raises cboL_SelectionChanged, so a cut type of
    ''' 2 copies the number of the row above.
    ''' </summary>
    Public Sub open(ByVal lstLiv As List(Of Short), ByVal lstRev As List(Of Double), ByVal lstTagl As List(Of TypeOfCut))

        ' Writing layers
        For md As Integer = 0 To lstLiv.Count - 1

            LayerGetObject("CHKL", md + 1).ischecked = True
            LayerGetObject("UPDL", md + 1).visibility = Visibility.Visible
            LayerGetObject("CBOL", md + 1).visibility = Visibility.Visible
            LayerGetObject("TXTL", md + 1).visibility = Visibility.Visible
            LayerGetObject("TXTL", md + 1).text = lstLiv(md)
            LayerGetObject("CBOL", md + 1).selectedindex = lstTagl(md)

        Next

        ' Reveal values start at row 2 because row 1 has none, matching cmdOk_Click, which skips
        ' the reveal of row 1; lstRev(0) belongs to row 2.
        For md As Integer = 0 To lstRev.Count - 1

            LayerGetObject("UPDL", md + 2).visibility = Visibility.Visible
            LayerGetObject("UPDL", md + 2).text = lstRev(md)

        Next

        ' Blocks until the window closes; the Loaded handler, with its item hiding and row
        ' reordering, runs inside this call, after the rows above are filled.
        ShowDialog()

    End Sub

    Private Sub frmChangeLayer_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)

        ' Attached here rather than through Handles; setting IsChecked in code, as open does, does
        ' not raise Click, so only user clicks reach chkL_Click.
        AddHandler chkL1.Click, AddressOf chkL_Click
        AddHandler chkL2.Click, AddressOf chkL_Click
        AddHandler chkL3.Click, AddressOf chkL_Click
        AddHandler chkL4.Click, AddressOf chkL_Click
        AddHandler chkL5.Click, AddressOf chkL_Click
        AddHandler chkL6.Click, AddressOf chkL_Click
        AddHandler chkL7.Click, AddressOf chkL_Click
        AddHandler chkL8.Click, AddressOf chkL_Click
        AddHandler chkL9.Click, AddressOf chkL_Click

        ' Items 6 to 12 of every cut combo are collapsed, so each combo must have at least 13
        ' items or the indexing throws.
        If Not MyPassP.isBox Then
            For mg As Integer = 1 To 9
                CType(grpLayers.FindName("cboL" & mg), ComboBox).Items(6).Visibility = Windows.Visibility.Collapsed
                CType(grpLayers.FindName("cboL" & mg), ComboBox).Items(7).Visibility = Windows.Visibility.Collapsed
                CType(grpLayers.FindName("cboL" & mg), ComboBox).Items(8).Visibility = Windows.Visibility.Collapsed
                CType(grpLayers.FindName("cboL" & mg), ComboBox).Items(9).Visibility = Windows.Visibility.Collapsed
                CType(grpLayers.FindName("cboL" & mg), ComboBox).Items(10).Visibility = Windows.Visibility.Collapsed
                CType(grpLayers.FindName("cboL" & mg), ComboBox).Items(11).Visibility = Windows.Visibility.Collapsed
                CType(grpLayers.FindName("cboL" & mg), ComboBox).Items(12).Visibility = Windows.Visibility.Collapsed
            Next
        End If

        ' Swaps the top margins of rows 1 and 9, 2 and 8, 3 and 7, and 4 and 6, so the rows appear
        ' in reverse vertical order while their names, tags and indexes stay the same; row 5 stays
        ' in place. The margins pass through Integer variables, so a fractional top is rounded.
        If VSettings.ReversedLayer Then

            Dim b1 As Integer = chkL1.Margin.Top
            Dim t1 As Integer = txtL1.Margin.Top
            Dim c1 As Integer = updL1.Margin.Top
            Dim cb1 As Integer = cboL1.Margin.Top

            chkL1.Margin = New Thickness(chkL1.Margin.Left, chkL9.Margin.Top, chkL1.Margin.Right, chkL1.Margin.Bottom)
            txtL1.Margin = New Thickness(txtL1.Margin.Left, txtL9.Margin.Top, txtL1.Margin.Right, txtL1.Margin.Bottom)
            updL1.Margin = New Thickness(updL1.Margin.Left, updL9.Margin.Top, updL1.Margin.Right, updL1.Margin.Bottom)
            cboL1.Margin = New Thickness(cboL1.Margin.Left, cboL9.Margin.Top, cboL1.Margin.Right, cboL1.Margin.Bottom)

            chkL9.Margin = New Thickness(chkL9.Margin.Left, b1, chkL9.Margin.Right, chkL9.Margin.Bottom)
            txtL9.Margin = New Thickness(txtL9.Margin.Left, t1, txtL9.Margin.Right, txtL9.Margin.Bottom)
            updL9.Margin = New Thickness(updL9.Margin.Left, c1, updL9.Margin.Right, updL9.Margin.Bottom)
            cboL9.Margin = New Thickness(cboL9.Margin.Left, cb1, cboL9.Margin.Right, cboL9.Margin.Bottom)

            b1 = chkL2.Margin.Top
            t1 = txtL2.Margin.Top
            c1 = updL2.Margin.Top
            cb1 = cboL2.Margin.Top

            chkL2.Margin = New Thickness(chkL2.Margin.Left, chkL8.Margin.Top, chkL2.Margin.Right, chkL2.Margin.Bottom)
            txtL2.Margin = New Thickness(txtL2.Margin.Left, txtL8.Margin.Top, txtL2.Margin.Right, txtL2.Margin.Bottom)
            updL2.Margin = New Thickness(updL2.Margin.Left, updL8.Margin.Top, updL2.Margin.Right, updL2.Margin.Bottom)
            cboL2.Margin = New Thickness(cboL2.Margin.Left, cboL8.Margin.Top, cboL2.Margin.Right, cboL2.Margin.Bottom)

            chkL8.Margin = New Thickness(chkL8.Margin.Left, b1, chkL8.Margin.Right, chkL8.Margin.Bottom)
            txtL8.Margin = New Thickness(txtL8.Margin.Left, t1, txtL8.Margin.Right, txtL8.Margin.Bottom)
            updL8.Margin = New Thickness(updL8.Margin.Left, c1, updL8.Margin.Right, updL8.Margin.Bottom)
            cboL8.Margin = New Thickness(cboL8.Margin.Left, cb1, cboL8.Margin.Right, cboL8.Margin.Bottom)

            b1 = chkL3.Margin.Top
            t1 = txtL3.Margin.Top
            c1 = updL3.Margin.Top
            cb1 = cboL3.Margin.Top

            chkL3.Margin = New Thickness(chkL3.Margin.Left, chkL7.Margin.Top, chkL3.Margin.Right, chkL3.Margin.Bottom)
            txtL3.Margin = New Thickness(txtL3.Margin.Left, txtL7.Margin.Top, txtL3.Margin.Right, txtL3.Margin.Bottom)
            updL3.Margin = New Thickness(updL3.Margin.Left, updL7.Margin.Top, updL3.Margin.Right, updL3.Margin.Bottom)
            cboL3.Margin = New Thickness(cboL3.Margin.Left, cboL7.Margin.Top, cboL3.Margin.Right, cboL3.Margin.Bottom)

            chkL7.Margin = New Thickness(chkL7.Margin.Left, b1, chkL7.Margin.Right, chkL7.Margin.Bottom)
            txtL7.Margin = New Thickness(txtL7.Margin.Left, t1, txtL7.Margin.Right, txtL7.Margin.Bottom)
            updL7.Margin = New Thickness(updL7.Margin.Left, c1, updL7.Margin.Right, updL7.Margin.Bottom)
            cboL7.Margin = New Thickness(cboL7.Margin.Left, cb1, cboL7.Margin.Right, cboL7.Margin.Bottom)

            b1 = chkL4.Margin.Top
            t1 = txtL4.Margin.Top
            c1 = updL4.Margin.Top
            cb1 = cboL4.Margin.Top

            chkL4.Margin = New Thickness(chkL4.Margin.Left, chkL6.Margin.Top, chkL4.Margin.Right, chkL4.Margin.Bottom)
            txtL4.Margin = New Thickness(txtL4.Margin.Left, txtL6.Margin.Top, txtL4.Margin.Right, txtL4.Margin.Bottom)
            updL4.Margin = New Thickness(updL4.Margin.Left, updL6.Margin.Top, updL4.Margin.Right, updL4.Margin.Bottom)
            cboL4.Margin = New Thickness(cboL4.Margin.Left, cboL6.Margin.Top, cboL4.Margin.Right, cboL4.Margin.Bottom)

            chkL6.Margin = New Thickness(chkL6.Margin.Left, b1, chkL6.Margin.Right, chkL6.Margin.Bottom)
            txtL6.Margin = New Thickness(txtL6.Margin.Left, t1, txtL6.Margin.Right, txtL6.Margin.Bottom)
            updL6.Margin = New Thickness(updL6.Margin.Left, c1, updL6.Margin.Right, updL6.Margin.Bottom)
            cboL6.Margin = New Thickness(cboL6.Margin.Left, cb1, cboL6.Margin.Right, cboL6.Margin.Bottom)

        End If

    End Sub

    ''' <summary>
    ''' Losing activation closes the dialog like Cancel, leaving ok False; any exception from Close,
    ''' such as one raised while the window is already closing, is ignored.
    ''' </summary>
    Private Sub frmChangeLayer_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivated
        Try
            Me.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Row controls in grdLayers carry their row number in Tag, and the logic compares those tags
    ''' with the clicked box's tag.
    ''' </summary>
    Private Sub chkL_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim s As Integer
        Dim xx As Integer

        ' Click fires after the toggle, so IsChecked already holds the new state.
        If CType(sender, CheckBox).IsChecked = True Then

            s = VisualTreeHelper.GetChildrenCount(grdLayers)
            ' Highest row, other than the clicked one, that is already checked; the clicked box is
            ' excluded because it is already checked at this point.
            Dim mxMorChecked As Integer = 0
            xx = 0
            For md As Integer = 0 To s - 1
                Dim myChild As Visual = VisualTreeHelper.GetChild(grdLayers, md)
                If TypeOf myChild Is CheckBox Then
                    If CType(myChild, CheckBox).IsChecked And CType(myChild, CheckBox).Tag > mxMorChecked And CType(myChild, CheckBox).Tag <> sender.tag Then mxMorChecked = CType(myChild, CheckBox).Tag
                End If
                ' The clicked row's cut type is reset to item 0 and its controls are shown.
                If CType(myChild, Object).Tag = sender.tag And (TypeOf myChild Is ComboBox) Then CType(myChild, Object).selectedindex = 0
                If CType(myChild, Object).Tag = sender.tag And ((TypeOf myChild Is ComboBox) Or (TypeOf myChild Is TextBox) Or (TypeOf myChild Is Button) Or (TypeOf myChild Is MyTextBox.UserControl1) Or CType(myChild, Object).name.ToString.StartsWith("imgL")) Then CType(myChild, Object).Visibility = Visibility.Visible


            Next
            ' The layer number of that highest checked row becomes the base for numbering the new
            ' rows; it stays 0 when no other row is checked.
            If mxMorChecked > 0 Then xx = CType(LayerGetObject("txtL", mxMorChecked), TextBox).Text

            ' Checks and shows every row from just above the highest checked one up to the clicked
            ' one, numbering them consecutively from the base and giving each the default
            ' distance. Example: rows 1 and 2 checked with row 2 numbered 5, clicking row 5 gives
            ' mxMorChecked 2 and xx 5, so rows 3, 4 and 5 get 6, 7 and 8. When the highest checked
            ' row lies above the clicked one, the range is empty.
            For md As Integer = 0 To s - 1
                Dim myChild As Visual = VisualTreeHelper.GetChild(grdLayers, md)
                If TypeOf myChild Is MyTextBox.UserControl1 And CType(myChild, Object).Tag <= sender.tag And CType(myChild, Object).Tag > mxMorChecked Then
                    LayerGetObject("txtL", CType(myChild, Object).Tag).text = xx + (CType(myChild, Object).Tag - mxMorChecked)
                    LayerGetObject("updL", CType(myChild, Object).Tag).text = VSettings.LayerDistances
                End If

                If CType(myChild, Object).Tag <= sender.tag And CType(myChild, Object).Tag > mxMorChecked Then CType(myChild, Object).Visibility = Visibility.Visible

                If TypeOf myChild Is CheckBox Then

                    If CType(myChild, CheckBox).Tag <= sender.tag And CType(myChild, CheckBox).Tag > mxMorChecked Then CType(myChild, CheckBox).IsChecked = True

                End If
            Next


        Else
            ' Unchecking a row unchecks every row after it and hides the controls of that row and
            ' the rows after it, so checked rows always form a prefix. Hidden rather than
            ' Collapsed keeps the grid layout unchanged. The IsChecked changes made here raise no
            ' Click, so there is no recursion.
            s = VisualTreeHelper.GetChildrenCount(grdLayers) - 1

            For md As Integer = 0 To s
                Dim myChild As Visual = VisualTreeHelper.GetChild(grdLayers, md)
                If TypeOf myChild Is CheckBox Then
                    If CType(myChild, CheckBox).Tag > sender.tag Then CType(myChild, CheckBox).IsChecked = False
                End If

                If CType(myChild, Object).Tag >= sender.tag And (TypeOf myChild Is ComboBox Or TypeOf myChild Is Button Or TypeOf myChild Is TextBox Or TypeOf myChild Is MyTextBox.UserControl1 Or CType(myChild, Object).name.ToString.StartsWith("imgL")) Then
                    CType(myChild, Object).Visibility = Visibility.Hidden
                End If
            Next

        End If


    End Sub

    ''' <summary>
    ''' Maps a control prefix, compared case-insensitively, and a row from 1 to 9 to the named
    ''' control. The return type is Object, so callers use late binding; an unknown prefix or index
    ''' falls through and returns Nothing.
    ''' </summary>
    Private Function LayerGetObject(ByVal Oggetto As String, ByVal Index As Integer)
        Select Case Oggetto.ToUpper
            Case "TXTL"
                Select Case Index
                    Case 1 : Return txtL1
                    Case 2 : Return txtL2
                    Case 3 : Return txtL3
                    Case 4 : Return txtL4
                    Case 5 : Return txtL5
                    Case 6 : Return txtL6
                    Case 7 : Return txtL7
                    Case 8 : Return txtL8
                    Case 9 : Return txtL9
                End Select
            Case "UPDL"
                Select Case Index
                    Case 1 : Return updL1
                    Case 2 : Return updL2
                    Case 3 : Return updL3
                    Case 4 : Return updL4
                    Case 5 : Return updL5
                    Case 6 : Return updL6
                    Case 7 : Return updL7
                    Case 8 : Return updL8
                    Case 9 : Return updL9
                End Select

            Case "CHKL"
                Select Case Index
                    Case 1 : Return chkL1
                    Case 2 : Return chkL2
                    Case 3 : Return chkL3
                    Case 4 : Return chkL4
                    Case 5 : Return chkL5
                    Case 6 : Return chkL6
                    Case 7 : Return chkL7
                    Case 8 : Return chkL8
                    Case 9 : Return chkL9
                End Select
            Case "CBOL"
                Select Case Index
                    Case 1 : Return cboL1
                    Case 2 : Return cboL2
                    Case 3 : Return cboL3
                    Case 4 : Return cboL4
                    Case 5 : Return cboL5
                    Case 6 : Return cboL6
                    Case 7 : Return cboL7
                    Case 8 : Return cboL8
                    Case 9 : Return cboL9
                End Select
        End Select
    End Function

    Private Sub cboL_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboL1.SelectionChanged, cboL2.SelectionChanged, cboL3.SelectionChanged, cboL4.SelectionChanged, cboL5.SelectionChanged, cboL6.SelectionChanged, cboL7.SelectionChanged, cboL8.SelectionChanged, cboL9.SelectionChanged
        Dim mycbo As Integer = sender.tag
        ' Choosing item 2 on any row except the first gives that row the same number as the row
        ' above. Each checked row after it is shifted down by one. Example: rows 1 to 4 numbered
        ' 1, 2, 3 and 4, selecting item 2 on row 3 gives 1, 2, 2 and 3. The text is converted to a
        ' number implicitly, so a non-numeric entry throws.
        If CType(sender, ComboBox).SelectedIndex = 2 AndAlso mycbo <> 1 Then
            LayerGetObject("txtL", mycbo).text = LayerGetObject("txtL", mycbo - 1).text
            For md As Integer = mycbo + 1 To 9
                If CType(LayerGetObject("chkL", md), CheckBox).IsChecked Then
                    LayerGetObject("txtL", md).text = LayerGetObject("txtL", md).text - 1
                End If

            Next

        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ok = True
        lstLivelli.Clear()
        lstTipiTaglio.Clear()
        lstReveal.Clear()
        ' Lists are rebuilt in row order 1 to 9 from checked rows only, and the text is converted
        ' implicitly to Short and Double. Because row 1 adds no reveal, lstReveal has one fewer
        ' item than lstLivelli when row 1 is checked, which matches what open expects.
        For md As Integer = 1 To 9
            If LayerGetObject("CHKL", md).ischecked = True Then
                lstLivelli.Add(LayerGetObject("TXTL", md).text)
                lstTipiTaglio.Add(LayerGetObject("CBOL", md).selectedindex)
                If md > 1 Then lstReveal.Add(LayerGetObject("UPDL", md).text)
            End If
        Next
        Me.Close()

    End Sub

    Private Sub Window_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' F1 opens a help topic through OpenHelp; other keys are ignored.
        If e.Key = Windows.Input.Key.F1 Then OpenHelp(29) : Exit Sub

    End Sub

    ''' <summary>
    ''' Runs before the window is first shown, so it appears already sized to frmM.GrdRif's current
    ''' size. The offset of GrdRif inside frmM is added to frmM's screen position plus a fixed
    ''' margin, which places the dialog over that grid.
    ''' </summary>
    Private Sub frmChangeLayer_SourceInitialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SourceInitialized
        Me.Width = frmM.GrdRif.ActualWidth
        Me.Height = frmM.GrdRif.ActualHeight

        Me.Left = frmM.GrdRif.TransformToAncestor(frmM).Transform(New Point(frmM.Left, 0)).X + 10
        Me.Top = frmM.GrdRif.TransformToAncestor(frmM).Transform(New Point(0, frmM.Top)).Y + 30
    End Sub


End Class
