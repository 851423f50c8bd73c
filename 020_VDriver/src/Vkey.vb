' Reads licence data from a hardware dongle through the SDX routines when an instance is built,
' and salva writes it back. The dongle holds two records: record 0 with serial, licence type and
' module flags, and record 1 with expiry date, last start date and time, and a temporary-key flag.
' Each record is stored as a three-digit number, equal to the encoded length plus 42, followed by
' text passed through Sicurezza.Encode; reading reverses this with Sicurezza.Decode. On any
' failure the constructor sets NoKeyFound and returns, leaving the later fields unset.
Imports VStudioClass
Imports System.DirectoryServices
Imports System.Data.OleDb
Imports System.DateTime
Public Class Vkey

    ''' <summary>
    ''' Parsed as Long from the first 15 decoded characters, so leading zeros are dropped here;
    ''' salva pads them back to 15 digits.
    ''' </summary>
    Private _Matricola As String
    Private _TipoLicenza As String
    Private _Abbonamento As String
    Private _Moduli As String
    Private _DataScadenza As Date
    Private _DataUltimoAvvio As Date
    Private _HHMMUltimoAvvio As String
    Private _KeyTemp As Boolean
    Private _Rent As Boolean
    ''' <summary>
    ''' Set whenever the dongle cannot be found, opened or read; the other fields carry dongle data
    ''' only when this is False.
    ''' </summary>
    Private _NoKeyFound As Boolean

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

    Public Sub New()

        '---- default
        Moduli = "00000000000000000000000000"
        ' With a debugger attached the dongle is never touched, so Matricola stays empty and the
        ' dates keep their defaults while every module is enabled.
        If Debugger.IsAttached Then
            Moduli = "11111111111111111111111111"
            TipoLicenza = 2
            Exit Sub
        End If

        Dim result As Integer
        ' A negative result is reported as a lookup error, and zero means no dongle is present and
        ' is not reported at this first lookup; either case stops the constructor.
        result = SDX.SDX_Find()
        If result < 0 Then
            MsgBox(SharedLingua.MLingua(22, "Errore nel cercare dongle"))
            NoKeyFound = True
            Exit Sub
        ElseIf result = 0 Then
            NoKeyFound = True
            Exit Sub
        End If

        Dim i_dev As Integer
        Dim l_pass As Integer
        Dim handle As Integer

        ' The same value is used for every open in this class.
        l_pass = CInt(Val("-715411607"))
        ' On success the return value is the handle for reading; a negative value is an error code
        ' shown in hex.
        result = SDX.SDX_Open(1, l_pass, i_dev)
        If result < 0 Then
            MsgBox("Error: " & Hex(result))
            NoKeyFound = True
            Exit Sub
        End If

        handle = result
        Dim buf As String = New String(ChrW(0), 512)
        result = SDX.SDX_Read(handle, 0, buf)

        If result < 0 Then
            MsgBox("Error: " & Hex(result))
            NoKeyFound = True
            Exit Sub
        End If
        ' Struttura chiave
        ' 000000000000000|00|00000000000000000000|000000000000000000000000
        '      15 chr          20 chr                      26 chr
        '      Matricola       Abbonamento                 Moduli

        Dim codice As String
        ' The first three characters give the encoded length plus 42; a prefix of 100, for
        ' example, means the 58 characters after it are decoded.
        codice = Sicurezza.Decode(buf.Substring(3, CInt(Microsoft.VisualBasic.Left(buf, 3)) - 42))

        ' Fixed offsets in the decoded text: 0–14 serial, 15–16 licence type, 37–56 module flags;
        ' characters 17–36 are not read and Abbonamento is set to zeros.
        Matricola = CLng(codice.Substring(0, 15))
        TipoLicenza = CInt(codice.Substring(15, 2))
        Abbonamento = "00000000000000000000"
        Moduli = codice.Substring(37, 20)

        ' Licence type 2 enables all modules whatever flags were stored.
        If TipoLicenza = 2 Then
            Moduli = "1111111111111111111111111111"
        End If

        ' A fresh lookup and handle are used for record 1 rather than the handle from record 0.
        result = SDX.SDX_Find()
        If result < 0 Then
            MsgBox(SharedLingua.MLingua(22, "Errore nel cercare dongle"))
            NoKeyFound = True
            Exit Sub
        ElseIf result = 0 Then
            MsgBox(SharedLingua.MLingua(14, "Dongle non trovata"))
            NoKeyFound = True
            Exit Sub
        End If

        l_pass = CInt(Val("-715411607"))
        result = SDX.SDX_Open(1, l_pass, i_dev)
        If result < 0 Then
            MsgBox("Error: " + Hex(result))
            NoKeyFound = True
            Exit Sub
        End If

        Dim handle2 As Integer
        handle2 = result
        buf = New String(ChrW(0), 512)
        result = SDX.SDX_Read(handle2, 1, buf)
        If result < 0 Then
            MsgBox("Error: " + Hex(result))
            NoKeyFound = True
            Exit Sub
        End If

        ' Struttura chiave
        ' 0000000000|0000000000|00000|0
        '     10     |     10   |   5  | 1
        'Scadenza   |Ultimo avvio| HHMM|Key Temporanea

        Dim codicedati As String
        codicedati = Sicurezza.Decode(buf.Substring(3, CInt(Microsoft.VisualBasic.Left(buf, 3)) - 42))

        Dim codicescadenza As String
        codicescadenza = codicedati.Substring(0, 10)
        ' Dates are MM/dd/yyyy text, so characters 6–9 are the year, 0–1 the month and 3–4 the
        ' day; 03/15/2030 gives 15 March 2030.
        DataScadenza = DateSerial(codicescadenza.Substring(6, 4), codicescadenza.Substring(0, 2), codicescadenza.Substring(3, 2))
        ' An expiry on or after 1 January 2038 sets Rent to False; any earlier expiry sets it to
        ' True.
        If DataScadenza >= "01/01/2038" Then
            Rent = False
        Else
            Rent = True
        End If

        Dim codiceultimoavvio As String
        codiceultimoavvio = codicedati.Substring(10, 10)
        DataUltimoAvvio = DateSerial(codiceultimoavvio.Substring(6, 4), codiceultimoavvio.Substring(0, 2), codiceultimoavvio.Substring(3, 2))
        ' Characters 20–24 are kept as text without parsing.
        HHMMUltimoAvvio = codicedati.Substring(20, 5)
        ' The last character is 0 or 1; multiplying by -1 turns 1 into -1, which converts to True,
        ' and 0 into False.
        KeyTemp = Microsoft.VisualBasic.Right(codicedati, 1) * -1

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
    ''' Requires an exact password match, else shows "Error" and writes nothing. Record 0 is written
    ''' before record 1 and each step stops at its first failure, so a failure after record 0 is
    ''' written leaves record 1 as it was.
    ''' </summary>
    Public Sub salva(ByVal password As String)
        If password <> "<ADMIN_PASSWORD>" Then
            MsgBox("Error")
            Exit Sub
        End If

        Dim codice As String
        Dim matricolaxcodice As String
        ' Left-pads with zeros and keeps the rightmost 15 characters, so serial 1234 becomes
        ' 000000000001234.
        matricolaxcodice = Microsoft.VisualBasic.Right("000000000000000" & Matricola, 15)
        Dim tipolicenzaxcodice As String
        ' Pads the licence type to two digits, so 2 becomes 02.
        tipolicenzaxcodice = Microsoft.VisualBasic.Right("0" & TipoLicenza, 2)
        Dim abbonamentoxcodice As String
        abbonamentoxcodice = "00000000000000000000"
        Dim modulixcodice As String
        modulixcodice = Moduli
        modulixcodice = modulixcodice & ("0000")
        ' The layout is serial (15), type (2), 20 zeros, then the module flags plus four zeros,
        ' matching the offsets the constructor reads.
        codice = matricolaxcodice & tipolicenzaxcodice & abbonamentoxcodice & modulixcodice

        codice = Sicurezza.Encode(codice)

        ' An encoded length of 58 gives the prefix 100, which the constructor turns back into 58.
        codice = Microsoft.VisualBasic.Right("000" & (codice.Length + 42), 3) & codice

        Dim result As Integer
        result = SDX.SDX_Find()
        If result < 0 Then
            MsgBox("Errore nel cercare dongle")
            Exit Sub
        ElseIf result = 0 Then
            MsgBox("Dongle non trovato")
            Exit Sub
        End If

        Dim dev As Integer
        Dim passw As Integer

        passw = CInt(Val(-715411607))
        result = SDX.SDX_Open(1, passw, dev)
        If result < 0 Then
            MsgBox("Error: " & Hex(result))
            Exit Sub
        End If

        Dim handle As Integer
        handle = result

        result = SDX.SDX_Write(handle, 0, codice)
        If result < 0 Then
            MsgBox("Error: " & Hex(result))
            Exit Sub
        End If

        SDX.SDX_Close(handle)


        ' Struttura chiave
        ' 0000000000|0000000000|00000|0
        '     10     |     10   |   5  | 1 
        '    Scadenza|Ultimo avvio|  HHMM |Key Temporanea

        Dim scadenza As String
        scadenza = Format(DataScadenza, "MM/dd/yyyy")
        Dim ultimoavvio As String
        ultimoavvio = Format(DataUltimoAvvio, "MM/dd/yyyy")
        Dim keytempxcodice As String
        ' Stored as 0 or 1 in the last character, which the constructor reads back as False or
        ' True.
        If KeyTemp = False Then
            keytempxcodice = 0
        Else
            keytempxcodice = 1
        End If

        codice = scadenza & ultimoavvio & HHMMUltimoAvvio & keytempxcodice
        codice = Sicurezza.Encode(codice)
        ' Same length-plus-42 prefix as record 0, formatted to three digits.
        codice = Format(codice.Length + 42, "000") & codice

        result = SDX.SDX_Find()
        If result < 0 Then
            MsgBox(SharedLingua.MLingua(22, "Errore nel cercare dongle"))
            Exit Sub
        ElseIf result = 0 Then
            MsgBox(SharedLingua.MLingua(14, "Dongle non trovato"))
            Exit Sub
        End If

        passw = CInt(Val(-715411607))
        result = SDX.SDX_Open(1, passw, dev)
        If result < 0 Then
            MsgBox("Error: " & Hex(result))
            Exit Sub
        End If

        handle = result

        ' Written at index 1, where the constructor reads record 1.
        result = SDX.SDX_Write(handle, 1, codice)
        If result < 0 Then
            MsgBox("Error: " & Hex(result))
            Exit Sub
        End If

        SDX.SDX_Close(handle)
    End Sub


End Class
