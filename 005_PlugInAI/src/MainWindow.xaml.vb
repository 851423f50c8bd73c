' Edits plug-in settings and exchanges them through two files in the application's directory. On
' load, MainWindow fills its controls from the six-line AIPlugIn.app and then writes "N" to
' AIPlugInSem.sem. Confirming checks the inputs, rewrites AIPlugIn.app and writes "S", while
' Button1 writes "X". Both buttons end the process right after writing, so the letter in
' AIPlugInSem.sem is the last status the window leaves.
Imports System.Windows

Class MainWindow

    Dim path As String = My.Application.Info.DirectoryPath

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        System.IO.File.WriteAllText(path & "\" & "AIPlugInSem.sem", "X")
        End
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click

        ' Non-numeric input is reported and the window stays open so the values can be corrected.
        If IsNumeric(txtDimension.Text) = False Then MsgBox("Please enter a numeric value.") : Return
        If IsNumeric(txtXDist.Text) = False Then MsgBox("Please enter a numeric value.") : Return
        If IsNumeric(txtYDist.Text) = False Then MsgBox("Please enter a numeric value.") : Return

        Dim dimension As String = txtDimension.Text
        Dim shapetype As String = ""

        If rdbSquare.IsChecked Then
            shapetype = "S"
        Else
            shapetype = "C"
        End If


        ' If none of the three guide-line options is checked, an empty line is written, and the
        ' next load selects no option from it.
        Dim GuideLines As String = ""

        If rdbBorder.IsChecked Then
            GuideLines = "B"
        End If
        If rdbGeometries.IsChecked Then
            GuideLines = "S"
        End If
        If rdbEachGeo.IsChecked Then
            GuideLines = "E"
        End If


        Dim xdist As String = txtXDist.Text
        Dim ydist As String = txtYDist.Text
        Dim vertexnumber As Integer


        ' The string "3" or "4" is converted to Integer here and turned back into text when the
        ' file content is built.
        If rdb3.IsChecked Then
            vertexnumber = "3"
        Else
            vertexnumber = "4"
        End If

        ' The old file is deleted first because AppendAllText would otherwise add the new values
        ' after the old ones, shifting the lines the loader reads by index.
        If System.IO.File.Exists(path & "\" & "AIPlugIn.app") Then
            System.IO.File.Delete(path & "\" & "AIPlugIn.app")
        End If

        ' The line order must match the indices read in Window_Loaded: dimension, shape, guide
        ' lines, x distance, y distance, vertex count.
        Dim strValue As String = dimension & vbCrLf & shapetype & vbCrLf & GuideLines & vbCrLf & xdist & vbCrLf & ydist & vbCrLf & vertexnumber
        System.IO.File.AppendAllText(path & "\" & "AIPlugIn.app", strValue)

        System.IO.File.WriteAllText(path & "\" & "AIPlugInSem.sem", "S")

        End

    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        If System.IO.File.Exists(path & "\" & "AIPlugIn.app") Then
            Try
                Dim strValue() As String = System.IO.File.ReadAllLines(path & "\" & "AIPlugIn.app")

                ' Val keeps only the leading number, so "12.5mm" shows as 12.5 and "abc" shows as
                ' 0.
                txtDimension.Text = Val(strValue(0))

                If strValue(1) = "S" Then
                    rdbSquare.IsChecked = True
                Else
                    rdbCircle.IsChecked = True
                End If

                If strValue(2) = "B" Then
                    rdbBorder.IsChecked = True
                End If

                If strValue(2) = "S" Then
                    rdbGeometries.IsChecked = True
                End If

                If strValue(2) = "E" Then
                    rdbEachGeo.IsChecked = True
                End If

                txtXDist.Text = Val(strValue(3))

                txtYDist.Text = Val(strValue(4))

                If strValue(5) = "3" Then
                    rdb3.IsChecked = True
                Else
                    rdb4.IsChecked = True
                End If

            Catch ex As Exception
                ' A file with fewer than six lines fails with an index error, and returning here
                ' skips writing "N".
                MsgBox(ex.Message)
                Return
            End Try
        End If


        System.IO.File.WriteAllText(path & "\" & "AIPlugInSem.sem", "N")

    End Sub

    ''' <summary>
    ''' Choosing each-geometry guide lines forces four vertices and disables the three-vertex option
    ''' until it is unchecked.
    ''' </summary>
    Private Sub rdbEachGeo_Checked(sender As Object, e As RoutedEventArgs) Handles rdbEachGeo.Checked
        rdb4.IsChecked = True
        rdb3.IsEnabled = False

    End Sub

    Private Sub rdbEachGeo_Unchecked(sender As Object, e As RoutedEventArgs) Handles rdbEachGeo.Unchecked

        rdb3.IsEnabled = True

    End Sub
End Class
