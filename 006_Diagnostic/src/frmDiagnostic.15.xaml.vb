#Region "Option"

Option Explicit On
Option Strict On

#End Region

#Region "Imports"

Imports System.Management
Imports System.ServiceModel
Imports System.Windows.Forms
Imports System.Xml.Serialization

Imports Vision.VStudio.Class
Imports Vision.VStudio.ClassFW4
Imports Vision.VStudio.WDLL

Imports Parsel = inPLCs.PLCs
Imports inPLCs.PLCs.PLCs.ParselResultCodes
Imports inPLCs.PLCs.PLCs.ParselLibraryFunctions
Imports inPLCs.PLCs.PLCs.ParselTypes
Imports Microsoft.VisualBasic.FileIO

Imports System.Reflection.Assembly
Imports System.Globalization.CultureInfo


#End Region

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window

#Region "Declarations"

#Region "Controls"

#End Region

#End Region

End Class
