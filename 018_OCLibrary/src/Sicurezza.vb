Imports System.Security.Cryptography
Imports System.Transactions
Imports System.Text
Imports System.Runtime.InteropServices


''' <summary>
''' Encrypts text with AES-128, using either a module-level key or a caller-supplied one. It also
''' holds Vkey, which loads licence data from dongle blocks 0 and 1 and writes block 1 back. Each
''' block stores a three-digit header, equal to the Base64 length plus 42, followed by Base64
''' ciphertext. ControlloRimessaOrologio reads the last-start time kept in the shared Dongle to
''' detect a clock moved backwards, then stores the current time. Dongle must be assigned before
''' that call.
''' </summary>
Module Sicurezza
    ''' <summary>
    ''' The shared licence state that ControlloRimessaOrologio reads and updates.
    ''' </summary>
    Public Dongle As Vkey
    ''' <summary>
    ''' The same 16-character text serves as key and IV, giving the 16 ASCII bytes that a 128-bit
    ''' key and block need.
    ''' </summary>
    Private chiave As String = "aG_pM_aMaG_pM_aM"
    Private iv As String = chiave

    ''' <summary>
    ''' Encrypts the UTF-8 bytes with RijndaelManaged's defaults, CBC with PKCS7 padding, and
    ''' returns Base64.
    ''' </summary>
    Public Function Encode(ByVal S As String) As String
        Dim m_aes = New System.Security.Cryptography.RijndaelManaged()
        m_aes.KeySize = 128
        m_aes.BlockSize = 128
        m_aes.Key = System.Text.Encoding.ASCII.GetBytes(chiave)
        m_aes.IV = System.Text.Encoding.ASCII.GetBytes(iv)

        Dim plainBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(S)
        Return Convert.ToBase64String(m_aes.CreateEncryptor().TransformFinalBlock(plainBytes, 0, plainBytes.Length))
    End Function

    ''' <summary>
    ''' On any failure, such as invalid Base64, a wrong key or bad padding, it returns the input
    ''' unchanged. Callers therefore cannot tell a failed decryption from plain text.
    ''' </summary>
    Public Function Decode(ByVal S) As String
        Dim m_aes = New System.Security.Cryptography.RijndaelManaged()
        m_aes.KeySize = 128
        m_aes.BlockSize = 128
        m_aes.Key = System.Text.Encoding.ASCII.GetBytes(chiave)
        m_aes.IV = System.Text.Encoding.ASCII.GetBytes(iv)

        Dim data As Byte()

        Try
            Dim plainBytes As Byte() = Convert.FromBase64String(S)
            data = m_aes.CreateDecryptor().TransformFinalBlock(plainBytes, 0, plainBytes.Length)
            Decode = System.Text.Encoding.UTF8.GetString(data)
        Catch ex As Exception
            Decode = S
        End Try
    End Function


    ''' <summary>
    ''' Forces key and IV to exactly 16 characters by truncating or right-padding with "A". For
    ''' example, the key "abc" becomes "abc" followed by thirteen A's.
    ''' </summary>
    Public Function Encode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String

        If Chiave.Length > 16 Then Chiave = Left(Chiave, 16)
        If iv.Length > 16 Then iv = Left(iv, 16)
        If Chiave.Length < 16 Then Chiave = Chiave & New String("A", 16 - Chiave.Length)
        If iv.Length < 16 Then iv = iv & New String("A", 16 - iv.Length)

        Dim m_aes = New System.Security.Cryptography.RijndaelManaged()
        m_aes.KeySize = 128
        m_aes.BlockSize = 128
        m_aes.Key = System.Text.Encoding.ASCII.GetBytes(Chiave)
        m_aes.IV = System.Text.Encoding.ASCII.GetBytes(iv)

        Dim plainBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(S)
        Return Convert.ToBase64String(m_aes.CreateEncryptor().
                            TransformFinalBlock(plainBytes, 0, plainBytes.Length))
    End Function


    ''' <summary>
    ''' Applies the same key and IV normalisation as the matching Encode overload, so each reverses
    ''' the other. It falls back to returning the input on failure.
    ''' </summary>
    Public Function Decode(ByVal S As String, ByVal Chiave As String, ByVal iv As String) As String

        If Chiave.Length > 16 Then Chiave = Left(Chiave, 16)
        If iv.Length > 16 Then iv = Left(iv, 16)
        If Chiave.Length < 16 Then Chiave = Chiave & New String("A", 16 - Chiave.Length)
        If iv.Length < 16 Then iv = iv & New String("A", 16 - iv.Length)

        Dim m_aes = New System.Security.Cryptography.RijndaelManaged()
        m_aes.KeySize = 128
        m_aes.BlockSize = 128
        m_aes.Key = System.Text.Encoding.ASCII.GetBytes(Chiave)
        m_aes.IV = System.Text.Encoding.ASCII.GetBytes(iv)

        Dim data As Byte()

        Try
            Dim plainBytes As Byte() = Convert.FromBase64String(S)
            data = m_aes.CreateDecryptor _
                           .TransformFinalBlock(plainBytes, 0, plainBytes.Length)
            Decode = System.Text.Encoding.UTF8.GetString(data)
        Catch ex As Exception
            Decode = S
        End Try
    End Function


    ''' <summary>
    ''' Non-rental licences pass at once. Otherwise the stored and current times are compared as
    ''' yyMMddHHmm numbers. An exception shows its message and returns the default False.
    ''' </summary>
    Public Function ControlloRimessaOrologio() As Boolean
        Try
            If Dongle.Rent = False Then Return True
            ''---------------------------------------
            Dim DataOra As Single = CLng(Format(Dongle.DataUltimoAvvio, "yy/MM/dd").Replace("/", "").Replace(".", "").Replace("-", ""))
            Dim OraMin As Single = CLng(Dongle.HHMMUltimoAvvio.Replace(":", ""))
            Dim [DO] As String = Trim(CStr(DataOra))
            ' Pads the stored HHmm to four digits: 0 becomes "0000" and a three-digit value such
            ' as 905 becomes "0905".
            If OraMin = 0 Then
                [DO] = [DO] & "0000"
            ElseIf Len(Trim(CStr(OraMin))) = 3 Then
                [DO] = [DO] & "0" & Trim(CStr(OraMin))
            Else
                [DO] = [DO] & Trim(CStr(OraMin))
            End If

            Dim DataOraUltimoAvv As Double = CDbl([DO])

            Dim DataOraAttuale As Double
            DataOraAttuale = CDbl(Format(Now.Date, "yyMMdd") & Format(Now, "HHmm"))


            ' A stored last start later than now means the clock was set back, so the check fails
            ' without updating the dongle.
            If DataOraUltimoAvv > DataOraAttuale Then
                ControlloRimessaOrologio = False
                Exit Function
            End If
            Dongle.DataUltimoAvvio = Now.Date
            Dongle.HHMMUltimoAvvio = Format(Now, "HH:mm")
            ' salva only writes when given this fixed password, and it stores the new last-start
            ' values in block 1.
            Dongle.salva("aG_aM_pM")
            ''---------------------------------------

            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Always returns True.
    ''' </summary>
    Public Function VerificaScadenza() As Boolean
        Return True


    End Function

End Module

'*************************************************************************************************************
'VKey - Classe per la gestione temporale dei parametri delle dongle per la sicurezza
'*************************************************************************************************************
Public Class Vkey
    ''' <summary>
    ''' Filled from the first 15 characters of block 0 through CLng, so leading zeros are dropped.
    ''' </summary>
    Public Property Matricola As String
    Public Property TipoLicenza As String
    Public Property Abbonamento As String
    Public Property Moduli As String
    Public Property DataScadenza As DateTime
    Public Property DataUltimoAvvio As DateTime
    Public Property HHMMUltimoAvvio As String
    ''' <summary>
    ''' Each module name maps to a fixed position in the Moduli flag string, and "1" there enables
    ''' the module. Unknown names return False. A Moduli string shorter than the position makes
    ''' ElementAt throw.
    ''' </summary>
    Public Function ModuloAttivo(ByVal modulo As String) As Boolean
        Select Case modulo.ToUpper
            Case "CREATE"
                If Moduli.ElementAt(0) = "1" Then Return True
            Case "CUT"
                If Moduli.ElementAt(1) = "1" Then Return True
            Case "BOX"
                If Moduli.ElementAt(2) = "1" Then Return True
            Case "SCONTORNO"
                If Moduli.ElementAt(3) = "1" Then Return True
            Case "CROCINI"
                If Moduli.ElementAt(4) = "1" Then Return True
            Case "VXML"
                If Moduli.ElementAt(5) = "1" Then Return True
            Case "MONITOR"
                If Moduli.ElementAt(6) = "1" Then Return True
        End Select
        Return False
    End Function
    Public Property KeyTemp As Boolean
    Public Property Rent As Boolean
    Public Property NoKeyFound As Boolean
    ''' <summary>
    ''' Under a debugger, it grants licence type 2 and all modules without touching the dongle,
    ''' leaving the dates and Matricola unset. Otherwise any search, open or read failure sets
    ''' NoKeyFound and stops, keeping the fields read so far.
    ''' </summary>
    Public Sub New()
        Moduli = "00000000000000000000000000"
        If (Debugger.IsAttached) Then
            TipoLicenza = 2
            Moduli = "11111111111111111111111111"
            Exit Sub
        End If

        Dim ret As Integer
        ret = SDX_Find()
        If ret < 0 Then
            MsgBox("Error searching dongle")
            NoKeyFound = True
            Exit Sub
        End If
        If ret = 0 Then
            NoKeyFound = True
            Exit Sub
        End If

        Dim handle As Integer = Val("-715411607")  '| &H80000000        
        Dim ID As Integer
        ret = SDX_Open(1, handle, ID)
        If ret < 0 Then
            MsgBox("Error: " & Hex$(ret))
            NoKeyFound = True
            Exit Sub
        End If

        Dim M1 As Integer = ret
        Dim Buffer As New String(vbNullChar, 512)
        ret = SDX_Read(M1, 0, Buffer)
        If ret < 0 Then
            MsgBox("Error: " & Hex$(ret))
            NoKeyFound = True
            Exit Sub
        End If
        ' Header minus 42 gives the Base64 length. The decrypted block 0 holds the serial in
        ' characters 0-14, the licence type in 15-16 and the module flags in 37-56.
        Dim Contenuto As String = Decode(Buffer.Substring(3, CInt(Left(Buffer, 3)) - 42))
        Matricola = CLng(Contenuto.Substring(0, 15))
        TipoLicenza = CInt(Contenuto.Substring(15, 2))

        Abbonamento = "00000000000000000000"
        Moduli = Contenuto.Substring(37, 20)
        ' Licence type 2 enables every module regardless of the stored flags.
        If CDbl(TipoLicenza) = 2 Then Moduli = "1111111111111111111111111111"

        '---------------------------------------------------------------------------------------
        '--- La chiave precedente non lavora su tutti i porti
        '--- Provare a cercare se c'è una chiave e if ret = 0 then smetti di lavorare
        '---------------------------------------------------------------------------------------
        ret = SDX_Find()
        If ret < 0 Then
            MsgBox("Error searching dongle")
            NoKeyFound = True
            Exit Sub
        End If
        If ret = 0 Then
            MsgBox("Dongle not found")
            NoKeyFound = True
            Exit Sub
        End If

        handle = Val("-715411607")  '| &H80000000        
        ret = SDX_Open(1, handle, ID)
        If ret < 0 Then
            MsgBox("Error: " & Hex$(ret))
            NoKeyFound = True
            Exit Sub
        End If

        Dim M2 As Integer = ret
        Buffer = New String(vbNullChar, 512)
        ret = SDX_Read(M2, 1, Buffer)
        If ret < 0 Then
            MsgBox("Error: " & Hex$(ret))
            NoKeyFound = True
            Exit Sub
        End If
        Contenuto = Decode(Buffer.Substring(3, CInt(Left(Buffer, 3)) - 42))

        Dim Temp = Contenuto.Substring(0, 10)
        ' Dates are stored as MM/dd/yyyy, so month, day and year are taken from characters 0-1,
        ' 3-4 and 6-9. This matches salva's format.
        DataScadenza = DateSerial(Temp.Substring(6, 4), CInt(Temp.Substring(0, 2)), CInt(Temp.Substring(3, 2)))
        ' An expiry on or after a fixed far-future date marks a permanent licence. Any earlier
        ' expiry marks a rental, which enables the clock check.
        If DataScadenza >= "01/01/2099" Then Rent = False Else Rent = True

        Temp = Contenuto.Substring(10, 10)
        DataUltimoAvvio = DateSerial(Temp.Substring(6, 4), CInt(Temp.Substring(0, 2)), CInt(Temp.Substring(3, 2)))
        ' Block 1 layout: expiry in characters 0-9, last start date in 10-19, HH:mm in 20-24 and a
        ' final flag character.
        HHMMUltimoAvvio = Contenuto.Substring(20, 5)

        ' "1" times -1 gives -1, which converts to True; "0" gives False.
        KeyTemp = Right(Contenuto, 1) * -1
    End Sub

    ''' <summary>
    ''' Serialises the block-1 fields in the layout the constructor parses, encrypts them, prefixes
    ''' the three-digit length plus 42 and writes block 1. For example, a 44-character ciphertext
    ''' gets the header "086".
    ''' </summary>
    Sub salva(ByVal password As String)
        If password <> "aG_aM_pM" Then
            MsgBox("Error")
            Exit Sub
        End If

        Dim Testo As String
        Dim Data1, Data2 As String
        Data1 = Format(DataScadenza, "MM/dd/yyyy")
        Data2 = Format(DataUltimoAvvio, "MM/dd/yyyy")
        ' IIf produces the "1" or "0" that the constructor's final-character parse expects.
        Testo = Data1 & Data2 & HHMMUltimoAvvio & IIf(KeyTemp, "1", "0")

        Testo = Encode(Testo)
        Testo = Format(Testo.Length + 42, "000") & Testo

        Dim ret As Integer
        ret = SDX_Find()
        If ret < 0 Then
            MsgBox("Error searching dongle")
            Exit Sub
        End If
        If ret = 0 Then
            MsgBox("Dongle not found")
            Exit Sub
        End If

        Dim handle As Integer = Val(-715411607)        '| &H80000000        
        Dim ID As Integer
        ret = SDX_Open(1, handle, ID)
        If ret < 0 Then
            MsgBox("Error: " & Hex$(ret))
            Exit Sub
        End If

        Dim M1 As Integer = ret
        ret = SDX_Write(M1, 1, Testo)
        If ret < 0 Then
            MsgBox("Error: " & Hex$(ret))
            Exit Sub
        End If
        ' The handle is closed only after a successful write; earlier exits leave it open.
        SDX_Close(M1)
    End Sub


End Class
