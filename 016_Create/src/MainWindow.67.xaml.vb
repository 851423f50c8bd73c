Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO.Packaging
Imports System.Security
Imports System.Math
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Xml.Serialization
Imports System.EventArgs
Imports Microsoft.Win32
Imports System.Printing
Imports System.Windows
Imports System.Windows.Media.Effects
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Threading
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
