' Window that shows the exception text accumulated in VariabiliGlobali.Exceptions. Its buttons
' clear that shared text or write it to a time-stamped file in the application folder.
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
''' <summary>
''' Interaction logic for FrmExceptions.xaml
''' </summary>
Partial Public Class frmExceptions
    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The text is read once here, so exceptions recorded while the window is open don't appear
    ''' until it is reopened.
    ''' </summary>
    Public Sub Open()
        txtExceptions.Text = VDriver.VariabiliGlobali.Exceptions
        Topmost = True
        Show()
    End Sub
    Private Sub cmdclose_Click(sender As Object, e As RoutedEventArgs) Handles cmdclose.Click
        Close()
    End Sub
    Private Sub cmdClear_Click(sender As Object, e As RoutedEventArgs) Handles cmdClear.Click
        ' Clears the shared store as well as the box, so a later Open also starts empty.
        VariabiliGlobali.Exceptions = ""
        txtExceptions.Text = ""
    End Sub

    Private Sub cmdSave_Click(sender As Object, e As RoutedEventArgs) Handles cmdSave.Click
        ' Slashes and colons are removed from the date and time because they can't appear in a
        ' Windows file name.
        IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\V-Driver_Exceptions_" & Now.ToShortDateString.Replace("/", "-") & "_" & Now.ToLongTimeString.Replace(":", "") & ".txt", VariabiliGlobali.Exceptions)
        MsgBox("File " & My.Application.Info.DirectoryPath & "\V-Driver_Exceptions_" & Now.ToShortDateString.Replace("/", "-") & "_" & Now.ToLongTimeString.Replace(":", "") & ".txt created.")
    End Sub
End Class
