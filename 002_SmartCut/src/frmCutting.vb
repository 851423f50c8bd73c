Option Strict On
Imports ZenviTroWDLL.PrinterAPI
Imports ZenviTroWDLL
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.IO.Pipes
Imports System.ServiceModel

Imports System.ServiceModel.Description
Imports System.Runtime.InteropServices


Imports Microsoft.Win32.SafeHandles
Imports System.Security.Permissions
Imports ZenviTroWDLL.PrinterAPI.API
Imports ZenviTroWDLL.VTESTConn

Imports System.Data.SqlClient




'aggiungo per inhibit

Partial Public Class frmCutting
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector

    ''' <summary>
    ''' The return value of ShowWindow is whether the window was visible before the call, not
    ''' whether the call succeeded. hWnd must be a native window handle; for a WPF window that is
    ''' the WindowInteropHelper handle, which is zero until the window's source has been created.
    ''' </summary>
    <DllImport("user32.dll")> _
    Private Shared Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
    End Function

    Private ControLoaded As Boolean
    Private LinguaImpostata As Boolean
    Public Initializing As Boolean
    'Dichiarazioni OTTOBRE 2019
    ''' <summary>
    ''' A default Color is all-zero ARGB, which is fully transparent. A brush made from colore
    ''' before it is assigned draws nothing.
    ''' </summary>
    Private colore As System.Windows.Media.Color
    ''' <summary>
    ''' Under Option Strict On a field typed Object allows no late-bound member calls or implicit
    ''' narrowing, so any use of ODG must first cast it to a concrete type with CType, DirectCast or
    ''' TryCast.
    ''' </summary>
    Private ODG As Object
    ''' <summary>
    ''' bw is not declared WithEvents, so a Handles bw.DoWork clause will not compile and handlers
    ''' must be attached with AddHandler. DoWork runs on a thread-pool thread, where touching any
    ''' control of this window throws InvalidOperationException. Work that has to reach the UI
    ''' belongs in ProgressChanged or RunWorkerCompleted, which are raised back on the UI thread
    ''' when RunWorkerAsync is called from it.
    ''' </summary>
    Private bw As BackgroundWorker
    ''' <summary>
    ''' The pipe server holds an operating-system handle until it is disposed. A blocking wait for a
    ''' client called on the UI thread would freeze the window, so such waits belong on another
    ''' thread.
    ''' </summary>
    Private pipeserver As NamedPipeServerStream
    'apr2020
    ''' <summary>
    ''' Both UltimaFotoBordo times start at Date.MinValue, so they compare equal until one of them
    ''' is first assigned.
    ''' </summary>
    Private UltimaFotoBordoOraRichiesta As Date
    Private UltimaFotoBordoOraPronta As Date
    ''' <summary>
    ''' UltimaFotoBordoMacchina, UltimaFotoBordoPixel and UltimaFotoBordoReale are structures that
    ''' start at (0,0). An unset point therefore cannot be told apart from a real reading at the
    ''' origin.
    ''' </summary>
    Private UltimaFotoBordoMacchina As System.Windows.Point
    Private UltimaFotoBordoPixel As System.Windows.Point
    Private UltimaFotoBordoReale As System.Windows.Point
    'chiodi ottobre2020
    ''' <summary>
    ''' 7 is the Win32 SW_SHOWMINNOACTIVE code for ShowWindow: the target window is minimised
    ''' without being activated, so keyboard focus stays on the currently active window.
    ''' </summary>
    Private Const SW_SHOWMINNOACTIVE As Integer = 7

    'dic apr2021

    ''' <summary>
    ''' These fields are assigned from the XAML elements with the same x:Name when the component is
    ''' connected. Renaming a field without renaming the element, or changing its type away from the
    ''' element's type, breaks that wiring: the field stays Nothing or the cast fails at load.
    ''' frmCutInterface is typed as this window class itself, so Handles clauses on it receive the
    ''' window's own events.
    ''' </summary>
    ''' <summary>
    ''' Station 1 has twelve layer rows, each made of the same six controls: lblN, cbxEnN, txtLN,
    ''' cmdMatN, cmdMDBN and cbxReverseN, with N from 1 to 12. Adding a layer means adding all six,
    ''' here and in the XAML.
    ''' </summary>
    ''' <summary>
    ''' Only nine layer images exist per station, imgL1 to imgL9, against twelve layer rows. Their
    ''' order of declaration here has no effect.
    ''' </summary>
    ''' <summary>
    ''' Station 2 repeats the twelve layer rows with a _2 suffix. Each control is a separate
    ''' instance from its station-1 counterpart.
    ''' </summary>
    ''' <summary>
    ''' This station-2 label is named lbl9__2, with two underscores, unlike every other station-2
    ''' name, which has one. Code or XAML that builds or looks up names by pattern must allow for
    ''' it.
    ''' </summary>
    ''' <summary>
    ''' The right-hand outside and multiple tabs mirror the left-hand ones, but the names do not
    ''' follow one rule: grdOutsideRighe against grdOutsideLeft, cbxOutsideCut1 against
    ''' cbxOutsidecut, Label5 and Label6 against lblDistX and lblDistY, Button1 against Button2, and
    ''' Button11 against cmdClearMulti. A change to one side needs its counterpart found by role,
    ''' not by name.
    ''' </summary>
    ''' <summary>
    ''' Station 2 has the same nine layer images with a _2 suffix.
    ''' </summary>
    ''' <summary>
    ''' A Canvas does no layout of its own: each child appears at the position set by its
    ''' Canvas.Left and Canvas.Top values, so drawing code must compute every coordinate itself.
    ''' </summary>
    ''' <summary>
    ''' WPF radio buttons in the same parent panel form one exclusive group unless a GroupName is
    ''' set, so checking one of these three unchecks the other two.
    ''' </summary>
    ''' <summary>
    ''' TabItemAbbassa and the later TabItemVuoto, TabItemAspiratore, TabItemAttesaVuoto,
    ''' TabItemError, TabItemConnection, TabItemMessLav, TabItemIniLav and TabItemSplash are all
    ''' declared as Grid, so only Grid and Panel members can be used on them, and casting them to
    ''' TabItem fails.
    ''' </summary>
    ''' <summary>
    ''' Slider.Value is a Double, and under Option Strict it needs an explicit conversion before it
    ''' is used as an Integer.
    ''' </summary>

End Class
