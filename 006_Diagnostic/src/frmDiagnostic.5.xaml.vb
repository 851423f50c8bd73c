' Shows and drives 32 output bits of a controller, reads axis positions and sends an emergency
' reset. Every bit query sends a "%81 Q..." command and reads the reply as a hexadecimal bit mask,
' so leggiUscite makes one round trip per output. SettaUscita and ResettaUscita query first and
' send G68 or G67 P n only when the bit must change. Slider handlers and ResetEmergenza stop
' tmrMachineStatus, send their commands, wait with Delay (which pumps the dispatcher, so other UI
' events can run meanwhile) and then restart the timer. Option Compare Text makes string
' comparisons here case-insensitive, including the empty-reply checks and the axis Select Case.
Option Compare Text

Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window


    ''' <summary>
    ''' Refreshes the 32 output indicators from the controller. Each BitUscita call sends its own
    ''' Q218 query, so one refresh costs 32 round trips. A cleared bit paints the ellipse DarkGreen
    ''' and a set bit LimeGreen. Slider positions are written only while Me.Initialized is False;
    ''' otherwise the sliders keep what the user set and only the ellipses follow the controller.
    ''' </summary>
    Private Sub leggiUscite()

        ' Setting sldOut0 or sldOut1 here raises their ValueChanged handlers when the value
        ' actually changes, and those handlers write the output and call leggiUscite again.
        If BitUscita(0) = False Then
            If Me.Initialized = False Then sldOut0.Value = 0
            EllipseU0.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut0.Value = 1
            EllipseU0.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(1) = False Then
            If Me.Initialized = False Then sldOut1.Value = 0
            EllipseU1.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut1.Value = 1
            EllipseU1.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(2) = False Then
            If Me.Initialized = False Then sldOut2.Value = 0
            EllipseU2.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut2.Value = 1
            EllipseU2.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(3) = False Then
            If Me.Initialized = False Then sldOut3.Value = 0
            EllipseU3.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut3.Value = 1
            EllipseU3.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(4) = False Then
            If Me.Initialized = False Then sldOut4.Value = 0
            EllipseU4.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut4.Value = 1
            EllipseU4.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(5) = False Then
            If Me.Initialized = False Then sldOut5.Value = 0
            EllipseU5.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut5.Value = 1
            EllipseU5.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(6) = False Then
            If Me.Initialized = False Then sldOut6.Value = 0
            EllipseU6.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut6.Value = 1
            EllipseU6.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(7) = False Then
            If Me.Initialized = False Then sldOut7.Value = 0
            EllipseU7.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut7.Value = 1
            EllipseU7.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(8) = False Then
            If Me.Initialized = False Then sldOut8.Value = 0
            EllipseU8.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut8.Value = 1
            EllipseU8.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(9) = False Then
            If Me.Initialized = False Then sldOut9.Value = 0
            EllipseU9.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut9.Value = 1
            EllipseU9.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(10) = False Then
            If Me.Initialized = False Then sldOut10.Value = 0
            EllipseU10.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut10.Value = 1
            EllipseU10.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(11) = False Then
            If Me.Initialized = False Then sldOut11.Value = 0
            EllipseU11.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut11.Value = 1
            EllipseU11.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(12) = False Then
            If Me.Initialized = False Then sldOut12.Value = 0
            EllipseU12.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut12.Value = 1
            EllipseU12.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(13) = False Then
            If Me.Initialized = False Then sldOut13.Value = 0
            EllipseU13.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut13.Value = 1
            EllipseU13.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(14) = False Then
            If Me.Initialized = False Then sldOut14.Value = 0
            EllipseU14.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut14.Value = 1
            EllipseU14.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(15) = False Then
            If Me.Initialized = False Then sldOut15.Value = 0
            EllipseU15.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut15.Value = 1
            EllipseU15.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(16) = False Then
            If Me.Initialized = False Then sldOut16.Value = 0
            EllipseU16.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut16.Value = 1
            EllipseU16.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(17) = False Then
            If Me.Initialized = False Then sldOut17.Value = 0
            EllipseU17.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut17.Value = 1
            EllipseU17.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(18) = False Then
            If Me.Initialized = False Then sldOut18.Value = 0
            EllipseU18.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut18.Value = 1
            EllipseU18.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(19) = False Then
            If Me.Initialized = False Then sldOut19.Value = 0
            EllipseU19.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut19.Value = 1
            EllipseU19.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(20) = False Then
            If Me.Initialized = False Then sldOut20.Value = 0
            EllipseU20.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut20.Value = 1
            EllipseU20.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(21) = False Then
            If Me.Initialized = False Then sldOut21.Value = 0
            EllipseU21.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut21.Value = 1
            EllipseU21.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(22) = False Then
            If Me.Initialized = False Then sldOut22.Value = 0
            EllipseU22.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut22.Value = 1
            EllipseU22.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(23) = False Then
            If Me.Initialized = False Then sldOut23.Value = 0
            EllipseU23.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut23.Value = 1
            EllipseU23.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(24) = False Then
            If Me.Initialized = False Then sldOut24.Value = 0
            EllipseU24.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut24.Value = 1
            EllipseU24.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(25) = False Then
            If Me.Initialized = False Then sldOut25.Value = 0
            EllipseU25.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut25.Value = 1
            EllipseU25.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(26) = False Then
            If Me.Initialized = False Then sldOut26.Value = 0
            EllipseU26.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut26.Value = 1
            EllipseU26.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(27) = False Then
            If Me.Initialized = False Then sldOut27.Value = 0
            EllipseU27.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut27.Value = 1
            EllipseU27.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(28) = False Then
            If Me.Initialized = False Then sldOut28.Value = 0
            EllipseU28.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut28.Value = 1
            EllipseU28.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(29) = False Then
            If Me.Initialized = False Then sldOut29.Value = 0
            EllipseU29.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut29.Value = 1
            EllipseU29.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(30) = False Then
            If Me.Initialized = False Then sldOut30.Value = 0
            EllipseU30.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut30.Value = 1
            EllipseU30.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If

        If BitUscita(31) = False Then
            If Me.Initialized = False Then sldOut31.Value = 0
            EllipseU31.Fill = New SolidColorBrush(Colors.DarkGreen)
        Else
            If Me.Initialized = False Then sldOut31.Value = 1
            EllipseU31.Fill = New SolidColorBrush(Colors.LimeGreen)
        End If


    End Sub
    ''' <summary>
    ''' Pushes every slider position to the controller, in order from 0 to 31: a slider at 0 clears
    ''' its output and any other value sets it. SettaUscita and ResettaUscita check the current bit
    ''' first, so an output that already matches gets only the query and no command, and the pass
    ''' costs at most 64 round trips. DoEvents after each output lets the window process input and
    ''' repaint, and any handler it runs can interleave with this loop.
    ''' </summary>
    Private Sub ConfermaUscite()
        If sldOut0.Value = 0 Then
            ResettaUscita(0)
        Else
            SettaUscita(0)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut1.Value = 0 Then
            ResettaUscita(1)
        Else
            SettaUscita(1)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut2.Value = 0 Then
            ResettaUscita(2)
        Else
            SettaUscita(2)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut3.Value = 0 Then
            ResettaUscita(3)
        Else
            SettaUscita(3)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut4.Value = 0 Then
            ResettaUscita(4)
        Else
            SettaUscita(4)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut5.Value = 0 Then
            ResettaUscita(5)
        Else
            SettaUscita(5)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut6.Value = 0 Then
            ResettaUscita(6)
        Else
            SettaUscita(6)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut7.Value = 0 Then
            ResettaUscita(7)
        Else
            SettaUscita(7)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut8.Value = 0 Then
            ResettaUscita(8)
        Else
            SettaUscita(8)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut9.Value = 0 Then
            ResettaUscita(9)
        Else
            SettaUscita(9)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut10.Value = 0 Then
            ResettaUscita(10)
        Else
            SettaUscita(10)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut11.Value = 0 Then
            ResettaUscita(11)
        Else
            SettaUscita(11)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut12.Value = 0 Then
            ResettaUscita(12)
        Else
            SettaUscita(12)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut13.Value = 0 Then
            ResettaUscita(13)
        Else
            SettaUscita(13)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut14.Value = 0 Then
            ResettaUscita(14)
        Else
            SettaUscita(14)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut15.Value = 0 Then
            ResettaUscita(15)
        Else
            SettaUscita(15)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut16.Value = 0 Then
            ResettaUscita(16)
        Else
            SettaUscita(16)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut17.Value = 0 Then
            ResettaUscita(17)
        Else
            SettaUscita(17)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut18.Value = 0 Then
            ResettaUscita(18)
        Else
            SettaUscita(18)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut19.Value = 0 Then
            ResettaUscita(19)
        Else
            SettaUscita(19)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut20.Value = 0 Then
            ResettaUscita(20)
        Else
            SettaUscita(20)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut21.Value = 0 Then
            ResettaUscita(21)
        Else
            SettaUscita(21)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut22.Value = 0 Then
            ResettaUscita(22)
        Else
            SettaUscita(22)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut23.Value = 0 Then
            ResettaUscita(23)
        Else
            SettaUscita(23)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut24.Value = 0 Then
            ResettaUscita(24)
        Else
            SettaUscita(24)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut25.Value = 0 Then
            ResettaUscita(25)
        Else
            SettaUscita(25)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut26.Value = 0 Then
            ResettaUscita(26)
        Else
            SettaUscita(26)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut27.Value = 0 Then
            ResettaUscita(27)
        Else
            SettaUscita(27)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut28.Value = 0 Then
            ResettaUscita(28)
        Else
            SettaUscita(28)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut29.Value = 0 Then
            ResettaUscita(29)
        Else
            SettaUscita(29)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut30.Value = 0 Then
            ResettaUscita(30)
        Else
            SettaUscita(30)
        End If
        DoEvents(Me.Dispatcher)
        If sldOut31.Value = 0 Then
            ResettaUscita(31)
        Else
            SettaUscita(31)
        End If
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Returns whether input bit ing (0-based) is set. It sends "%81 Q217" through SendCommand,
    ''' then reads the shared PlcResponse, drops its final character and trims it. The text is read
    ''' as hexadecimal by prefixing "&amp;H", and an empty reply counts as 0, so every bit reads
    ''' off. Example: reply "1F" plus one trailing character gives &amp;H1F = 31; ing = 3 tests 8,
    ''' and 31 And 8 = 8, so True; ing = 5 tests 32, and 31 And 32 = 0, so False.
    ''' </summary>
    Function Ingresso(ByVal ing As Long) As Boolean
        Dim rispMacro As Boolean
        Dim StringaPassaggio As String
        Dim SiAcceso As String
        SendCommand("%81 Q217")

        If PlcResponse.Length = 0 Then
            SiAcceso = 0
        Else

            SiAcceso = PlcResponse.ToString.Substring(0, PlcResponse.Length - 1).Trim


            ' Assigning the number 0 stores the string "0", so the hex conversion below gets
            ' "&H0".
            If SiAcceso = "" Then SiAcceso = 0
        End If
        ' Concatenation binds tighter than And, so the whole "&H..." string is converted to an
        ' integer by implicit conversion before it is masked with 2^ing.
        If ("&H" & SiAcceso And (2 ^ ing)) <> 0 Then rispMacro = True Else rispMacro = False

        Return rispMacro
    End Function

    ''' <summary>
    ''' Extracts the integer that follows the letter asse in a reply shaped like X…Y…Z…. For X it
    ''' takes the text up to the next Y, for Y up to the next Z, and for Z everything except one
    ''' trailing character. Any failure, such as a missing delimiter letter or non-numeric text, is
    ''' caught and returns 0. Example: "X120Y-35Z10" plus one trailing character with asse "Y": Y is
    ''' at 5, the remainder is "-35Z10…", Z is at 4 in it, so "-35" gives -35.
    ''' </summary>
    Public Function ValoreRegistro(ByVal asse As String, ByVal Registro As String) As Long
        Dim ris As Long
        Dim ris2 As String
        Dim pos As Integer

        Try

            ris2 = Registro
            ' If asse is absent, pos is 0 and Mid from 1 keeps the whole string.
            pos = InStr(ris2, asse, CompareMethod.Text)
            ris2 = Mid(ris2, pos + 1)

            ' Under Option Compare Text a lowercase axis letter also matches these cases. Any
            ' other letter skips the trimming and converts the whole remainder.
            Select Case asse
                Case "X"
                    pos = InStr(ris2, "Y", CompareMethod.Text)
                    ' InStr is 1-based, so pos - 1 characters stop just before the next letter. If
                    ' that letter is missing, pos is 0, Substring gets -1 and throws, and the
                    ' Catch returns 0.
                    ris2 = ris2.Substring(0, pos - 1)
                Case "Y"
                    pos = InStr(ris2, "Z", CompareMethod.Text)
                    ris2 = ris2.Substring(0, pos - 1)
                Case "Z"
                    ris2 = ris2.Substring(0, ris2.Length - 1)
            End Select

            ' CLng rounds a fractional value to the nearest whole number, with halves going to
            ' even.
            ris = CLng(ris2)
        Catch ex As Exception
            ris = 0
        End Try

        Return ris
    End Function

    ''' <summary>
    ''' Uses the same query and hex decoding as BitUscita, but with a 1-based index: U = 1 tests bit
    ''' 0 (mask 1) and U = 32 tests bit 31. It sends "%81 Q218" with a carriage return directly
    ''' through CallTxCnc into its own StringBuilder instead of using PlcResponse.
    ''' </summary>
    Function Uscita(ByVal U As Long) As Boolean
        Dim rispMacro As Boolean
        Dim risposta As String
        Dim StringaPassaggio As String
        Dim SiAcceso As String
        Dim sb As New System.Text.StringBuilder(200)

        CallTxCnc("%81 Q218" + vbCr, sb)
        ' The last character of the reply is dropped before trimming. An empty reply becomes ""
        ' and then "0", so all bits read as off.
        SiAcceso = If(sb.Length = 0, "", sb.ToString.Substring(0, sb.Length - 1).Trim)
        If SiAcceso = "" Then SiAcceso = 0


        If ("&H" & SiAcceso And (2 ^ (U - 1))) <> 0 Then rispMacro = True Else rispMacro = False
        Return rispMacro
    End Function
    ''' <summary>
    ''' 0-based bit test used by leggiUscite, SettaUscita and ResettaUscita: U = 0 tests mask 1 and
    ''' U = 5 tests 32. Each call is a fresh controller query; the mask is not cached between calls.
    ''' </summary>
    Function BitUscita(ByVal U As Long) As Boolean
        Dim rispMacro As Boolean
        Dim risposta As String
        Dim StringaPassaggio As String
        Dim SiAcceso As String
        Dim sb As New System.Text.StringBuilder(200)

        CallTxCnc("%81 Q218" + vbCr, sb)
        SiAcceso = If(sb.Length = 0, "", sb.ToString.Substring(0, sb.Length - 1).Trim)
        If SiAcceso = "" Then SiAcceso = 0

        ' Example: reply "A0" gives &HA0 = 160. U = 5 tests 32, and 160 And 32 = 32, so the output
        ' reads on; U = 6 tests 64, and 160 And 64 = 0, so it reads off.
        If ("&H" & SiAcceso And (2 ^ U)) <> 0 Then rispMacro = True Else rispMacro = False
        Return rispMacro
    End Function
    ''' <summary>
    ''' Sends G68 P n only when BitUscita reports the output off, so setting an output that is
    ''' already on sends no command.
    ''' </summary>
    Private Sub SettaUscita(ByVal Nuscita As Integer)
        If BitUscita(Nuscita) = False Then
            SendCommand("G68 P" & Nuscita)
        End If
    End Sub
    ''' <summary>
    ''' Mirror of SettaUscita: sends G67 P n only when the output currently reads on.
    ''' </summary>
    Private Sub ResettaUscita(ByVal Nuscita As Integer)
        If BitUscita(Nuscita) = True Then
            SendCommand("G67 P" & Nuscita)
        End If
    End Sub

    ''' <summary>
    ''' Reads axis positions and shows them with two decimals, but only while RisultatoConnessione
    ''' is 1; otherwise the labels keep their old text. Two commands are sent into the same
    ''' StringBuilder, and the letters Y, Z, W, C, U and V are located in its final text. Each axis
    ''' value is taken from the text after its letter, and a letter that is not found leaves that
    ''' axis at 0, shown as "0.00".
    ''' </summary>
    Private Sub LeggiQuote()
        Dim risy, risz As Integer
        Dim risc As Integer
        Dim risw As Integer
        Dim risx, ris As Double
        Dim asse1, asse2, asse3, asse4, asse5, asse6, asse7 As Double
        Dim sb As New System.Text.StringBuilder(200)

        If RisultatoConnessione = 1 Then
            CallTxCnc("@71 X2Y2Z2" + vbCr, sb)
            CallTxCnc(Chr(23) + vbCr, sb)

            risz = InStr(sb.ToString, "Z", CompareMethod.Text)
            risy = InStr(sb.ToString, "Y", CompareMethod.Text)
            risw = InStr(sb.ToString, "W", CompareMethod.Text)
            risc = InStr(sb.ToString, "C", CompareMethod.Text)
            risx = InStr(sb.ToString, "U", CompareMethod.Text)
            ris = InStr(sb.ToString, "V", CompareMethod.Text)

            ' The first axis does not search for a letter; it skips only the first character of
            ' the reply, so it relies on that value opening the reply.
            asse1 = EstraiNumericPart(Mid(sb.ToString, 2))
            ' Y is read with Val over the exact span between Y and Z. Example: in "X10.5Y20Z3" Y
            ' is at 6 and Z at 9, so Mid takes 2 characters, "20", which gives 20 and displays as
            ' "Y: 20.00".
            If risy <> 0 Then asse2 = Val(Mid(sb.ToString, risy + 1, risz - risy - 1))
            If risz <> 0 Then asse3 = EstraiNumericPart(Mid(sb.ToString, risz + 1))
            If risw <> 0 Then asse4 = EstraiNumericPart(Mid(sb.ToString, risw + 1))
            If risc <> 0 Then asse5 = EstraiNumericPart(Mid(sb.ToString, risc + 1))
            ' Despite their names, ris holds the position of V and risx the position of U, so
            ' asse6 comes from V and asse7 from U.
            If ris <> 0 Then asse6 = EstraiNumericPart(Mid(sb.ToString, ris + 1))
            If risx <> 0 Then asse7 = EstraiNumericPart(Mid(sb.ToString, risx + 1))


            lblQuoteX.Content = "X: " + Format(asse1, "0.00")
            lblQuoteY.Content = "Y: " + Format(asse2, "0.00")
            lblQuoteZ.Content = "Z: " + Format(asse3, "0.00")
            ' The value after W is displayed with the caption Z2.
            lblW2.Content = "Z2: " + Format(asse4, "0.00")
            lblQuoteC.Content = "C: " + Format(asse5, "0.00")
            lblQuoteV.Content = "V: " + Format(asse6, "0.00")
            lblQuoteU.Content = "U: " + Format(asse7, "0.00")

        End If
    End Sub

    ''' <summary>
    ''' Sends the two control characters Chr(16) and then Chr(12) to the controller, with one-second
    ''' pauses around them. tmrMachineStatus is stopped first so no tick runs during the sequence,
    ''' including while Delay pumps the dispatcher, and it is restarted at the end. PlcRetVal keeps
    ''' only the second call's return value.
    ''' </summary>
    Private Sub ResetEmergenza()

        tmrMachineStatus.Stop()
        Delay(1)
        PlcRetVal = Utility.CallTxCnc(Chr(16), PlcResponse)
        PlcRetVal = Utility.CallTxCnc(Chr(12), PlcResponse)

        Delay(1)

        tmrMachineStatus.Start()
    End Sub

    ''' <summary>
    ''' Waits sec seconds while keeping the window responsive. On each pass it polls Timer (seconds
    ''' since midnight), pumps the dispatcher and sleeps 1 ms. Because DoEvents runs pending input
    ''' and timer events, other handlers can execute inside this wait, including handlers that call
    ''' Delay again.
    ''' </summary>
    Sub Delay(ByVal sec As Double)

        Dim StartTime As Double

        StartTime = Microsoft.VisualBasic.DateAndTime.Timer

        Do While (Microsoft.VisualBasic.DateAndTime.Timer - StartTime < sec)
            ' Timer restarts from 0 at midnight, and shifting StartTime back one day keeps the
            ' elapsed time right. Example: start 86399.5 with sec 1; a reading of 0.2 after
            ' midnight moves StartTime to -0.5, the elapsed time is 0.7, so the wait continues.
            If Microsoft.VisualBasic.DateAndTime.Timer < StartTime Then StartTime -= 86400
            DoEvents(Me.Dispatcher)
            System.Threading.Thread.Sleep(1)

        Loop
    End Sub

    ''' <summary>
    ''' The reset button only forwards to ResetEmergenza, which holds this handler for about two
    ''' seconds while still pumping messages.
    ''' </summary>
    Private Sub cmdReset_Click(sender As Object, e As RoutedEventArgs) Handles cmdReset.Click
        ResetEmergenza()
    End Sub

    ''' <summary>
    ''' Stores in sliderON whichever of the 32 output sliders the pointer enters, so sliderON refers
    ''' to a slider only while the mouse is over one.
    ''' </summary>
    Private Sub sldOut0_MouseEnter(sender As Object, e As MouseEventArgs) Handles sldOut31.MouseEnter, sldOut30.MouseEnter, sldOut29.MouseEnter, sldOut28.MouseEnter, sldOut27.MouseEnter, sldOut26.MouseEnter, sldOut25.MouseEnter, sldOut24.MouseEnter, sldOut23.MouseEnter, sldOut22.MouseEnter, sldOut21.MouseEnter, sldOut20.MouseEnter, sldOut1.MouseEnter, sldOut19.MouseEnter, sldOut18.MouseEnter, sldOut17.MouseEnter, sldOut16.MouseEnter, sldOut15.MouseEnter, sldOut14.MouseEnter, sldOut13.MouseEnter, sldOut12.MouseEnter, sldOut11.MouseEnter, sldOut10.MouseEnter, sldOut9.MouseEnter, sldOut8.MouseEnter, sldOut7.MouseEnter, sldOut6.MouseEnter, sldOut5.MouseEnter, sldOut4.MouseEnter, sldOut3.MouseEnter, sldOut2.MouseEnter, sldOut0.MouseEnter
        sliderON = sender
    End Sub

    ''' <summary>
    ''' Clears sliderON to Nothing when the pointer leaves any output slider.
    ''' </summary>
    Private Sub sldOut0_MouseLeave(sender As Object, e As MouseEventArgs) Handles sldOut31.MouseLeave, sldOut30.MouseLeave, sldOut29.MouseLeave, sldOut28.MouseLeave, sldOut27.MouseLeave, sldOut26.MouseLeave, sldOut25.MouseLeave, sldOut24.MouseLeave, sldOut23.MouseLeave, sldOut22.MouseLeave, sldOut21.MouseLeave, sldOut20.MouseLeave, sldOut1.MouseLeave, sldOut19.MouseLeave, sldOut18.MouseLeave, sldOut17.MouseLeave, sldOut16.MouseLeave, sldOut15.MouseLeave, sldOut14.MouseLeave, sldOut13.MouseLeave, sldOut12.MouseLeave, sldOut11.MouseLeave, sldOut10.MouseLeave, sldOut9.MouseLeave, sldOut8.MouseLeave, sldOut7.MouseLeave, sldOut6.MouseLeave, sldOut5.MouseLeave, sldOut4.MouseLeave, sldOut3.MouseLeave, sldOut2.MouseLeave, sldOut0.MouseLeave
        sliderON = Nothing
    End Sub

    ''' <summary>
    ''' Applies output 0 as soon as its slider moves. The value is first rounded with CInt, which
    ''' sends halves to even, so 0.5 becomes 0 and 0.7 becomes 1. The status timer is stopped while
    ''' the output is written. After a 0.3 second Delay, leggiUscite reads back all 32 bits, and
    ''' then the timer restarts.
    ''' </summary>
    Private Sub sldOut0_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldOut0.ValueChanged
        ' If the rounded value differs from the current one, assigning it raises ValueChanged
        ' again. The handler then runs once, nested, with the whole-number value before this call
        ' continues with that same value.
        CType(sender, Slider).Value = CInt(CType(sender, Slider).Value)
        tmrMachineStatus.Stop()

        ' Zero clears the output and any other value sets it; either call sends a command only
        ' when the current bit differs.
        If CType(sender, Slider).Value = 0 Then
            ResettaUscita(0)
        Else
            SettaUscita(0)
        End If

        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()
    End Sub

    ''' <summary>
    ''' Runs the same sequence as the output 0 handler, applied to output 1.
    ''' </summary>
    Private Sub sldOut1_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldOut1.ValueChanged
        CType(sender, Slider).Value = CInt(CType(sender, Slider).Value)
        tmrMachineStatus.Stop()
        If CType(sender, Slider).Value = 0 Then
            ResettaUscita(1)
        Else
            SettaUscita(1)
        End If

        Delay(0.3)
        leggiUscite()
        tmrMachineStatus.Start()

    End Sub


End Class
