Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

    ''' <summary>
    ''' Set to True before LoadComponent runs, so any later call to InitializeComponent does nothing
    ''' and the XAML is loaded at most once per window.
    ''' </summary>
    Private _contentLoaded As Boolean

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If Not _contentLoaded Then
            _contentLoaded = True
            Dim resourceLocator As New System.Uri("/WelraDor;component/forms/settings.xaml", System.UriKind.Relative)
            System.Windows.Application.LoadComponent(Me, resourceLocator)
        End If
    End Sub
End Class
