Imports System.Windows.Markup
Imports Microsoft.Win32
Imports System.IO.Pipes
Imports MyTextBox
Imports System.Drawing.Printing
Imports System.Windows.Threading
Imports SharpVectors.Converters
Imports SharpVectors.Renderers
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.Media
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Dim SelectedGuideLine As String

    'Serve per bloccare l'evento SelectionChanged per la combo, quando vogliamo cambiare la selezione
    'da codice
    Dim BloccaEventoSelChange As Boolean


#Region "Mover Variables"
    ' Used in mover methods
    ''' <summary>
    ''' These flags start False, so each state counts as not active until code sets it.
    ''' </summary>
    Dim LetturaQRinCorso As Boolean
    Dim EndInSmartCutEseguito As Boolean
    Dim PausaFineFoglio As Boolean

    Dim CamAttiva As Boolean
    Const ANG_CONT_TRATTO = 30
#End Region
    Dim CancelImport As Boolean

    ''' <summary>
    ''' DoWork for these workers runs on a thread-pool thread, so it must not touch WPF controls
    ''' directly. ProgressChanged and RunWorkerCompleted come back to the UI thread only when
    ''' RunWorkerAsync was called from that thread. The one As clause types both names as
    ''' BackgroundWorker.
    ''' </summary>
    Dim bw, bwCam As BackgroundWorker

    ''' <summary>
    ''' The shared As clause makes both fields Double, starting at 0.
    ''' </summary>
    Dim PercentX, PercentY As Double
    Dim clickDiDestro As Boolean
    Dim XReale, YReale As Double

    ''' <summary>
    ''' Integer fields start at zero, so until something is assigned this reads as "no operation".
    ''' </summary>
    Private UltimaOperazione As Integer '0 nessuna operazione, 1 spostamento crocini, 2 Letture

    ''' <summary>
    ''' Point is a structure, so these fields never hold Nothing. Before assignment they read (0,0),
    ''' which is the same value as a position really set at the origin.
    ''' </summary>
    Dim posCrocino1, posCrocino2, posCrocino3, posCrocino4 As Point

    ''' <summary>
    ''' These are structures as well, so an unassigned machine position also reads (0,0).
    ''' </summary>
    Dim posMacchina1, posMacchina2, posMacchina3, posMacchina4 As Point
    Dim OffsetMultiXmm, OffsetMultiYmm As Double


    ''' <summary>
    ''' Key.None has the value 0, so this field reads Key.None until the first key is stored.
    ''' </summary>
    Dim precTasto As Key

    ''' <summary>
    ''' Color is a structure, so until assigned all four channels are zero, which draws as fully
    ''' transparent.
    ''' </summary>
    Dim colore As System.Windows.Media.Color

    Dim CutGroup As Long
    Dim StructIdx As Integer

    Dim pipeserverCAM As NamedPipeServerStream

    Dim LetturaBordiON, LetturaCornerON As Boolean
    Dim SoloLetturaCrocini As Boolean

    Dim posM As Point
    Dim Mirrored As Boolean


End Class
