Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

''' <summary>
''' One picture setting of a DirectShow camera, found by its friendly name as in EsposizioneCamera: exposure
''' through IAMCameraControl, the others through IAMVideoProcAmp. Where the camera, the setting or COM itself is
''' missing, Disponibile is False and every call returns False, so the callers fall back to the camera control.
''' Exposure time and separate RGB gains have no standard DirectShow interface: they are reported as not offered.
''' </summary>
Public Class RegolazioneCamera

    ''' <summary>
    ''' The constructor turns each value into a DirectShow property number. A value added here
    ''' without a matching Case leaves Proprieta at 0 and, not being Esposizione, is read through
    ''' IAMVideoProcAmp, so it would act on brightness.
    ''' </summary>
    Public Enum TipoRegolazione
        Luminosita
        Contrasto
        Tonalita
        Saturazione
        Nitidezza
        Gamma
        Controluce
        Esposizione
        BilanciamentoBianco
    End Enum

    Private Shared ReadOnly CLSID_SystemDeviceEnum As Guid = New Guid("62BE5D10-60EB-11d0-BD3B-00A0C911CE86")
    Private Shared ReadOnly CLSID_VideoInputDeviceCategory As Guid = New Guid("860BB310-5D01-11d0-BD3B-00A0C911CE86")
    Private Shared ReadOnly IID_IPropertyBag As Guid = New Guid("55272A00-42CB-11CE-8135-00AA004BB851")
    Private Shared ReadOnly IID_IBaseFilter As Guid = New Guid("56a86895-0ad4-11ce-b03a-0020af0ba770")

    ''' <summary>
    ''' 4 is Exposure in CameraControlProperty, but the same number is Sharpness in
    ''' VideoProcAmpProperty, so Tipo, not Proprieta, decides which interface is bound.
    ''' </summary>
    Private Const PROPRIETA_ESPOSIZIONE As Integer = 4
    ''' <summary>
    ''' These bit values serve both interfaces (auto 1, manual 2). GetRange reports in its caps
    ''' flags which modes the device supports, while Get reports which one is in force.
    ''' </summary>
    Private Const FLAG_AUTOMATICO As Integer = &H1
    Private Const FLAG_MANUALE As Integer = &H2

    ''' <summary>
    ''' ControlloCamera or ControlloVideo is a cast of this same COM object, so it stays referenced
    ''' until Chiudi releases it.
    ''' </summary>
    Private Filtro As Object = Nothing
    ''' <summary>
    ''' The constructor sets at most one of the two, chosen by Tipo. When both are Nothing, every
    ''' private wrapper returns -1 and each public call returns False.
    ''' </summary>
    Private ControlloCamera As IAMCameraControl = Nothing
    Private ControlloVideo As IAMVideoProcAmp = Nothing
    Private Proprieta As Integer

    ''' <summary>
    ''' PreserveSig makes these methods return the HRESULT instead of throwing, which is why every
    ''' caller compares the result with 0 (S_OK).
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("29840822-5B84-11D0-BD3B-00A0C911CE86")>
    Private Interface ICreateDevEnum
        <PreserveSig()>
        Function CreateClassEnumerator(<[In]()> ByRef pType As Guid, <Out()> ByRef ppEnumMoniker As IEnumMoniker, <[In]()> ByVal dwFlags As Integer) As Integer
    End Interface

    <ComImport(), Guid("55272A00-42CB-11CE-8135-00AA004BB851"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IPropertyBag
        <PreserveSig()>
        Function Read(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszPropName As String, <Out(), MarshalAs(UnmanagedType.Struct)> ByRef pVar As Object, <[In]()> ByVal pErrorLog As IntPtr) As Integer
        <PreserveSig()>
        Function Write(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal pszPropName As String, <[In](), MarshalAs(UnmanagedType.Struct)> ByRef pVar As Object) As Integer
    End Interface

    ''' <summary>
    ''' The methods are declared in the native vtable order (GetRange, Set, Get), as in
    ''' IAMVideoProcAmp below. Reordering them or inserting one would call the wrong slot.
    ''' </summary>
    <ComImport(), Guid("C6E13370-30AC-11D0-A18C-00A0C9118956"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IAMCameraControl
        <PreserveSig()>
        Function GetRange(ByVal Prop As Integer, <Out()> ByRef pMin As Integer, <Out()> ByRef pMax As Integer, <Out()> ByRef pSteppingDelta As Integer, <Out()> ByRef pDefault As Integer, <Out()> ByRef pCapsFlags As Integer) As Integer
        <PreserveSig()>
        Function [Set](ByVal Prop As Integer, ByVal lValue As Integer, ByVal Flags As Integer) As Integer
        <PreserveSig()>
        Function [Get](ByVal Prop As Integer, <Out()> ByRef lValue As Integer, <Out()> ByRef Flags As Integer) As Integer
    End Interface

    <ComImport(), Guid("C6E13360-30AC-11D0-A18C-00A0C9118956"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IAMVideoProcAmp
        <PreserveSig()>
        Function GetRange(ByVal Prop As Integer, <Out()> ByRef pMin As Integer, <Out()> ByRef pMax As Integer, <Out()> ByRef pSteppingDelta As Integer, <Out()> ByRef pDefault As Integer, <Out()> ByRef pCapsFlags As Integer) As Integer
        <PreserveSig()>
        Function [Set](ByVal Prop As Integer, ByVal lValue As Integer, ByVal Flags As Integer) As Integer
        <PreserveSig()>
        Function [Get](ByVal Prop As Integer, <Out()> ByRef lValue As Integer, <Out()> ByRef Flags As Integer) As Integer
    End Interface

    Public Sub New(ByVal NomeTelecamera As String, ByVal Tipo As TipoRegolazione)
        ' VideoProcAmpProperty: Brightness 0, Contrast 1, Hue 2, Saturation 3, Sharpness 4, Gamma 5,
        ' WhiteBalance 7, BacklightCompensation 8.
        Select Case Tipo
            Case TipoRegolazione.Luminosita : Proprieta = 0
            Case TipoRegolazione.Contrasto : Proprieta = 1
            Case TipoRegolazione.Tonalita : Proprieta = 2
            Case TipoRegolazione.Saturazione : Proprieta = 3
            Case TipoRegolazione.Nitidezza : Proprieta = 4
            Case TipoRegolazione.Gamma : Proprieta = 5
            Case TipoRegolazione.BilanciamentoBianco : Proprieta = 7
            Case TipoRegolazione.Controluce : Proprieta = 8
            Case TipoRegolazione.Esposizione : Proprieta = PROPRIETA_ESPOSIZIONE
        End Select
        ' Without Windows there is no COM (Mono ends the process when a COM class is created): not available.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Exit Sub
        Try
            Dim dev As ICreateDevEnum = DirectCast(Activator.CreateInstance(Type.GetTypeFromCLSID(CLSID_SystemDeviceEnum)), ICreateDevEnum)
            Dim enumCatDev As IEnumMoniker = Nothing
            Dim CLSIDValore As Guid = CLSID_VideoInputDeviceCategory
            ' A non-zero result covers both an error and S_FALSE, which comes back with no
            ' enumerator when no video input device exists.
            If dev.CreateClassEnumerator(CLSIDValore, enumCatDev, 0) <> 0 Then
                Marshal.ReleaseComObject(dev)
                Exit Sub
            End If
            ' Next fills an array, so a one-element array takes one moniker per call. The loop
            ' ends when Next stops returning S_OK after the last device.
            Dim Monika(0) As IMoniker
            While enumCatDev.Next(1, Monika, IntPtr.Zero) = 0
                ' The first device in enumeration order whose friendly name equals NomeTelecamera
                ' is bound. Any later device with the same name is never reached.
                If LeggiNome(Monika(0)) = NomeTelecamera Then
                    Dim ID_IBaseFilter As Guid = IID_IBaseFilter
                    Try
                        Monika(0).BindToObject(Nothing, Nothing, ID_IBaseFilter, Filtro)
                    Catch
                        ' The moniker, the enumerator and the device enumerator are released
                        ' before rethrowing. The outer Catch then calls Chiudi, so no exception
                        ' leaves the constructor.
                        Marshal.ReleaseComObject(Monika(0))
                        Marshal.ReleaseComObject(enumCatDev)
                        Marshal.ReleaseComObject(dev)
                        Throw
                    End Try
                    If Tipo = TipoRegolazione.Esposizione Then
                        ' TryCast yields Nothing when the filter lacks the interface. Filtro stays
                        ' bound, but the setting is reported as unavailable.
                        ControlloCamera = TryCast(Filtro, IAMCameraControl)
                    Else
                        ControlloVideo = TryCast(Filtro, IAMVideoProcAmp)
                    End If
                    ' Released here because Exit While skips the release at the end of the loop
                    ' body.
                    Marshal.ReleaseComObject(Monika(0))
                    Exit While
                End If
                Marshal.ReleaseComObject(Monika(0))
            End While
            ' When no name matched, Filtro and both controls are still Nothing.
            Marshal.ReleaseComObject(enumCatDev)
            Marshal.ReleaseComObject(dev)
        Catch ex As Exception
            ' Any exception from COM activation, enumeration or binding ends here. Chiudi releases
            ' Filtro if it was already bound.
            Chiudi()
        End Try
    End Sub

    ''' <summary>
    ''' Reads FriendlyName from the device's property bag. Any failure, a missing name included,
    ''' gives "", so that device simply fails the name comparison.
    ''' </summary>
    Private Function LeggiNome(ByVal Telecamera As IMoniker) As String
        Try
            Dim Cosa As Guid = IID_IPropertyBag
            Dim TipoOggetto As Object = Nothing
            Telecamera.BindToStorage(Nothing, Nothing, Cosa, TipoOggetto)
            Dim Valore As Object = Nothing
            Dim Risultato As String = ""
            ' Read returns 0 only when the name was found; otherwise Valore stays Nothing and ""
            ' is returned.
            If DirectCast(TipoOggetto, IPropertyBag).Read("FriendlyName", Valore, IntPtr.Zero) = 0 Then Risultato = CStr(Valore)
            Marshal.ReleaseComObject(TipoOggetto)
            Return Risultato
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>True when the camera offers this setting.</summary>
    Public ReadOnly Property Disponibile() As Boolean
        Get
            ' The range itself is thrown away and only the success of LeggiIntervallo counts. The
            ' device is queried again at every read of this property.
            Dim Min As Integer, Max As Integer, Passo As Integer, Prdef As Integer, Auto As Boolean
            Return LeggiIntervallo(Min, Max, Passo, Prdef, Auto)
        End Get
    End Property

    Public ReadOnly Property GuadagniRgbDisponibili() As Boolean
        Get
            ' Always False: separate RGB gains are never offered, in step with the gain methods
            ' below.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' These three wrappers send Proprieta to whichever interface was bound, IAMCameraControl
    ''' first. The value -1 stands for "nothing bound" and, being non-zero, makes every public
    ''' caller return False.
    ''' </summary>
    Private Function GetRange(ByRef Min As Integer, ByRef Max As Integer, ByRef Passo As Integer, ByRef Prdef As Integer, ByRef Flags As Integer) As Integer
        If ControlloCamera IsNot Nothing Then Return ControlloCamera.GetRange(Proprieta, Min, Max, Passo, Prdef, Flags)
        If ControlloVideo IsNot Nothing Then Return ControlloVideo.GetRange(Proprieta, Min, Max, Passo, Prdef, Flags)
        Return -1
    End Function

    Private Function SetValore(ByVal Valore As Integer, ByVal Flags As Integer) As Integer
        If ControlloCamera IsNot Nothing Then Return ControlloCamera.Set(Proprieta, Valore, Flags)
        If ControlloVideo IsNot Nothing Then Return ControlloVideo.Set(Proprieta, Valore, Flags)
        Return -1
    End Function

    Private Function GetValore(ByRef Valore As Integer, ByRef Flags As Integer) As Integer
        If ControlloCamera IsNot Nothing Then Return ControlloCamera.Get(Proprieta, Valore, Flags)
        If ControlloVideo IsNot Nothing Then Return ControlloVideo.Get(Proprieta, Valore, Flags)
        Return -1
    End Function

    ''' <summary>Range in the DirectShow order: minimum, maximum, step, default, and whether automatic is offered.</summary>
    Public Function LeggiIntervallo(ByRef Min As Integer, ByRef Max As Integer, ByRef Passo As Integer, ByRef Prdef As Integer, ByRef AutoDisponibile As Boolean) As Boolean
        Dim Flags As Integer = 0
        If GetRange(Min, Max, Passo, Prdef, Flags) <> 0 Then Return False
        ' Bit 1 of the caps flags tells whether automatic mode is supported: Flags 3 (auto and
        ' manual) gives True, Flags 2 (manual only) gives False. On failure AutoDisponibile keeps
        ' what the caller passed.
        AutoDisponibile = (Flags And FLAG_AUTOMATICO) = FLAG_AUTOMATICO
        Return True
    End Function

    Public Function Leggi(ByRef Valore As Integer, ByRef Automatica As Boolean) As Boolean
        Dim Stato As Integer = 0
        If GetValore(Valore, Stato) <> 0 Then Return False
        ' Here the flags give the mode in force: Stato 1 gives True, Stato 2 gives False.
        Automatica = (Stato And FLAG_AUTOMATICO) = FLAG_AUTOMATICO
        Return True
    End Function

    ''' <summary>Writes the value as manual, then hands it to automatic control when asked.</summary>
    Public Function Imposta(ByVal Valore As Integer, ByVal Automatica As Boolean) As Boolean
        ' The value is written as manual first, so it lands even when automatic is asked for next.
        If SetValore(Valore, FLAG_MANUALE) <> 0 Then Return False
        ' If this second call fails, the result is False even though the value is already set in
        ' manual mode.
        If Automatica Then Return SetValore(Valore, FLAG_AUTOMATICO) = 0
        Return True
    End Function

    ''' <summary>Switches between automatic and manual, keeping the current value.</summary>
    Public Function ImpostaSoloModo(ByVal Automatica As Boolean) As Boolean
        Dim Valore As Integer = 0, Stato As Integer = 0
        ' The current value is read back and written again with only the flag changed: value 120
        ' in manual becomes 120 with the auto flag. If the read fails, nothing is written.
        If GetValore(Valore, Stato) <> 0 Then Return False
        Return SetValore(Valore, If(Automatica, FLAG_AUTOMATICO, FLAG_MANUALE)) = 0
    End Function

    ''' <summary>
    ''' This method and the four below always return False and leave their ByRef arguments
    ''' untouched.
    ''' </summary>
    Public Function LeggiTempoEsposizione(ByRef TempoEsposizione As Integer) As Boolean
        Return False
    End Function

    Public Function ImpostaTempoEsposizione(ByVal TempoEsposizione As Integer) As Boolean
        Return False
    End Function

    Public Function LeggiIntervalloGuadagni(ByRef Min As Integer, ByRef Max As Integer) As Boolean
        Return False
    End Function

    Public Function LeggiGuadagniRgb(ByRef Rosso As Integer, ByRef Verde As Integer, ByRef Blu As Integer) As Boolean
        Return False
    End Function

    Public Function ImpostaGuadagniRgb(ByVal Rosso As Integer, ByVal Verde As Integer, ByVal Blu As Integer) As Boolean
        Return False
    End Function

    Public Sub Chiudi()
        ' Both controls are casts of Filtro, so they are dropped before the COM object behind them
        ' is released.
        ControlloCamera = Nothing
        ControlloVideo = Nothing
        ' Checking Filtro makes a second call do nothing. After Chiudi every method returns False.
        If Filtro IsNot Nothing Then
            Marshal.ReleaseComObject(Filtro)
            Filtro = Nothing
        End If
    End Sub

End Class
