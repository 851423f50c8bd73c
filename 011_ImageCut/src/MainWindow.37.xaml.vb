Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports VectorialEngine
Imports VectorialEngineGL
Imports ImageCut.PDFtoSVG
Imports System.Windows.Forms
Imports System.Windows.Interop
Imports System.Windows
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports pco

Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
