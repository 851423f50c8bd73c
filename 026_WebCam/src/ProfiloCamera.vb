''' <summary>
''' Copies camera adjustments between a named camera and a ParameterSet profile, in both directions.
''' Each adjustment is reached through its own RegolazioneCamera, opened for one adjustment type and
''' closed with Chiudi right after use, so no camera handle outlives a single step. Writing clamps
''' each value to the range the camera reports and turns on automatic mode only where that range
''' read also returns its flag set; exposure time and RGB white-balance gains are then handled as
''' special cases. Reading changes a profile field only when its read succeeds, and saves -1 as
''' exposure time when the time adds nothing beyond the exposure value.
''' </summary>
Module ProfiloCamera
    ''' <summary>
    ''' Opens the white-balance adjustment just to ask whether it exposes separate RGB gains, then
    ''' closes it again.
    ''' </summary>
    Function TelecameraConGuadagniRgb(ByVal NomeTelecamera As String) As Boolean
        Dim Regolazione As WebCam.RegolazioneCamera
        Regolazione = New WebCam.RegolazioneCamera(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.BilanciamentoBianco)
        TelecameraConGuadagniRgb = Regolazione.GuadagniRgbDisponibili
        Regolazione.Chiudi()
        Regolazione = Nothing
    End Function

    Sub ScriviProfilo(ByVal NomeTelecamera As String, ByVal Profilo As ParameterSet)
        ' The eight ordinary adjustments go through ScriviRegolazione, so each one is clamped and
        ' auto-checked on its own; exposure mode and value are written here, before the explicit
        ' exposure time below.
        ScriviRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Luminosita, Profilo.Brightness, Profilo.AutoBright)
        ScriviRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Contrasto, Profilo.Contrast, Profilo.AutoContrast)
        ScriviRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Tonalita, Profilo.Hue, Profilo.AutoHue)
        ScriviRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Saturazione, Profilo.Saturation, Profilo.AutoSaturation)
        ScriviRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Nitidezza, Profilo.Sharpness, Profilo.AutoSharpness)
        ScriviRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Gamma, Profilo.Gamma, Profilo.AutoGamma)
        ScriviRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Controluce, Profilo.BklightComp, Profilo.AutoBklightComp)
        ScriviRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Esposizione, Profilo.Exposure, Profilo.AutoExposure)
        ' A negative ExposureTime, such as the -1 that LeggiProfilo saves, means no explicit time,
        ' so only the exposure value written above applies.
        If Not Profilo.AutoExposure And Profilo.ExposureTime >= 0 Then
            Dim Regolazione As WebCam.RegolazioneCamera
            Regolazione = New WebCam.RegolazioneCamera(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Esposizione)
            Regolazione.ImpostaTempoEsposizione(Profilo.ExposureTime)
            Regolazione.Chiudi()
            Regolazione = Nothing
        End If

        Dim Regolazione2 As WebCam.RegolazioneCamera
        Regolazione2 = New WebCam.RegolazioneCamera(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.BilanciamentoBianco)
        ' Gains are written only in manual mode with all three gains non-negative; in every other
        ' case only the auto/manual mode is sent.
        If Not Profilo.AutoWhiteBalance And Profilo.WhiteBalanceRed >= 0 And Profilo.WhiteBalanceGreen >= 0 And Profilo.WhiteBalanceBlue >= 0 Then
            Call Regolazione2.ImpostaGuadagniRgb(Profilo.WhiteBalanceRed, Profilo.WhiteBalanceGreen, Profilo.WhiteBalanceBlue)
        Else
            Call Regolazione2.ImpostaSoloModo(Profilo.AutoWhiteBalance)
        End If
        Regolazione2.Chiudi()
        Regolazione2 = Nothing
    End Sub

    ''' <summary>
    ''' If LeggiIntervallo fails, nothing is written, but the handle is still closed.
    ''' </summary>
    Private Sub ScriviRegolazione(ByVal NomeTelecamera As String, ByVal Tipo As WebCam.RegolazioneCamera.TipoRegolazione, ByVal Valore As Single, ByVal Automatica As Boolean)
        Dim Regolazione As WebCam.RegolazioneCamera
        Dim PossoScrivere As Boolean
        Dim Min As Integer, Max As Integer, Prdef As Integer, Step_ As Integer
        Dim Flag As Boolean

        Regolazione = New WebCam.RegolazioneCamera(NomeTelecamera, Tipo)
        PossoScrivere = Regolazione.LeggiIntervallo(Min, Max, Step_, Prdef, Flag)
        If PossoScrivere Then
            Dim ValoreVero As Integer
            ' CInt rounds to the nearest integer, with halves going to even: 2.5 becomes 2.
            ' Clamping example: with a range of 0 to 255, a value of 300.4 becomes 300 and then
            ' 255.
            ValoreVero = CInt(Valore)
            If ValoreVero < Min Then ValoreVero = Min
            If ValoreVero > Max Then ValoreVero = Max
            Dim AutomaticaVera As Boolean
            AutomaticaVera = False
            ' Automatic mode needs both the profile's request and the flag from LeggiIntervallo;
            ' otherwise the value is written in manual mode.
            If Automatica And Flag Then AutomaticaVera = True
            Regolazione.Imposta(ValoreVero, AutomaticaVera)
        End If
        Regolazione.Chiudi()
        Regolazione = Nothing
    End Sub

    ''' <summary>
    ''' Valore and Automatica are reused for every read, but they are copied into the profile only
    ''' when that read reports success, so failed reads leave the old profile fields in place.
    ''' </summary>
    Sub LeggiProfilo(ByVal NomeTelecamera As String, ByVal Profilo As ParameterSet)
        Dim Valore As Integer
        Dim Automatica As Boolean
        Dim Letto As Boolean
        '
        Letto = LeggiRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Luminosita, Valore, Automatica)
        If Letto Then
            Profilo.Brightness = Valore
            Profilo.AutoBright = Automatica
        End If
        Letto = LeggiRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Contrasto, Valore, Automatica)
        If Letto Then
            Profilo.Contrast = Valore
            Profilo.AutoContrast = Automatica
        End If
        Letto = LeggiRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Tonalita, Valore, Automatica)
        If Letto Then
            Profilo.Hue = Valore
            Profilo.AutoHue = Automatica
        End If
        Letto = LeggiRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Saturazione, Valore, Automatica)
        If Letto Then
            Profilo.Saturation = Valore
            Profilo.AutoSaturation = Automatica
        End If
        Letto = LeggiRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Nitidezza, Valore, Automatica)
        If Letto Then
            Profilo.Sharpness = Valore
            Profilo.AutoSharpness = Automatica
        End If
        Letto = LeggiRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Gamma, Valore, Automatica)
        If Letto Then
            Profilo.Gamma = Valore
            Profilo.AutoGamma = Automatica
        End If
        Letto = LeggiRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Controluce, Valore, Automatica)
        If Letto Then
            Profilo.BklightComp = Valore
            Profilo.AutoBklightComp = Automatica
        End If
        Letto = LeggiRegolazione(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Esposizione, Valore, Automatica)
        If Letto Then
            Profilo.Exposure = Valore
            Profilo.AutoExposure = Automatica
            ' The exposure time is looked up only after the exposure read has succeeded, and it
            ' reuses the value and mode just read.
            Profilo.ExposureTime = TempoEsposizioneDaSalvare(NomeTelecamera, Valore, Automatica)
        End If

        Dim Regolazione As WebCam.RegolazioneCamera
        '
        Regolazione = New WebCam.RegolazioneCamera(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.BilanciamentoBianco)
        ' One white-balance handle serves both the mode/value read and the RGB gain read, and each
        ' read updates the profile independently.
        Letto = Regolazione.Leggi(Valore, Automatica)
        If Letto Then
            Profilo.WhiteBalance = Valore
            Profilo.AutoWhiteBalance = Automatica
        End If
        Dim Rosso As Integer, Verde As Integer, Blu As Integer
        Letto = Regolazione.LeggiGuadagniRgb(Rosso, Verde, Blu)
        If Letto Then
            Profilo.WhiteBalanceRed = Rosso
            Profilo.WhiteBalanceGreen = Verde
            Profilo.WhiteBalanceBlue = Blu
        End If
        Regolazione.Chiudi()
        Regolazione = Nothing
    End Sub

    ''' <summary>
    ''' Returns -1 in automatic mode, when the time cannot be read, or when the time equals the one
    ''' estimated from the exposure value; otherwise it returns the time that was read.
    ''' </summary>
    Private Function TempoEsposizioneDaSalvare(ByVal NomeTelecamera As String, ByVal Valore As Integer, ByVal Automatica As Boolean) As Integer
        Dim Regolazione As WebCam.RegolazioneCamera
        Dim TempoEsposizione As Integer, Letto As Boolean

        If Automatica Then
            TempoEsposizioneDaSalvare = -1
            Exit Function
        End If

        Regolazione = New WebCam.RegolazioneCamera(NomeTelecamera, WebCam.RegolazioneCamera.TipoRegolazione.Esposizione)
        Letto = Regolazione.LeggiTempoEsposizione(TempoEsposizione)
        ' The handle is closed before the result is checked, so it is released on both paths.
        Regolazione.Chiudi()
        If Not Letto Then
            TempoEsposizioneDaSalvare = -1
            Exit Function
        End If
        Dim TempoStimato As Integer
        ' Estimate is floor(2^Valore * 10000): Valore 0 gives 10000, Valore -3 gives 1250, and
        ' Valore -13 gives floor(1.22...) = 1.
        TempoStimato = CInt(System.Math.Floor(System.Math.Pow(2, Valore) * 10000))
        If TempoEsposizione = TempoStimato Then
            TempoEsposizioneDaSalvare = -1
        Else
            TempoEsposizioneDaSalvare = TempoEsposizione
        End If
    End Function

    ''' <summary>
    ''' Opens, reads and closes one adjustment, returning Leggi's success; the ByRef outputs hold
    ''' whatever Leggi left in them.
    ''' </summary>
    Private Function LeggiRegolazione(ByVal NomeTelecamera As String, ByVal Tipo As WebCam.RegolazioneCamera.TipoRegolazione, ByRef Valore As Integer, ByRef Automatica As Boolean) As Boolean
        Dim Regolazione As WebCam.RegolazioneCamera
        '
        Regolazione = New WebCam.RegolazioneCamera(NomeTelecamera, Tipo)
        LeggiRegolazione = Regolazione.Leggi(Valore, Automatica)
        Regolazione.Chiudi()
        Regolazione = Nothing
    End Function

End Module
