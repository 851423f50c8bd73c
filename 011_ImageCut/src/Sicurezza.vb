Imports System.Text
Imports System.Security.Cryptography

Module Sicurezza

    ''' <summary>
    ''' Shared device object read and updated by ControlloRimessaOrologio; it must be assigned
    ''' before that function runs.
    ''' </summary>
    Public Dongle As Vkey
    ''' <summary>
    ''' Default 16-character key and IV for the one-argument Encode and Decode; ASCII turns each
    ''' into the 16 bytes that KeySize 128 and BlockSize 128 require, and text only round-trips when
    ''' both sides use these same values.
    ''' </summary>
    Private chiaveBase As String = "aG_pM_aMaG_pM_aM"
    Private iv As String = "aG_pM_aMaG_pM_aM"



    ''' <summary>
    ''' Encrypts the UTF-8 bytes of S in a single TransformFinalBlock, using RijndaelManaged's
    ''' default CBC mode with PKCS7 padding, and returns Base64; a 5-byte input pads to one 16-byte
    ''' block and comes out as 24 Base64 characters.
    ''' </summary>
    Public Function Encode(ByVal S As String) As String
        Dim RijndaelX As New RijndaelManaged()
        RijndaelX.KeySize = 128
        RijndaelX.BlockSize = 128
        RijndaelX.Key = System.Text.Encoding.ASCII.GetBytes(chiaveBase)
        RijndaelX.IV = System.Text.Encoding.ASCII.GetBytes(iv)
        Dim stringaBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(S)
        Dim encryptado As Byte() = RijndaelX.CreateEncryptor().TransformFinalBlock(stringaBytes, 0, stringaBytes.Length)
        Return Convert.ToBase64String(encryptado)
    End Function
    ''' <summary>
    ''' Reverses Encode with the same key and IV; S is typed Object and is converted implicitly to
    ''' String when it reaches FromBase64String.
    ''' </summary>
    Public Function Decode(ByVal S As Object) As String
        Dim Rijndael As New RijndaelManaged()
        Rijndael.KeySize = 128
        Rijndael.BlockSize = 128
        Rijndael.Key = System.Text.Encoding.ASCII.GetBytes(chiaveBase)
        Rijndael.IV = System.Text.Encoding.ASCII.GetBytes(iv)
        Try
            Dim byteString As Byte() = System.Convert.FromBase64String(S)
            Dim Descriptor As ICryptoTransform = Rijndael.CreateDecryptor()
            Dim byteStringDecode As Byte() = Descriptor.TransformFinalBlock(byteString, 0, byteString.Length)
            Dim DeEnCode As New UTF8Encoding()
            Dim stringaDescriptada As String = DeEnCode.GetString(byteStringDecode)
            Return stringaDescriptada
        Catch ex As Exception
            ' Any failure, such as text that is not Base64 or padding that does not check out,
            ' returns the input unchanged, so callers receive the original text in place of an
            ' error.
            Return S
        End Try
     
    End Function


    ''' <summary>
    ''' Same as the one-argument Encode, but with a caller-supplied key and IV that are first
    ''' normalized to exactly 16 characters each.
    ''' </summary>
    Public Function Encode(ByVal S As String, ByVal Chiave As String, iv As String) As String
        ' Overlong values keep only their first 16 characters, so two keys that share those 16
        ' characters encrypt identically.
        If Chiave.Length > 16 Then
            Chiave = Left(Chiave, 16)
        End If
        If iv.Length > 16 Then
            iv = Left(iv, 16)
        End If
        ' Short values are padded with "A": a key "abc" becomes "abc" followed by 13 "A"
        ' characters, which is why "abc" and that padded form give the same result.
        If Chiave.Length < 16 Then
            Chiave &= New String("A"c, 16 - Chiave.Length)
        End If
        If iv.Length < 16 Then
            iv &= New String("A"c, 16 - iv.Length)
        End If
        Dim RijndaelX As New RijndaelManaged()
        RijndaelX.KeySize = 128
        RijndaelX.BlockSize = 128
        RijndaelX.Key = System.Text.Encoding.ASCII.GetBytes(Chiave)
        RijndaelX.IV = System.Text.Encoding.ASCII.GetBytes(iv)
        Dim stringaBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(S)
        Dim encryptado As Byte() = RijndaelX.CreateEncryptor().TransformFinalBlock(stringaBytes, 0, stringaBytes.Length)
        Return Convert.ToBase64String(encryptado)
    End Function
    ''' <summary>
    ''' Decrypts with the same normalization as the keyed Encode, so a key shortened or padded there
    ''' matches here; on failure the input comes back unchanged.
    ''' </summary>
    Public Function Decode(ByVal S As String, ByVal Chiave As String, iv As String) As String
        If Chiave.Length > 16 Then
            Chiave = Left(Chiave, 16)
        End If
        If iv.Length > 16 Then
            iv = Left(iv, 16)
        End If
        If Chiave.Length < 16 Then
            Chiave &= New String("A"c, 16 - Chiave.Length)
        End If
        If iv.Length < 16 Then
            iv &= New String("A"c, 16 - iv.Length)
        End If

        Dim Rijndael As New RijndaelManaged()
        Rijndael.KeySize = 128
        Rijndael.BlockSize = 128
        Rijndael.Key = System.Text.Encoding.ASCII.GetBytes(Chiave)
        Rijndael.IV = System.Text.Encoding.ASCII.GetBytes(iv)
        Try
            Dim byteString As Byte() = System.Convert.FromBase64String(S)
            Dim Descriptor As ICryptoTransform = Rijndael.CreateDecryptor()
            Dim byteStringDecode As Byte() = Descriptor.TransformFinalBlock(byteString, 0, byteString.Length)
            Dim DeEnCode As New UTF8Encoding()
            Dim stringaDescriptada As String = DeEnCode.GetString(byteStringDecode)
            Return stringaDescriptada
        Catch ex As Exception
            Return S
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the value from LeggiMatricola falls below the threshold listed for
    ''' its first two characters.
    ''' </summary>
    Public Function VecchiaMatricola() As Boolean
        Dim LaMatricola As Long
        Dim Matricola As String
        Dim anno As String
        Matricola = LeggiMatricola()
        ' A value of "0" returns False without any comparison.
        If Matricola <> "0" Then
            anno = Left(Matricola, 2)
            If anno = "21" Then
                LaMatricola = 2111000
                ' Comparing the String Matricola with the Long threshold converts the string to a
                ' number; for example, "2105123" under prefix "21" gives 2105123 < 2111000, so the
                ' result is True.
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "20" Then
                LaMatricola = 2011001
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "15" Then
                LaMatricola = 1512004
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "16" Then
                LaMatricola = 1612022
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "13" Then
                LaMatricola = 1310004
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "14" Then
                LaMatricola = 1410032
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "11" Then
                LaMatricola = 1111004
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "12" Then
                LaMatricola = 1211001
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "18" Then
                LaMatricola = 1811000
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "1209001" Then
                LaMatricola = 1211001
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "26" Then
                LaMatricola = 2612003
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "23" Then
                LaMatricola = 2312003
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "24" Then
                LaMatricola = 2412010
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "28" Then
                LaMatricola = 2811001
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "29" Then
                LaMatricola = 2912000
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            ElseIf anno = "27" Then
                LaMatricola = 2711001
                If Matricola < LaMatricola Then
                    VecchiaMatricola = True
                Else
                    VecchiaMatricola = False
                End If
            Else
                VecchiaMatricola = False
            End If
        Else
            VecchiaMatricola = False
        End If
    End Function

    ''' <summary>
    ''' Returns False when the stored last start time is later than the current system clock;
    ''' otherwise it saves the current time as the new last start and returns True.
    ''' </summary>
    Public Function ControlloRimessaOrologio() As Boolean
        Try
            ' Devices whose Rent is False skip the check entirely and pass.
            If Dongle.Rent = False Then
                ControlloRimessaOrologio = True
                Exit Function
            End If

            Dim StringaDataUAvvio, StringaOrologio As String
            Dim DataUAvvio, OraUAvvio, Orologio As Single
            ' The stored date becomes a number in yyMMdd form: 5 March 2024 formats as "24/03/05",
            ' and removing the separators gives 240305.
            DataUAvvio = CLng((Format(Dongle.DataUltimoAvvio, "yy/MM/dd")).Replace("/", "").Replace(".", "").Replace("-", ""))
            OraUAvvio = CLng(Dongle.HHMMUltimoAvvio.Replace(":", ""))

            StringaDataUAvvio = Trim(DataUAvvio)

            ' The hour is rebuilt to four digits so that it lines up with HHmm: "09:05" becomes
            ' 905, has length 3, gets a leading "0", and yields "2403050905".
            If OraUAvvio = 0 Then
                StringaDataUAvvio = StringaDataUAvvio + "0000"
            ElseIf Len(Trim(OraUAvvio)) = 3 Then
                StringaDataUAvvio = StringaDataUAvvio + "0" + Trim(OraUAvvio)
            Else
                StringaDataUAvvio = StringaDataUAvvio + Trim(OraUAvvio)
            End If

            ' The current clock is built in the same yyMMddHHmm layout, so the two strings compare
            ' correctly as numbers.
            StringaOrologio = Format(Now.Date, "yyMMdd") + Format(Now, "HHmm")

            Dim UltimoAvvio As Double = CDbl(StringaDataUAvvio)
            Dim OrologioSistema As Double = CDbl(StringaOrologio)

            ' A stored value later than now fails the check, and the dongle record is left
            ' untouched.
            If UltimoAvvio > OrologioSistema Then
                ControlloRimessaOrologio = False
                Exit Function
            Else  'salvo l'ora corrente come ultimo avvio
                Dongle.DataUltimoAvvio = Now.Date
                Dongle.HHMMUltimoAvvio = Format(Now, "HH:mm")
                ' Saves the updated start time on the device object so that the next call compares
                ' against it.
                Dongle.salva("aG_aM_pM")
            End If

            ControlloRimessaOrologio = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    Public Function VerificaScadenza() As Boolean
        Return True
    End Function

End Module
