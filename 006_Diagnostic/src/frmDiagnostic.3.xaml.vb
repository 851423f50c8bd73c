' Reads firmware and axis-speed data from the PLC, packages diagnostic files for sending, and
' fills the I/O description labels. For the PLC reads, SendCommand runs first and then PlcRetVal
' and PlcResponse are parsed. Settings, driver files, a screenshot of this window and a PC info
' text are gathered into PathSettings\DIA-LOG. That folder is then zipped and either mailed or
' written to a chosen folder, and deleted afterwards. I/O label texts come from DL.DAT, picked by
' machine model and serial year. Option Compare Text makes the InStr calls that pass no compare
' argument case-insensitive.
Option Compare Text

Imports Microsoft.Win32
Imports System.IO
Imports System.Text
Imports System.Management
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports VStudioClass

Partial Public Class frmDiagnostic
    Inherits System.Windows.Window


    ''' <summary>
    ''' Returns the reply text before the first "$". Returns Nothing when the status check skips the
    ''' command, PlcRetVal is not 0 or the reply holds no "$".
    ''' </summary>
    Public Function LeggiVersFWEstesa() As String

        Dim LetteraM As System.Text.StringBuilder = New StringBuilder(200)

        If ControlloBy <> EnumClass.PLCBYCODE.MACCHINEGENERALSTATUS Then

            SendCommand("%99")

            If PlcRetVal = 0 AndAlso InStr(PlcResponse.ToString(), "$") <> 0 Then

                Dim A As String
                ' InStr is 1-based, so A - 1 is the number of characters before "$": for "1.2.3$",
                ' A is 6 and Substring(0, 5) gives "1.2.3".
                A = InStr(PlcResponse.ToString(), "$", CompareMethod.Text)
                LeggiVersFWEstesa = PlcResponse.ToString.Substring(0, A - 1)

            End If

        End If

    End Function

    ''' <summary>
    ''' When connected (RisultatoConnessione = 1), sends %54 and splits the reply at its X, Y and Z
    ''' markers into three speed labels. When not connected, all three labels show "?". When the
    ''' status check skips the command, the labels keep their values.
    ''' </summary>
    Private Sub LeggiVelocità()

        If RisultatoConnessione = 1 Then

            If ControlloBy <> EnumClass.PLCBYCODE.MACCHINEGENERALSTATUS Then

                SendCommand("%54")

                Dim Pos As String
                Dim LetteraM As String

                ' The reply is cut before the first "$" if there is one; otherwise the whole reply
                ' is parsed.
                Pos = InStr(PlcResponse.ToString(), "$", CompareMethod.Text)

                If Not Pos = 0 Then

                    LetteraM = PlcResponse.ToString.Substring(0, Pos - 1)

                Else
                    LetteraM = PlcResponse.ToString

                End If

                Dim lenghtString As Double
                Dim indexY As Double
                Dim indexZ As Double

                Dim indexVelocityX As Double
                Dim indexVelocityY As Double
                Dim indexVelocityZ As Double

                ' Despite its name, lenghtString holds the 1-based position of "X". InStr gives 0
                ' for a missing letter.
                lenghtString = InStr(LetteraM, "X", CompareMethod.Text)
                indexY = InStr(LetteraM, "Y", CompareMethod.Text)
                indexZ = InStr(LetteraM, "Z", CompareMethod.Text)

                ' A failed command, or a reply without Y after X and Z after Y, leaves the labels
                ' as they were.
                If PlcRetVal <> 0 OrElse indexY <= lenghtString OrElse indexZ <= indexY Then Exit Sub

                ' Each value runs from just after its letter to just before the next one. For
                ' "X120Y80Z5" the positions are X=1, Y=5 and Z=8. That gives Mid(2,3)="120",
                ' Mid(6,2)="80" and Mid(9)="5". Val reads only the leading number, so trailing
                ' text is ignored.
                indexVelocityX = Val(Mid(LetteraM, lenghtString + 1, indexY - lenghtString - 1))
                indexVelocityY = Val(Mid(LetteraM, indexY + 1, indexZ - indexY - 1))
                indexVelocityZ = Val(Mid(LetteraM, indexZ + 1))

                ' Format "0" rounds each speed to a whole number for display.
                lblVVX.Content = Format(indexVelocityX, "0")
                lblVVY.Content = Format(indexVelocityY, "0")
                lblVVZ.Content = Format(indexVelocityZ, "0")

            End If

        Else

            lblVVX.Content = "?"
            lblVVY.Content = "?"
            lblVVZ.Content = "?"

        End If

    End Sub

    ''' <summary>
    ''' Appends the Windows user, admin flag and SystemInfo fields to DIA-LOG\PCInfo.txt.
    ''' AppendAllText creates the file if absent, but DIA-LOG must already exist; both callers
    ''' create it before calling. Because this method appends, a PCInfo.txt left from an earlier run
    ''' would gain a second block.
    ''' </summary>
    Private Sub createSystemAndUserInfoFile()
        Dim pathSystemInfo As String = PathSettings & "\DIA-LOG\PCInfo.txt"
        Dim content As String

        content = "Nome utente :" & System.Security.Principal.WindowsIdentity.GetCurrent().Name & vbCrLf

        If IsUserAnAdmin() Then
            content &= "Amministratore : SI" & vbCrLf
        Else
            content &= "Amministratore : NO" & vbCrLf
        End If

        Dim mySystem As New SystemInfo()

        content &= "Nome Computer = " & mySystem.ComputerName & vbCrLf
        content &= "Marca Computer = " & mySystem.Manufacturer & vbCrLf
        content &= "Modello Computer  = " & mySystem.Model & vbCrLf
        content &= "Sistama Operativo = " & mySystem.OsName & vbCrLf
        content &= "Versione Sistema Operativo = " & mySystem.OSVersion & vbCrLf
        content &= "Tipo Di Sistema Operativo = " & mySystem.SystemType & vbCrLf
        ' Bytes are divided by 10^9 and rounded by CLng: 8,589,934,592 bytes gives 8.59, shown as
        ' 9 GB.
        content &= "RAM = " & CLng(CLng(mySystem.TotalPhysicalMemory) / 1000000000) & " GB" & vbCrLf
        content &= "Windows Directory = " & mySystem.WindowsDirectory & vbCrLf
        content &= "Diagnostic Directory = " & My.Application.Info.DirectoryPath & vbCrLf

        mySystem = Nothing
        File.AppendAllText(pathSystemInfo, content)

    End Sub

    ''' <summary>
    ''' Checks the four required fields in order and stops at the first empty one. It then fills
    ''' DIA-LOG, zips it, mails the zip and deletes the folder. The delete runs whether or not the
    ''' mail succeeded.
    ''' </summary>
    Private Sub cmdSend_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If txtCompany.Text.Trim() = "" Then
            MsgBox(MLingua(1, "Campo 'AZIENDA' obbligatorio"))
            Exit Sub
        End If

        If txtInviaA.Text.Trim() = "" Then
            MsgBox(MLingua(2, "Campo 'DESTINATARIO' obbligatorio"))
            Exit Sub
        End If

        If txtSubject.Text.Trim() = "" Then
            MsgBox(MLingua(3, "Campo 'OGGETTO' obbligatorio"))
            Exit Sub
        End If

        If txtMail.Text.Trim() = "" Then
            MsgBox(MLingua(14, "Campo 'e-mail' obbligatorio"))
            Exit Sub
        End If

        If Not System.IO.Directory.Exists(PathSettings & "\DIA-LOG") Then
            System.IO.Directory.CreateDirectory(PathSettings & "\DIA-LOG")
        End If

        System.IO.Directory.CreateDirectory(PathSettings & "\DIA-LOG\Settings")
        Dim fileInfo As System.IO.FileInfo
        Dim Di As DirectoryInfo = New DirectoryInfo(PathSettings & "\Settings")
        Dim files As FileInfo() = Di.GetFiles()

        For Each fileInfo In files
            ' This copy overwrites a file left in DIA-LOG by a run that stopped before its final
            ' delete. GetFiles above also needs PathSettings\Settings to exist.
            System.IO.File.Copy(fileInfo.FullName, PathSettings & "\DIA-LOG\Settings\" & fileInfo.Name, True)
        Next

        Dim vi As FileVersionInfo

        ' Each Try block stops at its first failing step and carries on silently. For example, if
        ' COMCNC.DLL is missing, COMCNC.INI is not copied either. Only version text is saved for
        ' the DLLs, not the DLLs themselves.
        Try
            vi = FileVersionInfo.GetVersionInfo(PathSettings & "\COMCNC.DLL")
            File.WriteAllText(PathSettings & "\DIA-LOG\ComCncDLLVersion.txt", vi.ToString())
            File.Copy(PathSettings & "\COMCNC.INI", PathSettings & "\DIA-LOG\COMCNC.INI", True)
        Catch ex As Exception
        End Try

        Try
            vi = FileVersionInfo.GetVersionInfo(PathSettings & "\intrp32.DLL")
            File.WriteAllText(PathSettings & "\DIA-LOG\intrp32DLLVersion.txt", vi.ToString())
            File.Copy(PathSettings & "\intrp32.INI", PathSettings & "\DIA-LOG\intrp32.INI", True)
        Catch ex As Exception
        End Try
        Try
            vi = FileVersionInfo.GetVersionInfo(PathSettings & "\dorvoNix.DLL")
            File.WriteAllText(PathSettings & "\DIA-LOG\dorvoNixDLLVersion.txt", vi.ToString())
            File.Copy(PathSettings & "\dorvoNix.CFG", PathSettings & "\DIA-LOG\dorvoNix.CFG", True)
            File.Copy(PathSettings & "\BIARC.DAT", PathSettings & "\DIA-LOG\BIARC.DAT", True)
        Catch ex As Exception
        End Try
        ' These files are optional, so they are copied only when present.
        If System.IO.File.Exists(PathSettings & "\TEMP.ISO") Then
            File.Copy(PathSettings & "\TEMP.ISO", PathSettings & "\DIA-LOG\TEMP.ISO", True)
        End If
        If System.IO.File.Exists(PathSettings & "\HPGL.TXT") Then
            File.Copy(PathSettings & "\HPGL.TXT", PathSettings & "\DIA-LOG\HPGL.TXT", True)
        End If
        If System.IO.File.Exists(PathSettings & "\VDriver_Debug.txt") Then
            File.Copy(PathSettings & "\VDriver_Debug.txt", PathSettings & "\DIA-LOG\VDriver_Debug.txt", True)
        End If

        ' The screenshot and PCInfo.txt must be written before createZip runs, so that they end up
        ' in the archive.
        SaveToPng(Me, PathSettings & "\DIA-LOG\Info.png")
        createSystemAndUserInfoFile()

        ' inviaMail returning 1 counts as success. The body is the notes followed by "mailto:" and
        ' the sender address. The subject is "company - subject (dongle serial)".
        If inviaMail(createZip(PathSettings & "\DIA-LOG"), txtNotes.Text & vbCrLf & vbCrLf & "mailto:" & txtMail.Text, txtInviaA.Text, txtCompany.Text & " - " & txtSubject.Text & " (" & lblMatricolaDongle.Content & ")") = 1 Then
            MsgBox(MLingua(4, "Mail inviata correttamente"))
        Else
            MsgBox(MLingua(5, "Errore invio mail"))
        End If

        System.IO.Directory.Delete(PathSettings & "\DIA-LOG", True)
    End Sub

    ''' <summary>
    ''' Writes the element as a single-frame PNG, overwriting fileName.
    ''' </summary>
    Private Sub SaveToPng(ByVal visual As FrameworkElement, ByVal fileName As String)
        Dim encoder As New PngBitmapEncoder()
        SaveUsingEncoder(visual, fileName, encoder)
    End Sub

    Private Sub SaveUsingEncoder(ByVal visual As FrameworkElement, ByVal fileName As String, ByVal encoder As BitmapEncoder)
        ' The size comes from layout (ActualWidth/ActualHeight), so the element must already be
        ' rendered. At 96 DPI one device-independent unit maps to one pixel, and CInt rounds
        ' fractional sizes.
        Dim bitmap As New RenderTargetBitmap(CInt(visual.ActualWidth), CInt(visual.ActualHeight), 96, 96, PixelFormats.Pbgra32)
        bitmap.Render(visual)
        Dim frame As BitmapFrame = BitmapFrame.Create(bitmap)
        encoder.Frames.Add(frame)

        Using stream As System.IO.FileStream = System.IO.File.Create(fileName)
            encoder.Save(stream)
        End Using
    End Sub

    ''' <summary>
    ''' Builds the same DIA-LOG set as cmdSend_Click, but copies the DLLs themselves instead of
    ''' their version text. It zips DIA-LOG into txtExportPath and then deletes the folder. The
    ''' return value of createZip is not used here.
    ''' </summary>
    Private Sub cmdCreateZIP_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The export folder must already exist; it is not created.
        If txtExportPath.Text = "" OrElse Not System.IO.Directory.Exists(txtExportPath.Text) Then
            MsgBox(MLingua(6, "Percorso non valido"))
            Exit Sub
        End If

        If Not System.IO.Directory.Exists(PathSettings & "\DIA-LOG") Then
            System.IO.Directory.CreateDirectory(PathSettings & "\DIA-LOG")
        End If

        System.IO.Directory.CreateDirectory(PathSettings & "\DIA-LOG\Settings")
        Dim fileInfo As System.IO.FileInfo
        Dim Di As DirectoryInfo = New DirectoryInfo(PathSettings & "\Settings")
        Dim files As FileInfo() = Di.GetFiles()

        For Each fileInfo In files
            System.IO.File.Copy(fileInfo.FullName, PathSettings & "\DIA-LOG\Settings\" & fileInfo.Name, True)
        Next

        ' As in cmdSend_Click, a missing file ends its block and the files after it in that block
        ' are skipped.
        Try
            System.IO.File.Copy(PathSettings & "\COMCNC.DLL", PathSettings & "\DIA-LOG\COMCNC.DLL", True)
            System.IO.File.Copy(PathSettings & "\COMCNC.INI", PathSettings & "\DIA-LOG\COMCNC.INI", True)
            System.IO.File.Copy(PathSettings & "\intrp32.DLL", PathSettings & "\DIA-LOG\intrp32.DLL", True)
            System.IO.File.Copy(PathSettings & "\intrp32.INI", PathSettings & "\DIA-LOG\intrp32.INI", True)
        Catch ex As Exception
        End Try

        Try
            System.IO.File.Copy(PathSettings & "\dorvoNix.DLL", PathSettings & "\DIA-LOG\dorvoNix.DLL", True)
            System.IO.File.Copy(PathSettings & "\dorvoNix.CFG", PathSettings & "\DIA-LOG\dorvoNix.CFG", True)
            System.IO.File.Copy(PathSettings & "\BIARC.DAT", PathSettings & "\DIA-LOG\BIARC.DAT", True)
        Catch ex As Exception
        End Try

        If System.IO.File.Exists(PathSettings & "\TEMP.ISO") Then
            System.IO.File.Copy(PathSettings & "\TEMP.ISO", PathSettings & "\DIA-LOG\TEMP.ISO", True)
        End If
        If System.IO.File.Exists(PathSettings & "\HPGL.TXT") Then
            System.IO.File.Copy(PathSettings & "\HPGL.TXT", PathSettings & "\DIA-LOG\HPGL.TXT", True)
        End If
        If System.IO.File.Exists(PathSettings & "\VDriver_Debug.txt") Then
            System.IO.File.Copy(PathSettings & "\VDriver_Debug.txt", PathSettings & "\DIA-LOG\VDriver_Debug.txt", True)
        End If
        SaveToPng(Me, PathSettings & "\DIA-LOG\Info.png")
        createSystemAndUserInfoFile()
        createZip(txtExportPath.Text)

        System.IO.Directory.Delete(PathSettings & "\DIA-LOG", True)
    End Sub

    Private Sub cmdPath_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim fbd As New System.Windows.Forms.FolderBrowserDialog
        If fbd.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        ' On cancel the previous path is kept. An empty path is still rejected by
        ' cmdCreateZIP_Click.
        txtExportPath.Text = fbd.SelectedPath
    End Sub

    ''' <summary>
    ''' Applies the current language to the tab control and starts status polling. Unloaded stops
    ''' the timer, so polling runs only while the grid is loaded.
    ''' </summary>
    Private Sub grdMachineStatus_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ImpostaLingua(Me.tabControlMain, Me.Title)

        tmrMachineStatus.Start()
    End Sub

    Private Sub grdMachineStatus_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)

        tmrMachineStatus.Stop()

    End Sub

    ''' <summary>
    ''' DL.DAT is read as blocks of 67 lines. The last line of block i (index 67*i - 1) lists the
    ''' machine models that use that block. The first matching block supplies the texts for the 64
    ''' description labels.
    ''' </summary>
    Private Sub SettaLabeIO()

        Dim s() As String = System.IO.File.ReadAllLines(PathSettings & "\DL.DAT")
        Dim i As Integer = 1
        Dim c As Integer
        Dim trovato As Boolean = False

        While True

            ' A model matches either as "-code-" or as "code(" followed by a year range. The range
            ' applies only when the machine's serial year falls inside it.
            If s((67 * i) - 1).ToString.Contains("-" & macchina.CodNumericoModello & "-") Then
                trovato = True
            ElseIf s((67 * i) - 1).ToString.Contains("-" & macchina.CodNumericoModello & "(") Then

                Dim cc As String = Array.Find(s((67 * i) - 1).ToString.Split("-"c), Function(x As String) x.StartsWith(macchina.CodNumericoModello & "(")).Replace(macchina.CodNumericoModello & "(", "").Replace(")", "")
                ' In the range text, characters 0–3 give the first year and characters 5–8 the
                ' last; both ends are inclusive.
                Dim DaAnno As Integer = CInt(cc.Substring(0, 4))
                Dim AAnno As Integer = CInt(cc.Substring(5, 4))
                ' The year is "20" plus the two characters that start five from the end of the
                ' serial. For serial "AB19123" (length 7), Substring(2, 2) is "19", giving 2019.
                Dim AnnoAttuale As Integer = CInt("20" & macchina.Matricola.ToString.Substring(macchina.Matricola.ToString.Length - 5, 2))

                If AnnoAttuale >= DaAnno And AnnoAttuale <= AAnno Then
                    trovato = True
                End If

            End If

            If trovato Then Exit While

            ' There is no upper bound on the search. If no block matches, the index eventually
            ' passes the end of the array and the access throws.
            i = i + 1

        End While

        c = 67 * (i - 1)

        ' Offset 0 of the block is not shown in any label.
        lblDescr0.Content = s(1 + c)
        lblDescr1.Content = s(2 + c)
        lblDescr2.Content = s(3 + c)
        lblDescr3.Content = s(4 + c)
        lblDescr4.Content = s(5 + c)
        lblDescr5.Content = s(6 + c)
        lblDescr6.Content = s(7 + c)
        lblDescr7.Content = s(8 + c)
        lblDescr8.Content = s(9 + c)
        lblDescr9.Content = s(10 + c)
        lblDescr10.Content = s(11 + c)
        lblDescr11.Content = s(12 + c)
        lblDescr12.Content = s(13 + c)
        lblDescr13.Content = s(14 + c)
        lblDescr14.Content = s(15 + c)
        lblDescr15.Content = s(16 + c)
        lblDescr16.Content = s(17 + c)
        lblDescr17.Content = s(18 + c)
        lblDescr18.Content = s(19 + c)
        lblDescr19.Content = s(20 + c)
        lblDescr20.Content = s(21 + c)
        lblDescr21.Content = s(22 + c)
        lblDescr22.Content = s(23 + c)
        lblDescr23.Content = s(24 + c)
        lblDescr24.Content = s(25 + c)
        lblDescr25.Content = s(26 + c)
        lblDescr26.Content = s(27 + c)
        lblDescr27.Content = s(28 + c)
        lblDescr28.Content = s(29 + c)
        lblDescr29.Content = s(30 + c)
        lblDescr30.Content = s(31 + c)
        lblDescr31.Content = s(32 + c)
        ' Offset 33 is skipped, so lblDescr32 onward read one line further into the block.
        lblDescr32.Content = s(34 + c)
        lblDescr33.Content = s(35 + c)
        lblDescr34.Content = s(36 + c)
        lblDescr35.Content = s(37 + c)
        lblDescr36.Content = s(38 + c)
        lblDescr37.Content = s(39 + c)
        lblDescr38.Content = s(40 + c)
        lblDescr39.Content = s(41 + c)
        lblDescr40.Content = s(42 + c)
        lblDescr41.Content = s(43 + c)
        lblDescr42.Content = s(44 + c)
        lblDescr43.Content = s(45 + c)
        lblDescr44.Content = s(46 + c)
        lblDescr45.Content = s(47 + c)
        lblDescr46.Content = s(48 + c)
        lblDescr47.Content = s(49 + c)
        lblDescr48.Content = s(50 + c)
        lblDescr49.Content = s(51 + c)
        lblDescr50.Content = s(52 + c)
        lblDescr51.Content = s(53 + c)
        lblDescr52.Content = s(54 + c)
        lblDescr53.Content = s(55 + c)
        lblDescr54.Content = s(56 + c)
        lblDescr55.Content = s(57 + c)
        lblDescr56.Content = s(58 + c)
        lblDescr57.Content = s(59 + c)
        lblDescr58.Content = s(60 + c)
        lblDescr59.Content = s(61 + c)
        lblDescr60.Content = s(62 + c)
        lblDescr61.Content = s(63 + c)
        lblDescr62.Content = s(64 + c)
        lblDescr63.Content = s(65 + c)


    End Sub

End Class
