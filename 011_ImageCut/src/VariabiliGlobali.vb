Imports System.Windows.Threading


''' <summary>
''' Holds application-wide mutable state shared by the windows and routines of the program; members
''' are read and written directly, with no locking.
''' </summary>
Module VariabiliGlobali

    Public AngoloFoglio, KAngolo As Double
    Public ICSetting As VStudioClass.ICSettings
    Public MyPassP As VStudioWDLL.WPassepartout
    Public PosizionaLinea As Boolean
    Public PosizionaQuadratino As Boolean
    Public CRSettings As VStudioClass.CropMarkSettings
    Public NostriCrocini As Boolean
    Public dimCrocino As Double
    Public TipoCrocino As String

    Public sogliaNero As Integer
    Public scartoNero As Integer
    Public PixelTolleranzaRiconoscimentoCerchio As Integer
    Public PixelTolleranzaRiconoscimentoQuadrato As Integer

    Public FotoPronta As Boolean
    ''' <summary>
    ''' Reference to the main window, set elsewhere and used to reach it from module code.
    ''' </summary>
    Public frmI As MainWindow

    Public SecondiRitardo As Double
    Public SecondiRitardoFoto As Double
    Public CutOutCropMarks As Boolean
    Public CicloAutoOn As Boolean
    Public previousPathCiclo As String
    Public NuovoCicloAvviato As Boolean
    ''' <summary>
    ''' Shared list created at module start, so callers add to it in place and never receive
    ''' Nothing.
    ''' </summary>
    Public ListaTool As New List(Of VStudioClass.Tools)
    Public MessaggioRicevuto As String
    Public RisultatoCollegamentoSmartCut As String
    Public CurrentDatiCiclo As DatiCiclo
    Public ContaPezziPerBreak As Long
    Public LastProject As String
    Public MatCodeCaricatore As String
    Public Dima As Boolean
    ''' <summary>
    ''' Calls the Cdecl export Dxf2Svg in DXFConverter.dll; because DllImport uses its default
    ''' character set, both strings are passed as ANSI.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("DXFConverter.dll", EntryPoint:="Dxf2Svg", CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl)> _
        Public Sub Dxf2Svg(ByVal s As String, ByVal p As String)
    End Sub
    ''' <summary>
    ''' Same binding for the Cf22Svg export of DXFConverter.dll.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("DXFConverter.dll", EntryPoint:="Cf22Svg", CallingConvention:=System.Runtime.InteropServices.CallingConvention.Cdecl)> _
        Public Sub Cf22Svg(ByVal s As String, ByVal p As String)
    End Sub


    Public SettingFirstCropmarkPosition As Boolean
    Public DualSheet As Boolean
    Public LuceCameraDisabilitata As Boolean


    ''' <summary>
    ''' Initial values for shared editing and reading flags; UNDO starts True and the others start
    ''' False.
    ''' </summary>
    Public Zooming As Boolean = False
    Public UNDO As Boolean = True
    Public MakingArray As Boolean = False
    Public crocino As Boolean = False
    Public listaPosTeoricheCrocini As New List(Of System.Windows.Point)()
    Public letturaInCorso As Boolean = False
    Public RisoluzioneBMP As New System.Windows.Size
    Public AreaInquadrataMM As New System.Windows.Size
    Public AngoloCrociniQuadrati As Double = -1000
    Public InquadraturaOriginale As New System.Windows.Size
    ''' <summary>
    ''' Canvas elements currently selected, shared across the program.
    ''' </summary>
    Public selectedElements As New List(Of System.Windows.UIElement)()  'elenco di elementi selezionati (Oggetti inseriti nel canvas)
    Public SpessoreCartoneAlto As Double = 5
    Public ListaColoriSconosciuti As New List(Of String)
    ''' <summary>
    ''' Automatic cycle mode starts as CicloContinuo until it is changed.
    ''' </summary>
    Public ModoCicloAuto As VStudioClass.EnumClass.ModoCicloAutomatico = VStudioClass.EnumClass.ModoCicloAutomatico.CicloContinuo
    Public lstCicloAutomatico As New List(Of CicloAutomatico)
    Public PosizioneQRCode As New System.Windows.Point(20, 20)
    Public FeederConfig As New VStudioClass.FeederSettings
    ''' <summary>
    ''' DispatcherTimer attaches to the dispatcher of the thread that creates it; that thread is the
    ''' one that first touches this module, so that first access has to come from the UI thread for
    ''' Tick to run there.
    ''' </summary>
    Public tmrPompaOff As New DispatcherTimer
    Public MoltiplicatoreVelocità As Integer = 1

End Module
