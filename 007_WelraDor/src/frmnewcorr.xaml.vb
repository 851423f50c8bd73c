' Lets the user pick a tool code, cut type and side for a new correction. On load, the tool combo
' gets a dashed placeholder row followed by one icon-and-text row for each enabled tool. OK copies
' the three choices into public fields and closes the window only when none of them is a
' placeholder. Callers check Canceled, which stays True unless OK succeeds, before using the
' chosen values.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class frmNewCorr

    ''' <summary>
    ''' Starts True so that closing the window any way other than a valid OK reports cancellation.
    ''' </summary>
    Public Canceled As Boolean = True
    Public ChosenToolCode As String
    Public ChosenCutType As String
    Public ChosenSide As String
    

    
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Canceled = True
        Me.Close()
    End Sub

    Private Sub frmCorrezione_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
        Dim sp2 As New StackPanel
        sp2.Orientation = Orientation.Horizontal
        Dim imgstk As New Image
        imgstk.Width = 18
        imgstk.Height = 18
        imgstk.Source = Nothing
        imgstk.Margin = New Thickness(1, 1, 1, 1)

        Dim tk As New TextBlock
        tk.Foreground = New SolidColorBrush(Colors.White)
        tk.Text = "-------------------"
        tk.Margin = New Thickness(4, 0, 0, 0)

        sp2.Children.Add(imgstk)
        sp2.Children.Add(tk)
        cboToolCode.Items.Add(sp2)
        For Each tl In ParametriMacchina.listaTools

            If tl.Enabled Then
                Dim sp As New StackPanel
                sp.Orientation = Orientation.Horizontal
                sp.HorizontalAlignment = HorizontalAlignment.Left
                Dim img As New Image
                img.Width = 18
                img.Height = 18
                img.Source = New BitmapImage(New Uri("/Images/" & tl.Icon & ".ico", UriKind.Relative))
                img.Margin = New Thickness(1, 1, 1, 1)

                Dim txt As New TextBlock
                txt.Foreground = New SolidColorBrush(Colors.White)
                txt.Text = tl.ToolCode
                txt.Margin = New Thickness(4, 0, 0, 0)

                sp.Children.Add(img)
                sp.Children.Add(txt)
                cboToolCode.Items.Add(sp)
            End If

        Next

        ' Selects the placeholder row, so no tool is chosen by default.
        cboToolCode.SelectedIndex = 0

    End Sub


    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click

        ' Reads the text from the second child of the selected row's StackPanel, which holds the
        ' tool code; child 0 is the icon.
        ChosenToolCode = DirectCast(DirectCast(cboToolCode.SelectedItem, StackPanel).Children(1), TextBlock).Text
        ChosenCutType = cboCutType.Text
        ChosenSide = cboSide.Text

        ' Any value still containing dashes is an unselected placeholder, so the dialog stays open
        ' without any message.
        If ChosenCutType.Contains("-----") Or ChosenSide.Contains("-----") Or ChosenToolCode.Contains("-----") Then
            'Null
        Else
            Canceled = False
            Me.Close()
        End If


    End Sub

End Class
