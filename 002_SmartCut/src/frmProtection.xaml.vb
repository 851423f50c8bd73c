Imports VStudioWDLL

Public Class frmProtection

    Private Sub cmdCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub frmSetFixedtool_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
        ' Filling the box from the in-memory setting makes the dialog open showing the current
        ' thickness.
        updSlipHeight.Text = LavorazioneShared.VSettings.ProtectionThickness
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        ' Non-numeric input returns with the dialog still open, leaving both the file and memory
        ' unchanged.
        If Not IsNumeric(updSlipHeight.Text) Then Exit Sub
        Dim doc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(LavorazioneShared.PathSettings & "\settings\settings.xml")
        ' Every Settings element needs a ProtectionThickness child.
        For Each item As Object In doc.Descendants("Settings")
            ' Str always uses a period as the decimal separator and adds a leading space for
            ' non-negative numbers, so 2.5 is stored as " 2.5".
            item.Element("ProtectionThickness").SetValue(Str(CDbl(updSlipHeight.Text)))
        Next
        doc.Save(LavorazioneShared.PathSettings & "\settings\settings.xml")
        ' Memory is updated only after the file save succeeds.
        LavorazioneShared.VSettings.ProtectionThickness = CDbl(updSlipHeight.Text)
        ' The dialog only closes if the load and the save complete without throwing.
        Me.Close()

    End Sub
End Class
