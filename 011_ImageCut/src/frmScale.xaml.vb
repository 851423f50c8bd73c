' Dialog that reads a scale factor and a Y scale factor from two text inputs. The caller reads the
' public fields after the window closes.
Imports System.Windows

''' <summary>
''' Finestra per l'impostazione della scala del design
''' </summary>
Public Class frmScale

    ''' <summary>
    ''' Both fields stay -1 unless OK is pressed, so the caller can tell a cancelled dialog from a
    ''' confirmed one.
    ''' </summary>
    Public scale As Double = -1
    Public scaleY As Double = -1

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        scale = updScale.Text
        scaleY = updScaleY.Text
        Me.Close()
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles cmdAnnulla.Click
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Me.Title)
    End Sub
End Class
