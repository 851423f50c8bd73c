''' <summary>
''' Start of WelraDor.exe: StartupUri in Application.xaml opens MainWindow (forms/settings.xaml).
''' </summary>
Class Application
End Class
