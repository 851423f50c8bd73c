' Reads licence data from an SDX USB dongle through the native SDX.dll and exposes the decoded
' fields as properties, while salva rebuilds the same two blocks and writes them back. The
' constructor does all reading: it finds the device, opens it, and reads block 0 (serial, licence
' type, module flags) and block 1 (expiry, last start, temporary flag). Any failure sets
' NoKeyFound and stops, leaving later properties at their defaults. ModuloAttivo then answers
' per-module checks from the Moduli flag string. Both blocks use a three-digit length prefix
' followed by text passed through Sicurezza.Encode or Decode.
Imports System.Runtime.InteropServices

Namespace VStudioClass
Public Class Vkey

    Public Const HID_MODE As Short = -1
    Public Const SDXERR_SUCCESS As Short = 0
    ' Error codes
    Public Const SDXERR_NO_SUCH_DEVICE As Integer = -1609564159             ' SDX device was not found with specified UID.
    Public Const SDXERR_NOT_OPENED_DEVICE As Integer = -1609564158          ' Device is not opened.
    Public Const SDXERR_WRONG_UID As Integer = -1609564157                  ' Wrong UID. It does not match to the software UID.
    Public Const SDXERR_WRONG_INDEX As Integer = -1609564156                ' Block index is greater than 0x3B.
    Public Const SDXERR_TOO_LONG_SEED As Integer = -1609564155              ' Too long seed. The seed length is greater than 39 bytes.
    Public Const SDXERR_WRITE_PROTECT As Integer = -1609564154              ' Write operation is not permitted because of write protection by command.
    Public Const SDXERR_WRONG_START_INDEX As Integer = -1609564153          ' Wrong start block index.
    Public Const SDXERR_INVALID_LEN As Integer = -1609564152                ' Data length to encrypt or decrypt is invalid.
    Public Const SDXERR_TOO_LONG_ENCRYPTION_DATA As Integer = -1609564151   ' Data length to encrypt is too long.
    Public Const SDXERR_GENERATE_KEY As Integer = -1609564150               ' RSA Key pair generation failed.
    Public Const SDXERR_INVALID_KEY As Integer = -1609564149                ' Invalid key is supplied to encrypt or decrypt data.
    Public Const SDXERR_FAILED_ENCRYPTION As Integer = -1609564148          ' Data encryption failed.
    Public Const SDXERR_FAILED_WRITE_KEY As Integer = -1609564147           ' Writing key to SHINE failed.
    Public Const SDXERR_FAILED_DECRYPTION As Integer = -1609564146          ' Data decryption failed.
    Public Const SDXERR_OPEN_DEVICE As Integer = -1609564145                ' Device cannot be opened.
    Public Const SDXERR_READ_REPORT As Integer = -1609564144                ' SDX device read failed.
    Public Const SDXERR_WRITE_REPORT As Integer = -1609564143               ' SDX device write failed.
    Public Const SDXERR_SETUP_DI_GET_DEVICE_INTERFACE_DETAIL As Integer = -1609564142
    Public Const SDXERR_GET_ATTRIBUTES As Integer = -1609564141
    Public Const SDXERR_GET_PREPARSED_DATA As Integer = -1609564140
    Public Const SDXERR_GETCAPS As Integer = -1609564139
    Public Const SDXERR_FREE_PREPARSED_DATA As Integer = -1609564138
    Public Const SDXERR_FLUSH_QUEUE As Integer = -1609564137
    Public Const SDXERR_SETUP_DI_CLASS_DEVS As Integer = -1609564136
    Public Const SDXERR_GET_SERIAL As Integer = -1609564135
    Public Const SDXERR_GET_PRODUCT_STRING As Integer = -1609564134
    Public Const SDXERR_TOO_LONG_DEVICE_DETAIL As Integer = -1609564133
    Public Const SDXERR_UNKNOWN_DEVICE As Integer = -1609564128
    Public Const SDXERR_VERIFY As Integer = -1609564127
    Public Const SDXERR_UNKNOWN_ERROR As Integer = -1609498625              ' Fatal error. Manufacture support required.
    Private _Matricola As String
    Private _TipoLicenza As String
    Private _Abbonamento As String
    Private _Moduli As String
    Private _DataScadenza As Date
    Private _DataUltimoAvvio As Date
    Private _HHMMUltimoAvvio As String
    Private _KeyTemp As Boolean
    Private _Rent As Boolean
    Private _NoKeyFound As Boolean

    ''' <summary>
    ''' SDX_Find's result is treated as a device count: negative is an error and zero means no
    ''' dongle.
    ''' </summary>
    Declare Function SDX_Find Lib "SDX.dll" () As Integer
    Declare Function SDX_Open Lib "SDX.dll" (ByVal mode As Integer, ByVal uid As Integer, ByRef hid As Integer) As Integer
    Declare Sub SDX_Close Lib "SDX.dll" (ByVal handle As Integer)
    ''' <summary>
    ''' VBByRefStr lets the native code write into the string in place, so callers pass a string
    ''' already sized to 512 characters.
    ''' </summary>
    Declare Function SDX_Read Lib "SDX.dll" (ByVal handle As Integer, ByVal block_index As Short, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef buffer512 As String) As Integer
    Declare Function SDX_Write Lib "SDX.dll" (ByVal handle As Integer, ByVal block_index As Short, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef buffer512 As String) As Integer
    Declare Function SDX_Transform Lib "SDX.dll" (ByVal handle As Integer, ByVal dataLen As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef data As String) As Integer
    Declare Function SDX_GetVersion Lib "SDX.dll" (ByVal handle As Object) As Integer
    Declare Function SDX_RSAEncrypt Lib "SDX.dll" (ByVal handle As Integer, ByVal startIndex As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef bufferData As String, ByRef dataLen As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key512 As String) As Integer
    Declare Function SDX_RSADecrypt Lib "SDX.dll" (ByVal handle As Integer, ByVal startIndex As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef bufferData As String, ByRef dataLen As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef key512 As String) As Integer

    Public Property Matricola() As String
        Get
            Return _Matricola
        End Get
        Set(ByVal value As String)
            _Matricola = value
        End Set
    End Property
    Public Property TipoLicenza() As String
        Get
            Return _TipoLicenza
        End Get
        Set(ByVal value As String)
            _TipoLicenza = value
        End Set
    End Property
    Public Property Abbonamento() As String
        Get
            Return _Abbonamento
        End Get
        Set(ByVal value As String)
            _Abbonamento = value
        End Set
    End Property
    Public Property Moduli() As String
        Get
            Return _Moduli
        End Get
        Set(ByVal value As String)
            _Moduli = value
        End Set
    End Property
    Public Property DataScadenza() As Date
        Get
            Return _DataScadenza
        End Get
        Set(ByVal value As Date)
            _DataScadenza = value
        End Set
    End Property
    Public Property DataUltimoAvvio() As Date
        Get
            Return _DataUltimoAvvio
        End Get
        Set(ByVal value As Date)
            _DataUltimoAvvio = value
        End Set
    End Property
    Public Property HHMMUltimoAvvio() As String
        Get
            Return _HHMMUltimoAvvio
        End Get
        Set(ByVal value As String)
            _HHMMUltimoAvvio = value
        End Set
    End Property
    Public Property KeyTemp() As Boolean
        Get
            Return _KeyTemp
        End Get
        Set(ByVal value As Boolean)
            _KeyTemp = value
        End Set
    End Property
    Public Property Rent() As Boolean
        Get
            Return _Rent
        End Get
        Set(ByVal value As Boolean)
            _Rent = value
        End Set
    End Property
    Public Property NoKeyFound() As Boolean
        Get
            Return _NoKeyFound
        End Get
        Set(ByVal value As Boolean)
            _NoKeyFound = value
        End Set
    End Property
    ''' <summary>
    ''' Reads and decodes both dongle blocks, and each block gets its own find and open sequence.
    ''' </summary>
    Public Sub New()
        Dim openResult As Integer
        Dim readResult As Integer
        Dim sitbase As String

        ' All-zero flags are the default, so ModuloAttivo returns False for every module if
        ' reading stops before block 0 is parsed.
        Moduli = "00000000000000000000000000"

#If DEBUG Then
        ' Under a debugger in debug builds, every module is enabled and the dongle is never
        ' touched; NoKeyFound stays False.
        If System.Diagnostics.Debugger.IsAttached Then
            Moduli = "11111111111111111111111111"
            TipoLicenza = 2
            Exit Sub
        End If
#End If
        Try
            openResult = SDX_Find()
        Catch ex As DllNotFoundException
            ' No dongle driver installed (SDX.dll missing): the same as no key attached.
            NoKeyFound = True
            Exit Sub
        End Try
        If openResult < 0 Then
            MsgBox(SharedLingua.MLingua(22, "Errore nel cercare dongle"))
            NoKeyFound = True
            Exit Sub
        End If
        If openResult = 0 Then
            NoKeyFound = True
            Exit Sub
        End If
        ' Val parses the text to a Double, which is then narrowed to Integer for the SDX_Open
        ' call.
        Dim uid As Integer = Val("-715411607")
        Dim hid As Int32
        ' The function's return value, not hid, is kept as the device handle.
        openResult = SDX_Open(1, uid, hid)
        If openResult < 0 Then
            MsgBox("Error: " & Hex(openResult))
            NoKeyFound = True
            Exit Sub
        End If
        Dim h As Integer = openResult       'ottenuto dalla chiamata a SDX_OPEN

        ' Fills the buffer with 512 NUL characters so the native read has room to write the block.
        Dim key As String = New String(vbNullChar, 512)
        readResult = SDX_Read(h, 0, key)
        If readResult < 0 Then
            MsgBox("Error: " & Hex(readResult))
            NoKeyFound = True
            Exit Sub
        End If

        ' The first three characters give a number N, and the encoded payload is the next N−42
        ' characters; for example, prefix "100" takes Substring(3, 58). salva writes length+42 in
        ' the same place.
        sitbase = Sicurezza.Decode(key.Substring(3, CInt(Left(key, 3)) - 42))
        ' Parsing through CLng and storing back into a String drops leading zeros:
        ' "000000000012345" becomes "12345". salva pads it back to 15 digits.
        Matricola = CLng(sitbase.Substring(0, 15))
        TipoLicenza = CInt(sitbase.Substring(15, 2))
        ' Abbonamento is always reset to zeros; characters 17–36 of the decoded block are not
        ' read.
        Abbonamento = "00000000000000000000"
        Moduli = sitbase.Substring(37, 20)
        ' Licence type 2 replaces the stored flags with all ones, so every ModuloAttivo check
        ' succeeds.
        If TipoLicenza = 2 Then
            Moduli = "1111111111111111111111111111"
        End If

        ' This second find reports zero devices with a message, whereas the first pass returned
        ' silently.
        openResult = SDX_Find()
        If openResult < 0 Then
            MsgBox(SharedLingua.MLingua(22, "Errore nel cercare dongle"))
            NoKeyFound = True
            Exit Sub
        End If
        If openResult = 0 Then
            MsgBox(SharedLingua.MLingua(14, "Dongle non trovata"))
            NoKeyFound = True
            Exit Sub
        End If
        uid = Val("-715411607")
        openResult = SDX_Open(1, uid, hid)
        If openResult < 0 Then
            MsgBox("Error: " & Hex(openResult))
            NoKeyFound = True
            Exit Sub
        End If

        h = openResult       'ottenuto dalla chiamata a SDX_OPEN

        key = New String(vbNullChar, 512)
        readResult = SDX_Read(h, 1, key)
        If readResult < 0 Then
            MsgBox("Error: " & Hex(readResult))
            NoKeyFound = True
            Exit Sub
        End If

        sitbase = Sicurezza.Decode(key.Substring(3, CInt(Left(key, 3)) - 42))
        Dim msg As String
        ' Dates are stored as MM/dd/yyyy and read by position: "03/15/2030" gives month 3 (chars
        ' 0–1), day 15 (chars 3–4) and year 2030 (chars 6–9).
        msg = sitbase.Substring(0, 10)
        DataScadenza = DateSerial(CInt(msg.Substring(6, 4)), CInt(msg.Substring(0, 2)), CInt(msg.Substring(3, 2)))
        ' An expiry on or after 1 January 2038 counts as permanent (Rent False); any earlier date
        ' counts as rental.
        If DataScadenza >= CDate("01/01/2038") Then
            Rent = False
        Else
            Rent = True
        End If
        msg = sitbase.Substring(10, 10)
        DataUltimoAvvio = DateSerial(CInt(msg.Substring(6, 4)), CInt(msg.Substring(0, 2)), CInt(msg.Substring(3, 2)))
        ' These five characters are taken exactly as stored, and salva writes them back unchanged.
        HHMMUltimoAvvio = sitbase.Substring(20, 5)
        ' The multiplication forces the last character to a number: "0" gives 0 and KeyTemp False,
        ' while "1" gives −1 and KeyTemp True.
        KeyTemp = Not ((Right(sitbase, 1) * -1) = 0)
    End Sub
    ''' <summary>
    ''' Matches the module name without regard to case and checks the flag at positions 0–6 of
    ''' Moduli. Unknown names, and any flag other than "1", return False.
    ''' </summary>
    Public Function ModuloAttivo(ByVal modulo As String) As Boolean
        Dim moduloUpper As String
        moduloUpper = modulo.ToUpper
        Select Case moduloUpper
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
    ''' <summary>
    ''' Writes both blocks from the current property values, but only when the password matches
    ''' exactly. Block 0 is written and closed before block 1 is attempted, so a later failure
    ''' leaves block 0 already updated.
    ''' </summary>
    Public Sub salva(ByVal password As String)
        Dim sitbase7Char As String
        Dim sitbase2Char As String
        Dim sitbase20Char As String
        Dim sitbase26Char As String
        Dim msg As String
        Dim h As Integer
        Dim openResult As Integer
        Dim uid As Integer
        Dim hid As Integer

        If password <> "SALVA_PASSWORD_PLACEHOLDER" Then
            MsgBox("Error")
            Exit Sub
        End If
        ' Left-pads Matricola with zeros to the 15 characters that New reads; longer values keep
        ' only their last 15 characters.
        sitbase7Char = Right(("000000000000000" & Matricola), 15)
        ' Pads a single-digit type to two characters, for example "2" becomes "02", matching
        ' Substring(15, 2).
        sitbase2Char = Right("0" & TipoLicenza, 2)
        sitbase20Char = "00000000000000000000"
        sitbase26Char = Moduli
        ' With a 20-character Moduli, the plain payload is 15+2+20+24 = 61 characters before
        ' encoding.
        sitbase26Char &= "0000"
        msg = sitbase7Char & sitbase2Char & sitbase20Char & sitbase26Char

        msg = Sicurezza.Encode(msg)
        ' "+" binds tighter than "&", so the length is computed first: an encoded length of 80
        ' gives prefix "122".
        msg = Right("000" & msg.Length + 42, 3) & msg

        openResult = SDX_Find() 'finds the target device.' Get the number of the devices.
        If openResult < 0 Then
            MsgBox("Errore nel cercare dongle")
            Exit Sub
        End If

        If openResult = 0 Then
            MsgBox("Dongle non trovato")
            Exit Sub
        End If

        uid = Val(&HD44A58E9)
        openResult = SDX_Open(1, uid, hid)       'open an SDX device
        If openResult < 0 Then
            MsgBox("Error: " & Hex(openResult))
            Exit Sub
        End If
        h = openResult       'ottenuto dalla chiamata a SDX_OPEN

        ' Writes block 0, the block New decodes into serial, type and modules.
        openResult = SDX_Write(h, 0, msg)
        If openResult < 0 Then
            MsgBox("Error: " & Hex(openResult))
            Exit Sub
        End If
        SDX_Close(h)        'close the device

        Dim s1 As String
        Dim s2 As String
        Dim s3 As String
        ' New parses these dates by character position, so the separator produced by Format does
        ' not affect reading back.
        s1 = Format(DataScadenza, "MM/dd/yyyy")
        s2 = Format(DataUltimoAvvio, "MM/dd/yyyy")
        If KeyTemp = False Then
            ' The flag is written as a final "0" or "1", which New reads into KeyTemp.
            s3 = 0
        Else
            s3 = 1
        End If

        msg = s1 & s2 & HHMMUltimoAvvio & s3
        msg = Sicurezza.Encode(msg)
        ' Uses the same three-digit length+42 prefix as block 0.
        msg = Format(msg.Length + 42, "000") & msg

        openResult = SDX_Find() 'finds the target device.' Get the number of the devices.

        If openResult < 0 Then
            MsgBox(SharedLingua.MLingua(22, "Errore nel cercare dongle"))
            Exit Sub
        End If

        If openResult = 0 Then
            MsgBox(SharedLingua.MLingua(14, "Dongle non trovato"))
            Exit Sub
        End If

        uid = Val(&HD44A58E9)
        openResult = SDX_Open(1, uid, hid)       'open an SDX device
        If openResult < 0 Then
            MsgBox("Error: " & Hex(openResult))
            Exit Sub
        End If

        h = openResult       'ottenuto dalla chiamata a SDX_OPEN

        ' Writes block 1, the block New decodes into the dates, the last-start time and KeyTemp.
        openResult = SDX_Write(h, 1, msg)
        If openResult < 0 Then
            MsgBox("Error: " & Hex(openResult))
            Exit Sub
        End If

        SDX_Close(h)
    End Sub
End Class
End Namespace
