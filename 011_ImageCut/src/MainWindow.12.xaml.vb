' Drives a CNC machine from the main window. Every command goes through OutCommand, which
' normalizes the text, sends it with CallTxCnc and keeps the reply in PlcResponse, where Ingresso
' reads it. Roxy loads a fresh MachineModel into the shared Machine field and builds a long
' startup sequence from the raise, clamp and speed helpers, then waits on AttendiFIFOVuota. One
' timer handler turns held keyboard keys into the direction button handlers. Another steps through
' a three-stage sequence driven by .dat flag files, and SetVelocità depends on Machine.lastSpeed,
' which Roxy resets.
Imports VStudioWDLL.VariabiliGlobali
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL.VariabiliCNC
Imports System.ComponentModel
Imports System.Text
Imports System.IO
Imports System.Xml.Serialization
Imports VStudioWDLL
Imports System.Windows
Imports System.Windows.Input
Imports System.Threading
Imports System.Windows.Markup
Imports System.Windows.Ink
Imports System.Windows.Threading
Imports System.Windows.Shapes
Imports System.Runtime.InteropServices
Imports System.Windows.Media

Partial Public Class MainWindow

    Inherits Window

    ''' <summary>
    ''' Polls the keyboard on each tick and uses precTasto to fire a button handler only on the tick
    ''' a key is first seen down, and the release handler only on the first tick it is seen up.
    ''' </summary>
    Private Sub TimerFrecceTick(ByVal sender As Object, ByVal e As EventArgs)


        ' Stays Key.None when none of the watched keys is down. When several are held, each later
        ' check overwrites it, so the priority is End, then Right, Left, Up and Down.
        Dim Tasto As Key
        If Keyboard.IsKeyDown(Key.Down) Then
            If precTasto <> Key.Down Then
                Tasto = Key.Down
                cmdDown_MouseDown(Me, Nothing)
            Else
                Tasto = Key.Down
            End If
        Else
            ' Every arrow key's release goes to cmdZPiu_MouseUp, whichever direction was pressed.
            If precTasto = Key.Down Then
                cmdZPiu_MouseUp(Me, Nothing)
            End If
        End If

        If Keyboard.IsKeyDown(Key.Up) Then
            If precTasto <> Key.Up Then
                Tasto = Key.Up
                cmdUp_MouseDown(Me, Nothing)
            Else
                Tasto = Key.Up
            End If
        Else
            If precTasto = Key.Up Then
                cmdZPiu_MouseUp(Me, Nothing)
            End If
        End If
        If Keyboard.IsKeyDown(Key.Left) Then
            If precTasto <> Key.Left Then
                Tasto = Key.Left
                cmdLeft_MouseDown(Me, Nothing)
            Else
                Tasto = Key.Left
            End If
        Else
            If precTasto = Key.Left Then
                cmdZPiu_MouseUp(Me, Nothing)
            End If
        End If
        If Keyboard.IsKeyDown(Key.Right) Then
            If precTasto <> Key.Right Then
                Tasto = Key.Right
                cmdRight_MouseDown(Me, Nothing)
            Else
                Tasto = Key.Right
            End If
        Else
            If precTasto = Key.Right Then
                cmdZPiu_MouseUp(Me, Nothing)
            End If
        End If
        ' End has no release branch; it calls cmdFound_Click once per press, and only while one of
        ' the reading or positioning flags is set.
        If Keyboard.IsKeyDown(Key.End) Then
            If precTasto <> Key.End Then
                Tasto = Key.End
                If (letturaInCorso) Or RiposizionamentoPerQRCode Or LetturaQRinCorso Or LetturaBordiON Or LetturaCornerON Then
                    cmdFound_Click(Me, Nothing)
                End If
            Else
                Tasto = Key.End
            End If
        End If
        ' Remembering this tick's key is what turns the next tick into a "still held" case instead
        ' of a new press.
        precTasto = Tasto
    End Sub

    ''' <summary>
    ''' Runs a three-stage state machine on UltimaOperazione. Each stage waits until its flag file
    ''' is gone, acts, creates the next flag file and advances the stage.
    ''' </summary>
    Private Sub TimerCrociniTick(ByVal sender As Object, ByVal e As EventArgs)
        Dim X, Y As Single
        Dim Xnew, Ynew As Double
        Select Case UltimaOperazione
            Case 1
                ' Stage 1 runs only once M1.dat no longer exists; until then each tick does
                ' nothing.
                If Not System.IO.File.Exists(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\M1.dat") Then
                    X = lstMk3Point(1).X
                    Y = lstMk3Point(1).Y
                    ' The X and Y of point 0 are read crosswise here. Example: point 0 = (X 10, Y
                    ' 20), XReale 25, YReale 12 gives Xnew 20 and Ynew 10, so point 1 at (100, 50)
                    ' becomes (105, 52).
                    Xnew = Me.lstMk3Point(0).Y
                    Ynew = Me.lstMk3Point(0).X
                    X = CSng(X + (XReale - Xnew))
                    Y = CSng(Y + (YReale - Ynew))

                    Dim retStr As New StringBuilder(200)

                    ' Str formats with a period decimal separator and a leading space for positive
                    ' numbers, so the text reads like "G0 X 105 Y 52".
                    Dim v As Long = CallTxCnc("G0 X" & Str(X) & " Y" & Str(Y) & " F" & CStr(VariabiliGlobali.ICSetting.SearchSpeedNext) & vbCr, retStr)
                    AttendiFineIstruzioni()
                    ' Writing empty text creates an empty M2.dat, which stage 2 then waits to see
                    ' removed.
                    System.IO.File.AppendAllText(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\M2.dat", "")
                    UltimaOperazione = 2
                End If
            Case 2
                If Not System.IO.File.Exists(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\M2.dat") Then
                    X = lstMk3Point(2).X
                    Y = lstMk3Point(2).Y
                    Xnew = Me.lstMk3Point(0).Y
                    Ynew = Me.lstMk3Point(0).X
                    X = CSng(X + (XReale - Xnew))
                    Y = CSng(Y + (YReale - Ynew))

                    Dim retStr As New StringBuilder(200)

                    Dim v As Long = CallTxCnc("G0 X" & Str(X) & " Y" & Str(Y) & " F" & CStr(VariabiliGlobali.ICSetting.SearchSpeedNext) & vbCr, retStr)
                    AttendiFineIstruzioni()
                    System.IO.File.AppendAllText(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\M3.dat", "")
                    UltimaOperazione = 3
                End If
            Case 3
                ' The last stage clears the current layout, sends the machine to X0 Y0 and loads
                ' A1.plt shifted by the real position plus the camera offset.
                If Not System.IO.File.Exists(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\M3.dat") Then

                    lblMess.Visibility = Windows.Visibility.Hidden
                    cmdStartWebCam.IsEnabled = True
                    SelectedPassElements.Clear()
                    selectedElement = Nothing
                    CanvasPP.Children.Clear()
                    MyPassP.PassElements.Clear()
                    MyPassP.Path = ""
                    dopNamePass.Content = ""


                    Dim retStr As New StringBuilder(200)

                    Dim v As Long = CallTxCnc("G0 X0 Y0" & " F" & CStr(VariabiliGlobali.ICSetting.SearchSpeedNext) & vbCr, retStr)
                    AttendiFineIstruzioni()

                    CanvasPP.Children.Clear()
                    MyPassP.PassElements.Clear()
                    Dim M As New VStudioClass.MachineModel(True)
                    Dim offsetX As Double = XReale + M.OffsetCamera.X
                    Dim offsetY As Double = YReale + M.OffsetCamera.Y
                    Dim Bounds As System.Windows.Rect = calcolaBoundsPlt(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\A1.plt", offsetX, offsetY)

                    ' The material size is the drawing's right and bottom bounds plus a 50 mm
                    ' margin, converted to the working unit.
                    MyPassP.Width = Bounds.Right + ConvertUM("mm", 50)
                    MyPassP.Height = Bounds.Bottom + ConvertUM("mm", 50)
                    lblMatWValue.Content = Bounds.Right + ConvertUM("mm", 50)
                    lblMatHValue.Content = Bounds.Bottom + ConvertUM("mm", 50)

                    CalcolaCanvasSize()
                    CaricaClipArt(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\A1.plt", offsetX, offsetY)

                    ' Stopping the timer here ends the sequence; UltimaOperazione stays 3.
                    tmrCorcini.Stop()
                    cmdStartWebCam.IsEnabled = True

                    PadOFF()

                    Dim src As Uri
                    src = New Uri("immagini\Cam.ico", UriKind.Relative)
                    ImageCam.Source = New System.Windows.Media.Imaging.BitmapImage(src)
                    cmdStartWebCam.Tag = "OFF"
                    cmdAuto.IsEnabled = True
                    Connection.Disconnessione(True, False)
                End If

        End Select
    End Sub


    ''' <summary>
    ''' Loads A1.plt, if present, shifted by minus its left and top bounds, so the drawing's
    ''' top-left corner lands at the origin.
    ''' </summary>
    Private Sub cmdDirectImport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDirectImport.Click

        Dim M As New VStudioClass.MachineModel(True)


        If System.IO.File.Exists(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\A1.plt") Then

            Dim Bounds As System.Windows.Rect = calcolaBoundsPlt(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\A1.plt", 0, 0)
            Dim offsetX = -Bounds.Left
            Dim offsetY = -Bounds.Top

            ' The size still uses the unshifted right and bottom bounds plus 50 mm, formatted with
            ' VSettings.FormatString.
            MyPassP.Width = Format(Bounds.Right + ConvertUM("mm", 50), VSettings.FormatString)
            MyPassP.Height = Format(Bounds.Bottom + ConvertUM("mm", 50), VSettings.FormatString)
            lblMatWValue.Content = Format(Bounds.Right + ConvertUM("mm", 50), VSettings.FormatString)
            lblMatHValue.Content = Format(Bounds.Bottom + ConvertUM("mm", 50), VSettings.FormatString)

            CalcolaCanvasSize()
            CaricaClipArt(VariabiliGlobali.ICSetting.ExternalSoftwarePath & "\A1.plt", offsetX, offsetY)
        End If
    End Sub
    ''' <summary>
    ''' Builds an assignment like "E0[2][2]=12,5". Any comma the culture puts in the value becomes a
    ''' period inside OutCommand.
    ''' </summary>
    Sub ScriviE0(Row As Integer, Column As Integer, Valore As Double)
        OutCommand("E0[" & CStr(Row) & "][" & CStr(Column) & "]=" & Valore)
    End Sub
    ''' <summary>
    ''' Reloads Machine from a new MachineModel, so all later helpers in this file use the settings
    ''' read here.
    ''' </summary>
    Public Sub Roxy()
        Dim RetStr As New StringBuilder(200)
        Dim X As String
        Dim Z As String
        Dim Y As String

        Machine = New VStudioClass.MachineModel(True)

        ' Only Siemens controllers get the part zero written into E0 cells before the sequence.
        If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.Siemens Then
            ScriviE0(2, 2, Machine.ZeroPezzo.X)
            ScriviE0(3, 2, Machine.ZeroPezzo.Y)
            If Machine.Caricatore Then
                OutCommand("M49")
            End If
        End If

        If Machine.HeadsNumber = 2 Then
            OutCommand("M38")
        End If
        OutCommand("G50 X Y Z")
        OutCommand("&2")
        OutCommand("")

        CallTxCnc(vbFormFeed, RetStr)
        OutCommand("" & Chr(16))
        OutCommand("G94")
        ' With two physical heads, the second head is raised between M39 and M38. A virtual W axis
        ' instead uses the head-2 outputs directly.
        If Machine.HeadsNumber = 2 And Not Machine.VirtualWAx Then
            OutCommand("M39")
            AlzaLama()
            AlzaTesta()
            OutCommand("M38")

        End If
        If Machine.HeadsNumber = 2 And Machine.VirtualWAx Then
            AlzaLama(2)
            AlzaTesta(2)
        End If
        ' Raises every extra tool, indexed in the same order as ExtraNoTanToolcodes.
        If Machine.ExtraNoTanToolcodes.Count <> 0 Then
            For i As Integer = 0 To Machine.ExtraNoTanToolcodes.Count - 1
                AlzaLamaExtraTool(i)
                AlzaTestaExtraTool(i)
            Next
        End If

        AlzaLama()
        AlzaTesta()
        ' Bloccaggio sends G68 for any state other than Blocca. These two calls therefore send G68
        ' and then G67 on the same SX output.
        Bloccaggio(VStudioClass.EnumClass.Bloccaggi.ALZA_POSIZIONE_SICUREZZA, VStudioClass.EnumClass.Stazioni.SX)
        Bloccaggio(VStudioClass.EnumClass.Bloccaggi.Blocca, VStudioClass.EnumClass.Stazioni.SX)
        If Machine.Stations = 2 Then
            Bloccaggio(VStudioClass.EnumClass.Bloccaggi.Blocca, VStudioClass.EnumClass.Stazioni.DX)
            OutCommand("T6")
        End If

        OutCommand("@57 X400 Y400 Z350")

        OutCommand("@3X2Y2")
        OutCommand("@4X2Y2")
        OutCommand("@6X1Y1Z0")
        OutCommand("G51 X+ Y+ Z+ F" & Machine.Velocità_Roxy.ToString())
        OutCommand("@6X0Y0Z1")
        OutCommand("G51 X- Y- Z- F" & Machine.Velocità_Roxy.ToString())
        If Machine.LamaMotorizzata Then
            OutCommand("G1 W1 F500")
            OutCommand("G51 W- F250")
        End If
        ' Waits for the G51 moves above to finish before the home inputs are sampled.
        AttendiFineIstruzioni()

        ' The direction of the next G51 per axis depends on the current HOME input bit. The feed
        ' is 300 scaled by MoltiplicatoreVelocità.
        If Ingresso(Machine.HOME_X) Then
            OutCommand("@6X0")
            OutCommand("G51 X- F" & CStr(300 * MoltiplicatoreVelocità))
        Else
            OutCommand("@6X1")
            OutCommand("G51 X+ F" & CStr(300 * MoltiplicatoreVelocità))
        End If
        If Ingresso(Machine.HOME_Y) Then
            OutCommand("@6Y0")
            OutCommand("G51 Y- F" & CStr(300 * MoltiplicatoreVelocità))
        Else
            OutCommand("@6Y1")
            OutCommand("G51 Y+ F" & CStr(300 * MoltiplicatoreVelocità))
        End If
        If Machine.PLCBy <> VStudioClass.EnumClass.PLCBYCODE.Siemens Then
            OutCommand("G04 F0.4")
        End If
        Z = Machine.Z_ZeroPezzo.ToString()
        ' Records the Z that G54 is about to fix, so other code can read the last Z zero in use.
        Machine.lastRoxyZ = Machine.Z_ZeroPezzo
        X = Machine.ZeroPezzo.X.ToString()
        Y = Machine.ZeroPezzo.Y.ToString()

        ' NO_Modal takes the passed value, and SetVelocità emits F only if it differs from the
        ' cached lastSpeed.
        SetVelocità(VStudioClass.EnumClass.Velocità.NO_Modal, VStudioClass.EnumClass.TipoTratto.Dritto, Machine.Velocità_Roxy)
        If Machine.PLCBy <> VStudioClass.EnumClass.PLCBYCODE.Siemens Then
            OutCommand("G0 X" & X & " Y" & Y & " Z" & Z)
            If Machine.LamaMotorizzata Then
                OutCommand("G0 W" & Machine.ZeroLama.ToString() & " F400")
                OutCommand("G54 X Y Z W")
            Else
                OutCommand("G54 X Y Z")
            End If
        Else
            OutCommand("G0 Z" & Z)
            OutCommand("G54 Z")
            If Machine.VirtualWAx Then
                AttendiFineIstruzioni()
                OutCommand("M39")
                OutCommand("G50 Z")
                OutCommand("G51 Z- F" & Machine.Velocità_Roxy.ToString())
                AttendiFineIstruzioni()
                OutCommand("G0 Z" & Machine.Z_ZeroPezzo_Testa2.ToString())
                OutCommand("G54 Z")
                AttendiFineIstruzioni()
                OutCommand("M38")
            End If
            If Machine.Caricatore Then
                OutCommand("M51 " & VSettings.ConveyorOffset.ToString())
                AttendiFineIstruzioni()
            End If


        End If
        ' The final output commands go out only after the controller reports its queue drained.
        AttendiFIFOVuota()
        If Machine.FineCorsaAVANTIAttivi Then OutCommand("@3X0Y0Z2")
        If Machine.FineCorsaDIETROAttivi Then OutCommand("@4X0Y0Z2")
        OutCommand("@6X2Y2")
        If Machine.Stations = 2 Then
            OutCommand("@84#1")
            OutCommand("T16")
        End If

        If Machine.HeadsNumber = 2 Then
            AbbassaGruppoTeste()
        End If

        ' Resetting the cache forces the next SetVelocità call to emit its F word, unless that
        ' speed is 0.
        Machine.lastSpeed = 0
        System.IO.File.WriteAllText(PathSettings & "\_roxyneeded.dat", "0")

    End Sub
    ''' <summary>
    ''' Picks a feed from the mode: machine rapid, a cutting speed by segment type, an explicit
    ''' value or the Roxy speed. It sends it only when it changes.
    ''' </summary>
    Public Sub SetVelocità(ByVal V As VStudioClass.EnumClass.Velocità, Optional ByVal Modo As VStudioClass.EnumClass.TipoTratto = VStudioClass.EnumClass.TipoTratto.Dritto, Optional ByVal Value As Int64 = 0)

        Dim Vel As Int64

        Select Case V
            Case VStudioClass.EnumClass.Velocità.Velocità_Rapido
                Vel = Machine.Velocità_G0
            Case VStudioClass.EnumClass.Velocità.Velocità_Taglio
                Select Case Modo
                    Case VStudioClass.EnumClass.TipoTratto.Dritto
                        Vel = VSettings.CuttingSpeedStraightLines
                    Case VStudioClass.EnumClass.TipoTratto.Radiale
                        Vel = VSettings.CuttingSpeedRadialCuts
                    Case VStudioClass.EnumClass.TipoTratto.Diagonale
                        Vel = VSettings.CuttingSpeedDiagonalLines
                End Select
            Case VStudioClass.EnumClass.Velocità.NO_Modal
                Vel = Value
            Case VStudioClass.EnumClass.Velocità.Velocità_Roxy
                Vel = Machine.Velocità_Roxy

        End Select
        ' The cache holds the unscaled value. Example: Vel 1200 with multiplier 2 sends "F2400"
        ' and stores 1200, and a second call with 1200 sends nothing.
        If Vel <> Machine.lastSpeed Then
            OutCommand("F" & CStr(Vel * MoltiplicatoreVelocità))
            Machine.lastSpeed = Vel
        End If
    End Sub
    Public Sub AlzaLamaExtraTool(NumExtraTool As Integer)
        ' -100 marks an output as not configured; the command and the dwell are both skipped.
        If Machine.ABBASSA_LAMA_EXTRA_TOOLS(NumExtraTool) <> -100 Then
            OutCommand("G67 P" & Machine.ABBASSA_LAMA_EXTRA_TOOLS(NumExtraTool).ToString())
            Dim UtensileSelezionato As VStudioClass.Tools = GetToolByCode(Machine.ExtraNoTanToolcodes(NumExtraTool))
            ' The dwell uses the waiting time of the tool looked up by its code, not the
            ' machine-wide blade time.
            OutCommand("G04 F" & UtensileSelezionato.Tempo_Attesa_Lama_Alta.ToString())
        End If
    End Sub
    Public Sub AlzaTestaExtraTool(NumExtraTool As Integer)
        If Machine.ABBASSA_TESTA_EXTRA_TOOLS(NumExtraTool) <> -100 Then
            OutCommand("G67 P" & Machine.ABBASSA_TESTA_EXTRA_TOOLS(NumExtraTool).ToString())
            OutCommand("G04 F" & Machine.Tempo_Attesa_Testa_Alta.ToString())
        End If
    End Sub
    ''' <summary>
    ''' Testa 1 uses ABBASSA_LAMA; any other value uses ABBASSA_LAMA_2. The dwell is the same in
    ''' both controller branches.
    ''' </summary>
    Public Sub AlzaLama(Optional ByVal Testa As Integer = 1)

        If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.Siemens Then
            If Testa = 1 Then
                OutCommand("G67 P" & Machine.ABBASSA_LAMA.ToString())
            Else
                OutCommand("G67 P" & Machine.ABBASSA_LAMA_2.ToString())
            End If

            OutCommand("G04 F" & Machine.Tempo_Attesa_Lama_Alta.ToString())
        Else
            If Testa = 1 Then
                OutCommand("G67 P" & Machine.ABBASSA_LAMA.ToString())
            Else
                OutCommand("G67 P" & Machine.ABBASSA_LAMA_2.ToString())
            End If
            OutCommand("G04 F" & Machine.Tempo_Attesa_Lama_Alta.ToString())
        End If
    End Sub
    ''' <summary>
    ''' The no-argument overload sends only M12. The numbered overload drives an output instead.
    ''' </summary>
    Public Sub AlzaTesta()
        OutCommand("M12")
    End Sub
    Public Sub AlzaTesta(ByVal Testa As Integer)

        If Testa = 1 Then
            OutCommand("G67 P" & Machine.ABBASSA_TESTA.ToString())
        Else
            OutCommand("G67 P" & Machine.ABBASSA_TESTA_2.ToString())
        End If
        ' On Siemens the head output is switched without a following dwell.
        If Machine.PLCBy <> VStudioClass.EnumClass.PLCBYCODE.Siemens Then
            OutCommand("G04 F" & Machine.Tempo_Attesa_Testa_Alta.ToString())
        End If

    End Sub
    ''' <summary>
    ''' Uses its own local MachineModel rather than the shared Machine field. Any exception is
    ''' caught and ignored, so callers never see a failure from here.
    ''' </summary>
    Public Sub LuceTelecamera(ByVal Accesa As Boolean)
        Try
            Dim Machine As New VStudioClass.MachineModel(True)

            If Machine.LUCE_TELECAMERA <> -100 Then
                ' The light is switched on with G68 only when asked and not disabled. Every other
                ' case sends G67.
                If Accesa And Not LuceCameraDisabilitata Then
                    OutCommand("G68 P" & Machine.LUCE_TELECAMERA.ToString())
                Else
                    OutCommand("G67 P" & Machine.LUCE_TELECAMERA.ToString())
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Blocca maps to G67 and every other state to G68. DX selects the right output; any other
    ''' station uses the left one.
    ''' </summary>
    Public Sub Bloccaggio(ByVal stato As VStudioClass.EnumClass.Bloccaggi, ByVal Stazione As VStudioClass.EnumClass.Stazioni)

        Dim B As Int64
        Dim SString As String

        If stato = VStudioClass.EnumClass.Bloccaggi.Blocca Then
            SString = "G67 P"
        Else
            SString = "G68 P"
        End If

        If Stazione = VStudioClass.EnumClass.Stazioni.DX Then
            B = Machine.BLOCCAGGIO_DX
        Else
            B = Machine.BLOCCAGGIO_SX
        End If

        If B <> -100 Then
            OutCommand("" & SString & B.ToString())
        End If
    End Sub
    ''' <summary>
    ''' Sends the "%81 Q217" query and treats the reply as a hex bit mask. It is true when any bit
    ''' of ing is set.
    ''' </summary>
    Public Function Ingresso(ByVal ing As Long) As Boolean
        OutCommand("%81 Q217")
        Dim riferimento As String
        ' An empty reply or one that is blank after trimming is read as "0", which makes every
        ' input false.
        If PlcResponse.Length = 0 Then
            riferimento = "0"
        Else
            ' Drops the reply's last character before parsing. Example: "1A" followed by a
            ' terminator gives 26, and with ing = 8 the result is True (26 And 8 = 8).
            riferimento = Strings.Left(PlcResponse.ToString(), PlcResponse.Length - 1).Trim()
            If riferimento = "" Then
                riferimento = "0"
            End If
        End If

        If (CLng("&H" & riferimento) And ing) Then
            Ingresso = True
        Else
            Ingresso = False
        End If


    End Function
    ''' <summary>
    ''' Returns at once when there is no connection. Otherwise it polls with Chr(1) until the reply
    ''' shows neither status bit 64 nor bit 32.
    ''' </summary>
    Public Sub AttendiFIFOVuota()
        Dim RetStr As New StringBuilder(200)
        Dim V As Long
        Dim RetStrB As New StringBuilder(200)

        If RisultatoConnessione = 0 Then Exit Sub
        If Not Machine.Connected Then Exit Sub

        Dim errNum As Long
        Do
            V = CallTxCnc(Chr(1), RetStrB)

            Dim InString As String
            InString = RetStrB.ToString
            ' A reply containing "_" or a return value with any of its low three bits set ends the
            ' wait immediately.
            If InStr(InString, "_") <> 0 Then
                Exit Do
            End If
            If (V And 7) <> 0 Then Exit Do
            Dim pos As Integer = InStr(RetStrB.ToString, "X")
            ' Takes the digits between the first character and the first "X". Example: "S96X..."
            ' gives 96, which has bits 64 and 32 set, so polling continues.
            Dim errNumString As String = Mid(RetStrB.ToString, 2, pos - 2)
            errNum = CLng(errNumString)

            ' Pumping the dispatcher keeps the window responsive during the wait.
            DoEvents(Me.Dispatcher)

        Loop While (errNum And 64) <> 0 Or (errNum And 32) <> 0

    End Sub

    Public Sub G0(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
        ' A Z of 360 is sent as 0.
        If Z = 360 Then Z = 0
        ' OutCommand drops this command on Siemens controllers.
        OutCommand("G52Z")
        ' Rounds to three decimals before the values are concatenated. Example: 12.34567 becomes
        ' 12.346.
        X = Format(X, "0.000")
        Y = Format(Y, "0.000")
        OutCommand("G0 X" & X.ToString & " Y" & Y.ToString() & " Z" & Z.ToString())

    End Sub
    Public Sub AbbassaGruppoTeste()

        ' The check is on GRUPPO_TESTE, but the output switched is ABBASSA_BLOCCO_TESTE.
        If Machine.GRUPPO_TESTE >= 0 Then OutCommand("G67 P" & Machine.ABBASSA_BLOCCO_TESTE.ToString())
    End Sub
    ''' <summary>
    ''' Every command in this file passes through here. PlcResponse and PlcRetVal keep the last
    ''' reply, which Ingresso and the retry loop read.
    ''' </summary>
    Public Sub OutCommand(ByVal c As String)
        If RisultatoConnessione = 0 Then Exit Sub
        DoEvents(Me.Dispatcher)

        ' On Siemens, G52Z is skipped entirely.
        If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.Siemens And c = "G52Z" Then Exit Sub
        Dim tmp As String = c

        ' Commas become periods except in commands containing "G68 O2,", "&30," or "G64,", where
        ' the comma stays as written.
        If InStr(tmp, "G68 O2,") = 0 And InStr(tmp, "&30,") = 0 And InStr(tmp, "G64,") = 0 Then
            tmp = tmp.Replace(",", ".")
        End If
        ' Runs after the comma step, so callers write "#" for a literal comma. Example: "@84#1"
        ' goes out as "@84,1".
        tmp = tmp.Replace("#", ",")
        ' Single-character commands such as Chr(16) go out without a carriage return. An empty
        ' command is sent as a bare carriage return.
        If Len(tmp) <> 1 Then
            tmp = tmp & vbCr
        End If
        Dim couner As Integer = 0
        ' Sends at least once and resends while the reply contains "?0-g01", up to five sends in
        ' all, with a 2 ms pause after each such reply.
        While (PlcResponse.ToString.Contains("?0-g01") Or couner = 0) And couner < 5

            DoEvents(Me.Dispatcher)
            Dim ti = DateAndTime.Timer

            PlcRetVal = CallTxCnc(tmp, PlcResponse)
            couner += 1
            If InStr(PlcResponse.ToString(), "?0-g01") <> 0 Then
                Thread.Sleep(2)
            End If

            DoEvents(Me.Dispatcher)
        End While
    End Sub

    ''' <summary>
    ''' Connects first and runs Roxy only when the connection result is 1. Afterwards it stops any
    ''' reading in progress and clears CutOutCropMarks.
    ''' </summary>
    Private Sub cmdRoxy_Click(sender As Object, e As RoutedEventArgs) Handles cmdRoxy.Click
        Connessione()
        Try
            If RisultatoConnessione = 1 Then
                Roxy()
                AbortLettura(True)
                VariabiliGlobali.CutOutCropMarks = False
            End If
        Catch ex As CNCException

            ' A CNCException shows its description in the emergency dialog and appends a
            ' timestamped line to Emergency.log. Any other exception is only shown.
            Dim F1 As New frmEmergenza
            F1.Mess = ex.Description
            F1.ShowDialog()

            System.IO.File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", (Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString + " | " + ex.Message.ToString & vbNewLine))

        Catch er As Exception
            Dim F2 As New frmEmergenza
            F2.Mess = er.Message
            F2.ShowDialog()
        End Try
    End Sub


    ''' <summary>
    ''' Stops the current reading and any multiple reading, then clears the crop-mark, QR
    ''' repositioning and QR reading flags.
    ''' </summary>
    Private Sub cmdAbort_Click(sender As Object, e As RoutedEventArgs) Handles cmdAbort.Click
        AbortLettura(True)
        AbortLetturaLetturaMultipla()
        VariabiliGlobali.CutOutCropMarks = False
        RiposizionamentoPerQRCode = False
        LetturaQRinCorso = False
    End Sub
    Private Sub AbortLetturaLetturaMultipla()
        ' With zero or one reading in the list, the layout is left untouched. It is cleared only
        ' when more than one reading exists.
        If listaLetture.Count > 1 Then
            listaLetture.Clear()
            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            MyPassP.Path = ""
            CalcolaCanvasSize()
            dopNamePass.Content = ""
        End If

    End Sub

End Class
