Imports System.Windows.Controls
Imports VStudioWDLL

''' <summary>
''' Logica di interazione per frmAbout.xaml
''' </summary>
Partial Public Class frmAbout
    Public Sub New()
        ' Chiamata richiesta dalla finestra di progettazione
        InitializeComponent()
        ' Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent
    End Sub

    ''' <summary>
    ''' Nothing happens unless the machine is connected and Vkey reports Rent; the key request
    ''' window is modal.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        If LavorazioneShared.Machine.Connected Then
            Dim cifra As New Vkey
            If cifra.Rent Then
                Dim tmpfrm2 As New KeyRequestWindow
                tmpfrm2.ShowDialog()
            End If

        End If

    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The version comes from SmartCut.exe in the application folder, and GetVersionInfo throws
        ' if that file is missing.
        lblVersion.Content = "SmartCut V." + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\SmartCut.exe").FileVersion
    End Sub
End Class
