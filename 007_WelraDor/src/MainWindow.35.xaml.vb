' Hooks the ToolAcc edit, delete and advanced column styles up to their click handlers by adding a
' MouseLeftButtonUp EventSetter to each style.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.ComponentModel.BackgroundWorker
Imports System.Windows.Input
Imports System.Data.Odbc


Imports System.Xml.Serialization
Imports System.Windows.Controls
Imports VStudioClass

Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Call this before the styles are in use, because WPF seals a style once it is applied and
    ''' adding a setter to a sealed style throws.
    ''' </summary>
    Private Sub ConnectToolAccColumnStyles(ByVal editStyle As Style, ByVal deleteStyle As Style, ByVal advancedStyle As Style)
        editStyle.Setters.Add(New EventSetter(UIElement.MouseLeftButtonUpEvent, New MouseButtonEventHandler(AddressOf ToolAccEditColumnClick)))
        deleteStyle.Setters.Add(New EventSetter(UIElement.MouseLeftButtonUpEvent, New MouseButtonEventHandler(AddressOf ToolAccDeleteColumnClick)))
        advancedStyle.Setters.Add(New EventSetter(UIElement.MouseLeftButtonUpEvent, New MouseButtonEventHandler(AddressOf ToolAccAdvancedColumnClick)))
    End Sub



End Class
