' Lets the user assign a staged nesting layout to the left or right station. On confirm, the
' staged XNest.txt in PathSettings\DimNesting is copied to the chosen station's L- or R-prefixed
' file and then removed. In the nesting path, XFaceDown.txt is handled the same way. Callers set
' checked to preselect a station and fromNesting to choose the path, then read stations after the
' window closes. The Loaded handler creates the DimNesting and mop folders before the button
' handler touches them.
Imports System.Windows
Imports System.Windows.Controls
Imports VStudioWDLL.LavorazioneShared
Imports VStudioClass.SharedLingua


Partial Public Class StationNestingWindow
    ''' <summary>
    ''' Result for the caller. In the nesting path, L or R is appended to whatever it already held;
    ''' in the other path it is overwritten with L or R. It is left unchanged when nothing is
    ''' selected.
    ''' </summary>
    Public stations As String
    ''' <summary>
    ''' Preselection read only by the Loaded handler. Only an exact "L" or "R" sets the radio
    ''' buttons; any other value leaves their defaults.
    ''' </summary>
    Public checked As String
    ''' <summary>
    ''' Chooses the path in cmdOk_Click. True validates the choice, also moves the face-down file
    ''' and rolls back on error; False moves only XNest.txt, with no checks and no error handling.
    ''' </summary>
    Public fromNesting As Boolean = False

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        If fromNesting Then
            ' With neither station selected, the warning is shown and the window stays open for
            ' another try.
            If Not rdbLeft.IsChecked And Not rdbRight.IsChecked Then
                MsgBox(MLingua(21, "Check Left or Right Station"), MsgBoxStyle.Exclamation)
            Else
                If rdbLeft.IsChecked Then 'Sinistra
                    stations = stations + "L"

                    ' Each target is deleted before its copy because File.Copy without overwrite
                    ' fails when the target already exists; File.Delete on a missing file does
                    ' nothing.
                    Try
                        IO.File.Delete(PathSettings & "\DimNesting\LNest.txt")
                        If IO.File.Exists(PathSettings & "\DimNesting\XNest.txt") Then
                            IO.File.Copy(PathSettings & "\DimNesting\XNest.txt", PathSettings & "\DimNesting\LNest.txt")
                        End If
                        IO.File.Delete(PathSettings & "\DimNesting\LFaceDown.txt")
                        If IO.File.Exists(PathSettings & "\DimNesting\XFaceDown.txt") Then
                            IO.File.Copy(PathSettings & "\DimNesting\XFaceDown.txt", PathSettings & "\DimNesting\LFaceDown.txt")
                        End If
                        IO.File.Delete(PathSettings & "\DimNesting\XFaceDown.txt")
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical)
                        ' Removes the L just appended so stations reflects only what was stored,
                        ' then leaves the window open with XNest.txt still in place so the user
                        ' can retry.
                        stations = stations.Substring(0, stations.Length - 1)
                        Exit Sub
                    End Try
                End If
                If rdbRight.IsChecked = True Then 'Destra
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
                        ' Same rollback as the left block: drop the trailing R and keep the window
                        ' open.
                        stations = stations.Substring(0, stations.Length - 1)
                        Exit Sub
                    End Try
                End If
                ' Removed only after both station blocks have run, and outside their Try; a failed
                ' copy above leaves the window open and the pending layout in place.
                IO.File.Delete(PathSettings & "\DimNesting\XNest.txt")
                Me.Close()
            End If
        Else
            ' This path does no selection check, so the window closes even with nothing selected,
            ' leaving stations and XNest.txt untouched. File errors here are not caught and leave
            ' the click handler.
            If rdbLeft.IsChecked Then 'Sinistra
                stations = "L"
                ' The move happens only when a staged layout exists; otherwise the existing
                ' LNest.txt is kept.
                If IO.File.Exists(PathSettings + "\DimNesting\XNest.txt") Then
                    IO.File.Delete(PathSettings & "\DimNesting\LNest.txt")
                    IO.File.Copy(PathSettings + "\DimNesting\XNest.txt", PathSettings & "\DimNesting\LNest.txt")
                    IO.File.Delete(PathSettings + "\DimNesting\XNest.txt")
                End If
            End If
            If rdbRight.IsChecked = True Then 'Destra
                stations = "R"
                If IO.File.Exists(PathSettings + "\DimNesting\XNest.txt") Then
                    IO.File.Delete(PathSettings & "\DimNesting\RNest.txt")
                    IO.File.Copy(PathSettings + "\DimNesting\XNest.txt", PathSettings & "\DimNesting\RNest.txt")
                    IO.File.Delete(PathSettings + "\DimNesting\XNest.txt")
                End If
            End If
            Me.Close()
        End If
    End Sub

    Private Sub frmStationNesting_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Both folders are created up front so the deletes in cmdOk_Click don't fail on a missing
        ' DimNesting directory.
        If IO.Directory.Exists(PathSettings & "\mop") = False Then
            IO.Directory.CreateDirectory(PathSettings & "\mop")
        End If
        If IO.Directory.Exists(PathSettings & "\DimNesting") = False Then
            IO.Directory.CreateDirectory(PathSettings & "\DimNesting")
        End If
        If checked = "L" Then
            rdbLeft.IsChecked = True
            rdbRight.IsChecked = False
        End If
        If checked = "R" Then
            rdbLeft.IsChecked = False
            rdbRight.IsChecked = True
        End If
    End Sub

End Class
