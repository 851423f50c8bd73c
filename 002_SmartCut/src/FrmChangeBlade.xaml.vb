' Lets the operator pick a tool from the list loaded from settings\tools.xml and moves the machine
' to the blade-change position for it. Window_Loaded loads the tools and builds the list, and each
' row carries its tool code in its Tag. The double-click and OK handlers read that Tag into
' ChosenCode before positioning, and the window stays open. Cancel clears ChosenCode and closes.
' Every close passes through the Closing handler, which may send a machine command.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports VStudioWDLL

Public Class FrmChangeBlade

    Public listaToolGiaUsati As New List(Of VStudioClass.CuttingParameter)
    ''' <summary>
    ''' Holds the Tag of the selected row after OK or a double-click, and is empty after Cancel.
    ''' </summary>
    Public ChosenCode As String
    Public ChosenIcon As String

    Private ListaTools As New List(Of VStudioClass.Tools)

    ''' <summary>
    ''' Runs on every close path, including Cancel. The command is sent only when
    ''' CorrenteCambioUtensile is not -1, and it carries the current CorrenteMotori value.
    ''' </summary>
    Private Sub FrmChangeBlade_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If LavorazioneShared.Machine.CorrenteCambioUtensile <> -1 Then
            LavorazioneShared.OutCommand("@12 " + LavorazioneShared.CorrenteMotori.ToString, False)
        End If
    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The language file is generated before the language is applied to the window.
        Lingua.GeneraFileLingua(Me, Me.Title)
        Lingua.ImpostaLingua(Me, Me.Title)


        Try
            ' If loading throws, ListaTools keeps its empty initial list, UpdateList is skipped,
            ' and the list stays empty.
            ListaTools = VStudioClass.Tools.LoadToolsFromFile(LavorazioneShared.PathSettings + "\settings\tools.xml", True)
            UpdateList()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub UpdateList()
        ' Clearing first keeps repeated calls from duplicating rows.
        lstTool.Items.Clear()

        For Each TL As VStudioClass.Tools In ListaTools
            Dim MyStackPanel As New StackPanel
            MyStackPanel.Orientation = System.Windows.Controls.Orientation.Horizontal
            ' The handlers read this Tag back as the chosen tool code.
            MyStackPanel.Tag = TL.ToolCode
            Dim image As New Image()
            image.Width = 16
            image.Height = 16
            Dim BitmapIcons As New Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" + TL.Icon + ".ico", UriKind.Relative))
            image.Source = BitmapIcons
            MyStackPanel.Children.Add(image)
            Dim textblock As New TextBlock
            textblock.Text = "    " & TL.ToolCode & " - " & TL.ToolDescription
            textblock.Foreground = New System.Windows.Media.SolidColorBrush(Windows.Media.Colors.Gainsboro)
            MyStackPanel.Children.Add(textblock)
            lstTool.Items.Add(MyStackPanel)
        Next
        ' After the Clear the index is -1, so the first row is preselected and OK works without a
        ' click.
        If lstTool.SelectedIndex = -1 Then lstTool.SelectedIndex = 0
    End Sub

    Private Sub lstTool_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles lstTool.MouseDoubleClick
        If lstTool.SelectedItem Is Nothing Then Exit Sub
        ChosenCode = lstTool.SelectedItem.tag
        ' An empty tool code skips positioning.
        If ChosenCode <> "" Then
            LavorazioneShared.PosizionaPerCambioLama(ChosenCode)
        End If

    End Sub
    ''' <summary>
    ''' Does the same as the double-click and does not close the window.
    ''' </summary>
    Private Sub cmdOkDefOp_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOkDefOp.Click
        If lstTool.SelectedItem Is Nothing Then Exit Sub
        ChosenCode = lstTool.SelectedItem.tag
        If ChosenCode <> "" Then
            LavorazioneShared.PosizionaPerCambioLama(ChosenCode)
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        ' Sets the speed for this speed and segment kind to 3000 before the Y move to 200 uses it.
        LavorazioneShared.SetVelocità(VStudioClass.EnumClass.Velocità.Linerazione, VStudioClass.EnumClass.TipoTratto.Runout, 3000)
        LavorazioneShared.G0Y(200)
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ChosenCode = ""
        Me.Close()
    End Sub

End Class
