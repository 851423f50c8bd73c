' Restores the material data from a snapshot in pathSettings\RestorePoint. On load, the list shows
' the file names in that folder that contain MATS_ or STANDARDMAT. On restore, the current
' mats.xml, cuttingparameter.xml and MatDBCorrections.xml are first copied to "-old" files. The
' selected file and its two companion files from the same folder then overwrite them.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports VStudioClass

''' <summary>
''' Logica di interazione per frmRestorePoint.xaml
''' </summary>
Partial Public Class frmRestorePoint
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)

        lstRestorePoint.Items.Clear()
        For Each sNomeFile As String In IO.Directory.GetFiles(pathSettings + "\RestorePoint")
            Dim fi As New IO.FileInfo(sNomeFile)
            ' ToUpper makes the match case-insensitive, so "Mats_1.xml" and "mats_1.xml" are both
            ' listed.
            If fi.Name.ToUpper.Contains("MATS_") Or fi.Name.ToUpper.Contains("STANDARDMAT") Then
                lstRestorePoint.Items.Add(fi.Name)
            End If
        Next

    End Sub

    Private Sub cmdRestorePoint_Click(sender As Object, e As RoutedEventArgs) Handles cmdRestorePoint.Click
        ' Confirmation is asked before the selection is checked.
        If MsgBox("Sure to restore selected point? If yes, current data being overwrited", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then Return

        Dim Path As String
        ' With nothing selected, the item concatenates as an empty string, so the path ends in a
        ' backslash; the next check catches this.
        Path = pathSettings + "\RestorePoint\" & lstRestorePoint.SelectedItem
        If Path.EndsWith("\") Then
            MsgBox("No restore point selected!", MsgBoxStyle.Exclamation)
            Return
        End If

        ' Each restore overwrites the previous "-old" backups, and the backups are taken before
        ' any live file is replaced.
        IO.File.Copy(pathSettings + "\settings\mats.xml", pathSettings + "\settings\mats-old.xml", True)
        IO.File.Copy(pathSettings + "\settings\cuttingparameter.xml", pathSettings + "\settings\cuttingparameter-old.xml", True)
        IO.File.Copy(pathSettings + "\settings\MatDBCorrections.xml", pathSettings + "\settings\MatDBCorrections-old.xml", True)
        IO.File.Copy(Path, pathSettings + "\settings\mats.xml", True)
        ' The companion files are found by replacing "Mats" in the file name, in any case.
        Dim Cartella As String = pathSettings + "\RestorePoint\"
        ' For example, a selected "Mats_1.xml" is read as "CuttingParameter_1.xml" here and as
        ' "MatDBCorrections_1.xml" on the next line.
        IO.File.Copy(Cartella & Text.RegularExpressions.Regex.Replace(lstRestorePoint.SelectedItem, "Mats", "CuttingParameter", Text.RegularExpressions.RegexOptions.IgnoreCase), pathSettings + "\settings\cuttingparameter.xml", True)
        IO.File.Copy(Cartella & Text.RegularExpressions.Regex.Replace(lstRestorePoint.SelectedItem, "Mats", "MatDBCorrections", Text.RegularExpressions.RegexOptions.IgnoreCase), pathSettings + "\settings\MatDBCorrections.xml", True)
        Me.Close()
    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
