Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
''' <summary>
''' Interaction logic for Info.xaml
''' </summary>
Public Partial Class Info
    Inherits System.Windows.Window
	
	   ''' <summary>
	   ''' Runs once when the window opens. Any exception stops all further filling and is shown in
	   ''' a message box, so labels not yet reached keep their XAML text "Label".
	   ''' </summary>
	   Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The version checks run before the licence is read, so an exception from the licence key
        ' still leaves every version label that was already found filled in.
        Try
            'Versioni moduli installati
            If File.Exists(My.Application.Info.DirectoryPath + "\Create.exe") Then
                ' The existence check spares GetVersionInfo a missing file, whose label then keeps
                ' its XAML text. If the file has no version resource, FileVersion is Nothing, and
                ' VB string concatenation with Nothing gives just "V ".
                lblVCreate.Content = "V " + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\Create.exe").FileVersion
            End If
            ' Every module uses the same pattern: an application directory path joined to a
            ' backslash and a file name, checked, then read again for its version.
            If File.Exists(My.Application.Info.DirectoryPath + "\SmartCut.exe") Then
                lblVSmartCut.Content = "V " + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\SmartCut.exe").FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath + "\EasyBox.exe") Then
                lblVEasyBox.Content = "V " + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\EasyBox.exe").FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath + "\ImageCut.exe") Then
                lblVImageCut.Content = "V " + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\ImageCut.exe").FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath + "\Diagnostic.exe") Then
                lblVDiagnostic.Content = "V " + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\Diagnostic.exe").FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath + "\MatDB.exe") Then
                lblVMatDB.Content = "V " + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\MatDB.exe").FileVersion
            End If
            ' This label is named for settings but takes its version from WelraDor.exe. Keep the
            ' label and the file together if either is renamed.
            If File.Exists(My.Application.Info.DirectoryPath + "\WelraDor.exe") Then
                lblVSetting.Content = "V " + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\WelraDor.exe").FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath + "\VDriver.exe") Then
                lblVVdriver.Content = "V " + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\VDriver.exe").FileVersion
            End If
            If File.Exists(My.Application.Info.DirectoryPath + "\Vstudio.exe") Then
                lblVVstudio.Content = "V " + System.Diagnostics.FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath + "\Vstudio.exe").FileVersion
            End If

            ' Vkey is built inside the Try, so if reading it throws, all licence labels keep
            ' "Label" and the module list stays empty.
            Dim lic As New VStudio.Vkey
            ' Only Nothing triggers the seven-zero placeholder; any other value, whatever its
            ' content, is shown as it stands.
            If Not lic.Matricola Is Nothing Then
                lblSerial.Content = lic.Matricola
            Else
                lblSerial.Content = "0000000"
            End If
            ' A missing licence type means Demo. A value other than 0, 1 or 2 matches no Case and
            ' leaves the label at "Label".
            If Not lic.TipoLicenza Is Nothing Then
                ' The first matching Case sets the text, and the three values are distinct, so at
                ' most one branch runs.
                Select Case lic.TipoLicenza
                    Case 0
                        lblTipoLic.Content = "Cut"
                    Case 1
                        lblTipoLic.Content = "Save Only"
                    Case 2
                        lblTipoLic.Content = "Internal Use"
                End Select
            Else
                lblTipoLic.Content = "Demo"
            End If
            ' With no module data the list stays empty. Each licence key maps to a display name
            ' that can differ from it, e.g. "SCONTORNO" shows as "IMAGE CUT". The order of these
            ' checks sets the order of the list.
            If Not lic.Moduli Is Nothing Then
                ' ModuloAttivo is only called once Moduli is known to be present. Each key is
                ' tested on its own, so any subset of the seven modules can appear in the list.
                If lic.ModuloAttivo("CREATE") = True Then
                    ' All seven items share one style: size 10, bold, lime green. Each gets its
                    ' own new brush. Changing the look means editing every block the same way.
                    Dim item As New ListViewItem
                    item.FontSize = 10
                    item.FontWeight = FontWeights.Bold
                    item.Foreground = New SolidColorBrush(Colors.LimeGreen)
                    item.Content = "CREATE"
                    lstModuli.Items.Add(item)
                End If

                ' The licence key "CUT" is shown as "SMART CUT". The key, not the display name,
                ' decides whether the module is listed.
                If lic.ModuloAttivo("CUT") = True Then
                    Dim item As New ListViewItem
                    item.FontSize = 10
                    item.FontWeight = FontWeights.Bold
                    item.Foreground = New SolidColorBrush(Colors.LimeGreen)
                    item.Content = "SMART CUT"
                    lstModuli.Items.Add(item)
                End If

                If lic.ModuloAttivo("BOX") = True Then
                    Dim item As New ListViewItem
                    item.FontSize = 10
                    item.FontWeight = FontWeights.Bold
                    item.Foreground = New SolidColorBrush(Colors.LimeGreen)
                    item.Content = "EASY BOX"
                    lstModuli.Items.Add(item)
                End If
                ' The key "SCONTORNO" is shown as "IMAGE CUT", the worked case named in the
                ' comment above.
                If lic.ModuloAttivo("SCONTORNO") = True Then
                    Dim item As New ListViewItem
                    item.FontSize = 10
                    item.FontWeight = FontWeights.Bold
                    item.Foreground = New SolidColorBrush(Colors.LimeGreen)
                    item.Content = "IMAGE CUT"
                    lstModuli.Items.Add(item)
                End If
              
                ' Unlike the upper-case names before it, "CROCINI" is shown in mixed case as
                ' "Opticrop".
                If lic.ModuloAttivo("CROCINI") = True Then
                    Dim item As New ListViewItem
                    item.FontSize = 10
                    item.FontWeight = FontWeights.Bold
                    item.Foreground = New SolidColorBrush(Colors.LimeGreen)
                    item.Content = "Opticrop"
                    lstModuli.Items.Add(item)
                End If
                ' "VXML" is the only key here shown under its own name, apart from "CREATE".
                If lic.ModuloAttivo("VXML") = True Then
                    Dim item As New ListViewItem
                    item.FontSize = 10
                    item.FontWeight = FontWeights.Bold
                    item.Foreground = New SolidColorBrush(Colors.LimeGreen)
                    item.Content = "VXML"
                    lstModuli.Items.Add(item)
                End If
                ' This check comes last, so when "MONITOR" is active, "VSMonitor" is always the
                ' bottom entry.
                If lic.ModuloAttivo("MONITOR") = True Then
                    Dim item As New ListViewItem
                    item.FontSize = 10
                    item.FontWeight = FontWeights.Bold
                    item.Foreground = New SolidColorBrush(Colors.LimeGreen)
                    item.Content = "VSMonitor"
                    lstModuli.Items.Add(item)
                End If

            End If

        Catch ex As Exception
            ' Only the exception message is shown. The window stays open with whatever was filled
            ' before the failure, and nothing is retried.
            MsgBox(ex.Message)
        End Try
    End Sub
	
	Private Sub Button1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
		' Closing is the button's only action. A window of this class that loads again runs
		' Window_Loaded again and rebuilds its labels and list from the files and the licence.
		Me.Close()
	End Sub
	
End Class
