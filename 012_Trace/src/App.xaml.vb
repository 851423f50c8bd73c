''' <summary>
''' The first window comes from StartupUri in Application.xaml, so this class needs no startup code.
''' </summary>
Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

End Class
