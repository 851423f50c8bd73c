''' <summary>
''' Plain holder for a user name, password and role as unchecked public strings.
''' </summary>
Public Class Utente
    Public UserName As String
    Public Pwd As String
    Public Role As String
End Class
