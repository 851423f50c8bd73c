#Region "Imports"

Imports System
Imports System.Data
Imports System.Math
Imports System.Drawing
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Windows.Ink
Imports System.Windows.Forms
Imports Microsoft.Win32

Imports COMMOPEN = XLIMIO.CommOpen
Imports RCFG = XLIMIO.RunTimeConfiguration
Imports FIELD = XLIMIO.Field
Imports TAB = XLIMIO.Table
Imports RUNPRG = XLIMIO.RunPrg

Imports VB = Microsoft.VisualBasic


#End Region 'Imports

Partial Public Class frmCutting
    Inherits System.Windows.Window




#Region "Form Designer"

#End Region
End Class
