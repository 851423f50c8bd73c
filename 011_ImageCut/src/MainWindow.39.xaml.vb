Imports System
Imports System.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Shapes
Imports ImageCut.WPFDemo
Imports SharpVectors.Converters
Imports System.Windows.Markup
Imports System.Windows.Media.Effects
Imports VectorStudio.clsGeometry.modGeometria
Imports VectorStudio.clsGeometry.modGlobali
Imports VectorStudio.clsGeometry
Imports System.Printing.PrintTicket
Imports System.Windows.Xps.Packaging
Imports SharpVectors.Renderers.Wpf
Imports SharpVectors.Renderers
Imports System.Drawing.Imaging
Imports System.Windows.Media.Imaging.BitmapDecoder
Imports System.Windows.Media.Imaging.BitmapSource
Imports VectorStudio.clsGeometry.clsGcodeV6
Imports VectorStudio.clsGeometry.clsMaterialLibrary
Imports VectorStudio.modPrintUtility
Imports VectorStudio.clsGeometry.modCutStack

Partial Public Class MainWindow
    Inherits Window

End Class
