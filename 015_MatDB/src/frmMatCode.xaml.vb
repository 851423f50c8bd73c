' Asks the user for a material code and passes it back through MatCode after the window closes. OK
' and Enter store the typed text, and Cancel stores "CANCEL". On load, the language file is
' created first so that it can then be applied.
Imports System.Xml
Imports System.Windows.Input

Partial Public Class frmMatCode
    Inherits System.Windows.Window

    ''' <summary>
    ''' Remains "" if the window is closed another way, such as from the title bar.
    ''' </summary>
    Public MatCode As String = ""

    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click

        MatCode = Me.txtMatCode.Text
        Me.Close()

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click

        MatCode = "CANCEL"
        Me.Close()

    End Sub


    Private Sub txtMatCode_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtMatCode.KeyDown

        If e.Key = Key.Enter Then

            MatCode = Me.txtMatCode.Text
            Me.Close()

        End If


    End Sub

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded


        ' genera il file xml del form se non esiste
        Lingua.GeneraFileLingua(Me, Me.Title)

        ' carica la lingua impostata
        Lingua.ImpostaLingua(Me, Me.Title)

    End Sub


End Class
