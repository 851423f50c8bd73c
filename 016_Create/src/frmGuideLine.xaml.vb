' Dialog that asks for a distance and which of four sides get guidelines. The caller reads the
' public fields after the window closes and should trust them only when Ok is True. The values are
' copied in the Closing handler, so they are set the same way however the window is closed.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel

Public Class frmGuideLine

    Public Distanza As Double
    Public TopG As Boolean
    Public BottomG As Boolean
    Public LeftG As Boolean
    Public RightG As Boolean
    ''' <summary>
    ''' Set True only by the OK button, and reset to False if no side is chosen.
    ''' </summary>
    Public Ok As Boolean = False

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        Ok = True
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub frmGuideLine_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Cancel and the title-bar close leave Ok False, so the controls are not read.
        If Ok Then

            Distanza = updDistances.Text

            If cboTop.IsChecked Then
                TopG = True
            End If

            If cboBottm.IsChecked Then
                BottomG = True
            End If

            If cboLeft.IsChecked Then
                LeftG = True
            End If

            If cboRight.IsChecked Then
                RightG = True
            End If

            ' If no side is checked, the close is cancelled so the dialog stays open for
            ' correction.
            If TopG = False And BottomG = False And LeftG = False And RightG = False Then
                Ok = False
                MsgBox(MLingua(85, "Insert at least one guideline"), MsgBoxStyle.Information)
                e.Cancel = True
            End If


        End If

    End Sub

    Private Sub cmdSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles cmdSelectAll.Click
        cboTop.IsChecked = True
        cboBottm.IsChecked = True
        cboLeft.IsChecked = True
        cboRight.IsChecked = True

    End Sub

    Private Sub frmInsertGuideLinee_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)


        updDistances.Focus()
        updDistances.internalFocus()


    End Sub

    Private Sub updDistances_KeyDown(sender As Object, e As KeyEventArgs) Handles updDistances.KeyDown
        If (e.Key = Key.F1) Then
            OpenHelp(25)
        End If
    End Sub
End Class
