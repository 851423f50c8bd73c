Imports System.Security.Cryptography
Imports System.Text

Module Sicurezza

    ''' <summary>
    ''' ControlloRimessaOrologio reads this shared instance, so it must be assigned before that
    ''' method runs. Otherwise the access to Rent throws, and the method returns False through its
    ''' Catch.
    ''' </summary>
    Public Dongle As Vkey

    ''' <summary>
    ''' The one-argument Encode and Decode overloads use this module-wide key and IV. Both are
    ''' converted with ASCII and must suit the 128-bit KeySize and BlockSize.
    ''' </summary>
    Dim chiaveBase As String = "KEY_PLACEHOLDER_"
    Dim iv As String = "KEY_PLACEHOLDER_"


    ''' <summary>
    ''' Encrypts the UTF-8 bytes of S with AES-128 under the module key and IV, and returns Base64.
    ''' salva uses it to seal block 1, and Decode reverses it.
    ''' </summary>
    Public Function Encode(ByVal S As String) As String
        Dim RMCrypto As New RijndaelManaged()
        RMCrypto.KeySize = 128
        RMCrypto.BlockSize = 128
        RMCrypto.Key = ASCIIEncoding.ASCII.GetBytes(chiaveBase)
        RMCrypto.IV = ASCIIEncoding.ASCII.GetBytes(iv)
        Dim StrBuffer As Byte()
        StrBuffer = UTF8Encoding.UTF8.GetBytes(S)
        Dim EncBuffer As Byte()
        EncBuffer = RMCrypto.CreateEncryptor().TransformFinalBlock(StrBuffer, 0, StrBuffer.Length)
        Return Convert.ToBase64String(EncBuffer)
    End Function
    ''' <summary>
    ''' S is untyped, so it reaches FromBase64String as Object. If S is not valid Base64 or does not
    ''' decrypt, the input comes back unchanged instead of an exception. Callers therefore cannot
    ''' tell a failure from plaintext.
    ''' </summary>
    Public Function Decode(ByVal S) As String
        Dim RMCrypto As New RijndaelManaged()
        RMCrypto.KeySize = 128
        RMCrypto.BlockSize = 128
        RMCrypto.Key = ASCIIEncoding.ASCII.GetBytes(chiaveBase)
        RMCrypto.IV = ASCIIEncoding.ASCII.GetBytes(iv)
        Try
            Dim DecBuffer As Byte()
            Dim StrBuffer As Byte()
            StrBuffer = Convert.FromBase64String(S)
            DecBuffer = RMCrypto.CreateDecryptor().TransformFinalBlock(StrBuffer, 0, StrBuffer.Length)
            Return UTF8Encoding.UTF8.GetString(DecBuffer)
        Catch ex As Exception
            Return S
        End Try
    End Function
    ''' <summary>
    ''' Works like Encode but with a caller-supplied key and IV, each forced to exactly 16
    ''' characters. Longer values are cut and shorter ones padded with "A". Example: the key "abc"
    ''' becomes "abc" followed by thirteen A's.
    ''' </summary>
    Public Function Encode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String
        If Chiave.Length > 16 Then Chiave = Microsoft.VisualBasic.Left(Chiave, 16)
        If iv.Length > 16 Then iv = Microsoft.VisualBasic.Left(iv, 16)
        If Chiave.Length < 16 Then Chiave = Chiave & New String("A"c, 16 - Chiave.Length)
        If iv.Length < 16 Then iv = iv & New String("A"c, 16 - iv.Length)

        Dim RMCrypto As New RijndaelManaged()
        RMCrypto.KeySize = 128
        RMCrypto.BlockSize = 128
        RMCrypto.Key = ASCIIEncoding.ASCII.GetBytes(Chiave)
        RMCrypto.IV = ASCIIEncoding.ASCII.GetBytes(iv)
        Dim StrBuffer As Byte()
        StrBuffer = UTF8Encoding.UTF8.GetBytes(S)
        Dim EncBuffer As Byte()
        EncBuffer = RMCrypto.CreateEncryptor().TransformFinalBlock(StrBuffer, 0, StrBuffer.Length)
        Return Convert.ToBase64String(EncBuffer)
    End Function
    ''' <summary>
    ''' Normalises key and IV exactly as the Encode overload above does, so the same caller key
    ''' yields the same 16-byte key.
    ''' </summary>
    Public Function Decode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String
        If Chiave.Length > 16 Then Chiave = Microsoft.VisualBasic.Left(Chiave, 16)
        If iv.Length > 16 Then iv = Microsoft.VisualBasic.Left(iv, 16)
        If Chiave.Length < 16 Then Chiave = Chiave & New String("A"c, 16 - Chiave.Length)
        If iv.Length < 16 Then iv = iv & New String("A"c, 16 - iv.Length)
        Dim RMCrypto As New RijndaelManaged()
        RMCrypto.KeySize = 128
        RMCrypto.BlockSize = 128
        RMCrypto.Key = ASCIIEncoding.ASCII.GetBytes(Chiave)
        RMCrypto.IV = ASCIIEncoding.ASCII.GetBytes(iv)
        Try
            Dim DecBuffer As Byte()
            Dim StrBuffer As Byte()
            StrBuffer = Convert.FromBase64String(S)
            DecBuffer = RMCrypto.CreateDecryptor().TransformFinalBlock(StrBuffer, 0, StrBuffer.Length)
            Return UTF8Encoding.UTF8.GetString(DecBuffer)
        Catch ex As Exception
            Return S
        End Try
    End Function

    ''' <summary>
    ''' Detects a clock that has been set back. For rented licences it compares the last start
    ''' stored on the dongle with now, both as yyMMddHHmm numbers. If the stored value is later it
    ''' returns False; otherwise it stores the current time and returns True. Licences that are not
    ''' rented pass at once. On an exception it shows the message and returns False.
    ''' </summary>
    Public Function ControlloRimessaOrologio() As Boolean
        Try
            If Not Dongle.Rent Then Return True
            ' DataKey is the last start date as yyMMdd with separators stripped, and OraKey is the
            ' HH:mm time as HHmm. Both become numbers, so their leading zeros drop.
            Dim DataKey As Single = CLng(Format(Dongle.DataUltimoAvvio, "yy/MM/dd").Replace("/", "").Replace(".", "").Replace("-", ""))
            Dim OraKey As Single = CLng(Dongle.HHMMUltimoAvvio.Replace(":", ""))
            Dim chiave As String = Trim(DataKey)
            ' Rebuilds four time digits. 0 becomes 0000, and a three-digit value such as 905 (from
            ' 09:05) becomes 0905.
            If OraKey = 0 Then
                chiave = chiave & "0000"
            ElseIf Len(Trim(OraKey)) = 3 Then
                chiave = chiave & "0" & Trim(OraKey)
            Else
                chiave = chiave & Trim(OraKey)
            End If
            Dim DataOraAvvio As Double = CDbl(chiave)

            ' Now is formatted as a yyMMddHHmm string and converted to Double. A leading zero in
            ' the year drops on both sides alike, so the comparison stays consistent.
            Dim DataOraAttuale As Double = Format(Now.Date, "yyMMdd") & Format(Now, "HHmm")

            If DataOraAvvio > DataOraAttuale Then
                Return False
            End If

            ' This point is reached only when the clock has not gone back, so this method never
            ' moves the stored moment backwards.
            Dongle.DataUltimoAvvio = Now.Date
            Dongle.HHMMUltimoAvvio = Format(Now, "HH:mm")
            ' salva refuses to write unless it receives this exact literal.
            Dongle.salva("SAVE_PASSWORD")
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Function
    Public Function VerificaScadenza() As Boolean
        Return True
    End Function

End Module

''' <summary>
''' Holds licence data that the constructor reads from the dongle and salva writes back. Block 0
''' holds the serial, licence type and module flags. Block 1 holds the expiry, the last start date
''' and time, and the temporary-key flag.
''' </summary>
Public Class Vkey
    Public Property Matricola As String
    Public Property TipoLicenza As String
    Public Property Abbonamento As String
    Public Property Moduli As String = "00000000000000000000000000"
    Public Property DataScadenza As Date
    Public Property DataUltimoAvvio As Date
    Public Property HHMMUltimoAvvio As String
    Public Property KeyTemp As Boolean
    Public Property Rent As Boolean
    Public Property NoKeyFound As Boolean


    ''' <summary>
    ''' With a debugger attached the dongle is not read. The constructor sets licence type 2 and all
    ''' module flags, and every other property keeps its default.
    ''' </summary>
    Public Sub New()
        If System.Diagnostics.Debugger.IsAttached Then
            TipoLicenza = 2
            Moduli = "11111111111111111111111111"
            Return
        End If
        Dim nkey As Integer
        Dim hid As Integer
        Dim buffer As String
        Dim nkey2 As Integer
        Dim handle As Integer
        Dim MatricolaCifrata As String
        Dim DatiChiaveCifrati As String
        Dim strDataScadenza As String
        Dim strDataUltimoAvvio As String
        ' Any failure to find, open or read sets NoKeyFound and ends the constructor, leaving
        ' later properties at their defaults.
        nkey = SDX.SDX_Find()
        If nkey < 0 Then
            MsgBox("Error searching dongle")
            NoKeyFound = True
            Exit Sub
        End If
        If nkey = 0 Then
            NoKeyFound = True
            Exit Sub
        End If
        Dim uid As Integer = Val("-715411607")
        nkey = SDX.SDX_Open(1, uid, hid)
        If nkey < 0 Then
            MsgBox("Error: " & Hex(nkey))
            NoKeyFound = True
            Exit Sub
        Else
            handle = nkey

            buffer = New String(Chr(0), 512)
            nkey2 = SDX.SDX_Read(handle, 0, buffer)
            If nkey2 < 0 Then
                MsgBox("Error: " & Hex(nkey2))
                NoKeyFound = True
                Exit Sub
            End If
            ' Each block begins with a three-digit length. The encrypted text starts at index 3
            ' and is that length minus 42 characters long; it is decoded with the module key.
            MatricolaCifrata = buffer.Substring(3, CInt(Microsoft.VisualBasic.Left(buffer, 3)) - 42)
            Dim datiMatricola As String = Decode(MatricolaCifrata)
            ' In the decoded layout, characters 0–14 are the serial, 15–16 the licence type and
            ' 37–56 the module flags. Type 2 replaces the flags with all ones.
            Me.Matricola = CLng(datiMatricola.Substring(0, 15))
            TipoLicenza = CInt(datiMatricola.Substring(15, 2))
            Abbonamento = "00000000000000000000"
            Moduli = datiMatricola.Substring(37, 20)
            If TipoLicenza = 2 Then
                Moduli = "1111111111111111111111111111"
            End If
        End If

        ' Block 1 is read through a fresh find-and-open sequence, with the same error handling as
        ' block 0.
        nkey = SDX.SDX_Find()
        If nkey < 0 Then
            MsgBox("Error searching dongle")
            NoKeyFound = True
            Exit Sub
        End If
        If nkey = 0 Then
            MsgBox("Dongle not found")
            NoKeyFound = True
            Exit Sub
        End If
        uid = Val("-715411607")
        nkey = SDX.SDX_Open(1, uid, hid)
        If nkey < 0 Then
            MsgBox("Error: " & Hex(nkey))
            NoKeyFound = True
        Else
            handle = nkey

            buffer = New String(Chr(0), 512)
            nkey2 = SDX.SDX_Read(handle, 1, buffer)
            If nkey2 < 0 Then
                MsgBox("Error: " & Hex(nkey2))
                NoKeyFound = True
                Exit Sub
            End If
            DatiChiaveCifrati = buffer.Substring(3, CInt(Microsoft.VisualBasic.Left(buffer, 3)) - 42)
            Dim DatiChiave As String = Decode(DatiChiaveCifrati)

            ' Dates are stored as MM/dd/yyyy, and DateSerial takes year, month and day from those
            ' positions. Characters 20–24 hold the HH:mm time, and the last character feeds
            ' KeyTemp.
            strDataScadenza = DatiChiave.Substring(0, 10)
            DataScadenza = DateSerial(strDataScadenza.Substring(6, 4), strDataScadenza.Substring(0, 2), strDataScadenza.Substring(3, 2))
            ' An expiry in 2099 or later clears Rent.
            If DataScadenza >= CDate("01/01/2099") Then
                Rent = False
            End If
            strDataUltimoAvvio = DatiChiave.Substring(10, 10)
            DataUltimoAvvio = DateSerial(strDataUltimoAvvio.Substring(6, 4), strDataUltimoAvvio.Substring(0, 2), strDataUltimoAvvio.Substring(3, 2))
            HHMMUltimoAvvio = DatiChiave.Substring(20, 5)
            KeyTemp = Not (Microsoft.VisualBasic.Right(DatiChiave, 1) * -1 = 0)
        End If
    End Sub

    Public Function ModuloAttivo(ByVal modulo As String) As Boolean
        Select Case modulo.ToUpper
            Case "CREATE"

            Case "CUT"

            Case "BOX"

            Case "SCONTORNO"

        End Select
    End Function

    ''' <summary>
    ''' Writes block 1 in the layout the constructor reads: expiry and last start as MM/dd/yyyy, the
    ''' HH:mm time and KeyTemp. The text is encrypted with Encode and prefixed by its length. No
    ''' shown code writes block 0.
    ''' </summary>
    Public Sub salva(ByVal password As String)
        If password <> "SAVE_PASSWORD" Then MsgBox("Error") : Return
        Dim DataScadenza As String = Format(Me.DataScadenza, "MM/dd/yyyy")
        Dim DataUltimaAttivazione As String = Format(Me.DataUltimoAvvio, "MM/dd/yyyy")
        Dim TesteKey As String = DataScadenza & DataUltimaAttivazione & HHMMUltimoAvvio & KeyTemp
        TesteKey = Encode(TesteKey)
        ' Example: a 64-character Base64 string is stored as "064" followed by the string.
        TesteKey = Format(TesteKey.Length, "000") & TesteKey

        Dim nkey As Integer
        Dim hid As Integer
        Dim handle As Integer
        nkey = SDX.SDX_Find()
        If nkey < 0 Then
            MsgBox("Error searching dongle")
            Exit Sub
        End If
        If nkey = 0 Then
            MsgBox("Dongle not found")
            Exit Sub
        End If
        Dim uid As Integer = Val(-715411607)
        nkey = SDX.SDX_Open(1, uid, hid)
        If nkey < 0 Then
            MsgBox("Error: " & Hex(nkey))
            Exit Sub
        Else
            handle = nkey

            nkey = SDX.SDX_Write(handle, 1, TesteKey)
            If nkey < 0 Then
                MsgBox("Error: " & Hex(nkey))
                Exit Sub
            End If
            SDX.SDX_Close(handle)
        End If
    End Sub
End Class
