''' <summary>
''' Loads licence data from an SDX hardware dongle into properties and writes part of it back. The
''' constructor finds and opens the dongle and reads block 0 for the serial number, licence type and
''' module flags. It then finds and opens the dongle again and reads block 1 for the expiry date,
''' the last-start date and time, and the temporary-key flag. Any failure sets NoKeyFound and
''' returns early, so properties meant to be filled after that step keep their defaults.
''' ModuloAttivo answers module checks from Moduli, and salva encodes the block-1 fields in the same
''' layout and writes them back.
''' </summary>
Public Class Vkey
    Dim _Matricola As String
    Public Property Matricola As String
        Get
            Matricola = _Matricola
        End Get
        Set(ByVal value As String)
            _Matricola = value
        End Set
    End Property

    Dim _TipoLicenza As String
    Public Property TipoLicenza As String
        Get
            TipoLicenza = _TipoLicenza
        End Get
        Set(ByVal value As String)
            _TipoLicenza = value
        End Set
    End Property

    Dim _Abbonamento As String
    Public Property Abbonamento As String
        Get
            Abbonamento = _Abbonamento
        End Get
        Set(ByVal value As String)
            _Abbonamento = value
        End Set
    End Property

    Dim _Moduli As String
    Public Property Moduli As String
        Get
            Moduli = _Moduli
        End Get
        Set(ByVal value As String)
            _Moduli = value
        End Set
    End Property

    Dim _DataScadenza As Date
    Public Property DataScadenza As Date
        Get
            DataScadenza = _DataScadenza
        End Get
        Set(ByVal value As Date)
            _DataScadenza = value
        End Set
    End Property

    Dim _DataUltimoAvvio As Date
    Public Property DataUltimoAvvio As Date
        Get
            DataUltimoAvvio = _DataUltimoAvvio
        End Get
        Set(ByVal value As Date)
            _DataUltimoAvvio = value
        End Set
    End Property

    Dim _HHMMUltimoAvvio As String
    Public Property HHMMUltimoAvvio As String
        Get
            HHMMUltimoAvvio = _HHMMUltimoAvvio
        End Get
        Set(ByVal value As String)
            _HHMMUltimoAvvio = value
        End Set
    End Property

    Dim _KeyTemp As Boolean
    Public Property KeyTemp As Boolean
        Get
            KeyTemp = _KeyTemp
        End Get
        Set(ByVal value As Boolean)
            _KeyTemp = value
        End Set
    End Property

    Dim _Rent As Boolean
    Public Property Rent As Boolean
        Get
            Rent = _Rent
        End Get
        Set(ByVal value As Boolean)
            _Rent = value
        End Set
    End Property

    ''' <summary>
    ''' Set True whenever the constructor stops early, whether no dongle is present or a find, open
    ''' or read call fails.
    ''' </summary>
    Dim _NoKeyFound As Boolean
    Public Property NoKeyFound As Boolean
        Get
            NoKeyFound = _NoKeyFound
        End Get
        Set(ByVal value As Boolean)
            _NoKeyFound = value
        End Set
    End Property

    Public Sub New()
        Dim CodiceBlocco2 As String
        Dim CodiceBlocco1 As String
        Dim sdx_handle As Integer
        Dim stringa As String
        Dim stringa2 As String

        Dim DataStringa1 As String
        Dim DataStringa2 As String

        Dim ret As Integer
        Dim api_pass As Integer
        Dim numblocks As Integer

        Dim sdx_pass As String

        ' A negative result is reported as an error and zero means no dongle, which is not
        ' reported; only a positive result lets the read go ahead.
        ret = SDX.SDX_Find()

        If ret < 0 Then
            MsgBox("Generic Dongle Error")
            NoKeyFound = True
            Exit Sub
        End If

        If ret = 0 Then
            NoKeyFound = True
            Exit Sub
        End If

        sdx_pass = "<DONGLE_API_PASSWORD>"


        api_pass = Val(sdx_pass)

        ' A non-negative result is the handle used for the read below.
        ret = SDX.SDX_Open(1, api_pass, numblocks)

        If ret < 0 Then
            MsgBox("Error: " & Hex(ret))
            NoKeyFound = True
            Exit Sub
        End If

        sdx_handle = ret

        ' The buffer is preallocated as 512 NUL characters so the read has space to fill.
        stringa = New String(Chr(0), 512)
        ret = SDX.SDX_Read(sdx_handle, 0, stringa)

        If ret < 0 Then
            MsgBox("Error: " & Hex(ret))
            NoKeyFound = True
            Exit Sub
        End If

        ' The first three characters hold a decimal count, and the payload starts at offset 3 with
        ' that count less 42 as its length; a prefix of "100" yields 58 characters.
        CodiceBlocco1 = stringa.Substring(3, CInt(Left(stringa, 3)) - 42)

        ' The decoded text has fixed-width fields: serial at 0–14, licence type at 15–16 and
        ' module flags at 37–56.
        CodiceBlocco2 = Sicurezza.Decode(CodiceBlocco1)

        ' Converting to number and back drops leading zeros, so "000000000012345" becomes "12345"
        ' and a type of "03" becomes "3".
        Matricola = CStr(CLng(CodiceBlocco2.Substring(0, 15)))
        TipoLicenza = CStr(CInt(CodiceBlocco2.Substring(15, 2)))
        ' This value is not read from the dongle; it is always twenty zeros.
        Abbonamento = "00000000000000000000"
        Moduli = CodiceBlocco2.Substring(37, 20)

        ' Block 1 is read through a fresh find and open, with the same checks as block 0.
        ret = SDX.SDX_Find()

        If ret < 0 Then
            MsgBox("Generic Dongle Error")
            NoKeyFound = True
            Exit Sub
        End If

        If ret = 0 Then
            NoKeyFound = True
            Exit Sub
        End If

        sdx_pass = "<DONGLE_API_PASSWORD>"


        api_pass = Val(sdx_pass)

        ret = SDX.SDX_Open(1, api_pass, numblocks)

        If ret < 0 Then
            MsgBox("Error: " & Hex(ret))
            NoKeyFound = True
            Exit Sub
        End If

        sdx_handle = ret

        stringa2 = New String(Chr(0), 512)
        ret = SDX.SDX_Read(sdx_handle, 1, stringa2)

        If ret < 0 Then
            MsgBox("Error: " & Hex(ret))
            NoKeyFound = True
            Exit Sub
        End If

        CodiceBlocco1 = stringa2.Substring(3, CInt(Left(stringa2, 3)) - 42)


        CodiceBlocco2 = Sicurezza.Decode(CodiceBlocco1)

        ' Block 1 holds the expiry at 0–9 and the last-start date at 10–19, both as MM/dd/yyyy,
        ' the time at 20–24 and the flag as the last character; salva writes this same layout.
        DataStringa2 = CodiceBlocco2.Substring(10, 10)
        DataStringa1 = CodiceBlocco2.Substring(0, 10)

        ' Month, day and year are cut by position, so "12/31/2025" becomes DateSerial(2025, 12,
        ' 31).
        DataScadenza = DateSerial(CInt(DataStringa1.Substring(6, 4)), CInt(DataStringa1.Substring(0, 2)), CInt(DataStringa1.Substring(3, 2)))
        If DataScadenza >= "01/01/2099" Then Rent = False
        DataUltimoAvvio = DateSerial(CInt(DataStringa2.Substring(6, 4)), CInt(DataStringa2.Substring(0, 2)), CInt(DataStringa2.Substring(3, 2)))
        HHMMUltimoAvvio = CodiceBlocco2.Substring(20, 5)
        ' The last character is converted to a number, so "1" gives -1, which is non-zero and
        ' therefore True, and "0" gives False.
        KeyTemp = Right(CodiceBlocco2, 1) * -1 <> 0
    End Sub

    ''' <summary>
    ''' Matching is case-insensitive, and each name checks one position in Moduli, from CREATE at 0
    ''' to MONITOR at 6; with Moduli "0100000…", "cut" returns True. Unknown names and any flag
    ''' other than "1" leave the Select and return the Boolean default, False.
    ''' </summary>
    Public Function ModuloAttivo(modulo As String) As Boolean
        Dim modulo_ As String = modulo.ToUpper
        Select Case modulo_
            Case "CREATE"
                If Moduli.ElementAt(0) = "1" Then
                    Return True
                End If

            Case "CUT"
                If Moduli.ElementAt(1) = "1" Then
                    Return True
                End If

            Case "BOX"
                If Moduli.ElementAt(2) = "1" Then
                    Return True
                End If

            Case "SCONTORNO"
                If Moduli.ElementAt(3) = "1" Then
                    Return True
                End If

            Case "CROCINI"
                If Moduli.ElementAt(4) = "1" Then
                    Return True
                End If

            Case "VXML"
                If Moduli.ElementAt(5) = "1" Then
                    Return True
                End If


            Case "MONITOR"
                If Moduli.ElementAt(6) = "1" Then
                    Return True
                End If

        End Select
    End Function

    Public Sub salva()
        ' This local shadows the property, so Me. reads the property; both dates use MM/dd/yyyy so
        ' the constructor's offsets find month, day and year.
        Dim DataScadenza As String = Format(Me.DataScadenza, "MM/dd/yyyy")
        Dim Data As String = Format(Me.DataUltimoAvvio, "MM/dd/yyyy")
        Dim temp As String
        ' The digit goes last because the constructor reads KeyTemp from the final character.
        If KeyTemp = False Then
            temp = 0
        Else
            temp = 1
        End If
        Dim randomStr As String

        Dim sdx_handle As Integer
        Dim sdx_pass As String

        Dim ret As Integer
        Dim api_pass As Integer
        Dim numblocks As Integer


        ' For example, "12/31/2025" & "03/15/2024" & "09:30" & "1" gives the plain record before
        ' encoding.
        randomStr = DataScadenza & Data & Me.HHMMUltimoAvvio & temp

        randomStr = Sicurezza.Encode(randomStr)
        ' The three-digit length prefix matches the constructor's unwrapping; an encoded length of
        ' 85 gives "085".
        randomStr = Format(randomStr.Length, "000") & randomStr

        ' Both an error and no dongle show the same message, and nothing is written.
        ret = SDX.SDX_Find()

        If ret < 0 Then
            MsgBox("Dongle Not Found")
            Exit Sub
        End If

        If ret = 0 Then
            MsgBox("Dongle Not Found")
            Exit Sub
        End If

        sdx_pass = "<DONGLE_API_PASSWORD>"


        api_pass = Val(sdx_pass)

        ret = SDX.SDX_Open(1, api_pass, numblocks)

        If ret < 0 Then
            MsgBox("Error: " & Hex(ret))
            Exit Sub
        End If

        sdx_handle = ret

        ' Only block 1 is rewritten, and block 0, which holds the serial, type and modules, is
        ' left as it is.
        ret = SDX.SDX_Write(sdx_handle, 1, randomStr)

        If ret < 0 Then
            MsgBox("Error: " & Hex(ret))
            Exit Sub
        End If
        ' The handle is closed once the write succeeds.
        SDX.SDX_Close(sdx_handle)
    End Sub
End Class
