''' <summary>
''' Opens frmMatDB (StartupUri). A first argument is a material code: frmMatDB_Loaded opens the
''' editor on it and closes (002 and 011 start MatDB that way and wait for it to exit).
''' </summary>
Class Application
    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs)
        If e.Args.Length > 0 Then Costanti.ARGS = e.Args(0)
    End Sub
End Class
