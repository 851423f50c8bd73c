Imports System.Drawing.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents.Serialization
Imports System.Xml.Serialization

Partial Public Class SceltaTemplate
    Inherits System.Windows.Window

End Class
