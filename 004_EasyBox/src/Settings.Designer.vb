Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property
End Class

Module VariabiliGlobali
    Public Zooming As Boolean = False
    Public selectedElements As New List(Of System.Windows.UIElement)
    Public PathSettings As String
    Public VSettings As VStudioClass.Setting
    Public EBSetting As VStudioClass.EBSettings
    Public MyPassP As Passepartout
    Public UNDO As Boolean = True
    Public ListaTool As New List(Of VStudioClass.Tools)
    Public MakingArray As Boolean = False

    Public ListaColoriSconosciuti As New List(Of String)

    <DllImport("DXFConverter.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub Dxf2Svg(s As String, p As String)
    End Sub

    <DllImport("DXFConverter.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub Cf22Svg(s As String, p As String)
    End Sub

    <DllImport("DXFConverter.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Sub Sai2Plt(s As String, p As String)
    End Sub

    Public PosizionaQuadratino As Boolean

End Module
