' Dialog that lists removable drives and marks the chosen one by making sure a Vstudio.ini file
' exists in its root.
Imports System.Windows.Controls
Imports System.Windows

Public Class frmSceltaUsbKey
    Private Sub frmSceltaTool_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        For Each drive As System.IO.DriveInfo In My.Computer.FileSystem.Drives
            ' Reading VolumeLabel can throw for a drive that isn't ready; the catch simply leaves
            ' that drive out of the list.
            Try
                If drive.DriveType = IO.DriveType.Removable Then
                    lstDrive.Items.Add(drive.Name & " (" & drive.VolumeLabel & ")")
                End If
            Catch ex As Exception
            End Try
        Next drive
    End Sub

    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdOk.Click
        ' The first two characters of an entry such as "E:\ (LABEL)" give "E:". Appending an empty
        ' string creates the file if it's missing and leaves an existing file unchanged.
        System.IO.File.AppendAllText(lstDrive.Items(lstDrive.SelectedIndex).ToString.Substring(0, 2) & "\Vstudio.ini", "")
        Me.Close()
    End Sub

    Private Sub lstDrive_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstDrive.SelectionChanged
        ' OK becomes usable once a drive has been selected.
        cmdOk.IsEnabled = True
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

End Class
