Imports System
Imports System.Data.DataRow
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data

Partial Public Class LogIn

    ''' <summary>
    ''' End stops the whole application at once, not only this window.
    ''' </summary>
    Private Sub cmdExit_Click(sender As Object, e As RoutedEventArgs) Handles cmdExit.Click
        End
    End Sub
    Private Sub cmdLogIn_Click(sender As Object, e As RoutedEventArgs) Handles cmdLogIn.Click

        Dim ds As New DataSet

        ' Users are reread from the XML file on every attempt, so changes to it apply without a
        ' restart.
        ds.ReadXml(PathSettings & "\User.xml")

        'Cerco User e PWD
        For Each riga In ds.Tables("UserTab").Rows
            ' Stored values are compared only after Decode, and the first row whose name and
            ' password both match wins.
            If Decode(riga("Username")) = txtUser.Text Then
                If Decode(riga("Pwd")) = TxtPwd.Password Then

                    Sicurezza.utente.UserName = Decode(riga("Username"))
                    Sicurezza.utente.Pwd = Decode(riga("Pwd"))

                    ' Role is decoded with the plain password as its extra arguments, so it can
                    ' only be read once the password is known.
                    Sicurezza.utente.Role = Decode(CStr(riga("Role")), Sicurezza.utente.Pwd, Sicurezza.utente.Pwd)
                    Me.Close()
                    Exit Sub
                End If
            End If
        Next
        ' Reached only when no row matched, and a wrong name or a wrong password gives the same
        ' message.
        MsgBox("Invalid UserName Or Password", MsgBoxStyle.Exclamation)
    End Sub
    Private Sub TxtPwd_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles TxtPwd.KeyDown
        If e.Key = Input.Key.Return Then
            ' Enter in either box runs the button's login, and the handler never reads its
            ' arguments, so Nothing is enough.
            cmdLogIn_Click(Me, Nothing)
            ' Selecting the text lets the user retype straight away after a failed attempt.
            TxtPwd.Focus()
            TxtPwd.SelectAll()
        End If
    End Sub
    Private Sub Txtuser_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtUser.KeyDown
        If e.Key = Input.Key.Return Then
            cmdLogIn_Click(Me, Nothing)
            txtUser.Focus()
            txtUser.SelectAll()
        End If
    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Language setup is keyed by the window title and runs before focus goes to the user name
        ' box.
        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)
        txtUser.Focus()
    End Sub
End Class
