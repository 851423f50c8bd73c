Imports System.IO
Partial Public Class Version

    ''' <summary>
    ''' The address is handed to Process.Start, which under .NET Framework opens it through the
    ''' shell, so the default handler for it runs; the window then closes.
    ''' </summary>
    Private Sub Label2_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Label2.MouseLeftButtonDown
        Dim p As New Process
        p.StartInfo = New ProcessStartInfo("www.upgradesupport.example/UpgradeSetup/UpgradeSetup.zip")
        p.Start()
        Me.Close()
    End Sub

    ''' <summary>
    ''' The order is read, then append, then delete. If reading version.txt fails, nothing is
    ''' appended or deleted. Errors are swallowed, and the window closes either way.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button2.Click

        Try
            Dim Versione As String = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\version.txt")
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\_VersionIgnored.txt", Versione & vbCrLf)
            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\version.txt")
        Catch ex As Exception

        End Try

        Me.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        ' The file is deleted without being recorded in _VersionIgnored.txt. File.Delete does not
        ' throw when the file is already absent.
        System.IO.File.Delete(My.Application.Info.DirectoryPath & "\version.txt")
        Me.Close()
    End Sub
End Class
