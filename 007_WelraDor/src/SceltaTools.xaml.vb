Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Media
Imports VStudioClass
Imports System.IO

Partial Public Class SceltaTool
    ''' <summary>
    ''' Callers set TipoDiTaglio (a numeric string, or empty for no filter) and OldTool before
    ''' showing the window. After it closes, ChosenCode holds the chosen row's tag and Description
    ''' its text. Both stay Nothing if the window closes without a choice.
    ''' </summary>
    Public ChosenCode, TipoDiTaglio, Description, OldTool As String
    Dim ListaTools As New List(Of VStudioClass.Tools)
    Dim listaDetTools As New List(Of VStudioClass.ToolsDetail)


    ''' <summary>
    ''' Builds one row for each enabled tool read from tools.xml. When a cut type is given, only
    ''' tools that CanCut accepts are listed. The row whose code equals OldTool is preselected;
    ''' otherwise the first row is.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)

        Try

            If Debugger.IsAttached Then
                ' Under the debugger, settings are read from VirtualApplicationPath, three folders
                ' above the executable's folder, instead of the executable's own folder.
                PathSettings = Directory.GetParent(Directory.GetParent(Directory.GetParent(My.Application.Info.DirectoryPath).FullName).FullName).FullName
                PathSettings += "\VirtualApplicationPath"
            Else
                PathSettings = My.Application.Info.DirectoryPath
            End If
            ListaTools = Tools.LoadToolsFromFile(PathSettings + "\settings\tools.xml", True)
            For Each Tool In ListaTools
                If TipoDiTaglio <> "" Then
                    ' CInt throws if TipoDiTaglio is not numeric; the Catch below then shows the
                    ' message and closes the window with no choice made.
                    If (VStudioClass.Utility.CanCut(Tool, CInt(TipoDiTaglio))) = True And Tool.Enabled Then
                        Dim stkTool As New StackPanel
                        stkTool.Orientation = Orientation.Horizontal
                        ' The Tag carries the code later returned as ChosenCode. The TextBlock
                        ' added as child index 1 supplies Description.
                        stkTool.Tag = Tool.ToolCode
                        Dim imgTool As New Image
                        imgTool.Width = 16
                        imgTool.Height = 16
                        imgTool.Source = New BitmapImage(New Uri("/images/" + Tool.Icon + ".ico", UriKind.Relative))
                        stkTool.Children.Add(imgTool)
                        Dim txtTool As New TextBlock
                        txtTool.Text = "    " + Tool.ToolCode + " - " + Tool.ToolDescription
                        txtTool.Foreground = New SolidColorBrush(Colors.Gainsboro)
                        stkTool.Children.Add(txtTool)
                        lstTool.Items.Add(stkTool)
                        ' If several listed tools share OldTool's code, the last one added ends up
                        ' selected.
                        If OldTool = Tool.ToolCode Then
                            lstTool.SelectedItem = stkTool

                        End If
                    End If


                Else
                    If Tool.Enabled Then
                        Dim stkTool As New StackPanel
                        stkTool.Orientation = Orientation.Horizontal
                        stkTool.Tag = Tool.ToolCode
                        Dim imgTool As New Image
                        imgTool.Width = 16
                        imgTool.Height = 16
                        imgTool.Source = New BitmapImage(New Uri("/images/" + Tool.Icon + ".ico", UriKind.Relative))
                        stkTool.Children.Add(imgTool)
                        Dim txtTool As New TextBlock
                        txtTool.Text = "    " + Tool.ToolCode + " - " + Tool.ToolDescription
                        txtTool.Foreground = New SolidColorBrush(Colors.Gainsboro)
                        stkTool.Children.Add(txtTool)
                        lstTool.Items.Add(stkTool)
                        If OldTool = Tool.ToolCode Then
                            lstTool.SelectedItem = stkTool

                        End If
                    End If

                End If
            Next
            ' Closing on an empty list leaves ChosenCode Nothing for the caller.
            If lstTool.Items.Count = 0 Then
                MsgBox(VStudioClass.Lingua.MLingua(24, "No tool available for this type of cut"))
                Me.Close()
            Else
                If lstTool.SelectedIndex = -1 Then lstTool.SelectedIndex = 0
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Me.Close()

        End Try

    End Sub


    ''' <summary>
    ''' Confirms the selection like the OK button, but only while listaDetTools is empty.
    ''' </summary>
    Private Sub lstTool_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lstTool.MouseDoubleClick
        If listaDetTools.Count = 0 Then
            ChosenCode = lstTool.SelectedItem.tag
            ' Description is the full row text, including the four leading spaces and the code
            ' prefix, for example "    T1 - Drill".
            Description = lstTool.SelectedItem.children(1).text
            Me.Close()
        End If

    End Sub

    Private Sub cmdOkDefOp_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOkDefOp.Click
        ' Late-bound access that throws if nothing is selected; Loaded selects a row whenever any
        ' row exists.
        ChosenCode = lstTool.SelectedItem.tag
        Description = lstTool.SelectedItem.children(1).text
        Me.Close()
    End Sub


End Class
