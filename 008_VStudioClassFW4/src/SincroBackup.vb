Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO.Packaging
Imports System.Net
Imports VStudioClass.EnumClass

''' <summary>
''' Backs up and restores an application's settings folder and its statistics files by packing them
''' into a System.IO.Packaging zip archive named after a serial number. The archive is then moved to
''' a removable drive marked by Vstudio.ini, to a LAN folder, or to an FTP server. Each public
''' backup or restore call first stores the application path in the shared PathSettings, and usually
''' loads MySettings; the private Compress, Decompress, FTP and statistics helpers read that shared
''' state, so they only work after such a call. Settings restores pack the current files into
''' PreviousSettings.gz, empty the folder, then unpack the fetched archive, or unpack
''' PreviousSettings.gz back when the fetch fails. FTP credentials come from a SOAP service whose
''' AES-encrypted reply Decode turns into a user and a password, and results are integer codes: -1
''' for success, 0 or 1000 to 1006 for the kinds of failure.
''' </summary>
Public Class SincroBackup
    ''' <summary>
    ''' Setting object for settings.xml, reloaded by most public entry points. The LAN branches read
    ''' LanBackupPath from it, and CompressStatistiche and DecompressStatistiche read
    ''' DataRecordingPath, so it must be loaded before they run.
    ''' </summary>
    Private Shared MySettings As VStudioClass.Setting = Nothing
    ''' <summary>
    ''' Application folder of the current operation, set near the start of each public backup or
    ''' restore call. The private helpers and LastBackupDateTime build every path from it, so its
    ''' value is whatever the last such call stored.
    ''' </summary>
    Private Shared PathSettings As String = ""
    ''' <summary>
    ''' SOAP client for the credential service, created once by GetServizio and reused by all later
    ''' calls.
    ''' </summary>
    Private Shared Servizio As WSGetKey.Service1SoapClient = Nothing
    ''' <summary>
    ''' Key text for Encode and Decode; its ASCII bytes become the AES key, so it has to stay 16
    ''' characters long.
    ''' </summary>
    Private Shared chiave As String = "YOUR_AES_KEY_16B"
    ''' <summary>
    ''' IV text, used the same way as the key and likewise 16 ASCII characters.
    ''' </summary>
    Private Shared iv As String = "YOUR_AES_IV_16B_"

#Region "BACKUP-RESTORE GENERAL"

    ''' <summary>
    ''' Packs the settings folder into &lt;serial&gt;.gz, copies it to the target chosen by Mode,
    ''' then writes _LastBackup.dat. Returns 0 when BackupFiles.CheckFilesStructure rejects the
    ''' folder (after a message box), 1000 for DISABLED, 1001 for a serial with Val of 0, 1002 when
    ''' the old archive can't be deleted, 1003/1004/1005 for USB/LAN/FTP failures, and -1 on
    ''' success. The structure check runs before the DISABLED test, so even a disabled backup can
    ''' stop with 0.
    ''' </summary>
    Public Shared Function CreateBackup(ByVal Mode As BackupMode, ByVal SerialNumber As String, ByVal PathSettingsApp As String) As Integer
        If VStudioClass.BackupFiles.CheckFilesStructure(PathSettingsApp) = False Then
            MsgBox("CRITICAL ERROE: File Corrupted mirror not created. Restart settings, edit & save it again", MsgBoxStyle.Critical)
            Return 0
        End If
        ' Under a debugger an empty serial is replaced by a fixed one; outside a debugger an empty
        ' serial reaches the Val test below and returns 1001.
        If Debugger.IsAttached And SerialNumber = "" Then
            SerialNumber = "4202001"
        End If
        If Mode = BackupMode.DISABLED Then
            Return 1000
        End If
        ' Shared state set here is read later by Compress and UploadFTP, and MySettings supplies
        ' LanBackupPath for the LAN case.
        PathSettings = PathSettingsApp
        MySettings = New VStudioClass.Setting(PathSettings & "\settings\settings.xml")
        ' Windows paths are case-insensitive, so the '\settings\' used here and the '\Settings\'
        ' used below name the same folder and the same archive file.
        Dim PathFile As String = PathSettings & "\settings\" & SerialNumber & ".gz"
        ' Val reads only the leading number: '', 'abc' and '0' all give 0 and stop here with 1001,
        ' while '42x' gives 42 and passes.
        If Val(SerialNumber) = 0 Then
            Return 1001
        End If
        Try
            ' Starting without an old archive matters because Compress opens the package with
            ' OpenOrCreate, which would reopen an existing file rather than replace it.
            ' File.Delete does not throw for a missing file, so 1002 means a file existed but
            ' could not be removed.
            IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
        Catch ex As Exception
            Return 1002
        End Try
        ' Compress writes every non-.gz file of the settings folder into PathFile.
        Compress(SerialNumber)
        Select Case Mode
            Case BackupMode.LOCAL_USB
                Dim resultUSB As Boolean = False
                ' Only removable drives carrying Vstudio.ini at their root count as targets;
                ' resultUSB records whether a copy completed.
                For Each Drv As IO.DriveInfo In My.Computer.FileSystem.Drives
                    If Drv.DriveType = IO.DriveType.Removable AndAlso File.Exists(Drv.RootDirectory.FullName & "\Vstudio.ini") = True Then
                        Try
                            IO.File.Copy(PathFile, Drv.RootDirectory.FullName & "\" & SerialNumber & ".gz", True)
                            IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                            ' _LastBackup.dat holds three lines: the current date-time, the
                            ' numeric Mode and the serial. LastBackupDateTime returns the first of
                            ' them.
                            IO.File.WriteAllText(PathSettings & "\_LastBackup.dat", Now & vbNewLine & CInt(Mode) & vbNewLine & SerialNumber)
                            resultUSB = True
                        Catch ex As Exception
                            ' The local archive is removed when the copy fails as well, and 1003
                            ' ends the call at once.
                            IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                            Return 1003
                        End Try
                    End If
                Next
                ' No marker drive was found, so the archive is discarded and 1003 returned.
                If resultUSB = False Then
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Return 1003
                End If

            Case BackupMode.LAN
                ' LanBackupPath comes from settings.xml; a missing folder fails with 1004 before
                ' any copy is attempted.
                If Directory.Exists(MySettings.LanBackupPath) Then
                    Try
                        IO.File.Copy(PathFile, MySettings.LanBackupPath & "\" & SerialNumber & ".gz", True)
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        IO.File.WriteAllText(PathSettings & "\_LastBackup.dat", Now & vbNewLine & CInt(Mode) & vbNewLine & SerialNumber)
                    Catch ex As Exception
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        Return 1004
                    End Try
                Else
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Return 1004
                End If


            Case BackupMode.FTP
                ' UploadFTP returns False when the credential service does not answer or the
                ' transfer throws; in both cases the archive is discarded and 1005 returned.
                If UploadFTP(SerialNumber) = True Then
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    IO.File.WriteAllText(PathSettings & "\_LastBackup.dat", Now & vbNewLine & CInt(Mode) & vbNewLine & SerialNumber)
                Else
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Return 1005
                End If

        End Select

        ' Reached after the chosen target received the archive. A Mode other than the three
        ' handled ones also returns -1 here without copying anything.
        Return -1

    End Function

    ''' <summary>
    ''' Replaces the settings folder with the archive for SerialNumber fetched from USB, LAN or FTP.
    ''' The current files are first packed into PreviousSettings.gz and deleted, and the USB, LAN
    ''' and FTP failure branches unpack PreviousSettings.gz to put them back before returning their
    ''' code. PathMirroring, when given, overrides LanBackupPath for this call only, since the
    ''' Setting object is reloaded on each call. Success writes _LastBackup.dat and returns -1.
    ''' </summary>
    Public Shared Function RestoreBackup(ByVal Mode As BackupMode, ByVal SerialNumber As String, ByVal PathSettingsApp As String, Optional ByVal PathMirroring As String = "") As Integer
        If Mode = BackupMode.DISABLED Then
            Return 1000
        End If
        ' Same debugger-only fallback serial as in CreateBackup, used when the caller passes an
        ' empty serial.
        If Debugger.IsAttached And SerialNumber = "" Then
            SerialNumber = "9902001"
        End If
        PathSettings = PathSettingsApp
        MySettings = New VStudioClass.Setting(PathSettings & "\settings\settings.xml")
        If PathMirroring <> "" Then
            MySettings.LanBackupPath = PathMirroring
        End If
        ' Destination of the fetched archive; Decompress unpacks it into the same settings folder
        ' it sits in.
        Dim PathFile As String = PathSettings & "\settings\" & SerialNumber & ".gz"
        If Val(SerialNumber) = 0 Then
            Return 1001
        End If

        ' Clearing both archive names first means Compress starts a fresh PreviousSettings.gz, and
        ' the File.Copy calls below, which do not overwrite, find no file at PathFile.
        Try
            IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
            IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")

        Catch ex As Exception
            Return 1002
        End Try

        ' Snapshot of the current settings files, used as the rollback source by the failure
        ' branches below.
        Compress("PreviousSettings")

        ' Empties the settings folder except its archives, so files absent from the restored
        ' backup do not survive. A failure here returns 1002 with the snapshot still held in
        ' PreviousSettings.gz.
        Try
            Dim MyDir As New IO.DirectoryInfo(PathSettings & "\Settings")
            Dim fi As IO.FileInfo() = MyDir.GetFiles
            For Each Filez As IO.FileInfo In fi
                ' Only the extension is tested, so PreviousSettings.gz and any other archives
                ' stay; subfolders are not touched.
                If Not Filez.Extension = ".gz" Then IO.File.Delete(Filez.FullName)
            Next
        Catch ex As Exception
            Return 1002
        End Try

        Select Case Mode
            Case BackupMode.LOCAL_USB
                Dim resultUSB As Boolean = False
                ' Each marker drive is checked in turn; one without <serial>.gz restores the
                ' snapshot and returns 1003 at once.
                For Each Drv As IO.DriveInfo In My.Computer.FileSystem.Drives
                    If Drv.DriveType = IO.DriveType.Removable AndAlso File.Exists(Drv.RootDirectory.FullName & "\Vstudio.ini") = True Then
                        resultUSB = True
                        If File.Exists(Drv.RootDirectory.FullName & "\" & SerialNumber & ".gz") Then
                            ' File.Copy without overwrite relies on PathFile having been deleted
                            ' before the loop and again after each unpack.
                            File.Copy(Drv.RootDirectory.FullName & "\" & SerialNumber & ".gz", PathFile)
                            Call Decompress(PathFile)
                            File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                            ' UpdateFileStructure is given the unpacked settings.xml before the
                            ' loop moves to the next drive.
                            MySettings.UpdateFileStructure(PathSettings & "\settings\settings.xml")
                        Else
                            File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                            Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                            File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                            File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                            MySettings.UpdateFileStructure(PathSettings & "\settings\settings.xml")
                            Return 1003
                        End If
                    End If
                Next
                ' No removable drive carried Vstudio.ini, so the snapshot is unpacked and 1003
                ' returned.
                If resultUSB = False Then
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                    IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Return 1003
                End If

            Case BackupMode.LAN
                ' The LAN folder is LanBackupPath from settings.xml, or the PathMirroring override
                ' set above.
                If Directory.Exists(MySettings.LanBackupPath) Then
                    Try
                        If File.Exists(MySettings.LanBackupPath & "\" & SerialNumber & ".gz") Then
                            File.Copy(MySettings.LanBackupPath & "\" & SerialNumber & ".gz", PathFile)
                            Call Decompress(PathFile)
                            File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                            MySettings.UpdateFileStructure(PathSettings & "\settings\settings.xml")
                        Else
                            ' Without a LAN backup, a standard settings set is looked up under
                            ' LanStandardSettingsPath instead.
                            Dim myDir As New DirectoryInfo(MySettings.LanStandardSettingsPath)
                            Dim Found As Boolean = False
                            For Each Cartella In myDir.GetDirectories
                                ' Folders match on the serial minus its last five characters,
                                ' keeping at least one: '4202001' (7 characters) gives the prefix
                                ' '42', and a 3-character serial gives its first character. The
                                ' serial can't be empty here because Val returned 1001 for it.
                                ' Only the first matching folder is used (Exit For).
                                If Cartella.Name.StartsWith(SerialNumber.Substring(0, Math.Max(SerialNumber.Length - 5, 1))) Then
                                    Found = True
                                    ' Files come from the 'settings' subfolder of the matched
                                    ' folder and overwrite the emptied local settings folder;
                                    ' nested folders are not copied.
                                    Dim dirInfo As New DirectoryInfo(Cartella.FullName & "\settings")
                                    Dim fileInfos As FileInfo() = dirInfo.GetFiles()
                                    For Each fileInfo As FileInfo In fileInfos
                                        File.Copy(fileInfo.FullName, PathSettings & "\settings\" & fileInfo.Name, True)
                                    Next
                                    MySettings.UpdateFileStructure(PathSettings & "\settings\settings.xml")
                                    Exit For
                                End If
                            Next
                            ' Neither a backup nor a standard set was found, so the snapshot goes
                            ' back and 1006 is returned.
                            If Found = False Then
                                Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                                File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                                Return 1006
                            End If
                        End If
                    Catch ex As Exception
                        ' Any I/O error in the LAN branch, including a missing
                        ' LanStandardSettingsPath, rolls back to the snapshot and returns 1004.
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                        IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        Return 1004
                    End Try
                Else
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                    IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Return 1004
                End If

            Case BackupMode.FTP
                Try
                    ' DownloadFTP writes to PathFile and lets exceptions escape to the Catch
                    ' below. With the credential service down it returns without a file, and the
                    ' File.Exists test then leads to 1005.
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")

                    Call DownloadFTP(SerialNumber)


                    If IO.File.Exists(PathSettings & "\Settings\" & SerialNumber & ".gz") Then
                        ' Decompress reads PathFile, which is the file DownloadFTP just wrote.
                        Call Decompress(PathFile)
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        MySettings.UpdateFileStructure(PathSettings & "\settings\settings.xml")
                    Else
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                        IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        MySettings.UpdateFileStructure(PathSettings & "\settings\settings.xml")
                        Return 1005
                    End If
                Catch ex As Exception
                    ' Network and unpack errors are handled like a missing file: roll back to the
                    ' snapshot, then return 1005.
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                    IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    MySettings.UpdateFileStructure(PathSettings & "\settings\settings.xml")
                    Return 1005
                End Try

        End Select
        ' Success in any mode records the restore in _LastBackup.dat, so LastBackupDateTime
        ' reports restores as well as backups.
        IO.File.WriteAllText(PathSettings & "\_LastBackup.dat", Now & vbNewLine & CInt(Mode) & vbNewLine & SerialNumber)
        Return -1
    End Function

    ''' <summary>
    ''' Takes the LAN folder only from PathMirroring and never loads settings.xml, so MySettings
    ''' stays as a previous call left it. It has no debugger serial fallback, no standard-settings
    ''' lookup (a missing LAN archive gives 1006) and no UpdateFileStructure call after unpacking.
    ''' The snapshot, empty, fetch and rollback sequence and the return codes otherwise follow
    ''' RestoreBackup.
    ''' </summary>
    Public Shared Function RestoreBackupHard(ByVal Mode As BackupMode, ByVal SerialNumber As String, ByVal PathSettingsApp As String, ByVal PathMirroring As String) As Integer
        If Mode = BackupMode.DISABLED Then
            Return 1000
        End If

        PathSettings = PathSettingsApp

        Dim PathFile As String = PathSettings & "\settings\" & SerialNumber & ".gz"
        ' Empty or non-numeric serials return 1001 here, after PathSettings has already been
        ' changed.
        If Val(SerialNumber) = 0 Then
            Return 1001
        End If

        Try
            IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
            IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")

        Catch ex As Exception
            Return 1002
        End Try

        ' Same rollback snapshot as in RestoreBackup.
        Compress("PreviousSettings")

        Try
            Dim MyDir As New IO.DirectoryInfo(PathSettings & "\Settings")
            Dim fi As IO.FileInfo() = MyDir.GetFiles
            For Each Filez As IO.FileInfo In fi
                If Not Filez.Extension = ".gz" Then IO.File.Delete(Filez.FullName)
            Next
        Catch ex As Exception
            Return 1002
        End Try

        Select Case Mode
            Case BackupMode.LOCAL_USB
                Dim resultUSB As Boolean = False
                ' Same per-drive rule as RestoreBackup: a marker drive without the archive
                ' restores the snapshot and returns 1003.
                For Each Drv As IO.DriveInfo In My.Computer.FileSystem.Drives
                    If Drv.DriveType = IO.DriveType.Removable AndAlso File.Exists(Drv.RootDirectory.FullName & "\Vstudio.ini") = True Then
                        resultUSB = True
                        If File.Exists(Drv.RootDirectory.FullName & "\" & SerialNumber & ".gz") Then
                            File.Copy(Drv.RootDirectory.FullName & "\" & SerialNumber & ".gz", PathFile)
                            Call Decompress(PathFile)
                            File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        Else
                            File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                            Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                            File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                            File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                            Return 1003
                        End If
                    End If
                Next
                If resultUSB = False Then
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                    IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Return 1003
                End If

            Case BackupMode.LAN
                ' PathMirroring is used exactly as given; an empty or missing folder fails with
                ' 1004.
                If Directory.Exists(PathMirroring) Then
                    Try
                        If File.Exists(PathMirroring & "\" & SerialNumber & ".gz") Then
                            File.Copy(PathMirroring & "\" & SerialNumber & ".gz", PathFile)
                            Call Decompress(PathFile)
                            File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        Else
                            ' Without an archive in PathMirroring the snapshot is restored and
                            ' 1006 returned, with no fallback to standard settings.
                            Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                            File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                            Return 1006
                        End If
                    Catch ex As Exception
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                        IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        Return 1004
                    End Try
                Else
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                    IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Return 1004
                End If

            Case BackupMode.FTP
                Try
                    IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")

                    Call DownloadFTP(SerialNumber)


                    If IO.File.Exists(PathSettings & "\Settings\" & SerialNumber & ".gz") Then
                        Call Decompress(PathFile)
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                    Else
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        Call Decompress(PathSettings & "\Settings\PreviousSettings.gz")
                        IO.File.Delete(PathSettings & "\Settings\PreviousSettings.gz")
                        IO.File.Delete(PathSettings & "\Settings\" & SerialNumber & ".gz")
                        Return 1005
                    End If
                Catch ex As Exception
                    ' An exception here returns 1005 directly, without unpacking
                    ' PreviousSettings.gz, so the settings folder stays as the failed step left
                    ' it.
                    Return 1005
                End Try

        End Select
        IO.File.WriteAllText(PathSettings & "\_LastBackup.dat", Now & vbNewLine & CInt(Mode) & vbNewLine & SerialNumber)
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first line of _LastBackup.dat, the date-time written by the last successful
    ''' backup or restore. It reads the shared PathSettings, so a backup or restore call must have
    ''' set it in this process; ReadAllLines throws if the file does not exist.
    ''' </summary>
    Public Shared Function LastBackupDateTime() As String
        Return IO.File.ReadAllLines(PathSettings & "\_LastBackup.dat")(0)
    End Function

#End Region

#Region "GENERAL TOOLS"

    ''' <summary>
    ''' Writes every non-.gz file of the settings folder as a part of the package
    ''' &lt;SerialNumber&gt;.gz in the same folder; the argument only names the archive, as with
    ''' 'PreviousSettings' for the rollback snapshot. Skipping .gz files keeps both the archive
    ''' being written and other archives out of the package. Callers delete the target first because
    ''' OpenOrCreate would reopen an existing package.
    ''' </summary>
    Private Shared Sub Compress(ByVal SerialNumber As String)
        ' Removes a [Content_Types].xml left in the folder so that the name the package format
        ' uses for its own content-type entry is not also packed as a part.
        IO.File.Delete(PathSettings & "\settings\[Content_Types].xml")
        Dim MyDir As New IO.DirectoryInfo(PathSettings & "\Settings")
        Dim Pack = Packaging.Package.Open(PathSettings & "\Settings\" & SerialNumber & ".gz", FileMode.OpenOrCreate, FileAccess.ReadWrite)
        For Each Filez As IO.FileInfo In MyDir.GetFiles()
            If Not Filez.Extension = ".gz" Then
                Dim source As String = Filez.FullName
                ' Part names are '/' plus the escaped file name: 'my settings.xml' becomes
                ' '/my%20settings.xml', which Decompress turns back into the file name.
                Dim target As String = "/" + Path.GetFileName(source)
                Dim Relativez As New Uri(Uri.EscapeUriString(target), UriKind.Relative)
                ' CompressionOption.Normal stores the entry deflated; the content type string is
                ' written but never read back by Decompress.
                Dim PackagePart = Pack.CreatePart(Relativez, "application/zip", CompressionOption.Normal)
                Dim bites As Byte() = IO.File.ReadAllBytes(source)
                PackagePart.GetStream().Write(bites, 0, bites.Length)
            End If
        Next

        ' Closing the package writes the zip directory, and only then is the archive complete for
        ' copying or upload.
        Pack.Flush()
        Pack.Close()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Unpacks every part of the package at SourcePath into PathSettings\settings, overwriting
    ''' files of the same name. The file name is the part URI with '/' removed and '%20' turned back
    ''' into a space, which reverses Compress for names whose only escaped character is a space. The
    ''' package is opened ReadWrite with OpenOrCreate, so a missing SourcePath is created as an
    ''' empty package and nothing is unpacked.
    ''' </summary>
    Private Shared Sub Decompress(ByVal SourcePath As String)
        Dim PackFile As PackagePart
        Dim Pack = Packaging.Package.Open(SourcePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        Dim FileInUnpack As IO.FileStream
        For Each PackFile In Pack.GetParts
            ' Example: part '/my%20settings.xml' is written as 'my settings.xml'; FileMode.Create
            ' replaces an existing file of that name.
            FileInUnpack = New IO.FileStream(PathSettings & "\settings\" & PackFile.Uri.ToString.Replace("/", "").Replace("%20", " "), IO.FileMode.Create)
            PackFile.GetStream.CopyTo(FileInUnpack)
            ' Runs after each part, so no [Content_Types].xml remains in the settings folder once
            ' the unpack ends.
            IO.File.Delete(PathSettings & "\settings\[Content_Types].xml")
            FileInUnpack.Close()
            FileInUnpack.Dispose()
        Next
        Pack.Close()
        GC.Collect()
    End Sub

#End Region

#Region "BACKUP-RESTORE FTP"

    ''' <summary>
    ''' Sends PathSettings\Settings\&lt;serial&gt;.gz to the settings mirroring folder on the FTP
    ''' server, using credentials from Credenziali. Returns False when the service check fails or
    ''' any step throws, and True once all bytes were written and the request stream closed; the
    ''' server's reply is not read.
    ''' </summary>
    Private Shared Function UploadFTP(ByVal SerialNumber As String) As Boolean
        ' With the service down the upload is skipped and False returned before any FTP request is
        ' made.
        If Not ServizioIsWorking() Then Return False

        Dim Percorso As String = PathSettings & "\Settings\" & SerialNumber & ".gz"
        Dim SERVER As String = "ftp.mirror.example"
        Dim USER As String = Credenziali("USER")
        Dim PASS As String = Credenziali("PSW")
        Dim FOLDER As String = "/mirror.example/VStudioMirroring/"
        Dim ReqStr As IO.Stream = Nothing
        Dim FSStream As IO.FileStream = Nothing
        Try
            ' Passive, binary transfer without keep-alive, and Timeout -1, which means no time
            ' limit.
            Dim SettingsFTP As FtpWebRequest = WebRequest.Create("ftp://" & SERVER & FOLDER & SerialNumber & ".gz")
            SettingsFTP.UsePassive = True
            SettingsFTP.KeepAlive = False
            SettingsFTP.UseBinary = True
            SettingsFTP.Timeout = -1

            SettingsFTP.Credentials = New NetworkCredential(USER, PASS)
            SettingsFTP.Method = WebRequestMethods.Ftp.UploadFile


            ReqStr = SettingsFTP.GetRequestStream
            ReqStr.ReadTimeout = -1
            ' Any apostrophe is removed from the path before the file is opened.
            FSStream = New IO.FileStream(Percorso.Replace("'", ""), FileMode.Open)
            Dim BufferF(1023) As Byte
            Dim ContentLen As Integer

            ' Copies in 1024-byte chunks and stops after the first read shorter than the buffer: a
            ' 2500-byte file is sent as 1024, 1024 and 452 bytes, and a 2048-byte file takes a
            ' third read that returns 0.
            Do
                ContentLen = FSStream.Read(BufferF, 0, 1024)
                If ContentLen > 0 Then
                    ReqStr.Write(BufferF, 0, ContentLen)
                End If
            Loop Until ContentLen <> 1024

            FSStream.Flush()
            FSStream.Close()
            FSStream.Dispose()
            ReqStr.Flush()
            ReqStr.Close()
            ReqStr.Dispose()
            GC.Collect()
            Return True
        Catch ex As Exception
            ' FSStream or ReqStr may still be Nothing if the failure came before they were opened;
            ' the exception that Close then raises is absorbed by the inner Catch, which also
            ' returns False.
            Try
                FSStream.Close()
                ReqStr.Close()
                Return False
            Catch ex2 As Exception
                Return False
            End Try

        End Try
    End Function

    ''' <summary>
    ''' Downloads &lt;serial&gt;.gz from the settings mirroring folder into PathSettings\settings,
    ''' overwriting any local file. It returns silently when the credential service is down, leaving
    ''' no file, and lets FTP or I/O exceptions propagate to the restore methods, which catch them.
    ''' </summary>
    Private Shared Sub DownloadFTP(ByVal SerialNumber As String)
        If Not ServizioIsWorking() Then Exit Sub
        Dim Percorso As String = PathSettings & "\settings\" & SerialNumber & ".gz"
        Dim USER As String = Credenziali("USER")
        Dim PASS As String = Credenziali("PSW")

        Dim ftpRequest As FtpWebRequest = WebRequest.Create("ftp://ftp.mirror.example/mirror.example/VStudioMirroring/" & SerialNumber & ".gz")
        ftpRequest.KeepAlive = False
        ftpRequest.Method = WebRequestMethods.Ftp.DownloadFile
        ftpRequest.Credentials = New NetworkCredential(USER, PASS)
        Using ftpResponse As FtpWebResponse = ftpRequest.GetResponse()
            Using ftpStream As IO.Stream = ftpResponse.GetResponseStream()
                ' Close is called explicitly inside the Using blocks, which dispose the same
                ' objects again on exit.
                Using localFileStream As IO.FileStream = New IO.FileStream(Percorso, IO.FileMode.Create)
                    ftpStream.CopyTo(localFileStream)
                    ftpStream.Close()
                    ftpStream.Dispose()
                    ftpResponse.Close()
                    localFileStream.Flush()
                    localFileStream.Close()
                    localFileStream.Dispose()
                End Using
            End Using
        End Using
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Tests whether the server holds &lt;serial&gt;.gz by downloading it in full into the
    ''' application folder and deleting it afterwards. Any failure, including the server reporting
    ''' the file as missing, ends in the Catch and returns False, as does a failed service check.
    ''' SerialNumber is untyped and only used through string concatenation.
    ''' </summary>
    Public Shared Function ExitstFileOnFTP(ByVal SerialNumber) As Boolean
        If Not ServizioIsWorking() Then Return False
        Try
            ' The probe file lives in the application directory, not under PathSettings, so this
            ' works without a prior backup call; an earlier file of that name is deleted first.
            Dim Percorso As String = My.Application.Info.DirectoryPath & "\" & SerialNumber & ".gz"
            IO.File.Delete(Percorso)
            Dim USER As String = Credenziali("USER")
            Dim PASS As String = Credenziali("PSW")

            Dim ftpRequest As FtpWebRequest = WebRequest.Create("ftp://ftp.mirror.example/mirror.example/VStudioMirroring/" & SerialNumber & ".gz")
            ftpRequest.KeepAlive = False
            ftpRequest.Method = WebRequestMethods.Ftp.DownloadFile
            ftpRequest.Credentials = New NetworkCredential(USER, PASS)
            Using ftpResponse As FtpWebResponse = ftpRequest.GetResponse()
                Using ftpStream As IO.Stream = ftpResponse.GetResponseStream()
                    Using localFileStream As IO.FileStream = New IO.FileStream(Percorso, IO.FileMode.Create)
                        ftpStream.CopyTo(localFileStream)
                        ftpStream.Close()
                        ftpStream.Dispose()
                        ftpResponse.Close()
                        localFileStream.Flush()
                        localFileStream.Close()
                        localFileStream.Dispose()
                    End Using
                End Using
            End Using
            GC.Collect()

            ' A completed download leaves the file in place, so this normally returns True after
            ' deleting it.
            If IO.File.Exists(Percorso) Then
                IO.File.Delete(Percorso)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' True as soon as a removable drive with Vstudio.ini at its root holds &lt;serial&gt;.gz,
    ''' False when none does; the marker rule matches the USB backup and restore paths.
    ''' </summary>
    Public Shared Function ExistFileOnUSB(ByVal SerialNumber) As Boolean
        For Each Drv As IO.DriveInfo In My.Computer.FileSystem.Drives
            If Drv.DriveType = IO.DriveType.Removable AndAlso File.Exists(Drv.RootDirectory.FullName & "\Vstudio.ini") = True Then
                If IO.File.Exists(Drv.RootDirectory.FullName & "\" & SerialNumber & ".gz") Then Return True

            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Moves the server copy of &lt;serial&gt;.gz aside under the name
    ''' RENAMED_day-month-year-hour-minute-second_&lt;serial&gt;.gz, built from Now. Does nothing
    ''' when the credential service check fails.
    ''' </summary>
    Public Shared Sub RenameFileOnFTP(ByVal SerialNumber As String)
        If Not ServizioIsWorking() Then Exit Sub
        Dim USER As String = Credenziali("USER")
        Dim PASS As String = Credenziali("PSW")
        Dim ftpRequest As FtpWebRequest = WebRequest.Create("ftp://ftp.mirror.example/mirror.example/VStudioMirroring/" & SerialNumber & ".gz")
        ftpRequest.UsePassive = True
        ftpRequest.KeepAlive = False
        ftpRequest.UseBinary = True
        ftpRequest.Timeout = -1
        ftpRequest.Credentials = New NetworkCredential(USER, PASS)
        ftpRequest.Method = WebRequestMethods.Ftp.Rename
        ' Components are not zero-padded, so hour 9 and minute 5 appear as '9-5', and two renames
        ' within the same second produce the same name.
        ftpRequest.RenameTo = "RENAMED_" & Now.Day & "-" & Now.Month & "-" & Now.Year & "-" & Now.Hour & "-" & Now.Minute & "-" & Now.Second & "_" & SerialNumber & ".gz"
        ' Sends the rename; with no backup on the server there is nothing to rename, as on USB and LAN.
        Try
            ftpRequest.GetResponse().Close()
        Catch ex As WebException
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' On each removable drive marked by Vstudio.ini, renames &lt;serial&gt;.gz to
    ''' day-month-year-hour-minute-second_&lt;serial&gt;.gz with the VB Rename statement; unlike the
    ''' FTP version there is no RENAMED_ prefix. Drives without the archive are skipped.
    ''' </summary>
    Public Shared Sub RenameFileOnUSB(ByVal SerialNumber As String)
        For Each Drv As IO.DriveInfo In My.Computer.FileSystem.Drives
            If Drv.DriveType = IO.DriveType.Removable AndAlso File.Exists(Drv.RootDirectory.FullName & "\Vstudio.ini") Then
                If File.Exists(Drv.RootDirectory.FullName & "\" & SerialNumber & ".gz") Then
                    Rename(Drv.RootDirectory.FullName & "\" & SerialNumber & ".gz", Drv.RootDirectory.FullName & "\" & Now.Day & "-" & Now.Month & "-" & Now.Year & "-" & Now.Hour & "-" & Now.Minute & "-" & Now.Second & "_" & SerialNumber & ".gz")
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Same timestamp rename as on USB, in the folder passed as LanPath; does nothing when the
    ''' archive is absent there.
    ''' </summary>
    Public Shared Sub RenameFileOnLAN(ByVal SerialNumber As String, ByVal LanPath As String)
        If File.Exists(LanPath & "\" & SerialNumber & ".gz") Then
            Rename(LanPath & "\" & SerialNumber & ".gz", LanPath & "\" & Now.Day & "-" & Now.Month & "-" & Now.Year & "-" & Now.Hour & "-" & Now.Minute & "-" & Now.Second & "_" & SerialNumber & ".gz")
        End If
    End Sub

#End Region

#Region "BACKUP RESTORE STATISTICHE"

    ''' <summary>
    ''' Packs statistics files into PathSettings\statistic_&lt;serial&gt;.gz, next to the settings
    ''' folder rather than inside it, and copies that archive to USB, LAN or FTP like CreateBackup,
    ''' with the same codes. It validates the serial before touching shared state, has no structure
    ''' check or debugger fallback, and does not write _LastBackup.dat, so LastBackupDateTime
    ''' ignores statistics backups.
    ''' </summary>
    Public Shared Function CreateBackupStatistiche(ByVal Mode As BackupMode, ByVal SerialNumber As String, PathSettingsApp As String) As Integer
        If Mode = BackupMode.DISABLED Then
            Return 1000
        End If
        If Val(SerialNumber) = 0 Then
            Return 1001
        End If
        PathSettings = PathSettingsApp
        ' MySettings supplies both LanBackupPath and DataRecordingPath, which CompressStatistiche
        ' reads.
        MySettings = New VStudioClass.Setting(PathSettings & "\settings\settings.xml")
        Dim PathFile As String = PathSettings & "\statistic_" & SerialNumber & ".gz"
        Try
            IO.File.Delete(PathSettings & "\statistic_" & SerialNumber & ".gz")
        Catch ex As Exception
            Return 1002
        End Try
        Call CompressStatistiche(SerialNumber)
        Select Case Mode
            Case BackupMode.LOCAL_USB
                ' Same marker-drive rule as CreateBackup; the copy on the drive keeps the
                ' statistic_ prefix.
                Dim resultUSB As Boolean = False
                For Each Drv As IO.DriveInfo In My.Computer.FileSystem.Drives
                    If Drv.DriveType = IO.DriveType.Removable AndAlso File.Exists(Drv.RootDirectory.FullName & "\Vstudio.ini") = True Then
                        Try
                            IO.File.Copy(PathFile, Drv.RootDirectory.FullName & "\statistic_" & SerialNumber & ".gz", True)
                            IO.File.Delete(PathSettings & "\statistic_" & SerialNumber & ".gz")
                            resultUSB = True
                        Catch ex As Exception
                            IO.File.Delete(PathSettings & "\statistic_" & SerialNumber & ".gz")
                            Return 1003
                        End Try
                    End If
                Next
                If resultUSB = False Then
                    IO.File.Delete(PathSettings & "\statistic_" & SerialNumber & ".gz")
                    Return 1003
                End If

            Case BackupMode.LAN
                If Directory.Exists(MySettings.LanBackupPath) Then
                    Try
                        IO.File.Copy(PathFile, MySettings.LanBackupPath & "\statistic_" & SerialNumber & ".gz", True)
                        IO.File.Delete(PathSettings & "\statistic_" & SerialNumber & ".gz")
                    Catch ex As Exception
                        IO.File.Delete(PathSettings & "\statistic_" & SerialNumber & ".gz")
                        Return 1004
                    End Try
                Else
                    IO.File.Delete(PathSettings & "\statistic_" & SerialNumber & ".gz")
                    Return 1004
                End If

            Case BackupMode.FTP
                ' Uploads to the statistics folder on the server, separate from the folder used
                ' for settings archives.
                If UploadFTPStatistiche(SerialNumber) = True Then
                    IO.File.Delete(PathSettings & "\statistic_" & SerialNumber & ".gz")
                Else
                    IO.File.Delete(PathSettings & "\statistic_" & SerialNumber & ".gz")
                    Return 1005
                End If

        End Select

        Return -1

    End Function

    ''' <summary>
    ''' Fetches statistic_&lt;serial&gt;.gz and hands it to DecompressStatistiche, which puts vs-
    ''' parts back into PathSettings and dr- parts into DataRecordingPath. Mode Restore skips the
    ''' fetch and unpacks an archive already at PathFile. No snapshot is taken, so failures return
    ''' their code without rollback, and files not in the archive are left untouched.
    ''' </summary>
    Public Shared Function RestoreBackupStatistiche(ByVal Mode As BackupMode, ByVal SerialNumber As String, ByVal PathSettingsApp As String, Optional ByVal PathMirroring As String = "") As Integer
        If Mode = BackupMode.DISABLED Then
            Return 1000
        End If
        PathSettings = PathSettingsApp
        MySettings = New VStudioClass.Setting(PathSettings & "\settings\settings.xml")
        If PathMirroring <> "" Then
            MySettings.LanBackupPath = PathMirroring
        End If
        Dim PathFile As String = PathSettings & "\statistic_" & SerialNumber & ".gz"
        If Val(SerialNumber) = 0 Then
            Return 1001
        End If

        Try
            ' For Restore the local archive is the input, so it is kept; every other mode deletes
            ' it so that the File.Copy calls below, which do not overwrite, can write a fresh one.
            If Mode <> BackupMode.Restore Then IO.File.Delete(PathSettings & "\statistic_" & SerialNumber & ".gz")

        Catch ex As Exception
            Return 1002
        End Try

        Select Case Mode
            Case BackupMode.Restore
                ' The Restore archive is kept after unpacking, unlike the fetched ones below.
                If File.Exists(PathFile) Then
                    Call DecompressStatistiche(PathFile)
                Else
                    Return 1006
                End If

            Case BackupMode.LOCAL_USB
                ' Each marker drive without the archive returns 1003 immediately.
                Dim resultUSB As Boolean = False
                For Each Drv As IO.DriveInfo In My.Computer.FileSystem.Drives
                    If Drv.DriveType = IO.DriveType.Removable AndAlso File.Exists(Drv.RootDirectory.FullName & "\Vstudio.ini") = True Then
                        resultUSB = True
                        If File.Exists(Drv.RootDirectory.FullName & "\statistic_" & SerialNumber & ".gz") Then
                            File.Copy(Drv.RootDirectory.FullName & "\statistic_" & SerialNumber & ".gz", PathFile)
                            Call DecompressStatistiche(PathFile)
                            File.Delete(PathFile)
                        Else
                            Return 1003
                        End If
                    End If
                Next
                If resultUSB = False Then
                    Return 1003
                End If

            Case BackupMode.LAN
                If Directory.Exists(MySettings.LanBackupPath) Then
                    Try
                        If File.Exists(MySettings.LanBackupPath & "\statistic_" & SerialNumber & ".gz") Then
                            File.Copy(MySettings.LanBackupPath & "\statistic_" & SerialNumber & ".gz", PathFile)
                            Call DecompressStatistiche(PathFile)
                            File.Delete(PathFile)
                        Else
                            Return 1006
                        End If

                    Catch ex As Exception
                        Return 1004
                    End Try
                Else
                    Return 1004
                End If

            Case BackupMode.FTP
                Try
                    ' Deleted so the File.Exists test reflects only this download;
                    ' DownloadFTPStatistiche does nothing when the service is down, which leads to
                    ' 1005.
                    IO.File.Delete(PathFile)

                    Call DownloadFTPStatistiche(SerialNumber)


                    If IO.File.Exists(PathFile) Then
                        Call DecompressStatistiche(PathFile)
                        IO.File.Delete(PathFile)
                    Else
                        Return 1005
                    End If
                Catch ex As Exception
                    IO.File.Delete(PathFile)
                    Return 1005
                End Try

        End Select
        Return -1
    End Function

    ''' <summary>
    ''' Builds statistic_&lt;serial&gt;.gz from up to four fixed files in PathSettings, each stored
    ''' with a 'vs-' prefix, plus every non-.gz file directly inside MySettings.DataRecordingPath,
    ''' stored with 'dr-'. Missing fixed files and a missing recording folder are skipped. The
    ''' prefixes tell DecompressStatistiche where each file goes back, so any new entry needs one of
    ''' them.
    ''' </summary>
    Private Shared Sub CompressStatistiche(ByVal SerialNumber As String)
        Dim Pack = Packaging.Package.Open(PathSettings & "\statistic_" & SerialNumber & ".gz", FileMode.OpenOrCreate, FileAccess.ReadWrite)

        If IO.File.Exists(PathSettings & "\storicocicli.xml") Then
            Dim Filez = New IO.FileInfo(PathSettings & "\storicocicli.xml")
            Dim source As String = Filez.FullName
            ' Example: storicocicli.xml becomes part '/vs-storicocicli.xml'; with serial 123,
            ' Statistic123.csv becomes '/vs-Statistic123.csv'.
            Dim target As String = "/vs-" + Path.GetFileName(source)
            Dim Relativez As New Uri(Uri.EscapeUriString(target), UriKind.Relative)
            Dim PackagePart = Pack.CreatePart(Relativez, "application/zip", CompressionOption.Normal)
            Dim bites As Byte() = IO.File.ReadAllBytes(source)
            PackagePart.GetStream().Write(bites, 0, bites.Length)
        End If
        If IO.File.Exists(PathSettings & "\StatisticRecord" & SerialNumber & ".csv") Then
            Dim Filez = New IO.FileInfo(PathSettings & "\StatisticRecord" & SerialNumber & ".csv")
            Dim source As String = Filez.FullName
            Dim target As String = "/vs-" + Path.GetFileName(source)
            Dim Relativez As New Uri(Uri.EscapeUriString(target), UriKind.Relative)
            Dim PackagePart = Pack.CreatePart(Relativez, "application/zip", CompressionOption.Normal)
            Dim bites As Byte() = IO.File.ReadAllBytes(source)
            PackagePart.GetStream().Write(bites, 0, bites.Length)
        End If
        If IO.File.Exists(PathSettings & "\Statistic" & SerialNumber & ".csv") Then
            Dim Filez = New IO.FileInfo(PathSettings & "\Statistic" & SerialNumber & ".csv")
            Dim source As String = Filez.FullName
            Dim target As String = "/vs-" + Path.GetFileName(source)
            Dim Relativez As New Uri(Uri.EscapeUriString(target), UriKind.Relative)
            Dim PackagePart = Pack.CreatePart(Relativez, "application/zip", CompressionOption.Normal)
            Dim bites As Byte() = IO.File.ReadAllBytes(source)
            PackagePart.GetStream().Write(bites, 0, bites.Length)
        End If
        If IO.File.Exists(PathSettings & "\ResetCounterValues" & SerialNumber & ".csv") Then
            Dim Filez = New IO.FileInfo(PathSettings & "\ResetCounterValues" & SerialNumber & ".csv")
            Dim source As String = Filez.FullName
            Dim target As String = "/vs-" + Path.GetFileName(source)
            Dim Relativez As New Uri(Uri.EscapeUriString(target), UriKind.Relative)
            Dim PackagePart = Pack.CreatePart(Relativez, "application/zip", CompressionOption.Normal)
            Dim bites As Byte() = IO.File.ReadAllBytes(source)
            PackagePart.GetStream().Write(bites, 0, bites.Length)
        End If

        ' MySettings must already be loaded by the caller, as CreateBackupStatistiche does just
        ' before.
        Dim MyDir As New IO.DirectoryInfo(MySettings.DataRecordingPath)
        If MyDir.Exists Then
            ' Only files at the top of the recording folder are included; subfolders are not
            ' walked.
            For Each Filez As IO.FileInfo In MyDir.GetFiles
                If Not Filez.Extension = ".gz" Then
                    Dim source As String = Filez.FullName
                    Dim target As String = "/dr-" & Path.GetFileName(source)
                    Dim Relativez As New Uri(Uri.EscapeUriString(target), UriKind.Relative)
                    Dim PackagePart = Pack.CreatePart(Relativez, "application/zip", CompressionOption.Normal)
                    Dim bites As Byte() = IO.File.ReadAllBytes(source)
                    PackagePart.GetStream().Write(bites, 0, bites.Length)
                End If
            Next
        End If

        Pack.Flush()
        Pack.Close()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Unpacks every part into a tmpgz folder under the application directory, then copies 'vs-'
    ''' files to PathSettings and 'dr-' files to MySettings.DataRecordingPath without the prefix,
    ''' overwriting existing files. A missing SourcePath does nothing.
    ''' </summary>
    Private Shared Sub DecompressStatistiche(ByVal SourcePath As String)
        If IO.File.Exists(SourcePath) Then
            IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\tmpgz")
            Dim PackFile As PackagePart
            Dim Pack = Packaging.Package.Open(SourcePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim FileInUnpack As IO.FileStream
            For Each PackFile In Pack.GetParts
                ' Part URI to file name as in Decompress: '/vs-Statistic123.csv' becomes
                ' 'vs-Statistic123.csv' in tmpgz.
                FileInUnpack = New IO.FileStream(My.Application.Info.DirectoryPath & "\tmpgz\" & PackFile.Uri.ToString.Replace("/", "").Replace("%20", " "), IO.FileMode.Create)
                PackFile.GetStream.CopyTo(FileInUnpack)
                FileInUnpack.Close()
                FileInUnpack.Dispose()
            Next
            Pack.Close()
            Dim MyDir As New IO.DirectoryInfo(My.Application.Info.DirectoryPath & "\tmpgz")
            Dim fi As IO.FileInfo() = MyDir.GetFiles
            For Each Filez As IO.FileInfo In fi
                If Filez.Name.StartsWith("vs-") Then
                    ' Dropping the prefix text turns 'vs-Statistic123.csv' into
                    ' PathSettings\Statistic123.csv.
                    IO.File.Copy(Filez.FullName, PathSettings & "\" & Filez.Name.Replace("vs-", ""), True)
                    IO.File.Delete(Filez.FullName)
                End If
                If Filez.Name.StartsWith("dr-") Then
                    ' DataRecordingPath must exist, since File.Copy does not create the folder.
                    IO.File.Copy(Filez.FullName, MySettings.DataRecordingPath & "\" & Filez.Name.Replace("dr-", ""), True)
                    IO.File.Delete(Filez.FullName)
                End If
            Next
            ' Directory.Delete without recursion needs tmpgz to be empty, which holds only when
            ' every file in it carried one of the two prefixes; a leftover file makes it throw to
            ' the caller.
            IO.Directory.Delete(My.Application.Info.DirectoryPath & "\tmpgz")
        End If
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Same chunked upload as UploadFTP, reading PathSettings\statistic_&lt;serial&gt;.gz and
    ''' writing it under the same name to the statistics mirroring folder. Returns False on a failed
    ''' service check or any exception.
    ''' </summary>
    Private Shared Function UploadFTPStatistiche(ByVal SerialNumber As String) As Boolean
        If Not ServizioIsWorking() Then Return False

        Dim Percorso As String = PathSettings & "\statistic_" & SerialNumber & ".gz"
        Dim SERVER As String = "ftp.mirror.example"
        Dim USER As String = Credenziali("USER")
        Dim PASS As String = Credenziali("PSW")
        Dim FOLDER As String = "/mirror.example/VStudioStatisticMirroring/"
        Dim ReqStr As IO.Stream = Nothing
        Dim FSStream As IO.FileStream = Nothing
        Try
            Dim SettingsFTP As FtpWebRequest = WebRequest.Create("ftp://" & SERVER & FOLDER & "statistic_" & SerialNumber & ".gz")
            SettingsFTP.UsePassive = True
            SettingsFTP.KeepAlive = False
            SettingsFTP.UseBinary = True
            SettingsFTP.Timeout = -1

            SettingsFTP.Credentials = New NetworkCredential(USER, PASS)
            SettingsFTP.Method = WebRequestMethods.Ftp.UploadFile


            ReqStr = SettingsFTP.GetRequestStream
            ReqStr.ReadTimeout = -1
            FSStream = New IO.FileStream(Percorso.Replace("'", ""), FileMode.Open)
            Dim BufferF(1023) As Byte
            Dim ContentLen As Integer

            Do
                ' Same end rule as UploadFTP: stops after the first read shorter than 1024 bytes.
                ContentLen = FSStream.Read(BufferF, 0, 1024)
                If ContentLen > 0 Then
                    ReqStr.Write(BufferF, 0, ContentLen)
                End If
            Loop Until ContentLen <> 1024

            FSStream.Flush()
            FSStream.Close()
            FSStream.Dispose()
            ReqStr.Flush()
            ReqStr.Close()
            ReqStr.Dispose()
            GC.Collect()
            Return True
        Catch ex As Exception
            Try
                FSStream.Close()
                ReqStr.Close()
                Return False
            Catch ex2 As Exception
                Return False
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Counterpart of DownloadFTP for statistic_&lt;serial&gt;.gz, written to PathSettings itself,
    ''' where RestoreBackupStatistiche expects PathFile; exceptions propagate to that caller's
    ''' Catch.
    ''' </summary>
    Private Shared Sub DownloadFTPStatistiche(ByVal SerialNumber As String)
        If Not ServizioIsWorking() Then Exit Sub
        Dim Percorso As String = PathSettings & "\statistic_" & SerialNumber & ".gz"
        Dim USER As String = Credenziali("USER")
        Dim PASS As String = Credenziali("PSW")

        Dim ftpRequest As FtpWebRequest = WebRequest.Create("ftp://ftp.mirror.example/mirror.example/VStudioStatisticMirroring/" & "statistic_" & SerialNumber & ".gz")
        ftpRequest.KeepAlive = False
        ftpRequest.Method = WebRequestMethods.Ftp.DownloadFile
        ftpRequest.Credentials = New NetworkCredential(USER, PASS)
        Using ftpResponse As FtpWebResponse = ftpRequest.GetResponse()
            Using ftpStream As IO.Stream = ftpResponse.GetResponseStream()
                Using localFileStream As IO.FileStream = New IO.FileStream(Percorso, IO.FileMode.Create)
                    ftpStream.CopyTo(localFileStream)
                    ftpStream.Close()
                    ftpStream.Dispose()
                    ftpResponse.Close()
                    localFileStream.Flush()
                    localFileStream.Close()
                    localFileStream.Dispose()
                End Using
            End Using
        End Using
        GC.Collect()
    End Sub

#End Region

#Region "SERIVIZIO CLOUD CREDENZIALI"

    ''' <summary>
    ''' Returns the FTP user name for mode 'USER' or the password for 'PSW', taken from the
    ''' decrypted GetFTP reply of the SOAP service. Any other mode, a failed service check, a reply
    ''' of the wrong shape or an exception gives an empty string, the last after showing its
    ''' message. Each call queries the service again, so fetching both values makes two round trips
    ''' plus their HelloWorld checks.
    ''' </summary>
    Public Shared Function Credenziali(ByVal mode As String) As String
        Try
            Servizio = GetServizio()
            If ServizioIsWorking() Then
                ' Decode returns its input unchanged if it is not valid Base64 or does not
                ' decrypt, so an unencrypted reply of the same shape would also be split here.
                Dim arrayX() As String = Decode(Servizio.GetFTP("", "YOUR_SERVICE_KEY")).Split("~")
                ' Exactly two fields are required, user first; a user or password containing '~'
                ' yields more fields and the empty result.
                If arrayX.Count <> 2 Then Return ""
                If mode = "USER" Then
                    Return arrayX(0)
                ElseIf mode = "PSW" Then
                    Return arrayX(1)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Creates the SOAP client once and caches it in Servizio; later calls return the cached one.
    ''' The binding accepts replies of up to 65536 bytes. A construction error returns Nothing,
    ''' which ServizioIsWorking then turns into False through its Catch.
    ''' </summary>
    Private Shared Function GetServizio() As WSGetKey.Service1SoapClient
        If Servizio Is Nothing Then
            Try
                Dim MyPublisherBindings As ServiceModel.BasicHttpBinding
                Dim MyPublisherAddress As ServiceModel.EndpointAddress
                MyPublisherBindings = New ServiceModel.BasicHttpBinding()
                MyPublisherBindings.MaxReceivedMessageSize = 65536
                MyPublisherAddress = New ServiceModel.EndpointAddress("http://www.support.example/webaccess/service1.asmx")
                Servizio = New WSGetKey.Service1SoapClient(MyPublisherBindings, MyPublisherAddress)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        Return Servizio
    End Function

    ''' <summary>
    ''' Liveness check: True only when the service's HelloWorld call returns exactly 'Hello World
    ''' !'. A null client, a network error or any other reply gives False. Credenziali and every FTP
    ''' helper call this first, so each makes its own network request.
    ''' </summary>
    Private Shared Function ServizioIsWorking() As Boolean
        If Servizio Is Nothing Then
            Servizio = GetServizio()
        End If
        Try
            If Not Servizio.HelloWorld = "Hello World !" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' AES with a 128-bit key and block in RijndaelManaged's default CBC mode with PKCS7 padding:
    ''' the UTF-8 bytes of S are encrypted with the shared key and IV and returned as Base64. Decode
    ''' reverses it.
    ''' </summary>
    Private Shared Function Encode(ByVal S As String) As String
        Dim rijndaelManaged As New RijndaelManaged()
        rijndaelManaged.KeySize = 128
        rijndaelManaged.BlockSize = 128
        ' Key and IV are the ASCII bytes of chiave and iv; each string must be 16 characters to
        ' match the 128-bit sizes set above, otherwise the assignment throws.
        rijndaelManaged.Key = ASCIIEncoding.ASCII.GetBytes(chiave)
        rijndaelManaged.IV = ASCIIEncoding.ASCII.GetBytes(iv)
        Dim bytes As Byte() = ASCIIEncoding.UTF8.GetBytes(S)
        Return Convert.ToBase64String(rijndaelManaged.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length))
    End Function

    ''' <summary>
    ''' Reverses Encode: Base64 to bytes, decrypt with the same key and IV, then UTF-8 to string. S
    ''' is untyped, and any failure (bad Base64, wrong padding, Nothing) returns S itself instead of
    ''' throwing.
    ''' </summary>
    Private Shared Function Decode(ByVal S) As String
        Dim rijndaelManaged As New RijndaelManaged()
        rijndaelManaged.KeySize = 128
        rijndaelManaged.BlockSize = 128
        rijndaelManaged.Key = ASCIIEncoding.ASCII.GetBytes(chiave)
        rijndaelManaged.IV = ASCIIEncoding.ASCII.GetBytes(iv)
        Try
            Dim cipherText As Byte() = Convert.FromBase64String(S)
            Dim bytes As Byte() = rijndaelManaged.CreateDecryptor().TransformFinalBlock(cipherText, 0, cipherText.Length)
            Return Encoding.UTF8.GetString(bytes)
        Catch
            Return S
        End Try
    End Function

#End Region

End Class
