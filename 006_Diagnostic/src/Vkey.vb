' Reads license data from a hardware dongle through the SDX functions and lets callers query it
' and write part of it back. The constructor finds and opens the dongle, then decodes cell 0 for
' serial, license type and module flags, and cell 1 for expiry, last start and the temporary-key
' flag. Any failure sets NoKeyFound and stops, leaving the remaining properties unset.
' ModuloAttivo reads the module flags, and salva re-encodes the cell 1 fields and writes them
' back.
Option Compare Text
Imports vb = Microsoft.VisualBasic
Imports System.Security.Cryptography

Public Class Vkey
    Public Property Matricola As String
    Public Property TipoLicenza As String
    Public Property Abbonamento As String
    Public Property Moduli As String
    Public Property DataScadenza As Date
    Public Property DataUltimoAvvio As Date
    Public Property HHMMUltimoAvvio As String
    Public Property KeyTemp As Boolean
    Public Property Rent As Boolean
    Public Property NoKeyFound As Boolean

    Public Sub New()
        Dim r As Integer

        Dim hdl As Integer

        ' SDX_Find returns a negative code on error and zero when no dongle is attached; both
        ' cases mark the key as missing.
        r = SDX_Find()
        If r < 0 Then
            MsgBox("Generic Dongle Error")
            NoKeyFound = True
            Exit Sub
        ElseIf r = 0 Then
            NoKeyFound = True
            Exit Sub
        End If

        Dim dwPasswd As Int32 = Val("-715411607")
        r = SDX_Open(1, dwPasswd, hdl)
        If r < 0 Then
            MsgBox("Error: " & Hex(r))
            NoKeyFound = True
            Exit Sub
        End If

        ' The return value of SDX_Open is used as the read handle, not hdl.
        Dim handle As Integer = r
        Dim sRead As String = New [String](Chr(0), 512)

        r = SDX_Read(handle, 0, sRead)
        If r < 0 Then
            MsgBox("Error: " & Hex(r))
            NoKeyFound = True
            Exit Sub
        End If

        ' Each cell starts with a three-digit length prefix; for example, a prefix of 100 takes 58
        ' characters from index 3 for decoding.
        Dim scvDecodificata As String = Sicurezza.Decode(sRead.Substring(3, CInt(Left(sRead, 3)) - 42))

        ' Decoded cell 0 layout: a 15-digit serial at index 0, a two-digit license type at 15, and
        ' 20 module flag characters at 37.
        Matricola = CLng(scvDecodificata.Substring(0, 15))
        TipoLicenza = CInt(scvDecodificata.Substring(15, 2))
        Abbonamento = "00000000000000000000"
        Moduli = scvDecodificata.Substring(37, 20)

        ' The dongle is found and opened again before cell 1 is read.
        r = SDX_Find()
        If r < 0 Then
            MsgBox("Generic Dongle Error")
            NoKeyFound = True
            Exit Sub
        ElseIf r = 0 Then
            NoKeyFound = True
            Exit Sub
        End If

        dwPasswd = Val("-715411607")
        r = SDX_Open(1, dwPasswd, hdl)
        If r < 0 Then
            MsgBox("Error: " & Hex(r))
            NoKeyFound = True
            Exit Sub
        End If

        Dim hndl1 As Integer = r
        Dim sRead1 As String = New [String](Chr(0), 512)
        r = SDX_Read(hndl1, 1, sRead1)
        If r < 0 Then
            MsgBox("Error: " & Hex(r))
            NoKeyFound = True
            Exit Sub
        End If

        scvDecodificata = Sicurezza.Decode(sRead1.Substring(3, CInt(Left(sRead1, 3)) - 42))

        Dim CIT1 As String = scvDecodificata.Substring(0, 10)
        ' Dates are stored as MM/dd/yyyy; for example, 12/31/2030 gives DateSerial(2030, 12, 31).
        DataScadenza = DateSerial(CIT1.Substring(6, 4), CIT1.Substring(0, 2), CIT1.Substring(3, 2))

        If DataScadenza >= "01/01/2099" Then
            Rent = False
        End If

        Dim CIT2 As String = scvDecodificata.Substring(10, 10)
        DataUltimoAvvio = DateSerial(CIT2.Substring(6, 4), CIT2.Substring(0, 2), CIT2.Substring(3, 2))
        ' Five characters at index 20 hold the last start time, and the final character of the
        ' decoded text is the temporary-key flag.
        HHMMUltimoAvvio = scvDecodificata.Substring(20, 5)
        ' A final digit of 0 gives False; any other digit gives True.
        KeyTemp = Not Right(scvDecodificata, 1) * -1 = 0


    End Sub

    ''' <summary>
    ''' Module names are matched case-insensitively. Positions 0 to 4 of Moduli flag each module
    ''' with 1, VXML is always enabled, and unknown names return False. Moduli stays Nothing if the
    ''' constructor exited before decoding cell 0.
    ''' </summary>
    Public Function ModuloAttivo(ByVal modulo As String) As Boolean
        ModuloAttivo = False

        Select Case modulo.ToUpper
            Case "CREATE"
                If Moduli.ElementAt(0) = "1" Then
                    ModuloAttivo = True
                End If
            Case "CUT"
                If Moduli.ElementAt(1) = "1" Then
                    ModuloAttivo = True
                End If
            Case "BOX"
                If Moduli.ElementAt(2) = "1" Then
                    ModuloAttivo = True
                End If
            Case "SCONTORNO"
                If Moduli.ElementAt(3) = "1" Then
                    ModuloAttivo = True
                End If
            Case "CROCINI"
                If Moduli.ElementAt(4) = "1" Then
                    ModuloAttivo = True
                End If

            Case "VXML"
                ModuloAttivo = True

        End Select
    End Function

    Public Sub salva()
        Dim CIT1 As String = Format(DataScadenza, "MM/dd/yyyy")
        Dim CIT2 As String = Format(DataUltimoAvvio, "MM/dd/yyyy")
        Dim cTemp As String
        If Not KeyTemp Then
            cTemp = 0
        Else
            cTemp = 1
        End If
        ' Builds the same cell 1 layout the constructor parses: two MM/dd/yyyy dates, the time,
        ' and a single 0 or 1 flag.
        Dim strKey As String = CIT1 & CIT2 & HHMMUltimoAvvio & cTemp

        strKey = Sicurezza.Encode(strKey)
        ' The encoded length is prefixed as three zero-padded digits; for example, 58 becomes 058.
        strKey = Format(strKey.Length, "000") & strKey

        Dim r As Integer

        r = SDX_Find()
        If r < 0 Then
            MsgBox("Dongle Not Found")
            Exit Sub
        ElseIf r = 0 Then
            MsgBox("Dongle Not Found")
            Exit Sub
        End If

        Dim dwPasswd As Int32 = Val(-715411607)
        Dim hdl As Integer
        r = SDX_Open(1, dwPasswd, hdl)
        If r < 0 Then
            MsgBox("Error: " & Hex(r))
            Exit Sub
        End If

        Dim handle As Integer = r
        ' SDX_Write Input
        ' strKey: puntatore alla stringa del nuovo valore
        ' Use appropriate memory cell
        r = SDX_Write(handle, 1, strKey)
        If r < 0 Then
            MsgBox("Error: " & Hex(r))
            Exit Sub
        End If

        Call SDX_Close(handle)

    End Sub

End Class
