' Check-box version of the station picker, so one staged nesting can be sent to the left station,
' the right station or both. cmdOpen_Click copies XNest.txt and XFaceDown.txt from
' PathSettings\DimNesting into each chosen station's files and appends L and/or R to stations. It
' then removes the staged files and closes. The Loaded handler prepares the folders, applies the
' language setup and preselects a box from checked.
Imports System.Windows
Imports System.Windows.Controls
Imports VStudioWDLL.LavorazioneShared
Imports VStudioClass.SharedLingua

Partial Public Class frmStations
    ''' <summary>
    ''' Letters are appended and never reset here: starting empty with both boxes checked, it ends
    ''' as "LR".
    ''' </summary>
    Public stations As String
    ''' <summary>
    ''' Only "L" or "R" preselects a box in the Loaded handler; any other value leaves the boxes as
    ''' they are.
    ''' </summary>
    Public checked As String

    Private Sub cmdOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmdOpen.Click

        If cbxLeft.IsChecked = False And cbxRight.IsChecked = False Then
            MsgBox(MLingua(21, "Check Left or Right Station"), MsgBoxStyle.Exclamation)
        Else
            If cbxLeft.IsChecked Then 'Sinistra
                stations = stations + "L"

                Try
                    IO.File.Delete(PathSettings & "\DimNesting\LNest.txt")
                    If IO.File.Exists(PathSettings & "\DimNesting\XNest.txt") Then
                        IO.File.Copy(PathSettings & "\DimNesting\XNest.txt", PathSettings & "\DimNesting\LNest.txt")
                    End If
                    IO.File.Delete(PathSettings & "\DimNesting\LFaceDown.txt")
                    If IO.File.Exists(PathSettings & "\DimNesting\XFaceDown.txt") Then
                        IO.File.Copy(PathSettings & "\DimNesting\XFaceDown.txt", PathSettings & "\DimNesting\LFaceDown.txt")
                    End If
                    ' XFaceDown.txt is kept when Right is also checked so the right block below
                    ' can copy it as well; that block deletes it afterwards.
                    If Not cbxRight.IsChecked.GetValueOrDefault() Then IO.File.Delete(PathSettings & "\DimNesting\XFaceDown.txt")
                Catch ex As Exception
                    ' Errors are only reported. The L stays in stations, and processing goes on to
                    ' the right block and the final delete.
                    MsgBox(ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
            If cbxRight.IsChecked = True Then 'Destra
                stations = stations + "R"

                Try
                    IO.File.Delete(PathSettings & "\DimNesting\RNest.txt")
                    If IO.File.Exists(PathSettings & "\DimNesting\XNest.txt") Then
                        IO.File.Copy(PathSettings & "\DimNesting\XNest.txt", PathSettings & "\DimNesting\RNest.txt")
                    End If
                    IO.File.Delete(PathSettings & "\DimNesting\RFaceDown.txt")
                    If IO.File.Exists(PathSettings & "\DimNesting\XFaceDown.txt") Then
                        IO.File.Copy(PathSettings & "\DimNesting\XFaceDown.txt", PathSettings & "\DimNesting\RFaceDown.txt")
                    End If
                    IO.File.Delete(PathSettings & "\DimNesting\XFaceDown.txt")
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical)
                End Try
            End If
            ' Runs even after a reported copy failure, so the staged layout is discarded and the
            ' window closes in every case once a box is checked.
            IO.File.Delete(PathSettings & "\DimNesting\XNest.txt")
            Me.Close()
        End If

    End Sub

    Private Sub frmStazioni_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If IO.Directory.Exists(PathSettings & "\mop") = False Then
            IO.Directory.CreateDirectory(PathSettings & "\mop")
        End If
        If IO.Directory.Exists(PathSettings & "\DimNesting") = False Then
            IO.Directory.CreateDirectory(PathSettings & "\DimNesting")
        End If
        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)
        If checked = "L" Then
            cbxLeft.IsChecked = True
            cbxRight.IsChecked = False
        End If
        If checked = "R" Then
            cbxLeft.IsChecked = False
            cbxRight.IsChecked = True
        End If
    End Sub

    Private Sub Grid1_Loaded(sender As Object, e As RoutedEventArgs) Handles Grid1.Loaded
        ' Gives the open button the initial focus once the grid has loaded.
        cmdOpen.Focus()
    End Sub

End Class
