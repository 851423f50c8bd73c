Imports V = System.IO

Public Class Theme
    Public ColorTheme As String
    Public Sub New(ByRef path As String)
        Dim Dati_ As New DataSet

        Dati_.ReadXml(path)
        Me.ColorTheme = Dati_.Tables("Settings").Rows(0)("ColorTheme")
    End Sub
    Public Sub New()
        Me.ColorTheme = "BLUE"
    End Sub
End Class
