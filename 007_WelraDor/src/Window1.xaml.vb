Imports System.Windows
''' <summary>
''' Declares no members, so this code adds no fields, handlers or logic.
''' </summary>
Public Class Window1


End Class
