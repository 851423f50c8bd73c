' Shows a dialog where the user picks a tool from settings\tools.xml and, optionally, one of its
' accessories from settings\ToolAccessories.xml. Only enabled tools are listed, and only those
' fitting TipoDiTaglio and, when SceltaPerTestaEsterna is set, able to cut externally. The caller
' sets TipoDiTaglio, SceltaPerTestaEsterna, AllowNoAccessoriesSelect and OldTool before showing
' the window. It then reads ChosenCode as "tool", "tool-bit" or "tool-accessory", together with
' Description. Cancel leaves ChosenCode unset. Option Compare Text makes the = comparisons of tool
' codes case-insensitive, while the String methods StartsWith and Contains stay case-sensitive.
Option Compare Text

Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports VStudioClass


Public Class SceltaToolDet
    Public ChosenCode As String
    Public TipoDiTaglio As String = ""
    Public Description As String
    Public SceltaPerTestaEsterna As Boolean = False
    Public Property AllowNoAccessoriesSelect As Boolean = True
    ''' <summary>
    ''' Code of the current choice, in the same form as ChosenCode. It is used to preselect the tool
    ''' and accessory and must not be Nothing, since StartsWith and Contains are called on it.
    ''' </summary>
    Public OldTool As String
    Dim ListaTools As New List(Of Tools)

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            If System.Diagnostics.Debugger.IsAttached Then
                ' Under the debugger, settings are read from VirtualApplicationPath, three folders
                ' above the executable's folder.
                VariabiliGlobali.PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                VariabiliGlobali.PathSettings += "\VirtualApplicationPath"
            Else
                VariabiliGlobali.PathSettings = My.Application.Info.DirectoryPath
            End If


            ListaTools = Tools.LoadToolsFromFile(VariabiliGlobali.PathSettings & "\settings\tools.xml", False)
            For Each tl In ListaTools
                ' A blank TipoDiTaglio accepts every tool. Disabled tools are never listed.
                If (TipoDiTaglio = "" OrElse VStudioClass.Utility.CanCut(tl, TipoDiTaglio)) And
                    (SceltaPerTestaEsterna = False Or tl.CanCutExternal) And
                    tl.Enabled = True Then

                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal
                    ' The tool code is kept in the row's Tag. Every later handler reads the choice
                    ' from there, and the TextBlock text is used only for Description.
                    sp.Tag = tl.ToolCode
                    Dim th As New Image
                    th.Width = 16
                    th.Height = 16
                    th.Source = New BitmapImage(New Uri("/Images/" & tl.Icon & ".ico", UriKind.Relative))
                    sp.Children.Add(th)
                    Dim ltool As New TextBlock
                    ltool.Text = "    " & tl.ToolCode & " - " & tl.ToolDescription
                    ltool.Foreground = New SolidColorBrush(Colors.Gainsboro)
                    sp.Children.Add(ltool)
                    lstTool.Items.Add(sp)

                    ' Padding with a space makes the first test an exact code match. OldTool "T5"
                    ' selects tool T5, while "T5 " does not start with "T50 ", so T50 is not
                    ' selected. The second test covers forms like "T5-A12".
                    If (OldTool & " ").StartsWith(tl.ToolCode & " ") OrElse OldTool.StartsWith(tl.ToolCode & "-") Then
                        ' Selecting here raises lstTool_SelectionChanged during load, which fills
                        ' lstDet. That is why lstDet is cleared again below. OldTool may carry an
                        ' appended bit or accessory code after "-", so only its leading code is
                        ' matched.
                        lstTool.SelectedItem = sp
                    End If
                End If
            Next
            If lstTool.Items.Count = 0 Then
                MsgBox(Lingua.MLingua(24, "No tool available for this type of cut"))
                Me.Close()
                Exit Sub
            End If
            Dim acc As List(Of ToolAccessories)
            Dim codice As String
            ' With no previous tool matched, the first listed tool is selected, which again fills
            ' lstDet through the selection handler.
            If lstTool.SelectedIndex = -1 Then
                lstTool.SelectedIndex = 0
            End If
            If lstTool.SelectedIndex >= 0 Then
                acc = ToolAccessories.LoadFromFile(VariabiliGlobali.PathSettings & "\settings\ToolAccessories.xml", lstTool.Items(lstTool.SelectedIndex).tag)
                codice = lstTool.Items(lstTool.SelectedIndex).tag
            Else
                acc = ToolAccessories.LoadFromFile(VariabiliGlobali.PathSettings & "\settings\ToolAccessories.xml", lstTool.Items(0).tag)
                codice = lstTool.Items(0).tag
            End If
            lstDet.Items.Clear()
            Dim tx = ListaTools.Find(Function(p) p.ToolCode = codice)

            ' A tool with a real BitCode (not "-----" and not blank) never shows accessories; its
            ' bit is appended to ChosenCode instead.
            If tx.BitCode <> "-----" And tx.BitCode.Trim <> "" Then
                Exit Sub
            End If

            lstDet.SelectedIndex = -1
            For Each xx In acc
                Dim indice As New TextBlock
                indice.Tag = xx.Code
                indice.Text = xx.Code & "   :   " & xx.Description
                indice.Foreground = New SolidColorBrush(Colors.Gainsboro)
                lstDet.Items.Add(indice)
                ' An accessory is preselected only if OldTool contains both "-" plus its code and
                ' the selected tool's code.
                If OldTool.Contains("-" & xx.Code) And OldTool.Contains(lstTool.SelectedItem.tag) Then
                    lstDet.SelectedItem = indice
                End If
            Next
            ' When an accessory is required, the first one is forced and the button that clears
            ' the choice is hidden.
            If Not (AllowNoAccessoriesSelect) Then
                If lstDet.SelectedIndex = -1 Then
                    lstDet.SelectedIndex = 0
                End If
                cmdDelAcc.Visibility = Visibility.Hidden
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the accessory list for the newly selected tool. The tool code is shown in lbltc
    ''' even when the tool has a bit and no accessories.
    ''' </summary>
    Private Sub lstTool_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstTool.SelectionChanged
        lstDet.Items.Clear()

        Dim tx = ListaTools.Find(Function(p) p.ToolCode = lstTool.SelectedItem.tag)

        lbltc.Text = lstTool.SelectedItem.tag
        If tx.BitCode <> "-----" And tx.BitCode.Trim <> "" Then
            Exit Sub
        End If

        Dim acc As List(Of ToolAccessories)
        acc = ToolAccessories.LoadFromFile(VariabiliGlobali.PathSettings & "\settings\ToolAccessories.xml", lstTool.SelectedItem.tag)
        lstDet.SelectedIndex = -1
        For Each xx In acc
            Dim indice As New TextBlock
            indice.Tag = xx.Code
            indice.Text = xx.Code & "   :   " & xx.Description
            indice.Foreground = New SolidColorBrush(Colors.Gainsboro)
            lstDet.Items.Add(indice)
            If OldTool.Contains("-" & xx.Code) And OldTool.Contains(lstTool.SelectedItem.tag) Then
                lstDet.SelectedItem = indice
            End If
        Next
        If Not (AllowNoAccessoriesSelect) Then
            If (lstDet.SelectedIndex = -1) Then lstDet.SelectedIndex = 0
        End If
        lbltc.Text = lstTool.SelectedItem.tag
    End Sub

    ''' <summary>
    ''' Double-clicking a tool confirms it only when choosing no accessory is allowed. Otherwise the
    ''' user must pick an accessory.
    ''' </summary>
    Private Sub lstTool_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lstTool.MouseDoubleClick

        If AllowNoAccessoriesSelect Then
            ChosenCode = lstTool.SelectedItem.tag
            Dim tx = ListaTools.Find(Function(p) p.ToolCode = lstTool.SelectedItem.tag)

            If tx.BitCode <> "-----" And tx.BitCode.Trim <> "" Then ChosenCode = ChosenCode & "-" & tx.BitCode

            ' Description is the tool row's full text, including leading spaces and the code, such
            ' as "    T5 - Router".
            Description = lstTool.SelectedItem.children(1).text
            Me.Close()
        End If



    End Sub

    Private Sub lstDet_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lstDet.MouseDoubleClick
        If lstDet.Items.Count > 0 AndAlso lstDet.SelectedIndex <> -1 Then
            ' For tool T5 and accessory A12 this gives "T5-A12".
            ChosenCode = lstTool.SelectedItem.tag & "-" & lstDet.SelectedItem.tag
            ' Keeps the text after the first colon, e.g. "A12   :   Clamp" gives "Clamp".
            Description = lstDet.SelectedItem.text.ToString.Split(New Char() {":"c}, 2)(1).Trim
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' With no accessory selected, this behaves like the tool double-click, but without the
    ''' AllowNoAccessoriesSelect check; otherwise it behaves like the accessory double-click.
    ''' </summary>
    Private Sub cmdOkDefOp_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOkDefOp.Click
        If lstDet.Items.Count = 0 Or lstDet.SelectedIndex = -1 Then
            ChosenCode = lstTool.SelectedItem.tag
            Dim tx = ListaTools.Find(Function(p) p.ToolCode = lstTool.SelectedItem.tag)

            If tx.BitCode <> "-----" And tx.BitCode.Trim <> "" Then ChosenCode = ChosenCode & "-" & tx.BitCode


            Description = lstTool.SelectedItem.children(1).text
            Me.Close()
        Else
            ChosenCode = lstTool.SelectedItem.tag & "-" & lstDet.SelectedItem.tag
            Description = lstDet.SelectedItem.text.ToString.Split(New Char() {":"c}, 2)(1).Trim
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Closes without setting ChosenCode, so the caller sees the value it had before.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub lstDet_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstDet.SelectionChanged
        ' SelectedItem is Nothing after the list is cleared or deselected. The late-bound Tag
        ' access then throws, and the label is blanked.
        Try
            lblAcc.Text = lstDet.SelectedItem.tag
        Catch ex As Exception
            lblAcc.Text = ""
        End Try
    End Sub



    ''' <summary>
    ''' Dropping the accessory selection makes OK return the tool code alone.
    ''' </summary>
    Private Sub cmdDelAcc_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdDelAcc.Click
        lstDet.SelectedIndex = -1
    End Sub
End Class
