' Keeps compressed backups of the application's XML settings files in a settings\autobackup folder
' and restores any file that no longer loads. Each backup is stored as a .gz file.
' CheckFilesStructure and AutoBackupFile both first expand every .gz into a matching .bkb copy,
' then try to load each settings file; when a load throws, the .bkb copy is copied back over it,
' loaded again and logged through LogFile. AutoBackupFile then also copies every file that loaded
' fine over its .bkb copy and compresses every .bkb back into a .gz. The folder is left holding
' only .gz files.
Imports System.IO
Imports System.Xml
Imports System.IO.Compression


Namespace VStudioClass
''' <summary>
''' Shared helpers only; the class holds no state, so the folder contents are the only thing the two
''' public functions share.
''' </summary>
Public Class BackupFiles


    ''' <summary>
    ''' Compresses a whole .bkb file into a .gz file beside it, reading the source into memory in
    ''' one piece first.
    ''' </summary>
    Private Shared Sub CompressFile(ByVal path As String)
        Dim obFileStr As FileStream
        Dim cmpFileStr As FileStream

        obFileStr = File.OpenRead(path)
        ' ToLower is applied to the whole path, so the .gz name is always lower case, e.g.
        ' "CropMark.bkb" becomes "cropmark.gz".
        cmpFileStr = File.Create(path.ToLower.Replace(".bkb", ".gz"))


        ' VB sizes arrays by upper bound, so a 100-byte file gets a 101-byte buffer; Read fills
        ' 100 bytes and the write below sends exactly those 100.
        Dim bRead(obFileStr.Length) As Byte
        obFileStr.Read(bRead, 0, bRead.Length)

        Using wStream As New GZipStream(cmpFileStr, CompressionMode.Compress)
            wStream.Write(bRead, 0, bRead.Length - 1)
            'don't forget the -1 'cause in the method read a lot of 0 may be
            'accumulate



        End Using

        ' Disposing the GZipStream already closed cmpFileStr because leaveOpen was not set; these
        ' calls close and release the source handle so the .bkb can be deleted afterwards.
        obFileStr.Close()
        cmpFileStr.Close()

        obFileStr.Dispose()
        cmpFileStr.Dispose()
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Expands a .gz backup into a .bkb file of the same lower-cased name, copying in chunks. Any
    ''' failure is swallowed, leaving a partial or empty .bkb.
    ''' </summary>
    Private Shared Sub UncompressFile(ByVal path As String)
        Dim obFileStr As FileStream
        Dim cmpFileStr As FileStream
        Try

            obFileStr = File.OpenRead(path)
            ' File.Create overwrites an existing .bkb of the same name.
            cmpFileStr = File.Create(path.ToLower.Replace(".gz", ".bkb"))

            ' The 0 To 4096 bounds give a 4097-byte buffer.
            Dim bRead(0 To 4096) As Byte
            ' Seeded with a positive value only so the While loop runs its first read.
            Dim readcount As Integer = 4097


            ' With leaveOpen False, disposing the decompressor also closes obFileStr.
            Using wStream As New GZipStream(obFileStr, CompressionMode.Decompress, False)

                ' Reading continues while the previous read returned any bytes. Zero at end of
                ' stream, or an exception (which sets readcount to 0), ends the loop and keeps
                ' whatever was already written.
                While (readcount > 0)
                    Try
                        readcount = wStream.Read(bRead, 0, bRead.Length)

                        If readcount > 0 Then
                            cmpFileStr.Write(bRead, 0, readcount)
                        End If
                    Catch ex As Exception
                        readcount = 0
                    End Try

                End While
            End Using


            obFileStr.Close()
            cmpFileStr.Close()
        Catch exp As Exception

            ' The Nothing checks cover a failure before one or both streams were opened.
            If obFileStr IsNot Nothing Then obFileStr.Close()
            If cmpFileStr IsNot Nothing Then cmpFileStr.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Validates every settings file at start-up and restores broken ones from the extracted
    ''' backups. Returns False as soon as a file and its backup both fail to load; otherwise returns
    ''' True.
    ''' </summary>
    Shared Function CheckFilesStructure(ByVal Path As String) As Boolean
        ' With no backup folder there is nothing to restore from, so a full backup pass runs
        ' instead and its result is returned.
        If Not Directory.Exists(Path + "\settings\autobackup") Then
            Return AutoBackupFile(Path)
        End If
        Dim Files As String()
        ' The listing is taken once and reused by both loops below.
        Files = Directory.GetFiles(Path + "\settings\autobackup\")
        Try
            For Each file As String In Files

                Dim fileitem As New FileInfo(file)
                ' EndsWith("bkb") is case-sensitive and has no dot. Any .bkb left over is removed
                ' first, so a restore can only come from a .bkb freshly expanded from a .gz.
                If fileitem.FullName.EndsWith("bkb") Then
                    Try
                        fileitem.Delete()
                    Catch exDel As Exception
                    End Try
                End If
            Next
            ' Only the .gz entries of the same snapshot are expanded. A failure on one file is
            ' swallowed, so that file simply has no .bkb to restore from.
            For Each file As String In Files

                Dim fileitem As New FileInfo(file)
                If fileitem.FullName.EndsWith(".gz") Then
                    Try
                        UncompressFile(fileitem.FullName)
                    Catch exUnc As Exception
                    End Try
                End If
            Next
        Catch ex As Exception

        End Try


        ''Check settings.xml
        Try
            ' Each check builds the object from its file and treats any exception as corruption.
            ' The object is discarded, so only whether the load throws matters.
            Dim settings As Setting = New Setting(Path + "\settings\settings.xml")
        Catch ex As Exception
            Try
                ' When no backup exists, nothing is restored or reported and checking moves on
                ' with the broken file left in place.
                If File.Exists(Path + "\settings\autobackup\settings.bkb") Then
                    File.Copy(Path + "\settings\autobackup\settings.bkb", Path + "\settings\settings.xml", True)
                    Dim settings As Setting = New Setting(Path + "\settings\settings.xml")
                    LogFile("SETTINGS.XML", Path)
                End If

            Catch ex2 As Exception
                ' Reached when the copy or the reload of the backup throws. Returning here skips
                ' the remaining files and the .bkb cleanup at the end.
                MsgBox("Settings.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try

        'Check EBsettings.xml
        Try
            Dim ebsettings As EBSettings = New EBSettings(Path + "\settings\ebsettings.xml")
        Catch ex As Exception

            Try
                If File.Exists(Path + "\settings\autobackup\ebsettings.bkb") Then
                    File.Copy(Path + "\settings\autobackup\ebsettings.bkb", Path + "\settings\ebsettings.xml", True)
                    Dim ebsettings As EBSettings = New EBSettings(Path + "\settings\ebsettings.xml")
                    LogFile("EBSETTINGS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("EBsettings.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try

        'check icsettings
        Try
            Dim icsettings As ICSettings = New ICSettings(Path + "\settings\icsettings.xml")
        Catch ex As Exception

            Try
                If File.Exists(Path + "\settings\autobackup\icsettings.bkb") Then
                    File.Copy(Path + "\settings\autobackup\icsettings.bkb", Path + "\settings\icsettings.xml", True)
                    Dim icsettings As ICSettings = New ICSettings(Path + "\settings\icsettings.xml")
                    LogFile("ICSETTINGS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("ICsettings.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try

        'check CropMark.xml
        Try
            Dim CropMark As CropMarkSettings = New CropMarkSettings(Path + "\settings\CropMark.xml")
        Catch ex As Exception

            Try
                If File.Exists(Path + "\settings\autobackup\CropMark.bkb") Then
                    File.Copy(Path + "\settings\autobackup\CropMark.bkb", Path + "\settings\CropMark.xml", True)
                    Dim CropMark As CropMarkSettings = New CropMarkSettings(Path + "\settings\CropMark.xml")
                    LogFile("CROPMARGSETTINGS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("CropMarkSettings.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try

        'check toolstxt
        Try
            Dim List As List(Of Tools) = New List(Of Tools)
            ' Only whether the load throws counts; the list declared above is not filled.
            Tools.LoadToolsFromFile(Path & "\settings\tools.xml", False)
        Catch ex As Exception

            Try
                If File.Exists(Path + "\settings\autobackup\tools.bkb") Then
                    File.Copy(Path + "\settings\autobackup\tools.bkb", Path + "\settings\tools.xml", True)
                    Dim List As List(Of Tools) = New List(Of Tools)
                    Tools.LoadToolsFromFile(Path & "\settings\tools.xml", False)
                    LogFile("TOOLS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("Tools.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try

        ''check machinemodels
        Try
            Dim mod1 As List(Of MachineModel) = New List(Of MachineModel)
            ' The same throw-or-not test, applied to the machine model file.
            MachineModel.Check(Path & "\settings\MachineModels.xml", True)
        Catch ex As Exception

            Try
                If File.Exists(Path + "\settings\autobackup\MachineModels.bkb") Then
                    File.Copy(Path + "\settings\autobackup\MachineModels.bkb", Path + "\settings\MachineModels.xml", True)
                    Dim mod1 As List(Of MachineModel) = New List(Of MachineModel)
                    MachineModel.Check(Path & "\settings\MachineModels.xml", True)
                    LogFile("MACHINEMODELS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("MachineModels.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try

        ''check blades
        Try
            Dim bld As List(Of Blades) = New List(Of Blades)
            Blades.LoadBladesFromFile(Path & "\settings\Blades.xml", "")
        Catch ex As Exception

            Try

                If File.Exists(Path + "\settings\autobackup\Blades.bkb") Then
                    File.Copy(Path + "\settings\autobackup\Blades.bkb", Path + "\settings\Blades.xml", True)
                    Dim bld As List(Of Blades) = New List(Of Blades)
                    Blades.LoadBladesFromFile(Path & "\settings\Blades.xml", "")
                    LogFile("BLADES.XML", Path)
                End If

            Catch ex2 As Exception
                MsgBox("Blades.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try


        ''check mats
        Try
            Dim mats As List(Of Mat) = New List(Of Mat)
            ' ToList forces the lazy query to run inside the Try. A Mats element without a MatCode
            ' child makes Element return Nothing and .Value throw, so that counts as corruption; a
            ' file with no Mats elements passes.
            mats = (From matss In XDocument.Load(Path + "\settings\mats.xml").Descendants("Mats")
                    Select New Mat() With {.MatCode = matss.Element("MatCode").Value}).ToList
        Catch ex As Exception

            Try
                If File.Exists(Path + "\settings\autobackup\Mats.bkb") Then
                    File.Copy(Path + "\settings\autobackup\Mats.bkb", Path + "\settings\Mats.xml", True)
                    Dim mats As List(Of Mat) = New List(Of Mat)
                    mats = (From matss In XDocument.Load(Path + "\settings\mats.xml").Descendants("Mats")
                            Select New Mat() With {.MatCode = matss.Element("MatCode").Value}).ToList
                    LogFile("MATS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("Mats.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try

        ''check cuttingparameter
        Try
            Dim cutparamList As List(Of CuttingParameter) = New List(Of CuttingParameter)
            ' The same forced evaluation; a CuttingParameter element without a Key child makes
            ' this check fail.
            cutparamList = (From tdet In XDocument.Load(Path + "\settings\cuttingparameter.xml").Descendants("CuttingParameter")
                            Select New CuttingParameter() With {.Key = tdet.Element("Key").Value}).ToList
        Catch ex As Exception

            Try
                If File.Exists(Path + "\settings\autobackup\cuttingparameter.bkb") Then
                    File.Copy(Path + "\settings\autobackup\cuttingparameter.bkb", Path + "\settings\cuttingparameter.xml", True)

                    Dim cutparamList As List(Of CuttingParameter) = New List(Of CuttingParameter)
                    cutparamList = (From tdet In XDocument.Load(Path + "\settings\cuttingparameter.xml").Descendants("CuttingParameter")
                                    Select New CuttingParameter() With {.Key = tdet.Element("Key").Value}).ToList
                    LogFile("CUTTINPARAMETER.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("CuttingParameter.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try

        'delete unzipped files
        Files = Directory.GetFiles(Path + "\settings\autobackup\")
        For Each file As String In Files

            Dim fileitem As New FileInfo(file)
            If fileitem.FullName.EndsWith("bkb") Then
                ' Unlike the first pass, this delete has no Try, so a file that cannot be deleted
                ' raises an exception to the caller.
                fileitem.Delete()
            End If
        Next
        ' Also reached when a broken file had no backup to restore.
        Return True
    End Function

    ''' <summary>
    ''' Refreshes the backups. Every settings file that loads is copied over its .bkb, one that
    ''' fails is restored from the .bkb expanded from the previous .gz, and then all .bkb files are
    ''' compressed and removed. Returns False under the same condition as CheckFilesStructure.
    ''' </summary>
    Shared Function AutoBackupFile(ByVal Path As String) As Boolean
        If Not Directory.Exists(Path + "\settings\autobackup") Then
            ' Creating the folder first lets the listing below run on a first run, when it returns
            ' nothing.
            Directory.CreateDirectory(Path + "\settings\autobackup")
        End If

        Dim Files As String()
        Files = Directory.GetFiles(Path + "\settings\autobackup\")
        Try
            ' The same stale .bkb removal as in CheckFilesStructure, so each restore uses the last
            ' compressed backup.
            For Each file As String In Files

                Dim fileitem As New FileInfo(file)
                If fileitem.FullName.EndsWith("bkb") Then
                    Try
                        fileitem.Delete()
                    Catch exDel As Exception
                    End Try
                End If
            Next
            For Each file As String In Files

                Dim fileitem As New FileInfo(file)
                If fileitem.FullName.EndsWith(".gz") Then
                    ' There is no per-file Try here, but UncompressFile catches its own errors, so
                    ' one bad .gz does not stop the others.
                    UncompressFile(fileitem.FullName)
                End If
            Next
        Catch ex As Exception

        End Try

        Try
            ' Example: settings.xml loads, so the copy below replaces the settings.bkb just
            ' expanded from settings.gz. That file is later recompressed into a new settings.gz.
            Dim settings As Setting = New Setting(Path + "\settings\settings.xml")
            If Not Directory.Exists(Path + "\settings\autobackup") Then
                Directory.CreateDirectory(Path + "\settings\autobackup")
            End If
            File.Copy(Path + "\settings\settings.xml", Path + "\settings\autobackup\settings.bkb", True)

        Catch ex As Exception
            Try
                If File.Exists(Path + "\settings\autobackup\settings.bkb") Then
                    ' The load failed, so the previous good copy is copied back over the live
                    ' file. That .bkb is then recompressed unchanged at the end.
                    File.Copy(Path + "\settings\autobackup\settings.bkb", Path + "\settings\settings.xml", True)
                    Dim settings As Setting = New Setting(Path + "\settings\settings.xml")
                    LogFile("SETTINGS.XML", Path)
                End If

            Catch ex2 As Exception
                MsgBox("Settings.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try

        'L'autobackup estende la copia a tutttii file  quindi aggiungiamo anche
        'ebsettings
        Try
            ' The same load-then-copy pattern repeats for each remaining file; only the file name
            ' and the loader differ.
            Dim ebsettings As EBSettings = New EBSettings(Path + "\settings\ebsettings.xml")
            If Not Directory.Exists(Path + "\settings\autobackup") Then
                Directory.CreateDirectory(Path + "\settings\autobackup")
            End If
            File.Copy(Path + "\settings\ebsettings.xml", Path + "\settings\autobackup\ebsettings.bkb", True)

        Catch ex As Exception

            Try
                If File.Exists(Path + "\settings\autobackup\ebsettings.bkb") Then
                    File.Copy(Path + "\settings\autobackup\ebsettings.bkb", Path + "\settings\ebsettings.xml", True)
                    Dim e As EBSettings = New EBSettings(Path + "\settings\ebsettings.xml")
                    LogFile("EBSETTINGS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("EBsettings.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try

        End Try

        ''autobackup icsetiings
        Try
            Dim icsettings As ICSettings = New ICSettings(Path + "\settings\icsettings.xml")
            If Not Directory.Exists(Path + "\settings\autobackup") Then
                Directory.CreateDirectory(Path + "\settings\autobackup")
            End If
            File.Copy(Path + "\settings\icsettings.xml", Path + "\settings\autobackup\icsettings.bkb", True)

        Catch ex As Exception
            Try
                If File.Exists(Path + "\settings\autobackup\icsettings.bkb") Then
                    File.Copy(Path + "\settings\autobackup\icsettings.bkb", Path + "\settings\icsettings.xml", True)
                    Dim e As ICSettings = New ICSettings(Path + "\settings\icsettings.xml")
                    LogFile("ICSETTINGS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("ICsettings.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try

        End Try

        ''autobackup cropmark
        Try
            Dim cropmark As CropMarkSettings = New CropMarkSettings(Path + "\settings\CropMark.xml")
            If Not Directory.Exists(Path + "\settings\autobackup") Then
                Directory.CreateDirectory(Path + "\settings\autobackup")
            End If
            File.Copy(Path + "\settings\CropMark.xml", Path + "\settings\autobackup\CropMark.bkb", True)

        Catch ex As Exception
            Try
                If File.Exists(Path + "\settings\autobackup\CropMark.bkb") Then
                    File.Copy(Path + "\settings\autobackup\CropMark.bkb", Path + "\settings\CropMark.xml", True)
                    Dim e As CropMarkSettings = New CropMarkSettings(Path + "\settings\CropMark.xml")
                    LogFile("CROPMARGSETTINGS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("CropMarkSettings.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try

        End Try


        Try
            Dim List As List(Of Tools) = New List(Of Tools)
            Tools.LoadToolsFromFile(Path & "\settings\tools.xml", False)
            If Not Directory.Exists(Path + "\settings\autobackup") Then
                Directory.CreateDirectory(Path + "\settings\autobackup")
            End If
            File.Copy(Path + "\settings\tools.xml", Path + "\settings\autobackup\tools.bkb", True)

        Catch ex As Exception
            Try
                If File.Exists(Path + "\settings\autobackup\tools.bkb") Then
                    File.Copy(Path + "\settings\autobackup\tools.bkb", Path + "\settings\tools.xml", True)
                    Dim List As List(Of Tools) = New List(Of Tools)
                    Tools.LoadToolsFromFile(Path & "\settings\tools.xml", False)
                    LogFile("TOOLS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("Tools.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try

        End Try


        Try
            Dim modList As List(Of MachineModel) = New List(Of MachineModel)
            ' Validation here uses GetMachineList, while CheckFilesStructure uses Check on the
            ' same file.
            MachineModel.GetMachineList(Path & "\settings\MachineModels.xml")
            If Not Directory.Exists(Path + "\settings\autobackup") Then
                Directory.CreateDirectory(Path + "\settings\autobackup")
            End If
            File.Copy(Path + "\settings\MachineModels.xml", Path + "\settings\autobackup\MachineModels.bkb", True)

        Catch ex As Exception

            Try
                If File.Exists(Path + "\settings\autobackup\MachineModels.bkb") Then
                    File.Copy(Path + "\settings\autobackup\MachineModels.bkb", Path + "\settings\MachineModels.xml", True)
                    Dim modList As List(Of MachineModel) = New List(Of MachineModel)
                    MachineModel.GetMachineList(Path & "\settings\MachineModels.xml")
                    LogFile("MACHINEMODELS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("MachineModels.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try

        End Try


        Try
            Dim bldList As List(Of Blades) = New List(Of Blades)
            Blades.LoadBladesFromFile(Path & "\settings\Blades.xml", "")
            If Not Directory.Exists(Path + "\settings\autobackup") Then
                Directory.CreateDirectory(Path + "\settings\autobackup")
            End If
            File.Copy(Path + "\settings\Blades.xml", Path + "\settings\autobackup\Blades.bkb", True)

        Catch ex As Exception
            Try
                If File.Exists(Path + "\settings\autobackup\Blades.bkb") Then
                    File.Copy(Path + "\settings\autobackup\Blades.bkb", Path + "\settings\Blades.xml", True)
                    Dim bldList As List(Of Blades) = New List(Of Blades)
                    Blades.LoadBladesFromFile(Path & "\settings\Blades.xml", "")
                    LogFile("BLADES.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("Blades.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try
        End Try


        Try
            Dim mats As List(Of Mat) = New List(Of Mat)
            ' ToList again forces the query, so a missing MatCode element sends control to the
            ' restore branch.
            mats = (From matss In XDocument.Load(Path + "\settings\mats.xml").Descendants("Mats")
                  Select New Mat() With {.MatCode = matss.Element("MatCode").Value}).ToList
            If Not Directory.Exists(Path + "\settings\autobackup") Then
                Directory.CreateDirectory(Path + "\settings\autobackup")
            End If
            File.Copy(Path + "\settings\Mats.xml", Path + "\settings\autobackup\Mats.bkb", True)

        Catch ex As Exception
            Try
                If File.Exists(Path + "\settings\autobackup\Mats.bkb") Then
                    File.Copy(Path + "\settings\autobackup\Mats.bkb", Path + "\settings\Mats.xml", True)
                    Dim mats As List(Of Mat) = New List(Of Mat)
                    mats = (From matss In XDocument.Load(Path + "\settings\mats.xml").Descendants("Mats")
                          Select New Mat() With {.MatCode = matss.Element("MatCode").Value}).ToList
                    LogFile("MATS.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("Mats.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try

        End Try

        ''check cuttingparameter
        Try
            Dim cutparamList As List(Of CuttingParameter) = New List(Of CuttingParameter)
            cutparamList = (From tdet In XDocument.Load(Path + "\settings\cuttingparameter.xml").Descendants("CuttingParameter")
                            Select New CuttingParameter() With {.Key = tdet.Element("Key").Value}).ToList
            If Not Directory.Exists(Path + "\settings\autobackup") Then
                Directory.CreateDirectory(Path + "\settings\autobackup")
            End If
            File.Copy(Path + "\settings\cuttingparameter.xml", Path + "\settings\autobackup\cuttingparameter.bkb", True)
        Catch ex As Exception

            Try
                If File.Exists(Path + "\settings\autobackup\cuttingparameter.bkb") Then
                    File.Copy(Path + "\settings\autobackup\cuttingparameter.bkb", Path + "\settings\cuttingparameter.xml", True)

                    Dim cutparamList As List(Of CuttingParameter) = New List(Of CuttingParameter)
                    cutparamList = (From tdet In XDocument.Load(Path + "\settings\cuttingparameter.xml").Descendants("CuttingParameter")
                                    Select New CuttingParameter() With {.Key = tdet.Element("Key").Value}).ToList
                    LogFile("CUTTINPARAMETER.XML", Path)
                End If
            Catch ex2 As Exception
                MsgBox("CuttingParameter.xml : FILE AND BACKUP CORRUPTED", MsgBoxStyle.Critical)
                Return False
            End Try

        End Try

        ' A fresh listing is taken; it holds the .gz files of the previous run and the .bkb files
        ' written above. The same snapshot feeds all three loops below.
        Files = Directory.GetFiles(Path + "\settings\autobackup\")
        For Each file As String In Files

            Dim fileitem As New FileInfo(file)
            ' Old archives are deleted before compressing, so each new .gz is built only from the
            ' current .bkb.
            If fileitem.FullName.ToLower.EndsWith("gz") Then
                fileitem.Delete()
            End If
        Next
        ' Each .bkb becomes a lower-cased .gz, e.g. tools.bkb becomes tools.gz. An exception here
        ' is not caught and reaches the caller.
        For Each file As String In Files

            Dim fileitem As New FileInfo(file)
            If fileitem.FullName.EndsWith("bkb") Then


                CompressFile(fileitem.FullName)

            End If
        Next

        ' Removing the .bkb copies leaves only .gz files, which the next start-up check expands
        ' again.
        For Each file As String In Files

            Dim fileitem As New FileInfo(file)
            If fileitem.FullName.EndsWith("bkb") Then
                fileitem.Delete()
            End If
        Next

        ' True means every file either loaded, was restored, or had no backup to try.
        Return True

    End Function

    ''' <summary>
    ''' Records one line for each restored file.
    ''' </summary>
    Private Shared Sub LogFile(ByVal RestoredFile As String, ByVal path As String)
        ' AppendAllText creates the log in the given folder if it is missing. Now is written in
        ' the current culture's date format, e.g. "<date time> - RESTORED TOOLS.XML".
        File.AppendAllText(path & "\AutoBakup.log", Now & " - RESTORED " & RestoredFile & vbCrLf)
    End Sub

End Class
End Namespace
