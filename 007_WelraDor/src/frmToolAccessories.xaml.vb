' A WPF dialog that edits one ToolAccessories record. When it loads, it copies the record's code,
' description, semicolon-separated tool codes and five numeric fields into the controls. On OK it
' validates the input and writes everything back. Callers set EditedTool, then open the window
' through one of three entry methods, which decide which fields are visible and whether the code
' can be changed. Afterwards they read Confirmed to learn whether the record was updated.
Imports VStudioClass
Imports System.Windows
Imports System.Windows.Controls

Public Class frmToolAccessories

    ''' <summary>
    ''' Becomes True only after OK has written every field back; Cancel sets it False.
    ''' </summary>
    Dim _Confirmed As Boolean
    Public Property Confirmed() As Boolean
        Get
            Return _Confirmed
        End Get
        Set(ByVal value As Boolean)
            _Confirmed = value
        End Set
    End Property
    Dim _EditedTool As ToolAccessories
    Public Property EditedTool() As ToolAccessories
        Get
            Return _EditedTool
        End Get
        Set(ByVal value As ToolAccessories)
            _EditedTool = value
        End Set
    End Property
    ''' <summary>
    ''' Set only by ApriPerNew; it turns on the duplicate-code and leading-zero checks in
    ''' cmdOK_Click.
    ''' </summary>
    Dim Nuovo As Boolean
    Private Sub frmToolAccessories_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
        txtCode.Text = EditedTool.Code
        txtDescription.Text = EditedTool.Description
        ' Splitting yields empty pieces for an empty string or for doubled or trailing separators,
        ' e.g. "A;;B;" gives "A", "", "B", "", and the test below keeps only A and B.
        Dim v() As String = EditedTool.ToolCodes.Split(CChar(";"))
        For Each Str As String In v
            If Str <> "" Then
                Dim itm As New ListBoxItem
                itm.Content = Str
                lstToolCodes.Items.Add(itm)
            End If
        Next
        lstToolCodes.SelectedIndex = 0


        updLenght.Text = EditedTool.Lenght
        updOffsetT.Text = EditedTool.Offset
        updOffsetL.Text = EditedTool.OffsetL
        updRadius.Text = EditedTool.Radius
        updOffsetRadius.Text = EditedTool.RadiusOffset

    End Sub

    ''' <summary>
    ''' Edit mode hides the five numeric rows, locks the code and shrinks the window. The hidden
    ''' boxes still hold the values loaded from EditedTool, so OK validates them and writes them
    ''' back as they were.
    ''' </summary>
    Public Sub ApriPerEdit()
        'mostra solo code e description
        updLenght.Visibility = Windows.Visibility.Collapsed
        lblLenght.Visibility = Windows.Visibility.Collapsed
        updOffsetL.Visibility = Windows.Visibility.Collapsed
        lblOffsetL.Visibility = Windows.Visibility.Collapsed
        updOffsetT.Visibility = Windows.Visibility.Collapsed
        lblOffsetT.Visibility = Windows.Visibility.Collapsed
        updRadius.Visibility = Windows.Visibility.Collapsed
        lblRadius.Visibility = Windows.Visibility.Collapsed
        updOffsetRadius.Visibility = Windows.Visibility.Collapsed
        lblOffsetRadius.Visibility = Windows.Visibility.Collapsed
        txtCode.IsReadOnly = True
        Me.Height = 350
        ShowDialog()
    End Sub

    ''' <summary>
    ''' Advanced mode shows every field but keeps the code fixed.
    ''' </summary>
    Public Sub ApriPerAdvanced()
        txtCode.IsReadOnly = True
        ShowDialog()
    End Sub
    ''' <summary>
    ''' Nuovo must be set before ShowDialog, because Loaded and the OK handler both run inside that
    ''' modal call.
    ''' </summary>
    Public Sub ApriPerNew()
        updLenght.Visibility = Windows.Visibility.Collapsed
        lblLenght.Visibility = Windows.Visibility.Collapsed
        updOffsetL.Visibility = Windows.Visibility.Collapsed
        lblOffsetL.Visibility = Windows.Visibility.Collapsed
        updOffsetT.Visibility = Windows.Visibility.Collapsed
        lblOffsetT.Visibility = Windows.Visibility.Collapsed
        updRadius.Visibility = Windows.Visibility.Collapsed
        lblRadius.Visibility = Windows.Visibility.Collapsed
        updOffsetRadius.Visibility = Windows.Visibility.Collapsed
        lblOffsetRadius.Visibility = Windows.Visibility.Collapsed
        Me.Height = 350
        Nuovo = True
        ShowDialog()
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdCancel.Click
        Confirmed = False
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdOK.Click
        If Nuovo Then
            Dim IsDup As Boolean
            For Each PiccoloTA As VStudioClass.ToolAccessories In lstToolAccessories
                ' The typed code is normalised the same way it will be stored (upper case,
                ' trimmed, "-" to "."), so "ab-1 " matches an existing "AB.1". The stored side is
                ' only upper-cased.
                If PiccoloTA.Code.ToUpper = txtCode.Text.ToUpper.Trim.Replace("-", ".") Then
                    IsDup = True
                    Exit For
                End If
            Next
            If IsDup Then
                MsgBox(mLingua(39, "*Duplicated Code"))
                Exit Sub
            End If
            If txtCode.Text.StartsWith("0") Then
                MsgBox(mLingua(40, "*Code can't start with 0"))
                Exit Sub
            End If
        End If
        ' All checks run before any assignment, so a blank code, an empty code list or any
        ' non-numeric field rejects the save and leaves EditedTool unchanged.
        If txtCode.Text.ToUpper.Trim = "" Or _
            lstToolCodes.Items.Count = 0 Or _
            Not IsNumeric(updLenght.Text) Or _
            Not IsNumeric(updOffsetL.Text) Or _
            Not IsNumeric(updOffsetT.Text) Or _
            Not IsNumeric(updRadius.Text) Or _
            Not IsNumeric(updOffsetRadius.Text) Then
            MsgBox(mLingua(41, "*Invalid values"))
            Exit Sub
        End If
        EditedTool.Code = txtCode.Text.ToUpper.Trim.Replace("-", ".")
        EditedTool.Description = txtDescription.Text
        ' Rebuilds the list with ";" only between items, e.g. A, B, C gives "A;B;C", which the
        ' Split in the Loaded handler reads back.
        EditedTool.ToolCodes = ""
        For i = 0 To lstToolCodes.Items.Count - 1
            If i <> 0 Then EditedTool.ToolCodes += ";"
            EditedTool.ToolCodes &= (lstToolCodes.Items(i).content)
        Next
        EditedTool.Lenght = updLenght.Text
        EditedTool.Offset = updOffsetT.Text
        EditedTool.OffsetL = updOffsetL.Text
        EditedTool.Radius = updRadius.Text
        EditedTool.RadiusOffset = updOffsetRadius.Text
        Confirmed = True
        Me.Close()
    End Sub

    Private Sub cmdDel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdDel.Click
        lstToolCodes.Items.Remove(lstToolCodes.SelectedItem)

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdAdd.Click
        ' An empty OldTool is passed in, and an empty ChosenCode afterwards means no code was
        ' picked.
        Dim s As New SceltaTool
        s.OldTool = ""
        s.ShowDialog()
        If s.ChosenCode <> "" Then
            Dim ListItem As New ListBoxItem
            ListItem.Content = s.ChosenCode
            Dim IsDup As Boolean
            ' The comparison is exact and case-sensitive, so this button never lists the same code
            ' twice.
            For Each itm As ListBoxItem In lstToolCodes.Items
                If itm.Content = ListItem.Content Then
                    IsDup = True
                    Exit For
                End If
            Next
            If Not IsDup Then lstToolCodes.Items.Add(ListItem)
        End If
    End Sub
End Class
