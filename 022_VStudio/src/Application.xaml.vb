''' <summary>
''' Declares the application class with an empty body, adding no members or behavior.
''' </summary>
Class Application
End Class
