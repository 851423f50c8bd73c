''' <summary>
''' Holds licence data read from a hardware key. The constructor finds and opens the key, reads
''' memory area 0 for serial, licence type and modules, then finds and opens it again to read area 1
''' for expiry date, last-start date and time, and the temporary flag. A failed lookup, open or read
''' sets NoKeyFound and stops, leaving later fields at their defaults. salva writes the dates, time
''' and KeyTemp back into area 1 in the same length-prefixed encoded layout the constructor parses,
''' so the two must change together.
''' </summary>
Public Class Vkey

    Private _Matricola As String
    Public Property Matricola() As String
        Get
            Return _Matricola
        End Get
        Set(ByVal value As String)
            _Matricola = value
        End Set
    End Property
    Private _TipoLicenza As String
    Public Property TipoLicenza() As String
        Get
            Return _TipoLicenza
        End Get
        Set(ByVal value As String)
            _TipoLicenza = value
        End Set
    End Property
    Private _Abbonamento As String
    Public Property Abbonamento() As String
        Get
            Return _Abbonamento
        End Get
        Set(ByVal value As String)
            _Abbonamento = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to a run of zeros so Moduli has a value even when no key is found; the key read
    ''' replaces it.
    ''' </summary>
    Private _Moduli As String = "00000000000000000000000000"
    Public Property Moduli() As String
        Get
            Return _Moduli
        End Get
        Set(ByVal value As String)
            _Moduli = value
        End Set
    End Property
    Private _DataScadenza As Date
    Public Property DataScadenza() As Date
        Get
            Return _DataScadenza
        End Get
        Set(ByVal value As Date)
            _DataScadenza = value
        End Set
    End Property
    Private _DataUltimoAvvio As Date
    Public Property DataUltimoAvvio() As Date
        Get
            Return _DataUltimoAvvio
        End Get
        Set(ByVal value As Date)
            _DataUltimoAvvio = value
        End Set
    End Property
    Private _HHMMUltimoAvvio As String
    Public Property HHMMUltimoAvvio() As String
        Get
            Return _HHMMUltimoAvvio
        End Get
        Set(ByVal value As String)
            _HHMMUltimoAvvio = value
        End Set
    End Property
    Private _KeyTemp As Boolean
    Public Property KeyTemp() As Boolean
        Get
            Return _KeyTemp
        End Get
        Set(ByVal value As Boolean)
            _KeyTemp = value
        End Set
    End Property
    Private _Rent As Boolean
    Public Property Rent() As Boolean
        Get
            Return _Rent
        End Get
        Set(ByVal value As Boolean)
            _Rent = value
        End Set
    End Property
    ''' <summary>
    ''' Set when the key is absent or a step fails; a failure while reading area 1 still leaves the
    ''' area-0 values in place.
    ''' </summary>
    Private _NoKeyFound As Boolean
    Public Property NoKeyFound() As Boolean
        Get
            Return _NoKeyFound
        End Get
        Set(ByVal value As Boolean)
            _NoKeyFound = value
        End Set
    End Property
    Public Sub New()
#If DEBUG Then
        If Debugger.IsAttached Then
            ' TipoLicenza is a String, so the Integer 2 is stored as "2", which the later
            ' comparison with 2 still matches.
            Me.TipoLicenza = 2
            Me.Moduli = "1111111111111111111111111111"
            Return
        End If
#End If


        '...................................... Ricerca degli sdx_key agganciate
        ' Se non trovata dongle nulla si ferma questa procedura
        Dim err As Integer = SDX.SDX_Find

        ' A negative result is an error and zero means no key is attached; only the error case
        ' shows a message here, while a missing key is reported only through NoKeyFound.
        If err < 0 Then
            MsgBox(Lingua.MLingua(83, "Errore nel cercare dongle"))
            NoKeyFound = True

            Exit Sub
        ElseIf err = 0 Then
            NoKeyFound = True
            Exit Sub
        End If

        '..................................... Lettura dati contenuti nel dongle
        Dim vend_code As Integer = CInt(Val("-715411607"))
        Dim Handle As Integer
        ' A negative return is an error code shown in hex; a non-negative return is used as the
        ' handle for reading and closing, not the Handle argument.
        err = SDX.SDX_Open(1, vend_code, Handle)
        If err < 0 Then
            MsgBox("Error: " & Hex(err))
            NoKeyFound = True

            Exit Sub
        End If
        Dim myHandle As Integer = err

        '.................. Lettura della prima area di memoria del dongle
        Dim Buffer As String = New String(Chr(0), 512)
        ' Area 0 is read into a 512-character buffer pre-filled with nulls.
        err = SDX.SDX_Read(myHandle, 0, Buffer)
        If err < 0 Then
            MsgBox("Error: " & Hex(err))
            NoKeyFound = True
            Exit Sub
        End If
        SDX.SDX_Close(myHandle)

        ' The first three characters hold a count; the payload starts at index 3 and is that count
        ' minus 42 long, so a prefix of "100" yields 58 characters to decode. A non-numeric prefix
        ' makes CInt throw.
        Dim sApp As String = Buffer.Substring(3, CInt(Left(Buffer, 3)) - 42)
        Dim r As String = Sicurezza.Decode(sApp)
        ' Decoded layout: characters 0 to 14 are the serial, 15 to 16 the licence type and 37 to
        ' 56 the modules. The serial passes through Long, so leading zeros are lost when it is
        ' stored back as text.
        Matricola = CLng(r.Substring(0, 15))
        TipoLicenza = CInt(r.Substring(15, 2))
        Abbonamento = "00000000000000000000"
        Moduli = r.Substring(37, 20)
        ' Licence type 2 replaces the key's module flags with all ones.
        If Me.TipoLicenza = 2 Then
            Me.Moduli = "1111111111111111111111111111"
        End If

        ' .................. Lettura della seconda area di memoria del dongle

        err = SDX.SDX_Find
        ' The key is looked up and opened again because the handle was closed after area 0; here a
        ' missing key does show a message.
        If err < 0 Then
            MsgBox(Lingua.MLingua(83, "Errore nel cercare dongle"))
            NoKeyFound = True

            Exit Sub
        ElseIf err = 0 Then
            MsgBox(Lingua.MLingua(84, "Dongle non trovata"))
            NoKeyFound = True

            Exit Sub
        End If

        vend_code = CInt(Val("-715411607"))
        err = SDX.SDX_Open(1, vend_code, Handle)
        If err < 0 Then
            MsgBox("Error: " & Hex(err))
            NoKeyFound = True

            Exit Sub
        End If

        myHandle = err

        Buffer = New String(Chr(0), 512)
        err = SDX.SDX_Read(myHandle, 1, Buffer)
        If err < 0 Then
            MsgBox("Error: " & Hex(err))
            NoKeyFound = True

            Exit Sub
        End If

        SDX.SDX_Close(myHandle)
        sApp = Buffer.Substring(3, CInt(Left(Buffer, 3)) - 42)
        r = Sicurezza.Decode(sApp)
        ' Dates are stored as MM/dd/yyyy text, with characters 0 to 9 the expiry and 10 to 19 the
        ' last start, so "03/15/2030" becomes DateSerial(2030, 3, 15). Characters 20 to 24 hold
        ' the five-character time.
        DataScadenza = DateSerial(CInt(r.Substring(0, 10).Substring(6, 4)), CInt(r.Substring(0, 10).Substring(0, 2)), CInt(r.Substring(0, 10).Substring(3, 2)))
        If Me.DataScadenza >= CDate("01/01/2099") Then Me.Rent = False
        DataUltimoAvvio = DateSerial(CInt(r.Substring(10, 10).Substring(6, 4)), CInt(r.Substring(10, 10).Substring(0, 2)), CInt(r.Substring(10, 10).Substring(3, 2)))
        HHMMUltimoAvvio = r.Substring(20, 5)
        KeyTemp = Right(r, 1) * -1
    End Sub

    Public Function ModuloAttivo(ByVal modulo As String) As Boolean
        Select Case modulo.ToUpper
            Case "CREATE"
            Case "CUT"
            Case "BOX"
            Case "SCONTORNO"
        End Select
    End Function

    Public Sub salva(ByVal password As String)

        ' Writing is refused unless the caller passes the fixed password, compared exactly, case
        ' included.
        If password <> "aG_aM_pM" Then
            MsgBox("Error")
            Exit Sub
        End If

        ' Per aggiornare il dongle

        Dim DS As String = Format(Me.DataScadenza, "MM/dd/yyyy")
        Dim Du As String = Format(Me.DataUltimoAvvio, "MM/dd/yyyy")
        ' Builds the area-1 text in the order the constructor parses it: expiry, last start, time,
        ' then KeyTemp converted to text.
        Dim s As String = DS & Du & Me.HHMMUltimoAvvio & Me.KeyTemp

        s = Sicurezza.Encode(s)
        ' Prefixes the encoded length padded to three digits, so 57 becomes "057", matching the
        ' three-character count the constructor reads first.
        s = Format(s.Length, "000") & s

        Dim err As Integer = SDX.SDX_Find

        If err < 0 Then
            MsgBox(Lingua.MLingua(83, "Errore nel cercare dongle"))
            Exit Sub
        ElseIf err = 0 Then
            MsgBox(Lingua.MLingua(84, "Dongle non trovato"))
            Exit Sub
        End If

        '..................................... Lettura dati contenuti nel dongle
        Dim vend_code As Integer = CInt(Val(-715411607))
        Dim Handle As Integer
        err = SDX.SDX_Open(1, vend_code, Handle)
        If err < 0 Then
            MsgBox("Error: " & Hex(err))
            Exit Sub
        End If
        Dim myHandle As Integer = err

        ' Overwrites area 1 only; area 0 with serial, type and modules is left untouched.
        err = SDX.SDX_Write(myHandle, 1, s)
        If err < 0 Then
            MsgBox("Error: " & Hex(err))
            Exit Sub
        End If
        SDX.SDX_Close(myHandle)

    End Sub
End Class
