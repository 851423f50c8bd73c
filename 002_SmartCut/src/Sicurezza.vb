Option Strict Off
Imports System.Security.Cryptography
Imports System.Text
Imports VStudioWDLL

''' <summary>
''' Runs dongle checks and provides symmetric string encryption. ControlloRimessaOrologio compares
''' the last start time stored on the shared Dongle with the clock and records the new start.
''' VerificaScadenza checks the dongle expiry and may open KeyRequestWindow. VecchiaMatricola
''' compares the machine serial with a threshold chosen by its prefix. Both date checks turn dates
''' into yyMMdd numbers so they compare as plain numbers, and Encode and Decode wrap 128-bit
''' Rijndael using either the module's fixed key and IV or caller strings cut or padded to 16
''' characters.
''' </summary>
Module Sicurezza

    ''' <summary>
    ''' Shared by both date checks and must be assigned before they run, since every date they use
    ''' is read from it.
    ''' </summary>
    Public Dongle As Vkey

    ''' <summary>
    ''' Set the first time the near-expiry prompt is shown, so VerificaScadenza asks at most once
    ''' while it stays True; nothing in this module clears it.
    ''' </summary>
    Public MessaggioScadenzaChiaveDato As Boolean

    ''' <summary>
    ''' Used only by the single-argument Encode and Decode; its 16 ASCII characters give exactly the
    ''' 16 bytes a 128-bit key needs.
    ''' </summary>
    Private chiaveBase As String = "aG_pM_aMaG_pM_aM"
    ''' <summary>
    ''' Same length rule as the key; the three-argument overloads take a parameter with this name,
    ''' which hides the field inside them.
    ''' </summary>
    Private iv As String = "aG_pM_aMaG_pM_aM"


    ''' <summary>
    ''' Returns False when the clock is earlier than the last start saved on the dongle, True
    ''' otherwise or when the dongle is not a rental one. Each accepted call saves the current time,
    ''' moving the reference forward.
    ''' </summary>
    Public Function ControlloRimessaOrologio() As Boolean

        Try
            If Not Dongle.Rent Then
                Return True
            End If

            ' The date separator in this format follows the current culture, so slash, dot and
            ' dash are all stripped to leave yyMMdd digits; for years ending 00 to 09 the leading
            ' zero is lost in the number.
            Dim f1 As Single = CLng(Format(Dongle.DataUltimoAvvio, "yy/MM/dd").Replace("/", "").Replace(".", "").Replace("-", ""))
            Dim f2 As Single = CLng(Dongle.HHMMUltimoAvvio.Replace(":", ""))
            Dim s As String
            s = Trim(f1)
            ' Pads the time to four digits so s is always the date followed by HHmm. Example: a
            ' last start on 15 March 2024 at 09:05 gives f1 240315 and f2 905, padded to 0905, so
            ' s is 2403150905.
            If f2 = 0 Then
                s = s & "0000"
            ElseIf Len(Trim(f2)) < 4 Then
                s = s & New String("0"c, 4 - Len(Trim(f2))) & Trim(f2)
            Else
                s = s & Trim(f2)
            End If

            Dim UltimaData As Double = CDbl(s)

            ' Built in the same yyMMddHHmm layout so the two values compare numerically.
            Dim NuovaData As Double = CDbl(Format(Now.Date, "yyMMdd") & Format(Now, "HHmm"))

            If UltimaData > NuovaData Then
                Return False
            Else
                ' Only reached when the clock has not gone back, so the saved reference never
                ' moves earlier.
                Dongle.DataUltimoAvvio = Now.Date
                Dongle.HHMMUltimoAvvio = Format(Now, "HH:mm")
                Dongle.salva("aG_aM_pM")
            End If

            Return True
        Catch ex As Exception
            ' After the message the function ends without a Return, so it yields False, the
            ' Boolean default.
            MsgBox(ex.Message)
        End Try


    End Function


    ''' <summary>
    ''' Returns False only when a KeyRequestWindow it opened is not accepted; every other path
    ''' returns True.
    ''' </summary>
    Public Function VerificaScadenza() As Boolean

        ' Same separator stripping as the clock check, giving the expiry as a yyMMdd number.
        Dim DataScadenzaDato As Double = CSng(Format(Dongle.DataScadenza, "yy/MM/dd").Replace("/", "").Replace(".", "").Replace("-", ""))


        Dim DataAttuale As Double = CDbl(Format(Now.Date, "yyMMdd"))

        Dim s As String
        Dim OggiInData As Date
        Dim ScadenzaInData As Date

        ' Past expiry, the result depends only on whether KeyRequestWindow reports acceptance.
        If DataAttuale > DataScadenzaDato Then

            Dim frm As New KeyRequestWindow
            frm.ShowDialog()
            If frm.IsAccepted Then
                Return True
            Else
                Return False
            End If

        Else

            s = Trim(DataAttuale)
            ' Converting the number back to text drops a leading zero, so a five-digit value is
            ' padded first. Example: 12 March 2005 is 50312, padded to 050312, then read as year
            ' 2005, month 3, day 12.
            If Len(s) = 5 Then s = "0" & s
            OggiInData = DateSerial(CInt("20" & Left(s, 2)), CInt(Mid(s, 3, 2)), CInt(Right(s, 2)))

            s = Trim(DataScadenzaDato)
            If Len(s) = 5 Then s = "0" & s
            ScadenzaInData = DateSerial(CInt("20" & Left(s, 2)), CInt(Mid(s, 3, 2)), CInt(Right(s, 2)))


            ' Example: today 10 March 2024 and expiry 15 March 2024 give a difference of 5 days,
            ' so the prompt appears if the flag is still False.
            If DateDiff("d", OggiInData, ScadenzaInData) < 7 And MessaggioScadenzaChiaveDato = False Then
                MessaggioScadenzaChiaveDato = True
                ' Answering No skips the window and continues to the commands below, returning
                ' True.
                If MsgBox("Key expires in " & DateDiff("d", OggiInData, ScadenzaInData) & " days. Update now?", vbYesNo + vbInformation) = vbYes Then
                    Dim frm As New KeyRequestWindow
                    frm.ShowDialog()
                    If frm.IsAccepted Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If

            ' These two commands are sent only when this call opened no KeyRequestWindow.
            Call LavorazioneShared.OutCommand(Chr(16), False)
            Call LavorazioneShared.OutCommand("M15" & vbCrLf, False)


            Return True
        End If

    End Function


    ''' <summary>
    ''' Returns True when the serial is below the threshold listed for its prefix; False for "0",
    ''' for prefixes not listed, and for serials at or above the threshold.
    ''' </summary>
    Public Function VecchiaMatricola() As Boolean

        Dim mat As String = ParametriMacchina.LeggiMatricola()
        If mat <> "0" Then
            Dim max As Long
            ' The prefix is all but the last five characters, so the serial must be at least five
            ' characters long or Left gets a negative length and throws.
            Dim dt As String = Left(mat, mat.Length - 5)
            If dt = CStr(21) Then
                max = 2111000
                ' Example: serial 2110999 has prefix 21 and is below 2111000, so it returns True;
                ' 2111000 itself returns False.
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(20) Then
                max = 2011001
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(15) Then
                max = 1512004
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(16) Then
                max = 1612022
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(13) Then
                max = 1310004
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(14) Then
                max = 1410032
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(11) Then
                max = 1111004
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(12) Then
                max = 1211001
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(18) Then
                max = 1811000
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(1209001) Then
                max = 1211001
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(26) Then
                max = 2612003
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(23) Then
                max = 2312003
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(24) Then
                max = 2412010
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(28) Then
                max = 2811001
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(29) Then
                max = 2912000
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            ElseIf dt = CStr(27) Then
                max = 2711001
                If CDbl(mat) < max Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Else
            Return False
        End If


    End Function


    ''' <summary>
    ''' Encrypts the UTF-8 bytes of S and returns Base64; RijndaelManaged defaults to CBC with PKCS7
    ''' padding, so the cipher bytes are a multiple of 16 and even an empty string gives one block.
    ''' </summary>
    Public Function Encode(ByVal S As String) As String

        Dim Algorithm As RijndaelManaged
        Algorithm = New RijndaelManaged()
        ' Initialize encryption algorithm.
        Algorithm.KeySize = 128
        Algorithm.BlockSize = 128
        ' Set your key and vector here. Keys must be 16 characters or longer for this to work.
        Algorithm.Key = System.Text.Encoding.ASCII.GetBytes(chiaveBase)
        Algorithm.IV = System.Text.Encoding.ASCII.GetBytes(iv)
        Dim byteOrig() As Byte

        byteOrig = System.Text.Encoding.UTF8.GetBytes(S)

        Return (Convert.ToBase64String(Algorithm.CreateEncryptor().TransformFinalBlock(byteOrig, 0, byteOrig.Length)))

    End Function


    ''' <summary>
    ''' S is untyped, so under Option Strict Off it is converted to a string when passed to
    ''' FromBase64String.
    ''' </summary>
    Public Function Decode(ByVal S) As String

        Dim Algorithm As New RijndaelManaged()
        Algorithm.KeySize = 128
        Algorithm.BlockSize = 128
        ' Set your key and vector here. Keys must be 16 characters or longer for this to work.
        Algorithm.Key = System.Text.Encoding.ASCII.GetBytes(chiaveBase)
        Algorithm.IV = System.Text.Encoding.ASCII.GetBytes(iv)

        Try
            Dim byteOrig() As Byte = Convert.FromBase64String(S)

            Dim btOutput() As Byte = Algorithm.CreateDecryptor().TransformFinalBlock(byteOrig, 0, byteOrig.Length)

            Return System.Text.Encoding.UTF8.GetString(btOutput)
        Catch ex As Exception
            ' Any failure, such as text that is not Base64 or was encrypted with another key,
            ' returns the input unchanged, so callers cannot tell a failed decode from a value
            ' that was never encrypted.
            Return S
        End Try

    End Function

    ''' <summary>
    ''' Key and IV strings are forced to exactly 16 characters: longer ones are cut, shorter ones
    ''' padded with A. Example: a key abc becomes abc followed by 13 A characters.
    ''' </summary>
    Public Function Encode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String


        If Chiave.Length > 16 Then
            Chiave = Left(Chiave, 16)
        End If

        If iv.Length > 16 Then
            iv = Left(iv, 16)
        End If

        If Chiave.Length < 16 Then
            Chiave = Chiave & New String("A"c, 16 - Chiave.Length)
        End If

        If iv.Length < 16 Then
            iv = iv & New String("A"c, 16 - iv.Length)
        End If

        Dim Algorithm As RijndaelManaged
        Algorithm = New RijndaelManaged()
        ' Initialize encryption algorithm.
        Algorithm.KeySize = 128
        Algorithm.BlockSize = 128
        ' Set your key and vector here. Keys must be 16 characters or longer for this to work.
        Algorithm.Key = System.Text.Encoding.ASCII.GetBytes(Chiave)
        Algorithm.IV = System.Text.Encoding.ASCII.GetBytes(iv)
        Dim byteOrig() As Byte

        byteOrig = System.Text.Encoding.UTF8.GetBytes(S)

        Return (Convert.ToBase64String(Algorithm.CreateEncryptor().TransformFinalBlock(byteOrig, 0, byteOrig.Length)))

    End Function


    ''' <summary>
    ''' Normalizes key and IV exactly as the matching Encode does; any difference would turn the
    ''' same caller strings into different bytes and decryption would fall back to returning S.
    ''' </summary>
    Public Function Decode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String

        If Chiave.Length > 16 Then
            Chiave = Left(Chiave, 16)
        End If

        If iv.Length > 16 Then
            iv = Left(iv, 16)
        End If

        If Chiave.Length < 16 Then
            Chiave = Chiave & New String("A"c, 16 - Chiave.Length)
        End If

        If iv.Length < 16 Then
            iv = iv & New String("A"c, 16 - iv.Length)
        End If


        Dim Algorithm As New RijndaelManaged()
        Algorithm.KeySize = 128
        Algorithm.BlockSize = 128
        ' Set your key and vector here. Keys must be 16 characters or longer for this to work.
        Algorithm.Key = System.Text.Encoding.ASCII.GetBytes(Chiave)
        Algorithm.IV = System.Text.Encoding.ASCII.GetBytes(iv)

        Try
            Dim byteOrig() As Byte = Convert.FromBase64String(S)

            Dim btOutput() As Byte = Algorithm.CreateDecryptor().TransformFinalBlock(byteOrig, 0, byteOrig.Length)

            Return System.Text.Encoding.UTF8.GetString(btOutput)
        Catch ex As Exception
            Return S
        End Try

    End Function

End Module
