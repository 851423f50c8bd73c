Imports VStudioWDLL
Imports VStudioClass
Imports dorvoNix
Imports System.ServiceModel
Imports System.Windows.Forms

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Gestione del change degli elementi - 
    ''' se è attiva tutto viene gestito dalla change  sit, 
    ''' se è false io gestisco manualmente la change ma evito di entrare nella routine.
    ''' </summary>
    Dim GestioneChange As Boolean = True
    ''' <summary>
    ''' Se il passepartout è aperto ed attivo quindi segue gli aggiornamenti, in alcuni momenti diventa falso
    ''' quando per esempio aggiornandolo la finestra viene disattivata.
    ''' </summary>
    Dim Activ As Boolean = False
    Dim tmrHotFolder As New System.Windows.Threading.DispatcherTimer
    Public connessioneeseguita As Boolean = False

    Public MatCodeVXML As String = ""

    ''' <summary>
    ''' The upper bound is 11, so this holds twelve slots, indices 0 to 11. Each slot starts as
    ''' Nothing, not an empty string.
    ''' </summary>
    Dim lstUtensiliSVG(11) As String

    Public passToSave As New WPassepartout(0.0, 0.0)
    ''' <summary>
    ''' WithEvents lets Handles clauses on this field receive its events. Assigning a new instance
    ''' moves those handlers to it.
    ''' </summary>
    Private WithEvents testEventSource As New TestEvent
    Private NumeroFoglioLetturaBordi As Integer = 0
    Private RicalcoloFogliPossibile As Boolean = False
    Private FogliScrittiDaCodice As Boolean = False

    Public Sub New()
        InitializeComponent()
        frmC = Me
    End Sub
End Class
