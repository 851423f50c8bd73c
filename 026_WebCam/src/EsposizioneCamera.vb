' Opens a DirectShow video capture device chosen by its friendly name and reads or changes its
' exposure through COM interop. The constructor enumerates the video input category, reads each
' moniker's name through a property bag, and binds the first match to a filter object that it
' keeps. Leggi and Imposta then use the filter's camera-control interface, returning False when it
' is missing or a call gives a nonzero result. Chiudi drops the interface and releases the filter,
' and it also runs when construction fails.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Public Class EsposizioneCamera



    Private Shared ReadOnly CLSID_SystemDeviceEnum As Guid = New Guid("62BE5D10-60EB-11d0-BD3B-00A0C911CE86")
    Private Shared ReadOnly CLSID_VideoInputDeviceCategory As Guid = New Guid("860BB310-5D01-11d0-BD3B-00A0C911CE86")
    Private Shared ReadOnly IID_IPropertyBag As Guid = New Guid("55272A00-42CB-11CE-8135-00AA004BB851")
    Private Shared ReadOnly IID_IBaseFilter As Guid = New Guid("56a86895-0ad4-11ce-b03a-0020af0ba770")

    Private Const PROPRIETA_ESPOSIZIONE As Integer = 4
    Private Const FLAG_AUTOMATICO As Integer = &H1
    Private Const FLAG_MANUALE As Integer = &H2

    ''' <summary>
    ''' Filtro is the only COM reference this instance owns, and only Chiudi releases it. Controllo
    ''' is a cast of the same object, so it is cleared rather than released.
    ''' </summary>
    Private Filtro As Object = Nothing
    Private Controllo As IAMCameraControl = Nothing


    <ComImportAttribute()> _
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    <Guid("29840822-5B84-11D0-BD3B-00A0C911CE86")> _
    Private Interface ICreateDevEnum

        ''' <summary>
        ''' PreserveSig makes these methods return the HRESULT as an Integer instead of throwing, so
        ''' callers treat any nonzero result as failure.
        ''' </summary>
        <PreserveSig()> _
        Function CreateClassEnumerator(<[In]()> ByRef pType As Guid, <Out()> ByRef ppEnumMoniker As IEnumMoniker, <[In]()> ByVal dwFlags As Integer) As Integer

    End Interface

    <ComImport()> _
    <Guid("55272A00-42CB-11CE-8135-00AA004BB851")> _
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Private Interface IPropertyBag

        <PreserveSig()> _
        Function Read(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszPropName As String, <Out(), MarshalAs(UnmanagedType.Struct)> ByRef pVar As Object, <[In]()> ByVal pErrorLog As IntPtr) As Integer

        <PreserveSig()> _
        Function Write(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszPropName As String, <[In](), MarshalAs(UnmanagedType.Struct)> ByRef pVar As Object) As Integer

    End Interface

    <ComImport()> _
    <Guid("C6E13370-30AC-11D0-A18C-00A0C9118956")> _
    <InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Private Interface IAMCameraControl

        <PreserveSig()> _
        Function GetRange(ByVal Prop As Integer, <Out()> ByRef pMin As Integer, <Out()> ByRef pMax As Integer, <Out()> ByRef pSteppingDelta As Integer, <Out()> ByRef pDefault As Integer, <Out()> ByRef pCapsFlags As Integer) As Integer

        <PreserveSig()> _
        Function [Set](ByVal Prop As Integer, ByVal lValue As Integer, ByVal Flags As Integer) As Integer

        <PreserveSig()> _
        Function [Get](ByVal Prop As Integer, <Out()> ByRef lValue As Integer, <Out()> ByRef Flags As Integer) As Integer

    End Interface


    Public Sub New(ByVal NomeTelecamera As String)

        Try

            Dim dev As ICreateDevEnum = DirectCast(Activator.CreateInstance(Type.GetTypeFromCLSID(CLSID_SystemDeviceEnum)), ICreateDevEnum)

            Dim enumCatDev As IEnumMoniker = Nothing
            Dim CLSIDValore As Guid = CLSID_VideoInputDeviceCategory

            ' A nonzero result, including S_FALSE for an empty category, leaves no enumerator, so
            ' only dev is released and Disponibile stays False.
            If dev.CreateClassEnumerator(CLSIDValore, enumCatDev, 0) <> 0 Then
                Marshal.ReleaseComObject(dev)
                Exit Sub
            End If

            ' Next fills an array, so a one-element buffer fetches one moniker per call, and the
            ' loop ends when Next stops returning 0.
            Dim Monika(0) As System.Runtime.InteropServices.ComTypes.IMoniker

            While enumCatDev.Next(1, Monika, IntPtr.Zero) = 0

                If LeggiNome(Monika(0)) = NomeTelecamera Then
                    Dim ID_IBaseFilter As Guid = IID_IBaseFilter
                    Try
                        Monika(0).BindToObject(Nothing, Nothing, ID_IBaseFilter, Filtro)
                    Catch
                        Marshal.ReleaseComObject(Monika(0))
                        Marshal.ReleaseComObject(enumCatDev)
                        Marshal.ReleaseComObject(dev)
                        Throw
                    End Try
                    ' TryCast gives Nothing when the filter lacks camera control, but Filtro is
                    ' still held until Chiudi.
                    Controllo = TryCast(Filtro, IAMCameraControl)

                    Marshal.ReleaseComObject(Monika(0))
                    Exit While
                End If

                ' Each non-matching moniker is released before the next Next call reuses the
                ' buffer slot.
                Marshal.ReleaseComObject(Monika(0))

            End While

            Marshal.ReleaseComObject(enumCatDev)
            Marshal.ReleaseComObject(dev)

        Catch ex As Exception

            Chiudi()

        End Try

    End Sub


    ''' <summary>
    ''' Any failure gives an empty string instead of an exception, so one unreadable device does not
    ''' stop the enumeration.
    ''' </summary>
    Private Function LeggiNome(ByVal Telecamera As IMoniker) As String

        Dim Risultato As String = ""

        Try

            Dim Cosa As Guid
            Dim TipoOggetto As Object = Nothing
            Cosa = IID_IPropertyBag
            Telecamera.BindToStorage(Nothing, Nothing, Cosa, TipoOggetto)
            Dim PBag As IPropertyBag = DirectCast(TipoOggetto, IPropertyBag)
            Dim bagContentValue As Object = Nothing
            If PBag.Read("FriendlyName", bagContentValue, IntPtr.Zero) = 0 Then
                Risultato = CStr(bagContentValue)
            End If
            Marshal.ReleaseComObject(TipoOggetto)

        Catch ex As Exception

            Risultato = ""

        End Try

        Return Risultato

    End Function


    Public ReadOnly Property Disponibile() As Boolean
        Get
            Return (Controllo IsNot Nothing)
        End Get
    End Property

    Public Function Leggi(ByRef Valore As Integer, ByRef Automatica As Boolean) As Boolean

        If Controllo Is Nothing Then
            Return False
        End If

        Dim Stato As Integer = 0

        If Controllo.Get(PROPRIETA_ESPOSIZIONE, Valore, Stato) <> 0 Then
            Return False
        End If

        ' Only the automatic bit is tested. For example, Stato = 3 gives Automatica = True, and
        ' Stato = 2 gives False.
        If (Stato And FLAG_AUTOMATICO) = FLAG_AUTOMATICO Then
            Automatica = True
        Else
            Automatica = False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Valore is always applied in manual mode first. When Automatica is True, a further call
    ''' switches to the automatic flag. The method stops at the first nonzero result, so calls made
    ''' before that one stay applied.
    ''' </summary>
    Public Function Imposta(ByVal Valore As Integer, ByVal Automatica As Boolean) As Boolean

        If Controllo Is Nothing Then
            Return False
        End If

        If Controllo.Set(PROPRIETA_ESPOSIZIONE, Valore, FLAG_MANUALE) <> 0 Then
            Return False
        End If

        If Controllo.Set(PROPRIETA_ESPOSIZIONE, Valore, FLAG_MANUALE) <> 0 Then
            Return False
        End If

        If Automatica Then
            If Controllo.Set(PROPRIETA_ESPOSIZIONE, Valore, FLAG_AUTOMATICO) <> 0 Then
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Filtro is set to Nothing after release, so a repeated call does nothing. Afterwards
    ''' Disponibile is False, and Leggi and Imposta return False.
    ''' </summary>
    Public Sub Chiudi()

        Controllo = Nothing

        If Filtro IsNot Nothing Then
            Marshal.ReleaseComObject(Filtro)
            Filtro = Nothing
        End If

    End Sub


End Class
