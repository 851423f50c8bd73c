''' <summary>
''' Interaction logic for App.xaml
''' </summary>
Partial Public Class Application

End Class
