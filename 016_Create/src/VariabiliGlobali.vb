Imports System.Runtime.InteropServices

' Copy of 004_EasyBox's Module VariabiliGlobali (Settings.Designer.vb); Create's own globals are added below as the code reads them.
Module VariabiliGlobali
    ''' <summary>
    ''' Module fields live for the whole process and are shared by every window; MainWindow's canvas
    ''' press returns early while Zooming is True, keeping only the pan start point.
    ''' </summary>
    Public Zooming As Boolean = False
    ''' <summary>
    ''' The canvas handlers test Contains here before selecting, so pressing an element already in
    ''' the list keeps the rest of the selection.
    ''' </summary>
    Public selectedElements As New List(Of System.Windows.UIElement)
    Public PathSettings As String
    Public VSettings As VStudioClass.Setting
    Public EBSetting As VStudioClass.EBSettings
    Public MyPassP As Passepartout
    Public UNDO As Boolean = True
    Public ListaTool As New List(Of VStudioClass.Tools)
    Public MakingArray As Boolean = False

    Public ListaColoriSconosciuti As New List(Of String)

    ''' <summary>
    ''' Cdecl entry points with empty bodies, as DllImport requires; strings go as ANSI by default,
    ''' and a missing DXFConverter.dll throws DllNotFoundException only when one is first called.
    ''' </summary>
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

    ' Create's own globals.
    Public frmM As MainWindow
    Public WireFrame As Boolean = False
    Public ColoreCanvas As Brush
    Public IgnoraTrasparenza As Boolean = False
    Public TraspL1 As Double = 1
    Public TraspL2 As Double = 1
    Public TraspL3 As Double = 1
    Public TraspL4 As Double = 1
    Public TraspL5 As Double = 1
    Public TraspL6 As Double = 1
    Public TraspL7 As Double = 1
    Public TraspL8 As Double = 1
    Public TraspL9 As Double = 1
    Public SettingCutIndex As Boolean = False
    Public ActualCutindex As Integer = 1
    Public SpecialitySoftMode As Boolean = False
    ''' <summary>
    ''' Created with the module but not started here; a DispatcherTimer binds to the dispatcher of
    ''' the thread that first reads this module.
    ''' </summary>
    Public tmrSpecialitySoft As New System.Windows.Threading.DispatcherTimer
    Public statusFileName As String = ""
    Public Fu2FileName As String = ""
    Public FrameReadyOrder As String = ""
    Public NonMassimizzare As Boolean = False
    Public idProgRealView As Integer = 0

End Module
