' Shared helper routines for a cutting machine application. They cover unit conversion and
' rounding through VSettings, cut-type and tool lookups against the global ListaTool and
' ICSetting, loading crop-mark camera settings, merging touching polylines, and notifying
' operators by mail, a monitor file and a status file. Tool codes are handled as a base code
' optionally followed by "-" and an accessory code, and most lookups compare only the base part.
' The waiting routines (AttendiFineIstruzioni, AspettaFoto, Delay) pump frmI.Dispatcher while they
' poll, so the UI keeps running during the wait.
Imports System.IO
Imports System.Windows
Imports VStudioClass
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL

Module FunzioniGeneriche
    ''' <summary>
    ''' Sender, SMTP server, password and SSL flag, overwritten from mail.ini on every inviaMail
    ''' call; the SSL flag starts as "N" and only "S" turns SSL on.
    ''' </summary>
    Private Da As String
    Private ServerSMTP As String
    Private PasswordMail As String
    Private SSLSIoNo As String = "N"

    Public Function ConvertUM(ByVal UnitToConvert As String, ByVal Value As Double) As Double
        ' The unit is lower-cased first, so "INCH", "Inch" and "inch" all match; any unit not
        ' listed falls through and the function returns 0.
        Select Case UnitToConvert.ToLower
            Case "inch"
                ' The result is divided by ConvertFactor, then rounded through Format with
                ' FormatString, and the formatted text is converted back to Double. For example,
                ' with a ConvertFactor of 1, ConvertUM("inch", 2) gives 25.4 * 2 = 50.8.
                Return Format(25.4 / VStudioWDLL.LavorazioneShared.VSettings.ConvertFactor * Value, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
            Case "mm"
                Return Format(1 / VStudioWDLL.LavorazioneShared.VSettings.ConvertFactor * Value, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
            Case "cm", "Cm"
                Return Format(10 / VStudioWDLL.LavorazioneShared.VSettings.ConvertFactor * Value, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        End Select

    End Function

    Public Function Millimetri(ByVal Value As Double) As Double
        ' This is the inverse of ConvertUM("mm", x): it multiplies by ConvertFactor whatever the
        ' unit is. The match on VSettings.UM is case-sensitive, and any other value returns 0.
        Select Case VStudioWDLL.LavorazioneShared.VSettings.UM
            Case "inch"
                Return Format(VStudioWDLL.LavorazioneShared.VSettings.ConvertFactor * Value, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
            Case "mm"
                Return Format(VStudioWDLL.LavorazioneShared.VSettings.ConvertFactor * Value, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
            Case "cm", "Cm"
                Return Format(VStudioWDLL.LavorazioneShared.VSettings.ConvertFactor * Value, VStudioWDLL.LavorazioneShared.VSettings.FormatString)
        End Select
    End Function

    Public Function GeEnumtCode(name As String) As Integer
        ' The match is case-sensitive and accepts a few spelling variants. Every name returned by
        ' GetCutTypeName maps back to a code here; unknown names give -1.
        Select Case name
            Case "NormalCut", "normalCut", "Normal Cut"
                Return 0
            Case "ReverseCut", "Reverse Cut"
                Return 1
            Case "VGroove", "V-Groove"
                Return 2
            Case "Decor"
                Return 3
            Case "Creasing"
                Return 4
            Case "Debossing"
                Return 5
            Case "InnerCut"
                Return 6
            Case "HalfCut"
                Return 7
            Case "PerforatingCut"
                Return 8
            Case "VCut"
                Return 9
            Case "OscillatingCut"
                Return 10
            Case "BevelCut"
                Return 11
            Case "KissCut"
                Return 12
            Case "Drop"
                Return 13
            Case Else
                Return -1
        End Select
    End Function

    Public Sub dbg(ByVal plotStr As String, Optional ByVal FilePath As String = "")
        Try
            ' With a path, the text is appended without an added newline; otherwise it is shown in
            ' a message box. Any exception from either path is swallowed.
            If FilePath <> "" Then
                File.AppendAllText(FilePath, plotStr)
            Else
                MsgBox(plotStr)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Function GetMaxLayer() As Integer
        ' Starts at 1, so the result is never below 1, even when there are no pass elements or
        ' apertures.
        Dim max As Integer = 1

        For Each Pelement In MyPassP.PassElements
            For Each apertura In Pelement.Apertures
                If apertura.Layer > max Then max = apertura.Layer
            Next
        Next
        Return max


    End Function

    Public Function GetToolIconName(ToolCode As String) As String
        If Not ToolCode Is Nothing Then
            ' Only the text before the first "-" is compared, so "T1-A2" looks up tool "T1". A
            ' null code or a code with no matching tool returns Nothing.
            ToolCode = ToolCode.Split("-")(0)
            For Each t In ListaTool
                If t.ToolCode = ToolCode Then
                    Return t.Icon
                End If
            Next t
        End If

    End Function

    Public Function GetDefautlToolCode() As String
        ' Returns the first tool flagged IsDefault, or Nothing when none is flagged.
        For Each T In ListaTool
            If T.IsDefault Then
                Return T.ToolCode
            End If
        Next
    End Function

    Public Function GetToolByCode(ToolCode As String) As Tools
        ' Unlike ToolCodeBase, this strips only from the last "-", so "T1-X-Y" is looked up as
        ' "T1-X". A dash at position 0 is left in place.
        Dim i As Integer = ToolCode.LastIndexOf("-")
        If i > 0 Then ToolCode = Left(ToolCode, i)

        For Each t In ListaTool
            If t.ToolCode = ToolCode Then Return t
        Next
        Return Nothing
    End Function

    Public Function GetAccessoryByToolCode(ToolCode As String) As ToolAccessories
        If Not ToolCode.Contains("-") Then Return Nothing
        Dim Accessories As List(Of ToolAccessories)
        ' The accessory code is everything after the first "-" and the tool is the text before it.
        ' For example, "T1-A2" gives accessory "A2" for tool "T1". The accessories file is re-read
        ' on every call, and Find returns Nothing when no code matches.
        Dim AccessoryCode As String = ToolCode.Substring((ToolCode.IndexOf("-") + 1))
        ToolCode = ToolCodeBase(ToolCode)
        Accessories = ToolAccessories.LoadFromFile(PathSettings & "\settings\toolaccessories.xml", ToolCode)
        Return Accessories.Find(Function(p) p.Code = AccessoryCode)
    End Function

    ''' <summary>
    ''' restituisce il ToolCode di Dafault associato al typeofcut
    ''' </summary>
    ''' <param name="tipoTaglio">typeofcut</param>
    ''' <returns>code of tool</returns>
    Public Function GetToolDefaultPerTipoTaglio(tipoTaglio As VStudioClass.EnumClass.TypeOfCut) As String
        ' Each cut type takes its tool code from ICSetting. VGroove and any type not listed fall
        ' back to the tool flagged as default.
        Select Case tipoTaglio
            Case VStudioClass.EnumClass.TypeOfCut.NormalCut
                Return ICSetting.CutTool
            Case VStudioClass.EnumClass.TypeOfCut.InnerCut
                Return ICSetting.InnerCutTool
            Case VStudioClass.EnumClass.TypeOfCut.Creasing
                Return ICSetting.CreasingTool
            Case VStudioClass.EnumClass.TypeOfCut.Decor
                Return ICSetting.DecorTool
            Case VStudioClass.EnumClass.TypeOfCut.OscillatingCut
                Return ICSetting.OscillatingCutTool
            Case VStudioClass.EnumClass.TypeOfCut.VCut
                Return ICSetting.VCutTool
            Case VStudioClass.EnumClass.TypeOfCut.PerforatingCut
                Return ICSetting.PerforatingCutTool
            Case VStudioClass.EnumClass.TypeOfCut.HalfCut
                Return ICSetting.HalfCutTool
            Case VStudioClass.EnumClass.TypeOfCut.Debossing
                Return ICSetting.DebossingTool
            Case VStudioClass.EnumClass.TypeOfCut.ReverseCut
                Return ICSetting.ReverseCutTool
            Case VStudioClass.EnumClass.TypeOfCut.Bevelcut
                Return ICSetting.BevelCutTool
            Case VStudioClass.EnumClass.TypeOfCut.KissCut
                Return ICSetting.KissCutTool
            Case VStudioClass.EnumClass.TypeOfCut.Drop
                Return ICSetting.DropTool
            Case VStudioClass.EnumClass.TypeOfCut.VGroove
                Return GetDefautlToolCode()
            Case Else
                Return GetDefautlToolCode()
        End Select
    End Function
    ''' <summary>
    ''' Restituisce VstudioClass.enumClass.typeOfCut associato ehlla SP
    ''' </summary>
    ''' <param name="SPCode">il numero della SetPosition del PLC ( 1=Uno, 2=Due,  )</param>
    ''' <returns> VstudioClass.enumClass.typeOfCut associato</returns>
    ''' <remarks></remarks>
    Public Function ConvertSPCodeInTypeOfCut(SPCode As Integer) As VStudioClass.EnumClass.TypeOfCut

        ' SP codes 6 and 9 both map to HalfCut. A code outside 1 to 13 returns the enum's zero
        ' value.
        Select Case SPCode
            Case 1 'Uno
                Return VStudioClass.EnumClass.TypeOfCut.NormalCut
            Case 2 'Due
                Return VStudioClass.EnumClass.TypeOfCut.InnerCut
            Case 3 'Tre
                Return VStudioClass.EnumClass.TypeOfCut.Creasing
            Case 4  'quattro
                Return VStudioClass.EnumClass.TypeOfCut.Decor
            Case 5  'cinque
                Return VStudioClass.EnumClass.TypeOfCut.PerforatingCut
            Case 6  'Sei
                Return VStudioClass.EnumClass.TypeOfCut.HalfCut
            Case 7  'Sette
                Return VStudioClass.EnumClass.TypeOfCut.Bevelcut
            Case 8  'otto
                Return VStudioClass.EnumClass.TypeOfCut.Debossing
            Case 9
                Return VStudioClass.EnumClass.TypeOfCut.HalfCut
            Case 10
                Return VStudioClass.EnumClass.TypeOfCut.Oscillatingcut
            Case 11
                Return VStudioClass.EnumClass.TypeOfCut.Vcut
            Case 12
                Return VStudioClass.EnumClass.TypeOfCut.KissCut
            Case 13
                Return VStudioClass.EnumClass.TypeOfCut.drop
        End Select
    End Function

    Public Sub AttendiFineIstruzioni()

        ' A zero RisultatoConnessione means no CNC connection, so the wait is skipped entirely.
        If RisultatoConnessione <> 0 Then

            Try
                DoEvents(frmI.Dispatcher)
                Dim s As New Text.StringBuilder(200)
                Dim fault As Long
                Dim mm As New MachineModel(True)
                ' G67 O1 is sent once before polling. The 0.1 s Delay gives the controller time to
                ' answer while the UI stays responsive.
                fault = CallTxCnc("G67 O1" & vbCr, s)
                Dim first As Boolean = True
                Delay(0.1)
                ' The loop runs at least once because of the first flag. It ends when the returned
                ' value has the 131072 bit set, or when the connection result drops to 0.
                While ((fault And 131072) = 0 Or first) And RisultatoConnessione <> 0
                    first = False
                    ' On Mitsubishi PLCs the G67 O1 query is re-sent every 100 ms; other
                    ' controllers are polled with a bare carriage return.
                    If mm.PLCBy = EnumClass.PLCBYCODE.MITSUBISHI Then
                        fault = CallTxCnc("G67 O1" & vbCr, s)
                        System.Threading.Thread.Sleep(100)
                    Else
                        fault = CallTxCnc(vbCr, s)
                    End If

                    DoEvents(frmI.Dispatcher)
                End While
            Catch ex As CNCException
            End Try
        End If

    End Sub

    Public Sub LeggiSettingCrocini(ByRef path As String)
        ' CRSettings must be assigned first, because UseIntegrateCropMark reads
        ' CRSettings.UseIntegrateCropMark for one licence type.
        CRSettings = New CropMarkSettings(path)
        NostriCrocini = UseIntegrateCropMark()
        dimCrocino = ConvertUM("mm", CRSettings.CropMarkDimensionMM)
        TipoCrocino = CRSettings.CropMarkType

        ' A rotated camera swaps the bitmap's pixel width and height. The framed area in
        ' millimetres is not swapped.
        If Not TelecameraRuotata() Then
            RisoluzioneBMP.Width = CRSettings.BMPResXpixel
            RisoluzioneBMP.Height = CRSettings.BMPResYpixel

        Else
            RisoluzioneBMP.Width = CRSettings.BMPResYpixel
            RisoluzioneBMP.Height = CRSettings.BMPResXpixel
        End If

        AreaInquadrataMM.Width = CRSettings.MMShotX
        AreaInquadrataMM.Height = CRSettings.MMShotY

        sogliaNero = CRSettings.BlackTreshold
        scartoNero = CRSettings.BlackTolerance
        PixelTolleranzaRiconoscimentoCerchio = CRSettings.CircleTolerancePixel
        PixelTolleranzaRiconoscimentoQuadrato = CRSettings.SquareTolerancePixel
        SecondiRitardo = CRSettings.Delay
        SecondiRitardoFoto = CRSettings.DelayFoto
    End Sub

    Private Function TelecameraRuotata() As Boolean
        ' A missing Rotated.ini means not rotated. Otherwise any text containing "90" or "270"
        ' counts as rotated.
        If File.Exists(My.Application.Info.DirectoryPath & "\cam\Rotated.ini") Then
            Dim txt As String = ""
            txt = File.ReadAllText(My.Application.Info.DirectoryPath & "\cam\Rotated.ini")
            If txt.Contains("270") Or txt.Contains("90") Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Private Function UseIntegrateCropMark() As Boolean
        ' Replaces the global Dongle with a fresh key read. Without a key, integrated crop marks
        ' are off.
        Dongle = New Vkey

        If Dongle.NoKeyFound Then
            Return False
        ElseIf Dongle.TipoLicenza = 2 Then
            ' Licence type 2 defers to the setting file. For other licence types, the character at
            ' index 4 of Moduli must be "1" to enable crop marks.
            Return CRSettings.UseIntegrateCropMark
        Else
            If Dongle.Moduli.ElementAt(4) = "0" Then 'cropmark
                Return False
            Else
                If Dongle.Moduli.ElementAt(4) = "1" Then 'cropmark
                    Return True
                Else
                    Return False
                End If
            End If
        End If


    End Function


    Public Function IsCorrectTypeOfCut(ToolCode As String, TipoTaglio As VStudioClass.EnumClass.TypeOfCut) As Boolean
        ' Only the base code before the first "-" is matched. The first tool with that code
        ' decides the result, and an unknown code returns False.
        ToolCode = ToolCode.Split("-")(0)
        For Each t In ListaTool
            If t.ToolCode = ToolCode Then
                If VStudioClass.Utility.CanCut(t, TipoTaglio) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Next t
        Return False
    End Function

    Public Function ToolForTypeOfCut(ByVal TipoTaglio As VStudioClass.EnumClass.TypeOfCut) As String
        ' The default tool wins whenever it can do the cut, and its Enabled flag is not checked
        ' here.
        For Each t In ListaTool
            If t.ToolCode = GetDefautlToolCode() Then
                If VStudioClass.Utility.CanCut(t, TipoTaglio) Then Return t.ToolCode
            End If
        Next t
        Dim toolIdentificato As String = ""
        Dim numToolIdentificati As Integer = 0
        ' Otherwise, the enabled tools able to do the cut are counted. None gives "", exactly one
        ' gives that tool's code, and two or more give "?" so the caller can tell the choice is
        ' ambiguous.
        For Each t In ListaTool
            If VStudioClass.Utility.CanCut(t, TipoTaglio) And t.Enabled Then
                toolIdentificato = t.ToolCode
                numToolIdentificati += 1
            End If
        Next t
        Select Case numToolIdentificati
            Case 0
                Return ""
            Case 1
                Return toolIdentificato
            Case Else
                Return "?"
        End Select
    End Function

    Public Function GetCutTypeName(ByVal ToC As VStudioClass.EnumClass.TypeOfCut) As String
        ' These display names round-trip through GeEnumtCode. A cut type not listed returns
        ' Nothing.
        Select Case ToC
            Case VStudioClass.EnumClass.TypeOfCut.NormalCut
                Return "Normal Cut"
            Case VStudioClass.EnumClass.TypeOfCut.ReverseCut
                Return "Reverse Cut"
            Case VStudioClass.EnumClass.TypeOfCut.VGroove
                Return "V-Groove"
            Case VStudioClass.EnumClass.TypeOfCut.Decor
                Return "Decor"
            Case VStudioClass.EnumClass.TypeOfCut.Creasing
                Return "Creasing"
            Case VStudioClass.EnumClass.TypeOfCut.Debossing
                Return "Debossing"
            Case VStudioClass.EnumClass.TypeOfCut.InnerCut
                Return "InnerCut"
            Case VStudioClass.EnumClass.TypeOfCut.HalfCut
                Return "HalfCut"
            Case VStudioClass.EnumClass.TypeOfCut.PerforatingCut
                Return "PerforatingCut"
            Case VStudioClass.EnumClass.TypeOfCut.VCut
                Return "VCut"
            Case VStudioClass.EnumClass.TypeOfCut.OscillatingCut
                Return "OscillatingCut"
            Case VStudioClass.EnumClass.TypeOfCut.BevelCut
                Return "BevelCut"
            Case VStudioClass.EnumClass.TypeOfCut.KissCut
                Return "KissCut"
            Case VStudioClass.EnumClass.TypeOfCut.Drop
                Return "Drop"
        End Select
    End Function


    Public Function ToolCodeBase(tc As String) As String
        ' Returns the text before the first "-", or the whole code when there is no dash.
        Return Split(tc, "-")(0)
    End Function

    ''' <summary>
    ''' Consumes TracciatiIn: every path is eventually removed from it, and the list ends empty.
    ''' Each path must have at least two points, because tr(1) and tr(tr.Count - 2) are read.
    ''' </summary>
    Public Function UnioneTracciati(ByVal TracciatiIn As List(Of List(Of Point))) As List(Of List(Of Point))
        Dim TracciatiOut As New List(Of List(Of Point))
        Dim tr As List(Of Point)
        Dim ind As Integer
        ' The join tolerance is 0.3 mm in drawing units. "MM" works because ConvertUM lower-cases
        ' the unit.
        Dim Distanza As Double = ConvertUM("MM", 0.3)
        While TracciatiIn.Count > 0

            ind = 0
            tr = New List(Of Point)
            tr.InsertRange(0, TracciatiIn(0))
            ' Keeps growing the seed path tr, joining one touching path per pass, until a full
            ' scan finds nothing more to attach.
            While ind <> -1
                ind = -1
                ' The scan starts at 1 so the seed at index 0 is never matched with itself.
                ' Removing a path with index above 0 keeps the seed at index 0 for the final
                ' RemoveAt(0).
                For i As Integer = 1 To TracciatiIn.Count - 1

                    Dim p1 As List(Of Point)
                    ' Start meets start: the other path loses its touching first point and is
                    ' reversed before being prepended. For example, with tr = [A,B,C] and other =
                    ' [A',D,E], p1 becomes [E,D]; if D, A and B lie on one line in one direction,
                    ' A is dropped, giving [E,D,B,C].
                    If Utility.Distanza(tr(0), TracciatiIn(i)(0)) <= Distanza Then
                        p1 = New List(Of Point)
                        p1.InsertRange(0, TracciatiIn(i))
                        p1.RemoveAt(0)
                        If StessaRettaStessaDirezione(p1(0), tr(0), tr(1)) Then
                            tr.RemoveAt(0)
                        End If
                        p1.Reverse()
                        tr.InsertRange(0, p1)
                        ind = i
                        Exit For
                    ElseIf Utility.Distanza(tr(0), TracciatiIn(i)(TracciatiIn(i).Count - 1)) <= Distanza Then
                        p1 = New List(Of Point)
                        p1.InsertRange(0, TracciatiIn(i))
                        p1.RemoveAt(p1.Count - 1)
                        If StessaRettaStessaDirezione(p1(p1.Count - 1), tr(0), tr(1)) Then
                            tr.RemoveAt(0)
                        End If
                        tr.InsertRange(0, p1)
                        ind = i
                        Exit For
                    ElseIf Utility.Distanza(tr(tr.Count - 1), TracciatiIn(i)(0)) <= Distanza Then
                        p1 = New List(Of Point)
                        p1.InsertRange(0, TracciatiIn(i))
                        p1.RemoveAt(0)
                        If StessaRettaStessaDirezione(tr(tr.Count - 2), tr(tr.Count - 1), p1(0)) Then
                            tr.RemoveAt(tr.Count - 1)
                        End If
                        tr.InsertRange(tr.Count, p1)
                        ind = i
                        Exit For
                    ElseIf Utility.Distanza(tr(tr.Count - 1), TracciatiIn(i)(TracciatiIn(i).Count - 1)) <= Distanza Then
                        p1 = New List(Of Point)
                        p1.InsertRange(0, TracciatiIn(i))
                        p1.RemoveAt(p1.Count - 1)
                        If StessaRettaStessaDirezione(tr(tr.Count - 2), tr(tr.Count - 1), p1(p1.Count - 1)) Then
                            tr.RemoveAt(tr.Count - 1)
                        End If
                        p1.Reverse()
                        tr.InsertRange(tr.Count, p1)
                        ind = i
                        Exit For
                    End If
                Next
                If ind <> -1 Then TracciatiIn.RemoveAt(ind)
            End While
            TracciatiIn.RemoveAt(0)
            TracciatiOut.Add(tr)
        End While
        UnioneTracciati = TracciatiOut
    End Function


    Public Function StessaRettaStessaDirezione(ByVal p1 As Point, ByVal p2 As Point, ByVal p3 As Point) As Boolean
        ' When all three points share X, the slope cannot be computed, so only the direction of
        ' travel is compared.
        If p1.X = p2.X And p2.X = p3.X Then
            If Utility.Direzione(p1, p2) = Utility.Direzione(p2, p3) Then Return True
        Else

            Dim c1, q1, c2, q2, q3 As Double
            ' Slopes and intercepts are rounded to 4 decimals so that nearly collinear points
            ' compare equal. If only one segment is vertical, its slope is infinite and never
            ' equals a finite one, so the result is False.
            c1 = Math.Round((p2.Y - p1.Y) / (p2.X - p1.X), 4)
            c2 = Math.Round((p3.Y - p2.Y) / (p3.X - p2.X), 4)
            If c1 = c2 Then
                q1 = Math.Round(p1.Y - c1 * p1.X, 4)
                q2 = Math.Round(p2.Y - c1 * p2.X, 4)
                q3 = Math.Round(p3.Y - c1 * p3.X, 4)
                If q1 = q2 And q2 = q3 Then
                    If Utility.Direzione(p1, p2) = Utility.Direzione(p2, p3) Then Return True
                End If
            End If

        End If
        Return False
    End Function


    Public Sub ChiudiCamera(Sempre As Boolean)
        ' Processes are killed only when forced or when the automatic cycle is off. The name match
        ' is case-insensitive on "WEBCAM".
        If Sempre Or Not CicloAutoOn Then
            Try
                Dim processo As String = "WEBCAM"
                For Each p In Process.GetProcesses
                    ' Errors are caught per process, so one process that cannot be read or killed
                    ' does not stop the rest from being closed.
                    Try
                        If p.ProcessName.ToString.ToUpper.Contains(processo) Then p.Kill()
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try
        End If

    End Sub

    Public Sub AspettaFoto()
        Dim Start As Date
        Start = Now
        ' FotoPronta is set outside this method. After more than 12 whole seconds without it, the
        ' method logs, mails, writes an alarm to the monitor and throws CNCException 40.
        While Not FotoPronta
            DoEvents(frmI.Dispatcher)
            If DateDiff(DateInterval.Second, Start, Now) > 12 Then
                dbgCam("TIMEOUT acquisizione immagine   > click.bmp=" & File.Exists(My.Application.Info.DirectoryPath & "\cam\click.bmp"))
                MailAlReperibile("Human intervenction required to restore machine.")
                MsgMonitor("Operator action needed to restore machine.", True)
                Throw New CNCException(40, "", "")
            End If
        End While
        ' The flag is reset so that the next wait needs a new photo.
        FotoPronta = False
    End Sub

    Public Function inviaMail(ByVal Allegato As String, ByVal Corpo As String, ByVal InviaA As String, ByVal oggetto As String) As Integer
        Dim DatiMail() As String
        ' mail.ini holds, line by line, the sender, the SMTP server, the password and "S" for SSL.
        DatiMail = System.IO.File.ReadAllLines(PathSettings & "\mail.ini")
        Da = DatiMail(0)
        ServerSMTP = DatiMail(1)
        PasswordMail = DatiMail(2)
        SSLSIoNo = DatiMail(3)
        Dim mail As Net.Mail.MailMessage = Nothing
        Dim cliente As Net.Mail.SmtpClient = Nothing
        Try
            mail = New Net.Mail.MailMessage
            mail.IsBodyHtml = False
            mail.From = New Net.Mail.MailAddress(Da)
            InviaA = InviaA.Trim
            ' Recipients are separated by ";", and empty entries, such as one left by a trailing
            ' ";", are skipped.
            For Each addr As String In Split(InviaA, ";")
                If addr <> "" Then mail.To.Add(addr)
            Next

            mail.Subject = oggetto
            mail.SubjectEncoding = System.Text.Encoding.ASCII

            If Allegato <> "" Then
                mail.Attachments.Add(New Net.Mail.Attachment(Allegato))
            End If

            mail.Body = Corpo

            cliente = New Net.Mail.SmtpClient(ServerSMTP)
            cliente.Credentials = New Net.NetworkCredential(Da, PasswordMail)

            If SSLSIoNo = "S" Then
                cliente.EnableSsl = True
            Else
                cliente.EnableSsl = False
            End If

            cliente.Send(mail)
            If Allegato <> "" Then mail.Attachments.Dispose()
            ' Returns 1 after a successful send and 0 when any step inside the Try throws. The
            ' client and the message are disposed either way.
            Return 1
        Catch ex As Exception
            Return 0
        Finally
            If cliente IsNot Nothing Then cliente.Dispose()
            If mail IsNot Nothing Then mail.Dispose()
        End Try

    End Function

    Public Sub MailAlReperibile(ByVal Corpo As String)
        ' Mail is sent only when a recipient is configured, but the pump-off timer is started in
        ' every case.
        If FeederConfig.MailTo.Trim <> "" Then inviaMail("", Corpo, FeederConfig.MailTo, "Selnovel Cutting Machine")
        StartTempoPompaOFF()
    End Sub
    Public Sub StartTempoPompaOFF()
        If VSettings.MinutiOFFPompa > 0 Then
            ' TimeSpan counts 100 ns ticks, so 10,000,000 make one second. For example, 5 minutes
            ' gives 5 * 60 * 10,000,000 = 3,000,000,000 ticks, which is beyond Integer range and
            ' is why Long literals are used. A value of zero or less leaves the timer stopped.
            Dim delta As Long = VSettings.MinutiOFFPompa * 60L * 10000000L
            tmrPompaOff.Interval = New TimeSpan(delta)
            tmrPompaOff.Start()
        End If
    End Sub
    Public Sub StopTempoPompaOFF()
        tmrPompaOff.Stop()
    End Sub

    Public Function PuntoEquivalente(p1 As Object, p2 As Object) As Boolean
        ' The number of decimals is the format string's length minus 2; for example, "0.000" gives
        ' 3. Coordinates are read late-bound, so any object with x and y members can be passed.
        Dim f As Integer = VSettings.FormatString.Length - 2
        If Math.Round(p1.x, f) = Math.Round(p2.x, f) And Math.Round(p1.y, f) = Math.Round(p2.y, f) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub MsgMonitor(ByVal s As String, ByVal Alarm As Boolean)
        Dim chiave As New Vkey
        ' The message is written only when the character at index 6 of the key's Moduli is not
        ' "0". A leading "#" marks the text as an alarm.
        If chiave.Moduli.ElementAt(6) = "0" Then Exit Sub
        If Alarm Then
            s = "#" & s
        End If
        Try
            ' The file is overwritten, so only the latest message is kept. Write errors are
            ' ignored.
            File.WriteAllText(My.Application.Info.DirectoryPath & "\CalvaDex\message.inf", s)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub StatoMacchina(ByVal status As EnumClass.MachineStatus)
        Dim s As String
        Select Case status
            Case EnumClass.MachineStatus.UNKNOW
                s = "UNKNOW"
            Case EnumClass.MachineStatus.WORKING
                s = "WORKING"
            Case EnumClass.MachineStatus.OPERATOR_ACTION_NEEDED
                s = "OPERATOR ACTION NEEDED"
            Case EnumClass.MachineStatus.PAUSE
                s = "PAUSE"
            Case EnumClass.MachineStatus.READY
                s = "READY"
            Case EnumClass.MachineStatus.OFF
                s = "OFF"
            Case EnumClass.MachineStatus.SECURITY_STOP
                s = "SECURITY STOP"
            Case EnumClass.MachineStatus.EMERGENCY
                s = "EMERGENCY"
        End Select
        ' CreateDirectory does nothing when the folder already exists. The status file is then
        ' overwritten with the latest state.
        Directory.CreateDirectory(VSettings.DataRecordingPath)
        File.WriteAllText(VSettings.DataRecordingPath & "\MachineStatus.Dat", s)
    End Sub

    Public Sub dbgCam(ByVal mess As String)
        ' Logging is switched on simply by the log file existing. Timestamps are
        ' hour.minute.second.millisecond, with no zero padding.
        If File.Exists(My.Application.Info.DirectoryPath & "\DBGPIPECAM.LOG") Then
            File.AppendAllText(My.Application.Info.DirectoryPath & "\DBGPIPECAM.LOG", Now.Hour & "." & Now.Minute & "." & Now.Second & "." & Now.Millisecond & ": " & mess & vbCrLf)
        End If

    End Sub

    ''' <summary>
    ''' Keeps pumping the dispatcher so the UI stays responsive while waiting. A short sleep
    ''' between pumps keeps the CPU from spinning.
    ''' </summary>
    Public Sub Delay(ByVal sec As Double)
        ' The Stopwatch measures elapsed time independently of changes to the wall clock. A value
        ' of zero or less returns at once.
        Dim t As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
        While t.Elapsed.TotalSeconds < sec
            DoEvents(frmI.Dispatcher)
            System.Threading.Thread.Sleep(1)
        End While
    End Sub
End Module
