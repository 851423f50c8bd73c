Imports System.Windows

Partial Public Class AboutForm
    Inherits Window

    ''' <summary>
    ''' Label1 and the other XAML elements exist only after InitializeComponent.
    ''' </summary>
    Public Sub New()
        ' Chiamata richiesta dalla finestra di progettazione.
        InitializeComponent()


        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().

    End Sub

End Class
