Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class Lavorazione
#Region "Costanti private"
    ''' <summary>
    ''' With no As clause, the type is inferred from the literal as Double.
    ''' </summary>
    Private Const CARTONE_RIFERIMENTO = 1.25 'Valore assunto come valore di cartone di riferimento per il calcolo dei colp nell'ottimizzazione CARD
    ''' <summary>
    ''' Declared with Dim, this is a private instance field that can be changed, unlike the
    ''' constants around it.
    ''' </summary>
    Dim ANG_CONT_TRATTO As Double = 30
    ''' <summary>
    ''' This is an Integer, so the limit can only be a whole number of mm/sec.
    ''' </summary>
    Private Const LIMITE_VELOCITA_LINEARE As Integer = 10 'reale in mm/sec

    ''' <summary>
    ''' This is a Double, so fractions of a millimetre are kept.
    ''' </summary>
    Private Const TRATTO_MINIMO_CORREZIONE_PARTENZA_ARRIVO As Double = 0.3 '<--- reale in mm (si usa un tratto minimo di larghezza taglio anche per l"arrivo
    Private Const TRATTO_RIPASSO_INCISIONE As Integer = 20 'reale in mm
    Private Const OFFSETXBOTTONI As Double = 13 'Offset espresso in mm della posizione dei 4 bottoni dx
    Private Const OFFSETYBOTTONI As Double = 13 'Offset espresso in mm della posizione dei 4 bottoni sx
#End Region
#Region "Variabili private"
    Private CodNestingToCut As Integer '<-- usata x Nesting
    Private PassToCut As WPassepartout
    Private ToolToCut As String '<-- usata x Nesting
    Private CuttingGroupToCut As String '<-- usata x Nesting
    Private StepToCut As Integer '<--- usata x Nesting
    Private CutIdxToCut As Integer '<--- usata x Nesting
    Private ConfigCounter As Integer = 0 '<--- usata x conteggio incisione 1
    Private OffsetZ_Seconda_Testa As Double  '<--- usata x offset seconda testa
    Private Offset_Seconda_Testa As Point '<--- usata x offset seconda testa
    Private HFirstCut As Double = 0 '<--- usata x h prima incisione
    Private TrattiAndataIncisione As Integer '<-- usata x Nesting x decidere se ripassare esterna o no
    Private AperturaToCut As Apertura
    Private FiguraToCut As PathFigure
    Private PathLavorazione As List(Of LineGeometry)
    Private LastPoint As System.Windows.Point
    Private DaAlzareLama As Boolean '<--- usata x settaggio alzata lama
    Private CuttingCounter As Integer '<--- usata x controllo incisione o esterna
    Private ScaricareFoglio As Boolean '<--- usata x scarico foglio (fine incisione)
    Private OffsetXStazioneDestra As Double '<---usata x offset distanza tra bottoni e stazione destra
    ''' <summary>
    ''' Kept separately from ContaPezziDX, so each station keeps its own count.
    ''' </summary>
    Private ContaPezziSX As Integer '<---Conteggio pezzi tagliati stazione SX (dispari) y VS301
    Private ContaPezziDX As Integer '<---Conteggio pezzi tagliati stazione DX (pari) y VS301
    Private NextAperturaToCut As Apertura
    Private PreviousAperturaToCut As Apertura
    Private _PausaFF As Boolean
    Private Shared UltimoIdIstante As DateTime = DateTime.MinValue
    Private Shared ReadOnly UltimoIdLock As New Object
#End Region

#Region "Costruttore"
    ''' <summary>
    ''' The corrections path is built from PathSettings, so that value must be set before any
    ''' Lavorazione is created. Each new instance reads the file again.
    ''' </summary>
    Public Sub New()
        ' Every new job starts with its multi-page state not yet decided.
        MultiPagesState = VStudioClass.EnumClass.MultiPagesCutState.NotDefined
        ' ID is cleared first and then overwritten by the value built from the current clock, so
        ' it always ends non-empty.
        ID = ""
        ' Both stations start with "All" as their cut-only selection.
        CutOnlyL = "All"
        CutOnlyR = "All"
        'Imposto l'Id programma (Gg+Mm+AAAA+Ora+Mm+Sec)
        Dim adesso As DateTime = Now
        adesso = adesso.AddTicks(-(adesso.Ticks Mod TimeSpan.TicksPerSecond))
        SyncLock UltimoIdLock
            If adesso <= UltimoIdIstante Then adesso = UltimoIdIstante.AddSeconds(1)
            UltimoIdIstante = adesso
        End SyncLock
        ID = adesso.ToString("ddMMyyyyHHmmss", System.Globalization.CultureInfo.InvariantCulture)
        'Carico la lista delle correzioni
        MatDBCorrectionsList = VStudioClass.MatDBCorrections.LoadFromFile(PathSettings & "\settings\MatdbCorrections.xml")
    End Sub
#End Region

#Region "Membri Pubblici"
    Public Property MultiPagesState As VStudioClass.EnumClass.MultiPagesCutState
    Public Property ServerMode As Boolean
    Public Property MaterialThickness As Double
    Public Property ID As String
    Public Property OutModeSelectedIndex As Integer
    Public Property OutMode1SelectedIndex As Integer
    Public Property DistX As Double
    Public Property DistY As Double
    Public Property DistX1 As Double
    Public Property DistY1 As Double
    Public Property UnlockIsEnabled As Boolean
    Public Property CutOnlyL() As String
    Public Property CutOnlyR() As String
    Public Property beldenoFile As String
    Public Property AspiratoreOK As Boolean
    Public Property _BottomUp As Boolean
    Public Property _TagliaEsternaSX As Boolean
    Public Property _TagliaEsternaDX As Boolean
    Public Property _BloccaggiOFF As Boolean
    Public Property _Clamped As Boolean
    Public Property _cmdStartEnabled As Boolean
    Public Property _TestaPerEsterna As String
    Public Property _TestaPerEsternaSX As String
    Public Property _TestaPerEsternaDX As String
    Public Property _Stacked As Boolean
    ''' <summary>
    ''' This starts at 1 rather than the default 0.
    ''' </summary>
    Public Property _MoltiplicatoreTempi As Integer = 1
    Public Property _RoxyOgni As Integer
    Public Property _RifiloSX As Boolean
    Public Property _RifiloDX As Boolean
    ''' <summary>
    ''' Both sizes stay 0 by 0 until the material size is assigned.
    ''' </summary>
    Public Property _MatSizeSX As New System.Windows.Size(0, 0)
    Public Property _MatSizeDX As New System.Windows.Size(0, 0)
    Public Property _cutOnlyIDSX As Integer
    Public Property _cutOnlyIDDX As Integer
    ''' <summary>
    ''' These start True while _DiversoSX and _DiversoDX start False.
    ''' </summary>
    Public Property _UgualeSX As Boolean = True
    Public Property _UgualeDX As Boolean = True
    Public Property _DiversoSX As Boolean
    Public Property _DiversoDX As Boolean
    Public Property CaricamentoAutomatico As Boolean
    Public Property ContatoreFogliTagliati As Integer
    Public Property FogliDaTagliare As Integer
    Public Property VerifyBreakSet As Integer

    'DICHIARAZIONE DEGLI EVENTI
    ''' <summary>
    ''' Evento per visualizzare il numero di pezzi tagliati
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event AggiornaContaPezzi As AggiornaContaPezziEventHandler
    ''' <summary>
    ''' Evento per gestire la barra di progressione lavora con i bottoni
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event RefreshProgBar As RefreshProgBarEventHandler
    ''' <summary>
    ''' Evento che fa arrivare lo stato automation all'interfaccia grafica di mainForm se deve mettere 
    ''' in pausa il taglio a fine pezzo
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event PausaFinePezzoEvent As PausaFinePezzoEventEventHandler
    ''' <summary>
    ''' Evento per gestire i messaggi dell'aspiratore sull'interfaccia grafica
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event MessaggioAspiratore As MessaggioAspiratoreEventHandler
    ''' <summary>
    ''' Evento che gestisce il messaggio di errore generico
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event EccezioneGenerica As EccezioneGenericaEventHandler
    ''' <summary>
    ''' Evento che gestisce le variazioni da fare all'inizio della lavorazione nella window principale
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event InizioLavorazione1 As InizioLavorazione1EventHandler
#End Region


End Class
