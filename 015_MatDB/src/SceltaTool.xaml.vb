' Lets the user pick one tool from the tools listed in settings\tools.xml, hiding any tool whose
' code equals the Key of an entry in listaToolGiaUsati. The caller fills listaToolGiaUsati before
' the window loads, then reads ChosenCode and ChosenIcon after it closes; both stay unset if the
' window closes without a confirmed choice. On load the settings folder is chosen and ListaTools
' is filled, then UpdateList builds one row per remaining tool. Each row is tagged with its tool
' code, so double-click and OK can map the selected row back to its tool and icon.
Imports System.Windows
Imports VStudioClass
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.IO

''' <summary>
''' Logica di interazione per SceltaTool.xaml
''' </summary>
Partial Public Class SceltaTool
    ''' <summary>
    ''' Read only once, by UpdateList during Loaded, so it must be filled before the window is
    ''' shown.
    ''' </summary>
    Public listaToolGiaUsati As New List(Of CuttingParameter)
    Public ChosenCode As String
    Public ChosenIcon As String
    Private PathSettings As String
    Private ListaTools As New List(Of Tools)

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)

        Try
            ' When running under the debugger, settings come from a VirtualApplicationPath folder
            ' three levels above the executable's folder; otherwise they come from the
            ' executable's folder itself.
            If System.Diagnostics.Debugger.IsAttached Then
                PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                PathSettings += "\VirtualApplicationPath"
            Else
                PathSettings = My.Application.Info.DirectoryPath
            End If

            ListaTools = Tools.LoadToolsFromFile(PathSettings + "\settings\tools.xml", True)

            UpdateList()
        Catch ex As Exception
            MsgBox(ex.Message)
            Me.Close()
            Return
        End Try


    End Sub

    Private Sub UpdateList()
        lstTool.Items.Clear()
        For Each utensile As Tools In ListaTools
            Dim aggiungi As Boolean = True
            ' A tool already in listaToolGiaUsati gets no row and so cannot be chosen twice.
            If giaAggiunto(utensile.ToolCode) Then aggiungi = False
            If aggiungi Then
                Dim spt As New StackPanel()
                spt.Orientation = Orientation.Horizontal
                spt.Tag = utensile.ToolCode

                Dim img As New Image()
                img.Width = 16
                img.Height = 16
                ' The icon is a relative resource URI built from the tool's Icon name; for
                ' example, Icon "drill" gives "/immagini/drill.ico".
                img.Source = New BitmapImage(New Uri("/immagini/" & utensile.Icon & ".ico", UriKind.Relative))

                spt.Children.Add(img)

                Dim txt As New TextBlock()
                txt.Text = "    " + utensile.ToolCode + " - " + utensile.ToolDescription
                txt.Foreground = New SolidColorBrush(Colors.Gainsboro)
                spt.Children.Add(txt)

                lstTool.Items.Add(spt)
            End If

        Next
        ' Preselects the first row so OK works without a prior click.
        If lstTool.SelectedIndex = -1 Then lstTool.SelectedIndex = 0
    End Sub

    Private Function giaAggiunto(toolCode As String) As Boolean
        For Each cp As CuttingParameter In listaToolGiaUsati
            If cp.Key = toolCode Then Return True
        Next
        Return False
    End Function

    Private Sub lstTool_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles lstTool.MouseDoubleClick
        If lstTool.SelectedItem Is Nothing Then Return
        ' Tag is Object, so it is compared late-bound with ToolCode; if several tools share a
        ' code, the last match sets ChosenIcon.
        ChosenCode = lstTool.SelectedItem.tag
        For Each utensile As Tools In ListaTools
            If utensile.ToolCode = lstTool.SelectedItem.tag Then
                ChosenIcon = utensile.Icon
            End If
        Next
        Me.Close()

    End Sub

    ''' <summary>
    ''' Same selection logic as the double-click handler.
    ''' </summary>
    Private Sub cmdOkDefOp_Click(sender As Object, e As RoutedEventArgs) Handles cmdOkDefOp.Click
        If lstTool.SelectedItem Is Nothing Then Return
        ChosenCode = lstTool.SelectedItem.tag
        For Each utensile As Tools In ListaTools
            If utensile.ToolCode = lstTool.SelectedItem.tag Then
                ChosenIcon = utensile.Icon
            End If
        Next
        Me.Close()
    End Sub
End Class
