Option Explicit On
Option Strict On

Imports VB = Microsoft.VisualBasic
Imports System
Imports System.IO.Packaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Baml2006
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports Microsoft.Win32
Imports WForms = System.Windows.Forms
Imports Forms = System.Windows.Forms

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
