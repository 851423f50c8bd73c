' Copy of 016_Create/src/SceltaTool.xaml.vb (tool chooser) for ImageCut's cmdL1 and the box templates; ListaTools is public and a list the caller filled is kept.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Partial Public Class SceltaTool
    ''' <summary>
    ''' Only decides whether F1 opens the help page; the rest of the window works the same either
    ''' way.
    ''' </summary>
    Public SceltaToolMulti As Boolean = False
    ''' <summary>
    ''' The result the caller reads after the window closes: the tool code alone, "tool-accessory",
    ''' or "tool-BitCode" for a tool that has a bit code. After a normal load, Window_Loaded has
    ''' already set it to the preselected tool, and cmdCancel leaves that value in place.
    ''' </summary>
    Public ChosenCode As String
    ''' <summary>
    ''' Filters the list. "" shows every enabled tool, and "*" only those with a non-empty
    ''' TypesOfCut. Any other value is a ';'-separated list of cut type names, each turned into a
    ''' code by GeEnumtCode, and a tool is shown if CanCut accepts any of them.
    ''' </summary>
    Public TipoDiTaglio As String
    ''' <summary>
    ''' Set on confirm to either the whole tool line, leading spaces included (for example "    T1 -
    ''' description"), or the accessory description found after its colon.
    ''' </summary>
    Public Description As String

    ''' <summary>
    ''' When False, an accessory is always preselected, cmdDelAcc is hidden and a double-click on
    ''' the tool list does nothing, so the choice is made through the accessory list or OK.
    ''' </summary>
    Property AllowNoAccessoriesSelect As Boolean = True
    ''' <summary>
    ''' Each tool code is checked with String.Contains, so codes match as substrings: with "T10;T2",
    ''' tool T1 is shown as well.
    ''' </summary>
    Property ShowAlways As String = ""
    Public OldTool As String
  Public ListaTools As New List(Of VStudioClass.Tools)
  Dim listaDetTools As New List(Of VStudioClass.ToolsDetail)

  Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Lingua.GeneraFileLingua(Me, Me.Title)
        Lingua.ImpostaLingua(Me, Me.Title)
    Try
      ' Under the debugger, the settings folder is the VirtualApplicationPath subfolder of the
      ' directory three levels above the program folder; otherwise it is the program folder
      ' itself.
      If System.Diagnostics.Debugger.IsAttached Then
        PathSettings = IO.Directory.GetParent(IO.Directory.GetParent(IO.Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
        PathSettings += "\VirtualApplicationPath"
      Else
        PathSettings = My.Application.Info.DirectoryPath
      End If
            ' A list the caller filled (the box templates offer only some tools) is kept.
            If ListaTools.Count = 0 Then ListaTools = VStudioClass.Tools.LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)
      For Each tStr As VStudioClass.Tools In ListaTools
                If TipoDiTaglio <> "" And TipoDiTaglio <> "*" Then
                    Dim trovato As Boolean = False
                    ' One accepted cut type is enough to list the tool.
                    For Each s As String In Split(TipoDiTaglio, ";")
                        If VStudioClass.Utility.CanCut(tStr, FunzioniGeneriche.GeEnumtCode(s)) Then
                            trovato = True
                            Exit For
                        End If
                    Next

                    ' Disabled tools are never listed, even when ShowAlways names them.
                    If (trovato Or ShowAlways.Contains(tStr.ToolCode)) And tStr.Enabled Then

                        Dim sp As New StackPanel
                        sp.Orientation = Orientation.Horizontal
                        sp.Tag = tStr.ToolCode
                        Dim img As New Image
                        img.Width = 16
                        img.Height = 16
                        ' The icon is loaded from the relative URI /immagini/<Icon>.ico of the
                        ' application.
                        img.Source = New Media.Imaging.BitmapImage(New Uri("/immagini/" & tStr.Icon & ".ico", UriKind.Relative))
                        sp.Children.Add(img)
                        Dim tb As New TextBlock
                        ' Child 1 of this panel is the TextBlock that Description is read from
                        ' when the tool alone is confirmed.
                        tb.Text = "    " & tStr.ToolCode & " - " & tStr.ToolDescription
                        tb.Foreground = New Media.SolidColorBrush(Media.Colors.Gainsboro)
                        sp.Children.Add(tb)
                        lstTool.Items.Add(sp)
                        ' OldTool must be set before showing; if it is Nothing this throws and the
                        ' Catch reports it. The tool whose code starts OldTool, alone or before a space
                        ' or "-" (a tooltip "code desc" or "code-accessory"), becomes the selection.
                        If (OldTool & " ").StartsWith(tStr.ToolCode & " ") OrElse OldTool.StartsWith(tStr.ToolCode & "-") Then lstTool.SelectedItem = sp
                    End If
                ElseIf tStr.Enabled AndAlso (TipoDiTaglio = "" Or (TipoDiTaglio = "*" And tStr.TypesOfCut <> "") Or ShowAlways.Contains(tStr.ToolCode)) Then
                    Dim sp As New StackPanel
                    sp.Orientation = Orientation.Horizontal
                    sp.Tag = tStr.ToolCode
                    Dim img As New Image
                    img.Width = 16
                    img.Height = 16
                    img.Source = New Media.Imaging.BitmapImage(New Uri("/immagini/" & tStr.Icon & ".ico", UriKind.Relative))
                    sp.Children.Add(img)
                    Dim tb As New TextBlock
                    tb.Text = "    " & tStr.ToolCode & " - " & tStr.ToolDescription
                    tb.Foreground = New Media.SolidColorBrush(Media.Colors.Gainsboro)
                    sp.Children.Add(tb)
                    lstTool.Items.Add(sp)

                    If (OldTool & " ").StartsWith(tStr.ToolCode & " ") OrElse OldTool.StartsWith(tStr.ToolCode & "-") Then lstTool.SelectedItem = sp
                End If
      Next
      ' If no tool is left after filtering, message 82 is shown and the window closes before any
      ' selection is made.
      If lstTool.Items.Count = 0 Then
                MsgBox(Lingua.MLingua(82, "No tool available for this type of cut"))
                Close()
        Exit Sub
      End If
      ' If nothing matched OldTool, the first tool is selected.
      If lstTool.SelectedIndex = -1 Then lstTool.SelectedIndex = 0

      Dim ListaDetTool As List(Of VStudioClass.ToolAccessories)
      If lstTool.SelectedIndex >= 0 Then
                ListaDetTool = VStudioClass.ToolAccessories.LoadFromFile(PathSettings & "\settings\ToolAccessories.xml", lstTool.Items(lstTool.SelectedIndex).tag)
                ' Presets the result to the selected tool before the user does anything.
                ChosenCode = lstTool.Items(lstTool.SelectedIndex).tag
      Else
                ListaDetTool = VStudioClass.ToolAccessories.LoadFromFile(PathSettings & "\settings\ToolAccessories.xml", lstTool.Items(0).tag)
                ChosenCode = lstTool.Items(0).tag
      End If

      ' Setting SelectedItem and SelectedIndex above already raised lstTool_SelectionChanged,
      ' which fills lstDet; clearing it here keeps the accessories from being listed twice.
      lstDet.Items.Clear()
            ' A tool with a real bit code, neither "-----" nor blank, has no accessory list, and
            ' the method returns before AllowNoAccessoriesSelect is applied.
            If FunzioniGeneriche.GetToolByCode(ChosenCode).BitCode <> "-----" And FunzioniGeneriche.GetToolByCode(ChosenCode).BitCode.Trim <> "" Then
                Exit Sub
            End If
      lstDet.SelectedIndex = -1
      For Each d As VStudioClass.ToolAccessories In ListaDetTool
        Dim sp As New TextBlock
        sp.Tag = d.Code
        sp.Text = d.Code & "   :   " & d.Description
        sp.Foreground = New Media.SolidColorBrush(Media.Colors.Gainsboro)

                lstDet.Items.Add(sp)
                ' An accessory is preselected when OldTool contains both "-" followed by its code
                ' and the selected tool's code; for example, OldTool "T1-A3" selects accessory A3
                ' under tool T1.
                If OldTool.Contains("-" & d.Code) And OldTool.Contains(lstTool.SelectedItem.tag) Then
                    lstDet.SelectedItem = sp
                End If
            Next
            If AllowNoAccessoriesSelect = False Then
                If lstDet.SelectedIndex = -1 Then lstDet.SelectedIndex = 0
                cmdDelAcc.Visibility = Visibility.Hidden
            End If
        Catch ex As Exception

            MsgBox(ex.Message)
        End Try
  End Sub

    ''' <summary>
    ''' Rebuilds the accessory list and the tool code label for the newly selected tool, with the
    ''' same bit-code exit, preselection and forced choice as Window_Loaded.
    ''' </summary>
    Private Sub lstTool_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lstTool.SelectionChanged
        lstDet.Items.Clear()
        Dim ListaDetTool As List(Of VStudioClass.ToolAccessories)


        lbltc.Text = lstTool.SelectedItem.tag
        If FunzioniGeneriche.GetToolByCode(lstTool.SelectedItem.tag).BitCode <> "-----" And FunzioniGeneriche.GetToolByCode(lstTool.SelectedItem.tag).BitCode.Trim <> "" Then
            Exit Sub
        End If

        ListaDetTool = VStudioClass.ToolAccessories.LoadFromFile(PathSettings & "\settings\ToolAccessories.xml", lstTool.SelectedItem.tag)
        lstDet.SelectedIndex = -1

        For Each d As VStudioClass.ToolAccessories In ListaDetTool

            Dim sp As New TextBlock
            sp.Tag = d.Code
            sp.Text = d.Code & "   :   " & d.Description
            sp.Foreground = New Media.SolidColorBrush(Media.Colors.Gainsboro)


            lstDet.Items.Add(sp)
            If OldTool.Contains("-" & d.Code) And OldTool.Contains(lstTool.SelectedItem.tag) Then
                lstDet.SelectedItem = sp
            End If
        Next

        If AllowNoAccessoriesSelect = False Then
            If lstDet.SelectedIndex = -1 Then lstDet.SelectedIndex = 0
            cmdDelAcc.Visibility = Visibility.Hidden
        End If
        lbltc.Text = lstTool.SelectedItem.tag


    End Sub

    ''' <summary>
    ''' Confirms the tool alone and adds its bit code when it has one: tool T1 with BitCode "B6"
    ''' yields "T1-B6".
    ''' </summary>
    Private Sub lstTool_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstTool.MouseDoubleClick

        If AllowNoAccessoriesSelect Then
            ChosenCode = lstTool.SelectedItem.tag
            If FunzioniGeneriche.GetToolByCode(lstTool.SelectedItem.tag).BitCode <> "-----" And FunzioniGeneriche.GetToolByCode(lstTool.SelectedItem.tag).BitCode.Trim <> "" Then
                ChosenCode &= "-" & FunzioniGeneriche.GetToolByCode(lstTool.SelectedItem.tag).BitCode
            End If
            Description = lstTool.SelectedItem.children(1).text
            Close()
        End If
    End Sub

    Private Sub lstDet_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstDet.MouseDoubleClick
        If lstDet.Items.Count > 0 And lstDet.SelectedIndex <> -1 Then
            ChosenCode = lstTool.SelectedItem.tag & "-" & lstDet.SelectedItem.tag
            ' Splitting only at the first colon keeps any colon inside the description: "A3   :
            ' x: y" gives "x: y".
            Description = lstDet.SelectedItem.text.ToString.Split(New Char() {":"c}, 2)(1).Trim
            Close()
        End If
    End Sub

    ''' <summary>
    ''' With no accessory selected, OK confirms the tool as a double-click on it would, but without
    ''' the AllowNoAccessoriesSelect check; otherwise it confirms the tool together with the
    ''' accessory.
    ''' </summary>
    Private Sub cmdOkDefOp_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdOkDefOp.Click
        If lstDet.Items.Count = 0 Or lstDet.SelectedIndex = -1 Then
            ChosenCode = lstTool.SelectedItem.tag
            If FunzioniGeneriche.GetToolByCode(lstTool.SelectedItem.tag).BitCode <> "-----" And FunzioniGeneriche.GetToolByCode(lstTool.SelectedItem.tag).BitCode.Trim <> "" Then
                ChosenCode &= "-" & FunzioniGeneriche.GetToolByCode(lstTool.SelectedItem.tag).BitCode
            End If
            Description = lstTool.SelectedItem.children(1).text
            Close()
        Else
            ChosenCode = lstTool.SelectedItem.tag & "-" & lstDet.SelectedItem.tag
            Description = lstDet.SelectedItem.text.ToString.Split(New Char() {":"c}, 2)(1).Trim
            Close()
        End If
    End Sub

    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.F1 Then
            If SceltaToolMulti = True Then
                ' Opens the manual at the page mapped to help ID 27.
                Lingua.OpenHelp(27)
            End If

        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        ' Closes without touching ChosenCode or Description.
        Me.Close()
    End Sub

    Private Sub lstDet_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles lstDet.SelectionChanged
        Try
            ' With no accessory selected, SelectedItem is Nothing, so the late-bound tag access
            ' throws and the Catch clears the label.
            lblAcc.Text = lstDet.SelectedItem.tag
        Catch ex As Exception
            lblAcc.Text = ""
        End Try

    End Sub

    Private Sub cmdDelAcc_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelAcc.Click
        ' Clearing the accessory selection makes OK confirm the tool alone.
        lstDet.SelectedIndex = -1
    End Sub


End Class
