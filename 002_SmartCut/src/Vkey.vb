Imports VStudioClass

''' <summary>
''' Reads license data from a hardware dongle into its properties when constructed, and writes those
''' properties back to the dongle in salva. The dongle holds two records, 0 and 1, each stored as a
''' three-digit prefix followed by a Sicurezza-encoded payload. The prefix is the payload length
''' plus 42. Record 0 carries Matricola, TipoLicenza and Moduli. Record 1 carries the expiry date,
''' the last start date and time, and the temporary-key flag. Each record is reached through its own
''' SDX_Find, SDX_Open and SDX_Read or SDX_Write sequence.
''' </summary>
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

    ''' <summary>
    ''' Set to True on every failed dongle search, open or read in the constructor, including when
    ''' no dongle is present.
    ''' </summary>
    Public Property NoKeyFound As Boolean

    Public Sub New()
        Moduli = "00000000000000000000000000"
        Dim cRet As String
        Dim ret As Integer
        ' Under a debugger the dongle is never touched: all modules are enabled and TipoLicenza is
        ' 2, so the other properties keep their defaults.
        If System.Diagnostics.Debugger.IsAttached Then
            Moduli = "11111111111111111111111111"
            TipoLicenza = 2
        Else '(1)
            ' A negative result is an error and shows a message. Zero means no dongle, and at this
            ' first search that sets NoKeyFound with no message.
            ret = SDX_Find()
            If ret < 0 Then
                MsgBox(SharedLingua.MLingua(22, "Errore nel cercare dongle"))
                NoKeyFound = True
            ElseIf ret = 0 Then
                NoKeyFound = True
            Else
                Dim UserKey As Integer = Val("-715411607")
                Dim handle As Integer
                ret = SDX_Open(1, UserKey, handle)
                If ret < 0 Then
                    MsgBox("Error: " & Hex(ret))
                    NoKeyFound = True
                Else
                    Dim SDX_hdl As Integer
                    SDX_hdl = ret
                    cRet = New String(Chr(0), 512)  'ATTENZIONE HO PASSATO IN SDX_READ UN ARGOMENTO PER CUI IL COMPILATORE RESTITUISCE UN RIFERIMENTO
                    ret = SDX_Read(SDX_hdl, 0, cRet)
                    If ret < 0 Then
                        MsgBox("Error: " & Hex(ret))
                        NoKeyFound = True
                    Else
                        ' The first three characters give the payload length plus 42. For example,
                        ' a prefix of "142" makes this decode the 100 characters starting at index
                        ' 3.
                        Dim sDec As String = Sicurezza.Decode(cRet.Substring(3, CInt(Left(cRet, 3)) - 42))
                        Matricola = CLng(sDec.Substring(0, 15))
                        TipoLicenza = CInt(sDec.Substring(15, 2))
                        Abbonamento = "00000000000000000000"
                        ' Record 0 is laid out as 15 characters of Matricola, 2 of TipoLicenza and
                        ' 20 reserved characters, so the module flags start at index 37.
                        Moduli = sDec.Substring(37, 20)

                        ' License type 2 enables every module regardless of the flags stored on
                        ' the key.
                        If TipoLicenza = 2 Then
                            Moduli = "1111111111111111111111111111"
                        End If

                        ret = SDX_Find()
                        If ret < 0 Then
                            MsgBox(SharedLingua.MLingua(22, "Errore nel cercare dongle"))
                            NoKeyFound = True
                        ElseIf ret = 0 Then
                            MsgBox(SharedLingua.MLingua(14, "Dongle non trovata"))
                            NoKeyFound = True
                        Else
                            UserKey = Val("-715411607")
                            ret = SDX_Open(1, UserKey, handle)
                            If ret < 0 Then
                                MsgBox("Error: " & Hex(ret))
                                NoKeyFound = True
                            Else
                                SDX_hdl = ret
                                cRet = New String(Chr(0), 512)  'ATTENZIONE HO PASSATO IN SDX_READ UN ARGOMENTO PER CUI IL COMPILATORE RESTITUISCE UN RIFERIMENTO
                                ret = SDX_Read(SDX_hdl, 1, cRet)
                                If ret < 0 Then
                                    MsgBox("Error: " & Hex(ret))
                                    NoKeyFound = True
                                Else
                                    ' Record 1 is framed the same way as record 0. Its payload is
                                    ' laid out as 10 characters of expiry date, 10 of last start
                                    ' date, 5 of time, then the flag in the final character.
                                    Dim sDec2 As String = Sicurezza.Decode(cRet.Substring(3, CInt(Left(cRet, 3)) - 42))
                                    Dim ss = sDec2.Substring(0, 10)
                                    ' Dates are stored month/day/year. For example, "12/31/2037"
                                    ' takes year 2037 from index 6, month 12 from index 0 and day
                                    ' 31 from index 3.
                                    DataScadenza = DateSerial(ss.Substring(6, 4), ss.Substring(0, 2), ss.Substring(3, 2))
                                    ' An expiry on or after 1 January 2038 counts as a permanent
                                    ' license; any earlier expiry marks the license as rented.
                                    If DataScadenza >= "01/01/2038" Then
                                        Rent = False
                                    Else
                                        Rent = True
                                    End If
                                    ss = sDec2.Substring(10, 10)
                                    DataUltimoAvvio = DateSerial(ss.Substring(6, 4), ss.Substring(0, 2), ss.Substring(3, 2))
                                    HHMMUltimoAvvio = sDec2.Substring(20, 5)
                                    ' A final character of "1" gives -1, which is non-zero, so
                                    ' KeyTemp is True; "0" gives False.
                                    KeyTemp = (Right(sDec2, 1) * -1) <> 0
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If '(1)

    End Sub

    ''' <summary>
    ''' Upper-cases the name so the comparison against the four module names ignores case.
    ''' </summary>
    Public Function ModuloAttivo(ByVal modulo As String) As Boolean
        Select Case modulo.ToUpper
            Case "CREATE"

            Case "CUT"

            Case "BOX"

            Case "SCONTORNO"

        End Select
    End Function

    ''' <summary>
    ''' Execution continues only for the expected password. Record 0 is written first, and any
    ''' failure there exits before record 1 is attempted.
    ''' </summary>
    Public Sub salva(ByVal password As String)
        If password <> "aG_aM_pM" Then
            MsgBox("Error")
            Exit Sub
        End If

        ' Left-pads with zeros to fixed widths so the reader's offsets line up. For example,
        ' TipoLicenza 2 becomes "02".
        Dim f As String = Right("000000000000000" & Matricola, 15)
        Dim s As String = Right("0" & TipoLicenza, 2)
        Dim i As String = "00000000000000000000"
        Dim p As String = Moduli
        ' Four extra zeros follow the module flags; the reader takes only the first 20 characters
        ' starting at index 37.
        p += "0000"
        Dim Key = Sicurezza.Encode(f + s + i + p)
        ' Prefixes the length plus 42 as three digits, matching the parsing in the constructor.
        Key = Right("000" & (Key.Length + 42), 3) & Key

        Dim ret As Integer
        Dim UserKey As Integer
        Dim handle As Integer
        ret = SDX_Find()
        If ret < 0 Then
            MsgBox("Errore nel cercare dongle")
            Exit Sub
        ElseIf ret = 0 Then
            MsgBox("Dongle non trovato")
            Exit Sub
        Else
            UserKey = Val(-715411607)
            ret = SDX_Open(1, UserKey, handle)
            If ret < 0 Then
                MsgBox("Error: " & Hex(ret))
                Exit Sub
            Else
                Dim SDX_hdl As Integer
                SDX_hdl = ret
                ret = SDX_Write(SDX_hdl, 0, Key)
                If ret < 0 Then
                    MsgBox("Error: " & Hex(ret))
                    Exit Sub
                Else
                    SDX_Close(SDX_hdl)
                End If
            End If
        End If

        ' Formats both dates month/day/year so the constructor's DateSerial offsets read them
        ' back.
        Dim a As String = Format(DataScadenza, "MM/dd/yyyy")
        Dim b As String = Format(DataUltimoAvvio, "MM/dd/yyyy")
        Dim kt As String
        ' Stores the flag as a single digit, which the constructor reads as the last character of
        ' the payload.
        If KeyTemp = False Then kt = 0 Else kt = 1
        Dim d = a & b & HHMMUltimoAvvio & kt
        d = Sicurezza.Encode(d)
        d = Format(d.Length + 42, "000") & d

        ' Failures while writing record 1 only show a message, because record 0 has already been
        ' written by this point.
        ret = SDX_Find()
        If ret < 0 Then
            MsgBox(SharedLingua.MLingua(22, "Errore nel cercare dongle"))
        ElseIf ret = 0 Then
            MsgBox(SharedLingua.MLingua(14, "Dongle non trovato"))
        Else
            UserKey = Val(-715411607)
            ret = SDX_Open(1, UserKey, handle)
            If ret < 0 Then
                MsgBox("Error: " & Hex(ret))
            Else
                Dim SDX_hdl As Integer
                SDX_hdl = ret
                ret = SDX_Write(SDX_hdl, 1, d)
                If ret < 0 Then
                    MsgBox("Error: " & Hex(ret))
                Else
                    SDX_Close(SDX_hdl)
                End If
            End If
        End If
    End Sub

End Class
