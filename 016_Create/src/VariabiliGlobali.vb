Imports System.Runtime.InteropServices

' Copy of 004_EasyBox's Module VariabiliGlobali (Settings.Designer.vb); Create's own globals are added below as the code reads them.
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
