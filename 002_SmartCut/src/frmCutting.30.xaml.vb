Imports VSTDraw
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Math
Imports VSTException
Imports VSTMacchina
Imports System.Windows.Threading
Imports HMI4W
Imports SmartCut.clsConversioneFormulaT
Imports System.Windows.Xps
Imports System.Windows.Media.Effects
Imports System.Windows.Controls.Primitives
Partial Public Class frmCutting
    Inherits System.Windows.Window

End Class
