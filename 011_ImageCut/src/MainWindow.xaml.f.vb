Imports System.Math
Imports System.IO.Pipes

Imports VStudioClassFW4.StreamReadWriteToString
Imports System.FormatProvider
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL
Imports OC_Library
Imports VStudioClass
Imports System.IO.Ports
Imports System.Threading.Thread
Imports System.Windows.Media.Effects
Imports WPFLibrary
Imports QRCodeEncoderDecoderLibrary

Partial Public Class MainWindow
End Class
