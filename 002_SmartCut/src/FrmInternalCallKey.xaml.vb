Imports System.Windows
Imports VStudioWDLL
Imports VStudioClass

Public Class KeyRequestWindow
    Dim ApertoDaMenu As Boolean
    Dim OKReg As Boolean
    Dim VChiave As New Vkey
    Public IsAccepted As Boolean = False
    ''' <summary>
    ''' Fills in the fixed emergency text and runs the same OK handler, so the emergency path is the
    ''' first branch of cmdOk_Click rather than separate logic.
    ''' </summary>
    Private Sub cmdEme_Click(sender As Object, e As RoutedEventArgs) Handles cmdEme.Click
        txtKey.Text = "EMERGENCYKEY"
        cmdOk_Click(Me, Nothing)
    End Sub
    ''' <summary>
    ''' Validates the typed key and, if it passes, stores a new expiry in VChiave and closes the
    ''' window with IsAccepted set. Each failed check shows the same message tagged with a distinct
    ''' errpoint number and exits.
    ''' </summary>
    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        Try
            'verifico se è stata inserita la chiave di emergenza
            If Trim(txtKey.Text) = "EMERGENCYKEY" Then
                'verifico che non sia stata già inserita
                If VChiave.KeyTemp = False Then
                    ' The emergency grant is a three-day expiry counted from today's date.
                    VChiave.DataScadenza = Now.Date.AddDays(3)
                    VChiave.KeyTemp = True
                    VChiave.salva("YOUR_STORAGE_KEY")
                    ' The same two commands are sent to the machine on both success paths, and
                    ' only when it is connected.
                    If LavorazioneShared.Machine.Connected = True Then
                        LavorazioneShared.OutCommand(Chr(&H10), False)
                        LavorazioneShared.OutCommand("M15" & vbCrLf, False)
                    End If
                    IsAccepted = True
                    Me.Close()

                Else
                    MsgBox(SharedLingua.MLingua(23, "Not Valid Key") + " (errpoint #1)")
                    Exit Sub
                End If
            Else
                ' A real key is 26 to 28 characters; the Mid offsets below are all measured from
                ' this length.
                If Len(txtKey.Text) < 26 Or Len(txtKey.Text) > 28 Then
                    MsgBox(SharedLingua.MLingua(23, "Not Valid Key") + " (errpoint #2)")
                    Exit Sub
                End If
                'controllo che l'uid criptato combaci con i quattro numeri finali dell'uid in chiaro
                If Int(Strings.Right(txtKey.Text, 4)) <> Int(Mid(txtUid.Text, 8, 4)) Then
                    MsgBox(SharedLingua.MLingua(23, "Not Valid Key") + " (errpoint #3)")
                    Exit Sub
                End If
                Dim Matricola As String = Mid(txtKey.Text, 3, 7)
                ' Takes six characters ending nine before the end; for a 27-character key, these
                ' are characters 18 to 23.
                Dim Uid As String = Mid(txtKey.Text, Len(txtKey.Text) - 9, 6)
                ' The middle block runs from character 10 and is len minus 19 long, so a
                ' 27-character key gives 8 characters.
                Dim DataSerial As String = Mid(txtKey.Text, 10, Len(txtKey.Text) - 19)
                Dim d1 As String = CLng(Uid) - 654321
                If Len(d1) = 5 Then d1 = "0" + d1
                ' d1 is read as MMDDYY; for example, Uid 685845 minus 654321 gives 31524, which is
                ' padded to 031524 and read as month 03, day 15, year 24.
                Dim datasdf As Date = DateSerial(d1.Substring(4, 2), d1.Substring(0, 2), d1.Substring(2, 2))


                ' The activation date coded in Uid must be within one day of today.
                If (Math.Abs(DateDiff(DateInterval.Day, datasdf, Now.Date))) > 1 Then
                    MsgBox(SharedLingua.MLingua(23, "Not Valid Key") + " (errpoint #4 " + Now.Date + ")")
                    Exit Sub
                End If
                ' The middle block divided by 3 plus 155 must equal the stored serial as text; for
                ' example, 00003000 gives 1000 plus 155, which is 1155.
                Dim s1 As String = DataSerial / 3 + 155
                If Trim(s1) <> (VChiave.Matricola) Then

                    MsgBox(SharedLingua.MLingua(23, "Not Valid Key") + " (errpoint #5)")
                    Exit Sub
                End If
                Dim s2 As String = Trim(Uid - 654321)
                ' The expiry is (Matricola minus s2) / 2, padded to six digits and read as YYMMDD
                ' with a 20 prefix; for example, 0533986 minus 31524 is 502462, and half of that
                ' is 251231.
                Dim s3 As String = Trim((Matricola - s2) / 2)
                If Len(s3) = 5 Then s3 = "0" & s3
                Dim data As Date = DateSerial("20" + s3.Substring(0, 2), Mid(s3, 3, 2), Strings.Right(s3, 2))
                ' The decoded expiry must be strictly after today.
                If data <= Now.Date Then MsgBox(SharedLingua.MLingua(23, "Not Valid Key") + " (errpoint #6 " + Now.Date + ")") : Exit Sub
                VChiave.DataScadenza = DateSerial("20" + s3.Substring(0, 2), Mid(s3, 3, 2), Strings.Right(s3, 2))
                VChiave.KeyTemp = False

                If LavorazioneShared.Machine.Connected = True Then
                    LavorazioneShared.OutCommand(Chr(&H10), False)
                    LavorazioneShared.OutCommand("M15" & vbCrLf, False)
                End If
                IsAccepted = True
                ' Records the acceptance moment alongside the new expiry before saving.
                VChiave.DataUltimoAvvio = Now.Date
                VChiave.HHMMUltimoAvvio = Format(Now, "HH:mm")
                VChiave.salva("YOUR_STORAGE_KEY")


                ' Keys beginning with 00 also write a bilingual proof-of-activation text under
                ' Settings\Warranty, named after the serial. The file is then opened with
                ' Process.Start.
                If txtKey.Text.ToString.StartsWith("00") Then
                    Dim SWarranty As String = "Gentile Cliente" + vbCrLf +
                    "Grazie per aver attivato la garanzia del suo prodotto Fabrikam." + vbCrLf +
                        "La presente Prova di copertura attesta l'attivazione della garanzia Fabrikam per il prodotto indicato di seguito. La data" + vbCrLf +
                        "di scadenza della copertura è prevista dopo un (1) anno a decorrere dall’attivazione." + vbCrLf +
                        "Si invita il Contraente a controllare le informazioni sotto riportate e qualora fosse necessario apportare" + vbCrLf +
                        "delle correzioni o per eventuali domande, si prega di contattare il servizio assistenza customers@fabrikam.example ." + vbCrLf + vbCrLf +
                        vbCrLf +
                        "DATA ATTIVAZIONE:         " + datasdf.ToShortDateString + vbCrLf +
                        vbCrLf +
                        "MATRICOLA:                " + VChiave.Matricola + vbCrLf +
                        vbCrLf +
                        "--------------------------" + vbCrLf +
                        vbCrLf +
                        "Dear Customer" + vbCrLf +
                        "Thanks for activating the warranty of your Fabrikam product." + vbCrLf +
                       "This Proof-of-Coverage certifies the activation of the Fabrikam warranty for the product indicated below. The expiration date" + vbCrLf +
            "of the coverage is expected within one (1) year from activation. " + vbCrLf +
        "You are asked to check the information below and if any corrections are needed" + vbCrLf +
            "or if you have any questions, please contact the assistance service customers@fabrikam.example." + vbCrLf + vbCrLf +
                       vbCrLf +
                       "ACTIVATION DATE:         " + datasdf.ToShortDateString + vbCrLf +
                       vbCrLf +
                       "SERIAL:                  " + VChiave.Matricola + vbCrLf +
                       vbCrLf +
                       "-------------------------" + vbCrLf +
                       vbCrLf +
                       "CONTROL CODE:            " + Sicurezza.Encode(VChiave.Matricola + "-" + datasdf.ToShortDateString)
                    If Not IO.Directory.Exists(LavorazioneShared.PathSettings + "\Settings\Warranty") Then IO.Directory.CreateDirectory(LavorazioneShared.PathSettings + "\Settings\Warranty")
                    System.IO.File.WriteAllText(LavorazioneShared.PathSettings + "\Settings\Warranty\" + VChiave.Matricola + "_ActivationDate.txt", SWarranty)
                    System.Diagnostics.Process.Start(LavorazioneShared.PathSettings + "\Settings\Warranty\" + VChiave.Matricola + "_ActivationDate.txt")
                End If
                Me.Close()
            End If
            ' Reached only when no check exited early, which replaces the shared dongle object
            ' with a fresh Vkey.
            Sicurezza.Dongle = New Vkey
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub cmdAnnulla_Click(sender As Object, e As RoutedEventArgs) Handles cmdAnnulla.Click
        IsAccepted = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Chooses between online key retrieval and a link, blocks generic dongles, and builds the
    ''' request code shown in txtUid.
    ''' </summary>
    Private Sub frmRequestKey_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            ' If the service call throws, the catch below still shows Button1.
            If Utility.Servizio.HelloWorld() <> "Hello World !" Then
                Button1.Visibility = Windows.Visibility.Hidden
                lblLink.Visibility = Windows.Visibility.Visible
            Else
                Button1.Visibility = Windows.Visibility.Visible
                lblLink.Visibility = Windows.Visibility.Hidden
            End If

        Catch ex As Exception
            Button1.Visibility = Windows.Visibility.Visible
            lblLink.Visibility = Windows.Visibility.Hidden
        End Try

        ' These two serials close the window at once, so no request code is generated for them.
        If VChiave.Matricola = "99999999" Or VChiave.Matricola = "77777777" Then
            MsgBox("Generic dongle found. Press CUT for dongle initialization and registration", MsgBoxStyle.Exclamation)
            Me.Close()
            Exit Sub
        End If

        Dim s1 As Double
        Dim s2 As Double
        Dim Blocco As String
        Dim Codice As String
        Dim rand As Integer
        ' Uses the 12-hour time as six digits; for example, 03:07:09 gives 30709.
        s1 = Format(Now, "hhmmss")

        s2 = ParametriMacchina.LeggiMatricola()
        ' The request number is the machine serial minus 654321 plus the time value.
        s2 = s2 - 654321 + s1
        ' Produces a three-digit value from 100 to 999.
        rand = Int((999 - 100 + 1) * Rnd() + 100)
        ' Four times the time value, kept to its last six digits and left-padded with zeros.
        Blocco = Right("000000" & Trim(s1 * 4), 6)
        ' The suffix is 111 when the request number has at most seven digits, and 10 otherwise.
        If s2.ToString.Length <= 7 Then
            Codice = "111"
        Else
            'Vecchio dongle da aggiornare
            Codice = "10"
        End If

        Dim matri As String
        If Trim(s2.ToString).Length < 7 Then
            matri = "0" & Trim(s2.ToString)
        Else
            matri = Trim(s2.ToString)
        End If
        ' The request code is the number padded to at least 7 characters, then Blocco, rand and
        ' the suffix; with a 7-digit number, characters 8 to 11 are the first four of Blocco.
        txtUid.Text = matri + Blocco + Trim(rand) + Codice
        ' The emergency button stays visible only when the stored expiry is today or earlier.
        If VChiave.DataScadenza > Now.Date Then cmdEme.Visibility = Windows.Visibility.Hidden
    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Try
            ' The service returns a date string that is parsed as day in the first two characters,
            ' month in characters 4 to 5 and year in the last four.
            Dim dts As String = Utility.Servizio.GetDataScad(VChiave.Matricola, "YOUR_SERVICE_KEY")
            Dim data As Date = DateSerial(Strings.Right(dts, 4), dts.Substring(3, 2), Strings.Left(dts, 2))
            ' A key is requested only if the service's date is later than the expiry already
            ' stored.
            If data <= VChiave.DataScadenza Then
                MsgBox(SharedLingua.MLingua(51, "chiave non disponibile") + " #1", MsgBoxStyle.Critical)
                Exit Sub
            End If
            ' The retrieved key is only placed in the text box; it still has to be confirmed with
            ' OK.
            txtKey.Text = Utility.Servizio.GetActivationKey(txtUid.Text, "YOUR_SERVICE_KEY")
        Catch ex As Exception
            MsgBox(SharedLingua.MLingua(51, "chiave non disponibile") + " #2", MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub Image1_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Image1.MouseLeftButtonDown
        Lingua.OpenHelp(1)
    End Sub
End Class
