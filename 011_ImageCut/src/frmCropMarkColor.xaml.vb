' Shows a color swatch in a modal dialog and, on confirmation, appends that color to
' CropMarkColor.ini; open blocks until a button closes the window, so callers read addedd after it
' returns.
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Threading
Public Class frmCropMarkColor
    Dim color As String
    Public addedd As Boolean
    Public Sub open(colore As String)

        Rectangle1.Fill = New SolidColorBrush(VStudioWDLL.FunzioniESub.Hex2RGB(colore))
        color = colore
        lblColor.Content = "(" & colore.Replace("#", "") & ")"
        Me.ShowDialog()

    End Sub

    Private Sub cmdYes_Click(sender As Object, e As RoutedEventArgs) Handles cmdYes.Click
        ' Duplicates are not checked, so confirming the same color twice writes it twice.
        IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\CropMarkColor.ini", color & vbNewLine)
        addedd = True
        Me.Close()
    End Sub

    Private Sub cmdNo_Click(sender As Object, e As RoutedEventArgs) Handles cmdNo.Click
        addedd = False
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
    End Sub
End Class
