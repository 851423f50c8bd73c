' Holds the licence checks built on the shared Vkey in Dongle, plus AES string encryption.
' ControlloRimessaOrologio compares a rental key's stored last start against the current clock,
' then stamps the current time back into the key. VerificaScadenza checks today's date against the
' key's expiry date, warns once when expiry is under a week away, and sends two commands to the
' CNC. VecchiaMatricola classifies the machine serial against a threshold chosen by its leading
' digits. Encode and Decode use either the module's fixed key and IV or a caller key and IV
' normalized to 16 characters.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Windows.Resources
Imports VStudioWDLL

Module Sicurezza
    ''' <summary>
    ''' Must be assigned before any check here runs. Every check dereferences it directly.
    ''' </summary>
    Public Dongle As Vkey
    ''' <summary>
    ''' Once this is set, the expiry warning in VerificaScadenza is not shown again for the rest of
    ''' the process.
    ''' </summary>
    Public MessaggioScadenzaChiaveDato As Boolean
    ''' <summary>
    ''' ASCII encoding turns these 16 characters into the 16 bytes that a 128-bit key needs. A
    ''' different length makes the Key or IV assignment throw.
    ''' </summary>
    Private chiaveInterna As String = "KEY_PLACEHOLDER_"
    Private iv As String = "IV_PLACEHOLDER__"

    ''' <summary>
    ''' Returns True straight away for a key that is not rented. On an exception it shows the
    ''' message and ends with no Return, so it yields False.
    ''' </summary>
    Public Function ControlloRimessaOrologio() As Boolean
        Try
            If Dongle.Rent = True Then
                ' Under the "yy/MM/dd" format, "/" is replaced by the culture's date separator,
                ' which is why "/", "." and "-" are all stripped. For example, 7 March 2024
                ' becomes 240307.
                Dim dataUltimoAvvio As Single = CLng(Format(Dongle.DataUltimoAvvio, "yy/MM/dd").Replace("/", "").Replace(".", "").Replace("-", ""))
                ' For example, "09:05" becomes 905, so the leading zero is lost and has to be
                ' restored below.
                Dim HHMMUltimoAvvio As Single = CLng(Dongle.HHMMUltimoAvvio.Replace(":", ""))
                Dim calcolo3 As String = Trim(CStr(dataUltimoAvvio))

                If HHMMUltimoAvvio = 0 Then
                    calcolo3 += "0000"
                ElseIf Len(Trim(CStr(HHMMUltimoAvvio))) < 4 Then
                    ' Restores the four-digit width, so 905 becomes "0905" and the combined value
                    ' becomes "2403070905".
                    calcolo3 += Right("000" & Trim(CStr(HHMMUltimoAvvio)), 4)
                Else
                    calcolo3 += Trim(CStr(HHMMUltimoAvvio))
                End If
                ' A ten-digit yyMMddHHmm value needs Double. Integer is too small for it, and
                ' Single is not precise enough.
                Dim calcolo2 As Double = CDbl(calcolo3)

                Dim calcolo As Double = CDbl(Format(Now.Date, "yyMMdd") & Format(Now, "HHmm"))
                ' Comparing the numbers gives chronological order because each field has a fixed
                ' width and the fields run from most to least significant. A stored 2403071012
                ' against a current 2403070905 means the clock was set back.
                If calcolo2 > calcolo Then
                    Return False
                End If
            Else
                Return True
            End If

            ' Only reached for a rented key whose stored stamp is not later than now. The stamp
            ' advances only when this check passes.
            Dongle.DataUltimoAvvio = Now.Date
            Dongle.HHMMUltimoAvvio = Format(Now, "HH:mm")
            Dongle.salva("<ADMIN_PASSWORD>")

            Return True

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The key is still valid on its expiry day itself, because the test is &lt;=. Past expiry, the
    ''' function ends with no Return and yields False.
    ''' </summary>
    Public Function VerificaScadenza() As Boolean
        Dim calcolo As Single
        Dim calcolo2 As Single
        Dim calcolo3 As Double
        Dim calcolo4 As Double
        Dim data1 As Date
        Dim data2 As Date

        calcolo2 = CLng(Format(Dongle.DataScadenza, "yy/MM/dd").Replace("/", "").Replace(".", "").Replace("-", ""))
        calcolo = CLng(Format(Now.Date, "yyMMdd"))

        If calcolo <= calcolo2 Then
            Dim stringa As String

            calcolo4 = CDbl(calcolo)
            stringa = Trim(CStr(calcolo4))
            ' Converting to a number drops a leading zero, for example year 09 giving 90307.
            ' Putting "0" back rebuilds the six-character yyMMdd string.
            If Len(stringa) = 5 Then
                stringa = "0" & stringa
            End If
            ' The year is read as 20yy, so "240307" becomes DateSerial(2024, 3, 7).
            data1 = DateSerial(CInt("20" & Left(stringa, 2)), CInt(Mid(stringa, 3, 2)), CInt(Right(stringa, 2)))

            calcolo3 = CDbl(calcolo2)
            stringa = Trim(CStr(calcolo3))
            If Len(stringa) = 5 Then
                stringa = "0" & stringa
            End If
            data2 = DateSerial(CInt("20" & Left(stringa, 2)), CInt(Mid(stringa, 3, 2)), CInt(Right(stringa, 2)))

            ' For example, today 2024-03-07 and expiry 2024-03-12 give a difference of 5, which
            ' shows the warning once.
            If DateDiff("d", data1, data2) < 7 And MessaggioScadenzaChiaveDato = False Then
                MessaggioScadenzaChiaveDato = True
                MsgBox("Key expires in " & CStr(DateDiff("d", data1, data2)) & " days. Update now?", MsgBoxStyle.Information + MsgBoxStyle.YesNo)
            End If

            ' These two transmissions happen only while the key is still valid. Each call gets its
            ' own StringBuilder with a capacity of 200, and this code does not read it afterwards.
            Call LavorazioneShared.CallTxCnc(Chr(16), New StringBuilder(200))
            Call LavorazioneShared.CallTxCnc("M15" & vbNewLine, New StringBuilder(200))

            Return True
        End If
    End Function

    Public Function VecchiaMatricola() As Boolean
        Dim sApp As String = ""
        sApp = FunzionESubRiportate.LeggiMatricola()

        ' A serial of "0" counts as not old.
        If sApp <> "0" Then
            ' Everything except the last five characters selects the threshold. For example,
            ' "2110999" gives "21", and 2110999 is below 2111000, so the result is True.
            Dim dat As String = Left(sApp, sApp.Length - 5)

            If dat = "21" Then
                Dim controllo As Long = 2111000
                ' sApp is a String, so the comparison with the Long relies on implicit numeric
                ' conversion.
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "20" Then
                Dim controllo As Long = 2011001
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "15" Then
                Dim controllo As Long = 1512004
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "16" Then
                Dim controllo As Long = 1612022
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "13" Then
                Dim controllo As Long = 1310004
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "14" Then
                Dim controllo As Long = 1410032
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "11" Then
                Dim controllo As Long = 1111004
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "12" Then
                Dim controllo As Long = 1211001
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "18" Then
                Dim controllo As Long = 1811000
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "1209001" Then
                Dim controllo As Long = 1211001
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "26" Then
                Dim controllo As Long = 2612003
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "23" Then
                Dim controllo As Long = 2312003
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "24" Then
                Dim controllo As Long = 2412010
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "28" Then
                Dim controllo As Long = 2811001
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "29" Then
                Dim controllo As Long = 2912000
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If

            ElseIf dat = "27" Then
                Dim controllo As Long = 2711001
                If sApp < controllo Then
                    Return True
                Else
                    Return False
                End If
            Else
                ' Any prefix not listed here counts as not old.
                Return False
            End If

        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' RijndaelManaged with a 128-bit block works as AES, using its default CBC mode and PKCS7
    ''' padding. A 5-byte UTF-8 input becomes one 16-byte block, which is 24 Base64 characters. With
    ''' a fixed key and IV, equal inputs always give equal outputs.
    ''' </summary>
    Public Function Encode(ByVal S As String) As String
        Dim rm As New RijndaelManaged()
        rm.KeySize = 128
        rm.BlockSize = 128
        rm.Key = Encoding.ASCII.GetBytes(chiaveInterna)
        rm.IV = Encoding.ASCII.GetBytes(iv)

        Dim toEncryptArray As Byte() = Encoding.UTF8.GetBytes(S)
        Return Convert.ToBase64String(rm.CreateEncryptor().TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length))

    End Function

    ''' <summary>
    ''' Any failure returns the input unchanged, whether from invalid Base64 or from wrong-key
    ''' padding. A string that was never encoded therefore passes straight through.
    ''' </summary>
    Public Function Decode(ByVal S) As String

        Dim rm As New RijndaelManaged()
        rm.KeySize = 128
        rm.BlockSize = 128
        rm.Key = Encoding.ASCII.GetBytes(chiaveInterna)
        rm.IV = Encoding.ASCII.GetBytes(iv)

        Try
            Dim toDecryptArray As Byte() = Convert.FromBase64String(S)
            Dim resultArray As Byte() = rm.CreateDecryptor().TransformFinalBlock(toDecryptArray, 0, toDecryptArray.Length)
            Return Encoding.UTF8.GetString(resultArray)

        Catch ex As Exception
            Return S
        End Try

    End Function

    'funzioni per la crittografia della matricola da utilizzare con vecchie applicazioni dove la matricola
    'è utilizzata come chiave e aushunthicate Vector è troppo lungo
    Public Function Encode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String
        'Adjust the encryption key to be a maximum of 16 characters long
        If Chiave.Length > 16 Then Chiave = Strings.Left(Chiave, 16)
        ' The lengths are counted in characters. ASCII maps each character to one byte, with
        ' non-ASCII characters becoming "?", so 16 characters always give 16 bytes.
        If iv.Length > 16 Then iv = Strings.Left(iv, 16)

        'Pad the encryption key with A's to be a minimum of 16 characters long
        If Chiave.Length < 16 Then Chiave = Chiave + New String("A"c, 16 - Chiave.Length)
        ' For example, a key of "1234567" becomes "1234567AAAAAAAAA". The same rule applies to the
        ' IV.
        If iv.Length < 16 Then iv = iv + New String("A"c, 16 - iv.Length)

        ' Create a new RijndaelManaged object
        ' to perform string symmetric encryption
        ' with a 128 bit key size

        Dim rm As New RijndaelManaged()
        rm.KeySize = 128
        rm.BlockSize = 128
        rm.Key = Encoding.ASCII.GetBytes(Chiave)
        rm.IV = Encoding.ASCII.GetBytes(iv)

        ' Convert the string to encrypt into an array of bytes
        Dim toEncryptArray As Byte() = Encoding.UTF8.GetBytes(S)

        ' Encrypt the string and return the TransformFinalBlock object
        Return Convert.ToBase64String(rm.CreateEncryptor().TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length))

    End Function

    ''' <summary>
    ''' This must normalize the key and IV exactly as the three-argument Encode does, or no encoded
    ''' value can be decoded.
    ''' </summary>
    Public Function Decode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String
        'Adjust the encryption key to be a maximum of 16 characters long
        If Chiave.Length > 16 Then Chiave = Strings.Left(Chiave, 16)
        If iv.Length > 16 Then iv = Strings.Left(iv, 16)

        'Pad the encryption key with A's to be a minimum of 16 characters long
        If Chiave.Length < 16 Then Chiave = Chiave + New String("A"c, 16 - Chiave.Length)
        If iv.Length < 16 Then iv = iv + New String("A"c, 16 - iv.Length)

        ' Create a new RijndaelManaged object
        ' to perform string symmetric encryption
        ' with a 128 bit key size
        Dim rm As New RijndaelManaged()
        rm.KeySize = 128
        rm.BlockSize = 128
        rm.Key = Encoding.ASCII.GetBytes(Chiave)
        rm.IV = Encoding.ASCII.GetBytes(iv)

        ' Try/Catch block to handle incorrect pass
        Try
            ' Convert the string to decrypt into an array of bytes
            Dim toDecryptArray As Byte() = Convert.FromBase64String(S)

            ' Decrypt the string and return the TransformFinalBlock object
            Dim resultArray As Byte() = rm.CreateDecryptor().TransformFinalBlock(toDecryptArray, 0, toDecryptArray.Length)
            Return Encoding.UTF8.GetString(resultArray)
        Catch
            ' As in the single-argument Decode, the input comes back unchanged when decryption
            ' fails.
            Return S
        End Try
    End Function
End Module

''' <summary>
''' LicenzaOK results; MainWindow shows a key tooltip for each negative value and starts the TCP servers otherwise.
''' </summary>
Public Enum ErroreLicenza
    ''' <summary>
    ''' Only Ok is non-negative, so checking the sign separates success from every failure.
    ''' </summary>
    Ok = 0
    NessunaChiaveTrovata = -1
    TipoLicenzaErrata = -2
    MatricolaErrata = -3
    Scadenza = -4
    RimessaOrologio = -5
End Enum
