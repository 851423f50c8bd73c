' Maintains a materials database kept as XML under a settings folder. mats.xml holds one Mats
' element per material, cuttingparameter.xml holds CuttingParameter entries tied to a material by
' MatCode, and MatDBCorrections.xml holds correction rows keyed the same way. At load the window
' resolves that folder, upgrades older cutting parameters with missing fields and binds the
' materials to a grid. The grid selection is mirrored into MatSel, which every edit, copy and
' delete action reads. Each change is written straight to disk and followed by LoadMat, so the
' grid always shows the file rather than in-memory edits.
Imports System.Windows
Imports System.Windows.Input
Imports VStudioClass

Class MainWindow
    ''' <summary>
    ''' The list currently bound as the grid's ItemsSource. LoadMat replaces it with a fresh read of
    ''' mats.xml, and Filter replaces it with a narrowed copy.
    ''' </summary>
    Dim ListaMats As New List(Of Mat)
    ''' <summary>
    ''' Follows the grid selection through the SelectionChanged handler. It is Nothing when no row
    ''' is selected and after a delete attempt, and the edit and copy paths hand it to frmEditMat or
    ''' copy its fields.
    ''' </summary>
    Dim MatSel As New Mat

#Region "Events"

    ''' <summary>
    ''' Each time the window is activated it is put back in the Normal state, so a minimized or
    ''' maximized window returns to its normal size.
    ''' </summary>
    Private Sub frmMatDB_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.WindowState = Windows.WindowState.Normal
    End Sub

#End Region

#Region "Form Processing"
    Private Sub frmMatDB_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' If the file-structure check fails, End stops the process at once and the marker step
        ' below is skipped.
        If BackupFiles.CheckFilesStructure(pathSettings) = False Then End


        ' MirrorNeeded is set by insert, copy and delete in this session; when set, the text 1 is
        ' written to _parmodified.dat in the settings root as a marker that the database changed.
        If MirrorNeeded Then
            System.IO.File.WriteAllText(pathSettings & "\_parmodified.dat", 1)
        End If

    End Sub

    ''' <summary>
    ''' Order matters here: pathSettings must be resolved before VSettings and the file check use
    ''' it, the single-instance test runs before any file is modified, and the cuttingparameter.xml
    ''' upgrade finishes before anything such as duplicateDetails reads the fields it adds.
    ''' </summary>
    Private Sub frmMatDB_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Lets pending layout and rendering run before the slower startup work below.
        DoEvents(Me.Dispatcher)

        ' With a debugger attached the data lives three folders above the executable. For an
        ' executable in <root>\src\bin\Debug the three GetParent calls give bin, then src, then
        ' <root>, so pathSettings becomes <root>\VirtualApplicationPath. Otherwise the
        ' executable's own folder is used.
        If System.Diagnostics.Debugger.IsAttached = True Then
            Dim dirInfo As System.IO.DirectoryInfo = System.IO.Directory.GetParent(My.Application.Info.DirectoryPath)
            dirInfo = System.IO.Directory.GetParent(dirInfo.FullName)
            dirInfo = System.IO.Directory.GetParent(dirInfo.FullName)

            pathSettings = dirInfo.FullName
            pathSettings += "\VirtualApplicationPath"

            'NOTE: quando va in debug setto il percorso dei file direttamente nella cartella sopra alla cartella dei sorgenti

        Else
            pathSettings = My.Application.Info.DirectoryPath
        End If

        ' VSettings is created only when it is still Nothing; an existing Setting is reused, not
        ' reloaded.
        If VSettings Is Nothing Then
            VSettings = New Setting(pathSettings & "\settings\settings.xml")
        End If

        ' A failed check ends the process here, before the grid is filled or any file is written.
        If BackupFiles.CheckFilesStructure(pathSettings) = False Then End

        'Verifica instanze in esecuzione
        Dim currentProcess As Process = Process.GetCurrentProcess()
        ' When another process with the same name is running, its window is brought forward with
        ' AppActivate and this process ends with End, so the instance already running is the one
        ' that stays.
        If Process.GetProcessesByName(currentProcess.ProcessName).Length > 1 Then
            For Each p As Process In Process.GetProcessesByName(currentProcess.ProcessName)
                If p.Id <> currentProcess.Id Then
                    ' and then to activate the window, use
                    AppActivate(p.Id)
                    End
                End If
            Next
        End If
        'NOTE: verifica se ci sono istanze multiple del programma

        GeneraFileLingua(Me, Me.Title)
        ImpostaLingua(Me, Me.Title)
        ' The favourites-view flag is read as text from _matdbview.ini in the executable folder
        ' and converted implicitly to Boolean, so the file must hold True or False as
        ' cmdPref_Click writes it. A missing or unreadable file is ignored and the flag keeps its
        ' current value.
        Try
            ViewPreferites = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\_matdbview.ini")
        Catch ex As Exception

        End Try
        ' The star image mirrors the flag: filled when the favourites view is on, empty otherwise.
        ' cmdPref_Click switches between the same two images.
        If ViewPreferites = True Then
            Me.imgViewPref.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/starfilled.png", UriKind.Relative))
        Else
            Me.imgViewPref.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/starempty.png", UriKind.Relative))
        End If

        ' The grid is filled before the theme is applied; CaricaTema swaps the application's
        ' merged resource dictionaries.
        LoadMat()
        CaricaTema()

        ' SharingMode chooses which web button shows: 0 hides both, 1 shows only Share, and any
        ' other value shows only Download. Only in that last case is the server asked whether an
        ' update exists; the download icon is coloured when one does and grey when it doesn't.
        If VSettings.SharingMode = 0 Then
            Me.cmdShare.Visibility = Windows.Visibility.Collapsed
            Me.cmdDownLoad.Visibility = Windows.Visibility.Collapsed
        ElseIf VSettings.SharingMode = 1 Then
            Me.cmdShare.Visibility = Windows.Visibility.Visible
            Me.cmdDownLoad.Visibility = Windows.Visibility.Collapsed
        Else
            Me.cmdShare.Visibility = Windows.Visibility.Collapsed
            Me.cmdDownLoad.Visibility = Windows.Visibility.Visible

            If VStudioClassFW4.MDB_WebApi.CheckAvailableMatsUpdate(VSettings.SharingCode) Then
                Me.imgDownload.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/syncro.ico", UriKind.Relative))
            Else
                Me.imgDownload.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/syncrogray.ico", UriKind.Relative))
            End If

        End If


        'Aggiunta i valori mancanti a CuttingParameter.xml
        Dim docSettings As XDocument = XDocument.Load(pathSettings & "\settings\cuttingparameter.xml")
        ' Upgrades every CuttingParameter entry by adding each listed child element it lacks, with
        ' a default of 0, False, or "-----" for BitCode. An entry written before VCutOffset
        ' existed, for example, gains <VCutOffset>0</VCutOffset>. duplicateDetails reads these
        ' elements through .Value, which throws NullReferenceException on a missing element, so
        ' this pass must complete first.
        For Each BitLoc As XElement In docSettings.Descendants("CuttingParameter")
            ' found is shared by all the checks. Each block resets it to False when the element
            ' was present, and it is still False when the element was just added, so every check
            ' starts from False.
            Dim found As Boolean = False
            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "StartAdjustmentReverse" Then found = True
            Next
            If found = False Then
                ' SetElementValue appends a new child at the end of the entry when none with that
                ' name exists.
                BitLoc.SetElementValue("StartAdjustmentReverse", 0)
            Else
                found = False
            End If
            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "EndAdjustmentReverse" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("EndAdjustmentReverse", 0)
            Else
                found = False
            End If
            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "HeadDepthOffset" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("HeadDepthOffset", 0)
            Else
                found = False
            End If
            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "BitCode" Then found = True
            Next
            If found = False Then
                ' BitCode is text, so its default is the placeholder "-----" rather than 0.
                BitLoc.SetElementValue("BitCode", "-----")
            Else
                found = False
            End If

            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "TempoAttesaLamaBASSA" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("TempoAttesaLamaBASSA", 0)
            Else
                found = False
            End If
            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "TempoAttesaLamaALTA" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("TempoAttesaLamaALTA", 0)
            Else
                found = False
            End If

            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "TempoAttesaTestaBASSA" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("TempoAttesaTestaBASSA", 0)
            Else
                found = False
            End If
            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "TempoAttesaTestaALTA" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("TempoAttesaTestaALTA", 0)
            Else
                found = False
            End If


            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "UseSlowDropDownSquare" Then found = True
            Next
            If found = False Then
                ' The two slow-drop flags default to False, stored as the text False.
                BitLoc.SetElementValue("UseSlowDropDownSquare", False)
            Else
                found = False
            End If
            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "DisableSlowDropDownCircle" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("DisableSlowDropDownCircle", False)
            Else
                found = False
            End If

            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "VCutOffset" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("VCutOffset", 0)
            Else
                found = False
            End If

            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "TipCorrection" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("TipCorrection", 0)
            Else
                found = False
            End If

            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "TempoAttesaLamaBASSACorner" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("TempoAttesaLamaBASSACorner", 0)
            Else
                found = False
            End If

            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "HeadKnobDepth" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("HeadKnobDepth", 0)
            Else
                found = False
            End If
            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "PerforatingCutL" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("PerforatingCutL", 0)
            Else
                found = False
            End If
            For Each tref As XElement In BitLoc.Elements
                If tref.Name.ToString = "PerforatingSpaceL" Then found = True
            Next
            If found = False Then
                BitLoc.SetElementValue("PerforatingSpaceL", 0)
            Else
                found = False
            End If

        Next
        ' The file is saved on every startup, whether or not any element was added.
        docSettings.Save(pathSettings & "\settings\cuttingparameter.xml")
        'NOTE: AGGIUNGO ALTRE PROPRIETA' AL PARAMETRO DI TAGLIO

        DoEvents(Me.Dispatcher)

        ' A non-empty program argument is treated as a material code. The full list is loaded, the
        ' matching material is opened directly in frmEditMat, and the main window closes as soon
        ' as that dialog returns.
        If Costanti.ARGS <> "" Then
            ' Reads with False rather than the view flag that LoadMat passes.
            ListaMats = Mat.LoadFromFile(pathSettings & "\settings\mats.xml", False)
            Me.DataGridMats.ItemsSource = ListaMats
            Me.DataGridMats.SelectedIndex = 0


            Dim frm As New frmEditMat
            frm.Owner = Me
            frm.Left = Me.Left
            frm.Top = Me.Top
            frm.ShowInTaskbar = False

            Dim tMatSel As Mat


            ' The match is case-insensitive and the first hit wins, so an argument of abc opens
            ' the material stored as ABC.
            For i As Integer = 0 To ListaMats.Count - 1
                If ListaMats(i).MatCode.ToUpper = Costanti.ARGS.ToUpper Then
                    tMatSel = ListaMats(i)
                    Exit For
                End If
            Next

            DoEvents(Me.Dispatcher)
            frm.CurrentMat = tMatSel

            frm.ShowDialog()
            ' Closing here runs frmMatDB_Closing just as a normal exit does.
            Me.Close()


        End If

    End Sub

    ''' <summary>
    ''' Applies the colour theme named in settings.xml under the executable folder, not under
    ''' pathSettings. The name is compared case-insensitively. GREEN, RED, WHITE, BLUE and YELLOW
    ''' each load their matching Discovery*.Xaml dictionary, and any other value leaves the current
    ''' resources untouched.
    ''' </summary>
    Private Sub CaricaTema()
        Dim tset As New Theme(My.Application.Info.DirectoryPath & "\settings\settings.xml")
        Select Case tset.ColorTheme.ToUpper
            Case "GREEN"
                'changes green template
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uri = New Uri("./DiscoveryGreen.Xaml", UriKind.RelativeOrAbsolute)
                Dim resourceDictionary = New ResourceDictionary()
                resourceDictionary.Source = uri
                Application.Current.Resources.MergedDictionaries.Add(resourceDictionary)

            Case "RED"
                'changes red template
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uri = New Uri("./DiscoveryRed.Xaml", UriKind.RelativeOrAbsolute)
                Dim resourceDictionary = New ResourceDictionary()
                resourceDictionary.Source = uri
                Application.Current.Resources.MergedDictionaries.Add(resourceDictionary)

            Case "WHITE"
                'changes white template
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uri = New Uri("./DiscoveryWhite.Xaml", UriKind.RelativeOrAbsolute)
                Dim resourceDictionary = New ResourceDictionary()
                resourceDictionary.Source = uri
                Application.Current.Resources.MergedDictionaries.Add(resourceDictionary)

            Case "BLUE"
                'changes blue template
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uri = New Uri("./DiscoveryBlue.Xaml", UriKind.RelativeOrAbsolute)
                Dim resourceDictionary = New ResourceDictionary()
                resourceDictionary.Source = uri
                Application.Current.Resources.MergedDictionaries.Add(resourceDictionary)

            Case "YELLOW"
                'changes yellow template
                Application.Current.Resources.MergedDictionaries.Clear()
                Dim uri = New Uri("./DiscoveryYellow.Xaml", UriKind.RelativeOrAbsolute)
                Dim resourceDictionary = New ResourceDictionary()
                resourceDictionary.Source = uri
                Application.Current.Resources.MergedDictionaries.Add(resourceDictionary)
        End Select
    End Sub

#End Region

#Region "Mat Database Editing"

#Region "Datagrid refresh"

    ''' <summary>
    ''' Rebinds the grid to a fresh read of mats.xml with the current view flag and selects the
    ''' first row, which through SelectionChanged also resets MatSel. Any active filter is dropped.
    ''' A read error is shown in a message box and leaves the previous list bound.
    ''' </summary>
    Private Sub LoadMat()
        Try
            ListaMats = Mat.LoadFromFile(pathSettings & "\settings\mats.xml", ViewPreferites)
            Me.DataGridMats.ItemsSource = ListaMats
            Me.DataGridMats.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on every selection change, setting MatSel to the selected Mat. When the selection is
    ''' cleared, for example by SelectedIndex -1, MatSel becomes Nothing.
    ''' </summary>
    Private Sub DataGridDefMatSizes_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles DataGridMats.SelectionChanged
        Try
            MatSel = CType(sender, System.Windows.Controls.DataGrid).SelectedItem
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#Region "Add -Remove - Copy Material"

    ''' <summary>
    ''' The reload runs after InsertNewMat returns, which is after its edit dialog closes, so
    ''' changes made in that dialog appear.
    ''' </summary>
    Private Sub cmdNewMat_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdNewMat.Click
        InsertNewMat()
        LoadMat()
    End Sub

    ''' <summary>
    ''' Asks for a code, validates it, appends a Mats element with defaults to mats.xml, reloads,
    ''' and opens the new material in frmEditMat. Spaces in the code become underscores and double
    ''' quotes become ^, so My "Top" 3 is stored as My_^Top^_3.
    ''' </summary>
    Private Sub InsertNewMat()
        'get the Mat Code
        Dim NewMatCode As String = ""
        Dim frmCode As New frmMatCode
        'FIX PROBLEMA QUANDO SI CLICCA CANCEL SU FRM MAT CODE SI OTTIENE UN MAT CODE PERCHè LO STATO DI "MatCode" SULLE PROPRIeTA' NON VIENE RESETTATO
        frmCode.ShowDialog()
        NewMatCode = ""
        ' The code is read from the dialog after it closes. An empty value reports an invalid
        ' code, while the value CANCEL ends silently with no message.
        If frmCode.MatCode <> "" Then
            NewMatCode = frmCode.MatCode
            NewMatCode = NewMatCode.Replace(" ", "_")
            NewMatCode = NewMatCode.Replace("""", "^")
            If NewMatCode = "CANCEL" Then Return
        Else
            MsgBox(MLingua(3, "Invalid Mat Code"))
            Return
        End If

        'verify the uniqueness of the Mat Code
        Dim ListaMatsFile As List(Of Mat) = Mat.LoadFromFile(pathSettings & "\settings\mats.xml", False)
        ' Duplicates are checked against the whole file, not the filtered grid, and
        ' case-insensitively, so abc is rejected when ABC exists.
        For Each tmat As Mat In ListaMatsFile
            If tmat.MatCode.ToUpper = NewMatCode.ToUpper Then
                MsgBox(MLingua(4, "Duplicate Mat Code"), MsgBoxStyle.Exclamation)
                Return
            End If
        Next


        'NOTE: La selezione devono fare l'inserimento
        MirrorNeeded = True

        'Inserimento nel file XML
        Dim fileXml As System.IO.FileStream
        ' The file is opened read-only with sharing, loaded in full and closed before it is
        ' reopened for writing below.
        fileXml = New System.IO.FileStream(pathSettings & "\settings\mats.xml", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)

        Dim pdfXml As New System.Xml.XmlDocument
        pdfXml.Load(fileXml)

        fileXml.Close()
        'create a root element
        Dim root As System.Xml.XmlElement = pdfXml.CreateElement("Mats")
        Dim xMatCode As System.Xml.XmlElement = pdfXml.CreateElement("MatCode")
        xMatCode.InnerText = NewMatCode
        root.AppendChild(xMatCode)
        'append the above elements to the root
        Dim xBrand As System.Xml.XmlElement = pdfXml.CreateElement("Brand")
        xBrand.InnerText = "..."
        root.AppendChild(xBrand)

        Dim xDescription As System.Xml.XmlElement = pdfXml.CreateElement("Description")
        xDescription.InnerText = "..."
        root.AppendChild(xDescription)

        Dim xThickness As System.Xml.XmlElement = pdfXml.CreateElement("Thickness")
        xThickness.InnerText = 0
        root.AppendChild(xThickness)

        Dim xColor As System.Xml.XmlElement = pdfXml.CreateElement("Color")
        xColor.InnerText = "..."
        root.AppendChild(xColor)
        Dim xNote As System.Xml.XmlElement = pdfXml.CreateElement("Note")
        xNote.InnerText = "..."
        root.AppendChild(xNote)
        Dim xHeadPressure As System.Xml.XmlElement = pdfXml.CreateElement("HeadPressure")
        xHeadPressure.InnerText = 0
        root.AppendChild(xHeadPressure)
        Dim xBladeTimingDelay As System.Xml.XmlElement = pdfXml.CreateElement("BladeTimingDelay")
        xBladeTimingDelay.InnerText = 0
        root.AppendChild(xBladeTimingDelay)
        Dim xFirstPassPercent As System.Xml.XmlElement = pdfXml.CreateElement("FirstPassPercent")
        xFirstPassPercent.InnerText = 100
        root.AppendChild(xFirstPassPercent)
        Dim xBladeCode As System.Xml.XmlElement = pdfXml.CreateElement("BladeCode")
        xBladeCode.InnerText = ""
        root.AppendChild(xBladeCode)

        'NOTE: AGGIUNTO PROPRIETA ' NUOVE
        Dim xFeederTilt As System.Xml.XmlElement = pdfXml.CreateElement("FeederTilt")
        xFeederTilt.InnerText = "True"
        root.AppendChild(xFeederTilt)
        Dim xFeederSeparator As System.Xml.XmlElement = pdfXml.CreateElement("FeederSeparator")
        xFeederSeparator.InnerText = "False"
        root.AppendChild(xFeederSeparator)
        Dim xFeederQuotaCarico As System.Xml.XmlElement = pdfXml.CreateElement("FeederQuotaCarico")
        xFeederQuotaCarico.InnerText = 0
        root.AppendChild(xFeederQuotaCarico)
        Dim xFeederInerzia As System.Xml.XmlElement = pdfXml.CreateElement("FeederInerzia")
        xFeederInerzia.InnerText = 0
        root.AppendChild(xFeederInerzia)
        Dim xFeederTempoInversione As System.Xml.XmlElement = pdfXml.CreateElement("FeederTempoInversione")
        xFeederTempoInversione.InnerText = 0
        root.AppendChild(xFeederTempoInversione)
        Dim xFeederTempoDiscesa As System.Xml.XmlElement = pdfXml.CreateElement("FeederTempoDiscesa")
        xFeederTempoDiscesa.InnerText = 0
        root.AppendChild(xFeederTempoDiscesa)
        Dim xFeederOffsetSfoglia As System.Xml.XmlElement = pdfXml.CreateElement("FeederOffsetSfoglia")
        xFeederOffsetSfoglia.InnerText = 0
        root.AppendChild(xFeederOffsetSfoglia)

        ' Preferite takes the current view flag, so with the favourites view on the new material
        ' is marked as a favourite.
        Dim xPreferite As System.Xml.XmlElement = pdfXml.CreateElement("Preferite")
        xPreferite.InnerText = ViewPreferites.ToString
        root.AppendChild(xPreferite)
        'NOTE: Aggiungo alla fine del documento(dopo l'ultimo figlio)
        pdfXml.DocumentElement.InsertAfter(root, pdfXml.DocumentElement.LastChild)


        Dim fs As System.IO.FileStream = Nothing
        ' Truncate empties the existing file before the whole document is saved into it; the file
        ' must already exist for this mode.
        fs = New System.IO.FileStream(pathSettings & "\settings\mats.xml", IO.FileMode.Truncate, IO.FileAccess.Write, IO.FileShare.ReadWrite)

        pdfXml.Save(fs)
        fs.Close()

        LoadMat()
        ' FindIndex matches the code exactly. Setting SelectedIndex raises SelectionChanged, which
        ' updates MatSel before it is handed to the dialog below; with no match the index is -1
        ' and MatSel becomes Nothing.
        DataGridMats.SelectedIndex = ListaMats.FindIndex(Function(p) p.MatCode = NewMatCode)

        'Edit the new Mat
        Dim frm As New frmEditMat
        frm.Owner = Me
        frm.Left = Me.Left
        frm.Top = Me.Top
        frm.ShowInTaskbar = False
        frm.CurrentMat = MatSel
        frm.ShowDialog()

    End Sub

    Private Sub cmdDeleteMat_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDeleteMat.Click

        ' The row index is saved before deleting so a neighbouring row can be selected after the
        ' reload.
        Dim i As Integer = DataGridMats.SelectedIndex

        DeleteSelectedMat()
        Me.LoadMat()

        ' Selects the row above the deleted one, or the first row when the first was deleted:
        ' deleting row 3 selects row 2, and deleting row 0 selects the new row 0.
        If i - 1 < 0 Then
            Me.DataGridMats.SelectedIndex = 0
        Else
            Me.DataGridMats.SelectedIndex = i - 1
        End If

    End Sub

    ''' <summary>
    ''' After confirmation, deletes in order the material's cutting parameters, its correction rows
    ''' and then its Mats element. Answering No also clears MatSel, as a completed delete does, so
    ''' MatSel stays Nothing until the selection changes again.
    ''' </summary>
    Private Sub DeleteSelectedMat()

        If Not MatSel Is Nothing Then
            If MsgBox(MLingua(6, "Sure to delete selected item?"), MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                MatSel = Nothing
                Return
            End If

            MirrorNeeded = True
            'remove saved details
            DeleteMatDetail(MatSel.MatCode)
            DeleteMatDBCorr(MatSel.MatCode)

            Dim MatDoc As XDocument = XDocument.Load(pathSettings & "\settings\mats.xml")

            ' Entries are late bound as Object, and the code comparison is exact and
            ' case-sensitive. Only the first matching Mats element is removed, and the file is
            ' saved only when one was found.
            For Each table As Object In MatDoc.Descendants("Mats")
                If table.Element("MatCode").Value = Me.MatSel.MatCode Then
                    table.Element("MatCode").Parent.Remove()
                    MatDoc.Save(pathSettings & "\settings\mats.xml")
                    Exit For
                End If
            Next

            MatSel = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Collects the Key of every cutting parameter whose MatCode equals the given code, then
    ''' removes them one key at a time with RemoveDetNode. Gathering the keys first keeps the
    ''' removals out of the Descendants enumeration. Prefixing "" turns a Nothing code into an empty
    ''' string for the comparison.
    ''' </summary>
    Private Sub DeleteMatDetail(ByVal MatCode As String)
        'Edit XML file
        Dim XDoc As XDocument
        Dim ListaKey As New List(Of String)

        'NOTE: LOAD ALL THE DETAILS ASSOCIATED TO SELECTED MATERIAL AND DELETE THEM   

        XDoc = XDocument.Load(pathSettings & "\settings\cuttingparameter.xml")


        For Each TutorialReference As Object In XDoc.Descendants("CuttingParameter")

            If TutorialReference.Element("MatCode").Value = "" & MatCode Then

                ListaKey.Add(TutorialReference.element("Key").value)

            End If


        Next


        ' Each call reloads and saves the file, so n keys cost n full reads and n full writes.
        For Each tkey As String In ListaKey

            RemoveDetNode(tkey, MatCode)

        Next

    End Sub

    ''' <summary>
    ''' Reloads cuttingparameter.xml, removes the first entry whose Key and MatCode both match, and
    ''' saves only in that case. If two entries share both values, the caller's list holds that key
    ''' twice and each call removes one of them.
    ''' </summary>
    Private Sub RemoveDetNode(ByVal Chiave As String, ByVal MatCode As String)

        Dim XDoc As XDocument
        XDoc = XDocument.Load(pathSettings & "\settings\cuttingparameter.xml")

        For Each TutorialReference As Object In XDoc.Descendants("CuttingParameter")

            If TutorialReference.Element("Key").Value = "" & Chiave And _
                TutorialReference.element("MatCode").value = "" & MatCode Then

                TutorialReference.Element("Key").Parent.Remove()

                XDoc.Save(pathSettings & "\settings\cuttingparameter.xml")
                Exit For
            End If
        Next

    End Sub


    ''' <summary>
    ''' Empties the four filter boxes and reloads, which brings back the unfiltered list.
    ''' </summary>
    Private Sub cmdFilter_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFilter.Click
        Me.txtMatCode.Text = ""
        Me.txtBrand.Text = ""
        Me.txtDescription.Text = ""
        Me.updThickness.Text = ""
        LoadMat()
    End Sub
#End Region

#Region "Filter"
    ''' <summary>
    ''' Narrows the grid using the filled-in boxes, combined with AND. Code, brand and description
    ''' match as case-insensitive substrings; thickness applies only when the box holds a number,
    ''' and then by exact equality. Brand "ab" keeps "Abc Board", and thickness 3 keeps 3 but not
    ''' 3.2. LoadMat runs first so each filter starts from the full file, not from the previous
    ''' result.
    ''' </summary>
    Private Sub Filter()
        LoadMat()


        'filter with datasources
        Dim NewlistaMats As IEnumerable(Of Mat)
        ' These queries are deferred: nothing is evaluated until the loop below walks them, and
        ' they read from whatever list ListaMats holds at that moment.
        NewlistaMats = From mats In ListaMats Select mats

        If Me.txtMatCode.Text <> "" Then
            NewlistaMats = From mats In NewlistaMats Where mats.MatCode.ToUpper.Contains(Me.txtMatCode.Text.ToUpper) Select mats
        End If


        If Me.txtBrand.Text <> "" Then
            NewlistaMats = From mats In NewlistaMats Where mats.Brand.ToUpper.Contains(Me.txtBrand.Text.ToUpper) Select mats
        End If

        If Me.txtDescription.Text <> "" Then
            NewlistaMats = From mats In NewlistaMats Where mats.Description.ToUpper.Contains(Me.txtDescription.Text.ToUpper) Select mats
        End If

        ' IsNumeric guards the CDbl conversion, so text such as 3mm is ignored instead of
        ' throwing.
        If IsNumeric(Me.updThickness.Text) Then
            NewlistaMats = From mats In NewlistaMats Where mats.Thickness = CDbl(Me.updThickness.Text) Select mats
        End If

        Try
            ' Copying into NuovaLista has to happen before ListaMats.Clear, because the deferred
            ' query reads that same list; clearing first would produce an empty result.
            Dim NuovaLista As New List(Of Mat)
            For Each mats As Mat In NewlistaMats
                NuovaLista.Add(mats)
            Next
            'NOTE: PER IL RAPPORTO con il datagrid è indispensabile clearare prima la lista
            ListaMats.Clear()
            ListaMats = NuovaLista

            Me.DataGridMats.ItemsSource = ListaMats
            Me.DataGridMats.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by the four filter boxes: pressing Enter in any of them runs Filter.
    ''' </summary>
    Private Sub txtMatCode_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles txtMatCode.KeyDown, txtBrand.KeyDown, txtDescription.KeyDown, updThickness.KeyDown
        If e.Key = Windows.Input.Key.Enter Then
            Filter()
        End If
    End Sub

#End Region

#Region "Edit Material"
    ''' <summary>
    ''' Opens the selected material in a modal editor placed over this window, then reloads so the
    ''' editor's saved changes appear; any filter is dropped by the reload.
    ''' </summary>
    Private Sub cmdEditMat_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdEditMat.Click
        Dim frm As New frmEditMat
        frm.Owner = Me
        frm.Left = Me.Left
        frm.Top = Me.Top
        frm.ShowInTaskbar = False
        frm.CurrentMat = MatSel
        frm.ShowDialog()
        LoadMat()
    End Sub
#End Region

#Region "Copy the selected material"
    ''' <summary>
    ''' Copies the selected material under a new code. The Mats element is rebuilt from MatSel's
    ''' fields, its cutting parameters and correction rows are duplicated, and the copy opens in the
    ''' editor. Code entry, normalisation and the duplicate check follow the same rules as
    ''' InsertNewMat.
    ''' </summary>
    Private Sub cmdCopyMat_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCopyMat.Click
        If MatSel Is Nothing Then
            Return
        End If

        ' The source code is captured here, before any reload can change MatSel, and is what
        ' DuplicaMatDBCorr copies from.
        Dim CopiedMatCode As String = MatSel.MatCode
        'chiedo il nome della nuova copia 
        Dim NewMatCode As String = ""
        Dim frmCode As New frmMatCode

        frmCode.ShowDialog()

        NewMatCode = ""
        If frmCode.MatCode <> "" Then
            NewMatCode = frmCode.MatCode
            NewMatCode = NewMatCode.Replace(" ", "_")
            NewMatCode = NewMatCode.Replace("""", "^")
            If NewMatCode = "CANCEL" Then Return
        Else
            MsgBox(MLingua(3, "Invalid Mat Code"))
            Return
        End If

        'verify the uniqueness of the Mat Code
        Dim ListaMatsFile As List(Of Mat) = Mat.LoadFromFile(pathSettings & "\settings\mats.xml", False)
        For Each tmat As Mat In ListaMatsFile
            If tmat.MatCode.ToUpper = NewMatCode.ToUpper Then
                MsgBox(MLingua(4, "Duplicate Mat Code"), MsgBoxStyle.Exclamation)
                Return
            End If
        Next


        'NOTE: La selezione devono fare l'inserimento
        MirrorNeeded = True


        'Inserimento nel file XML
        Dim fileXml As System.IO.FileStream
        fileXml = New System.IO.FileStream(pathSettings & "\settings\mats.xml", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)

        Dim pdfXml As New System.Xml.XmlDocument
        pdfXml.Load(fileXml)

        fileXml.Close()
        'create a root element
        Dim root As System.Xml.XmlElement = pdfXml.CreateElement("Mats")
        Dim xMatCode As System.Xml.XmlElement = pdfXml.CreateElement("MatCode")
        xMatCode.InnerText = NewMatCode
        root.AppendChild(xMatCode)


        Dim xBrand As System.Xml.XmlElement = pdfXml.CreateElement("Brand")
        xBrand.InnerText = MatSel.Brand
        root.AppendChild(xBrand)

        Dim xDescription As System.Xml.XmlElement = pdfXml.CreateElement("Description")
        xDescription.InnerText = MatSel.Description
        root.AppendChild(xDescription)

        Dim xThickness As System.Xml.XmlElement = pdfXml.CreateElement("Thickness")
        ' Str writes numbers with a period as decimal separator and a leading space for
        ' non-negative values, so 3.5 is stored as " 3.5".
        xThickness.InnerText = Str(MatSel.Thickness)
        root.AppendChild(xThickness)

        Dim xColor As System.Xml.XmlElement = pdfXml.CreateElement("Color")
        xColor.InnerText = MatSel.Color
        root.AppendChild(xColor)

        Dim xNote As System.Xml.XmlElement = pdfXml.CreateElement("Note")
        xNote.InnerText = MatSel.Note
        root.AppendChild(xNote)

        Dim xHeadPressure As System.Xml.XmlElement = pdfXml.CreateElement("HeadPressure")
        xHeadPressure.InnerText = Str(MatSel.HeadPressure)
        root.AppendChild(xHeadPressure)

        Dim xBladeTimingDelay As System.Xml.XmlElement = pdfXml.CreateElement("BladeTimingDelay")
        xBladeTimingDelay.InnerText = Str(MatSel.BladeTimingDelay)
        root.AppendChild(xBladeTimingDelay)

        Dim xFirstPassPercent As System.Xml.XmlElement = pdfXml.CreateElement("FirstPassPercent")
        xFirstPassPercent.InnerText = Str(MatSel.FirstPassPercent)
        root.AppendChild(xFirstPassPercent)

        Dim xBladeCode As System.Xml.XmlElement = pdfXml.CreateElement("BladeCode")
        xBladeCode.InnerText = MatSel.BladeCode
        root.AppendChild(xBladeCode)


        Dim xFeederTilt As System.Xml.XmlElement = pdfXml.CreateElement("FeederTilt")
        ' Concatenating with "" turns Booleans into True or False and numbers into their text
        ' form.
        xFeederTilt.InnerText = "" & MatSel.FeederTilt
        root.AppendChild(xFeederTilt)

        Dim xFeederSeparator As System.Xml.XmlElement = pdfXml.CreateElement("FeederSeparator")
        xFeederSeparator.InnerText = "" & MatSel.FeederSeparator
        root.AppendChild(xFeederSeparator)

        Dim xFeederQuotaCarico As System.Xml.XmlElement = pdfXml.CreateElement("FeederQuotaCarico")
        xFeederQuotaCarico.InnerText = "" & MatSel.FeederQuotaCarico
        root.AppendChild(xFeederQuotaCarico)

        Dim xFeederInerzia As System.Xml.XmlElement = pdfXml.CreateElement("FeederInerzia")
        xFeederInerzia.InnerText = "" & MatSel.FeederInerzia
        root.AppendChild(xFeederInerzia)

        Dim xFeederTempoInversione As System.Xml.XmlElement = pdfXml.CreateElement("FeederTempoInversione")
        xFeederTempoInversione.InnerText = "" & MatSel.FeederTempoInversione
        root.AppendChild(xFeederTempoInversione)

        Dim xFeederTempoDiscesa As System.Xml.XmlElement = pdfXml.CreateElement("FeederTempoDiscesa")
        xFeederTempoDiscesa.InnerText = "" & MatSel.FeederTempoDiscesa
        root.AppendChild(xFeederTempoDiscesa)

        Dim xFeederOffsetSfoglia As System.Xml.XmlElement = pdfXml.CreateElement("FeederOffsetSfoglia")
        xFeederOffsetSfoglia.InnerText = "" & MatSel.FeederOffsetSfoglia
        root.AppendChild(xFeederOffsetSfoglia)


        Dim xPreferite As System.Xml.XmlElement = pdfXml.CreateElement("Preferite")
        xPreferite.InnerText = "" & MatSel.Preferite.ToString
        root.AppendChild(xPreferite)

        pdfXml.DocumentElement.InsertAfter(root, pdfXml.DocumentElement.LastChild)

        Dim fs As System.IO.FileStream = Nothing
        fs = New System.IO.FileStream(pathSettings & "\settings\mats.xml", IO.FileMode.Truncate, IO.FileAccess.Write, IO.FileShare.ReadWrite)

        pdfXml.Save(fs)
        fs.Close()

        'Duplico i dettagli associati al nuovo Mat Code
        duplicateDetails(NewMatCode, MatSel.MatCode)

        ' Argument order differs between the two helpers: duplicateDetails above takes the new
        ' code first, while DuplicaMatDBCorr takes the old code first.
        DuplicaMatDBCorr(CopiedMatCode, NewMatCode)


        LoadMat()
        ' As in InsertNewMat, selecting the new row updates MatSel through SelectionChanged, so
        ' the dialog edits the copy rather than the source.
        Me.DataGridMats.SelectedIndex = ListaMats.FindIndex(Function(p) p.MatCode = NewMatCode)

        'Edit the new Mat
        Dim frm As New frmEditMat
        frm.Owner = Me
        frm.Left = Me.Left
        frm.Top = Me.Top
        frm.ShowInTaskbar = False
        frm.CurrentMat = MatSel
        frm.ShowDialog()

        ' Reloads again so changes saved in the editor show in the grid.
        LoadMat()
    End Sub

    ''' <summary>
    ''' Loads all correction rows, clones each one whose MatCode matches OldMatCode
    ''' case-insensitively, gives the clone NewMatCode, appends the clones and writes the whole list
    ''' back. Clones are gathered in a separate list because adding to a List while For Each walks
    ''' it throws. With two rows for ABC, the file gains two rows for the new code.
    ''' </summary>
    Private Sub DuplicaMatDBCorr(OldMatCode As String, NewMatCode As String)
        'carico le matdbcorrections del materiale orginale 
        Dim matdbcorrections As New List(Of MatDBCorrections)
        matdbcorrections = VStudioClass.MatDBCorrections.LoadFromFile(pathSettings & "\Settings\MatDBCorrections.xml")

        Dim copiedmdbc As New List(Of MatDBCorrections)

        For Each row As MatDBCorrections In matdbcorrections
            If row.MatCode.ToUpper = OldMatCode.ToUpper Then
                Dim newrow As MatDBCorrections = row.Clone
                newrow.MatCode = NewMatCode
                copiedmdbc.Add(newrow)
            End If
        Next
        'devo duplicarli con il nuovo MatCode 
        For Each row As MatDBCorrections In copiedmdbc
            matdbcorrections.Add(row)
        Next
        ' The written path differs from the read path only in letter case; Windows paths are
        ' case-insensitive, so both name the same file.
        VStudioClass.MatDBCorrections.WriteToXml(pathSettings & "\Settings\MatDbCorrections.xml", matdbcorrections)

    End Sub

    ''' <summary>
    ''' Removes every correction row whose MatCode matches case-insensitively and rewrites the file.
    ''' Rows are gathered first so the list is not changed while For Each walks it.
    ''' </summary>
    Private Sub DeleteMatDBCorr(MatCode As String)
        'carico le matdbcorrections del materiale orginale 
        Dim matdbcorrections As New List(Of MatDBCorrections)
        matdbcorrections = VStudioClass.MatDBCorrections.LoadFromFile(pathSettings & "\Settings\MatDBCorrections.xml")

        Dim dmdbc As New List(Of MatDBCorrections)

        For Each row As MatDBCorrections In matdbcorrections
            If row.MatCode.ToUpper = MatCode.ToUpper Then
                dmdbc.Add(row)
            End If
        Next
        'devo rimuoverli o cancellarli 
        For Each row As MatDBCorrections In dmdbc
            matdbcorrections.Remove(row)
        Next
        VStudioClass.MatDBCorrections.WriteToXml(pathSettings & "\Settings\MatDbCorrections.xml", matdbcorrections)

    End Sub


    ''' <summary>
    ''' Copies every cutting parameter of OldMatCode to NewMatCode, keeping its Key and values. The
    ''' query compares MatCode exactly and case-sensitively. Each element read with .Value must
    ''' exist, which the load-time upgrade ensures for the later fields. Numbers go through Val,
    ''' which reads a period-separated number and gives 0 for empty text, and the two flags go
    ''' through CBool.
    ''' </summary>
    Private Sub duplicateDetails(ByVal NewMatCode As String, ByVal OldMatCode As String)


        'NOTE: LOAD ALL THE DETAILS ASSOCIATED TO SELECTED MATERIAL AND DUPLICATE THEM     
        Dim ListaCuttingParameter As New List(Of CuttingParameter)
        Dim XDoc As XDocument

        XDoc = XDocument.Load(pathSettings & "\settings\cuttingparameter.xml")

        Dim xlistaxml = From tdet In XDoc.Descendants("CuttingParameter") Where tdet.Element("MatCode") = OldMatCode _
            Select New CuttingParameter With {
                            .Key = tdet.Element("Key").Value,
                            .Description = tdet.Element("Description").Value,
                            .ToolCode = tdet.Element("ToolCode").Value,
                            .Icon = tdet.Element("Icon").Value,
                            .MatCode = tdet.Element("MatCode").Value,
                            .OffsetZCWCorner = Val(tdet.Element("OffsetZCWCorner").Value),
                            .OffsetZCCWCorner = Val(tdet.Element("OffsetZCCWCorner").Value),
                            .OffsetZCWNoCorner = Val(tdet.Element("OffsetZCWNoCorner").Value),
                            .OffsetZCCWNoCorner = Val(tdet.Element("OffsetZCCWNoCorner").Value),
                            .KnobDepth = Val(tdet.Element("KnobDepth").Value),
                            .BladeExitRotation = Val(tdet.Element("BladeExitRotation").Value),
                            .StartAdjustment = Val(tdet.Element("StartAdjustment").Value),
                            .EndAdjustment = Val(tdet.Element("EndAdjustment").Value),
                            .StartAdjustmentReverse = Val(tdet.Element("StartAdjustmentReverse").Value),
                            .EndAdjustmentReverse = Val(tdet.Element("EndAdjustmentReverse").Value),
                            .SpeedReduction = Val(tdet.Element("SpeedReduction").Value),
                            .InternalAdjustmentX = Val(tdet.Element("InternalAdjustmentX").Value),
                            .InternalAdjustmentY = Val(tdet.Element("InternalAdjustmentY").Value),
                            .ExternalAdjustmentX = Val(tdet.Element("ExternalAdjustmentX").Value),
                            .HeadDepthOffset = Val(tdet.Element("HeadDepthOffset").Value),
                            .BitCode = tdet.Element("BitCode").Value,
                            .TempoAttesaLamaALTA = Val(tdet.Element("TempoAttesaLamaALTA").Value),
                            .TempoAttesaLamaBASSA = Val(tdet.Element("TempoAttesaLamaBASSA").Value),
                            .TempoAttesaTestaALTA = Val(tdet.Element("TempoAttesaTestaALTA").Value),
                            .TempoAttesaTestaBASSA = Val(tdet.Element("TempoAttesaTestaBASSA").Value),
                            .UseSlowDropDownSquare = CBool(tdet.Element("UseSlowDropDownSquare").Value),
                            .DisableSlowDropDownCircle = CBool(tdet.Element("DisableSlowDropDownCircle").Value),
                            .VCutOffset = Val(tdet.Element("VCutOffset").Value),
                             .TipCorrection = Val(tdet.Element("TipCorrection").Value),
                            .TempoAttesaLamaBASSACorner = Val(tdet.Element("TempoAttesaLamaBASSACorner").Value),
                            .HeadKnobDepth = Val(tdet.Element("HeadKnobDepth").Value),
                            .PerforatingCutL = Val(tdet.Element("PerforatingCutL").Value),
                            .PerforatingSpaceL = Val(tdet.Element("PerforatingSpaceL").Value),
                            .ExternalAdjustmentY = Val(tdet.Element("ExternalAdjustmentY").Value)
                            }

        ' ToList runs the query once, against the file as loaded above, before any entries are
        ' appended.
        ListaCuttingParameter = xlistaxml.ToList


        'NOTE:Once the details have been loaded, they are added to the details table with the new Mat Code
        '-----Inserimento nel file XML
        For Each detail As CuttingParameter In ListaCuttingParameter
            'NOTE: USO SEMPLICEMENTE LO STREAM READER PERCIO LA DIMENSIONE DEL FILE AUTOMATICAMENTE SI ADEGUA
            Dim fileXml As System.IO.FileStream
            ' Each detail gets its own load, append and truncating save, so n details mean n full
            ' rewrites. Every save includes the entries added in earlier turns.
            fileXml = New System.IO.FileStream(pathSettings & "\settings\cuttingparameter.xml", IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim pdfXml As New System.Xml.XmlDocument
            pdfXml.Load(fileXml)
            fileXml.Close()
            'create a root element
            Dim root As System.Xml.XmlElement = pdfXml.CreateElement("CuttingParameter")
            Dim xKey As System.Xml.XmlElement = pdfXml.CreateElement("Key")
            xKey.InnerText = detail.Key
            root.AppendChild(xKey)
            'append the above elements to the root

            Dim xDescription As System.Xml.XmlElement = pdfXml.CreateElement("Description")
            xDescription.InnerText = detail.Description
            root.AppendChild(xDescription)

            Dim xToolCode As System.Xml.XmlElement = pdfXml.CreateElement("ToolCode")
            xToolCode.InnerText = detail.ToolCode
            root.AppendChild(xToolCode)

            Dim xIcon As System.Xml.XmlElement = pdfXml.CreateElement("Icon")
            xIcon.InnerText = detail.Icon
            root.AppendChild(xIcon)

            ' Only MatCode is replaced and Key is kept, so the copy and its source share keys and
            ' are told apart by MatCode, as RemoveDetNode expects.
            Dim xMatCode As System.Xml.XmlElement = pdfXml.CreateElement("MatCode")
            xMatCode.InnerText = NewMatCode
            root.AppendChild(xMatCode)

            Dim xOffsetZCWCorner As System.Xml.XmlElement = pdfXml.CreateElement("OffsetZCWCorner")
            xOffsetZCWCorner.InnerText = Str(detail.OffsetZCWCorner)
            root.AppendChild(xOffsetZCWCorner)

            Dim xOffsetZCCWCorner As System.Xml.XmlElement = pdfXml.CreateElement("OffsetZCCWCorner")
            xOffsetZCCWCorner.InnerText = Str(detail.OffsetZCCWCorner)
            root.AppendChild(xOffsetZCCWCorner)

            Dim xOffsetZCWNoCorner As System.Xml.XmlElement = pdfXml.CreateElement("OffsetZCWNoCorner")
            xOffsetZCWNoCorner.InnerText = Str(detail.OffsetZCWNoCorner)
            root.AppendChild(xOffsetZCWNoCorner)

            Dim xOffsetZCCWNoCorner As System.Xml.XmlElement = pdfXml.CreateElement("OffsetZCCWNoCorner")
            xOffsetZCCWNoCorner.InnerText = Str(detail.OffsetZCCWNoCorner)
            root.AppendChild(xOffsetZCCWNoCorner)

            Dim xKnobDepth As System.Xml.XmlElement = pdfXml.CreateElement("KnobDepth")
            xKnobDepth.InnerText = Str(detail.KnobDepth)
            root.AppendChild(xKnobDepth)


            Dim xHeadKnobDepth As System.Xml.XmlElement = pdfXml.CreateElement("HeadKnobDepth")
            xHeadKnobDepth.InnerText = Str(detail.HeadKnobDepth)
            root.AppendChild(xHeadKnobDepth)


            Dim xPerforatingCutL As System.Xml.XmlElement = pdfXml.CreateElement("PerforatingCutL")
            xPerforatingCutL.InnerText = Str(detail.PerforatingCutL)
            root.AppendChild(xPerforatingCutL)

            Dim xPerforatingSpaceL As System.Xml.XmlElement = pdfXml.CreateElement("PerforatingSpaceL")
            xPerforatingSpaceL.InnerText = Str(detail.PerforatingSpaceL)
            root.AppendChild(xPerforatingSpaceL)


            Dim xBladeExitRotation As System.Xml.XmlElement = pdfXml.CreateElement("BladeExitRotation")
            xBladeExitRotation.InnerText = Str(detail.BladeExitRotation)
            root.AppendChild(xBladeExitRotation)

            Dim xStartAdjustment As System.Xml.XmlElement = pdfXml.CreateElement("StartAdjustment")
            xStartAdjustment.InnerText = Str(detail.StartAdjustment)
            root.AppendChild(xStartAdjustment)

            Dim xEndAdjustment As System.Xml.XmlElement = pdfXml.CreateElement("EndAdjustment")
            xEndAdjustment.InnerText = Str(detail.EndAdjustment)
            root.AppendChild(xEndAdjustment)

            Dim xSpeedReduction As System.Xml.XmlElement = pdfXml.CreateElement("SpeedReduction")
            xSpeedReduction.InnerText = Str(detail.SpeedReduction)
            root.AppendChild(xSpeedReduction)

            Dim xInternalAdjustmentX As System.Xml.XmlElement = pdfXml.CreateElement("InternalAdjustmentX")
            xInternalAdjustmentX.InnerText = Str(detail.InternalAdjustmentX)
            root.AppendChild(xInternalAdjustmentX)

            Dim xInternalAdjustmentY As System.Xml.XmlElement = pdfXml.CreateElement("InternalAdjustmentY")
            xInternalAdjustmentY.InnerText = detail.InternalAdjustmentY
            root.AppendChild(xInternalAdjustmentY)


            Dim xExternalAdjustmentX As System.Xml.XmlElement = pdfXml.CreateElement("ExternalAdjustmentX")
            xExternalAdjustmentX.InnerText = Str(detail.ExternalAdjustmentX)
            root.AppendChild(xExternalAdjustmentX)


            Dim xExternalAdjustmentY As System.Xml.XmlElement = pdfXml.CreateElement("ExternalAdjustmentY")
            xExternalAdjustmentY.InnerText = Str(detail.ExternalAdjustmentY)
            root.AppendChild(xExternalAdjustmentY)

            Dim xStartAdjustmentReverse As System.Xml.XmlElement = pdfXml.CreateElement("StartAdjustmentReverse")
            xStartAdjustmentReverse.InnerText = Str(detail.StartAdjustmentReverse)
            root.AppendChild(xStartAdjustmentReverse)

            Dim xEndAdjustmentReverse As System.Xml.XmlElement = pdfXml.CreateElement("EndAdjustmentReverse")
            xEndAdjustmentReverse.InnerText = Str(detail.EndAdjustmentReverse)
            root.AppendChild(xEndAdjustmentReverse)

            Dim xHeadDepthOffset As System.Xml.XmlElement = pdfXml.CreateElement("HeadDepthOffset")
            xHeadDepthOffset.InnerText = Str(detail.HeadDepthOffset)
            root.AppendChild(xHeadDepthOffset)

            Dim xBitCode As System.Xml.XmlElement = pdfXml.CreateElement("BitCode")
            xBitCode.InnerText = detail.BitCode
            root.AppendChild(xBitCode)

            Dim xTempoAttesaLamaBASSA As System.Xml.XmlElement = pdfXml.CreateElement("TempoAttesaLamaBASSA")
            xTempoAttesaLamaBASSA.InnerText = Str(detail.TempoAttesaLamaBASSA)
            root.AppendChild(xTempoAttesaLamaBASSA)
            Dim xTempoAttesaLamaALTA As System.Xml.XmlElement = pdfXml.CreateElement("TempoAttesaLamaALTA")
            xTempoAttesaLamaALTA.InnerText = Str(detail.TempoAttesaLamaALTA)
            root.AppendChild(xTempoAttesaLamaALTA)
            Dim xTempoAttesaTestaBASSA As System.Xml.XmlElement = pdfXml.CreateElement("TempoAttesaTestaBASSA")
            xTempoAttesaTestaBASSA.InnerText = Str(detail.TempoAttesaTestaBASSA)
            root.AppendChild(xTempoAttesaTestaBASSA)
            Dim xTempoAttesaTestaALTA As System.Xml.XmlElement = pdfXml.CreateElement("TempoAttesaTestaALTA")
            xTempoAttesaTestaALTA.InnerText = Str(detail.TempoAttesaTestaALTA)
            root.AppendChild(xTempoAttesaTestaALTA)

            Dim xUseSlowDropDownSquare As System.Xml.XmlElement = pdfXml.CreateElement("UseSlowDropDownSquare")
            xUseSlowDropDownSquare.InnerText = detail.UseSlowDropDownSquare
            root.AppendChild(xUseSlowDropDownSquare)

            Dim xDisableSlowDropDownCircle As System.Xml.XmlElement = pdfXml.CreateElement("DisableSlowDropDownCircle")
            xDisableSlowDropDownCircle.InnerText = detail.DisableSlowDropDownCircle
            root.AppendChild(xDisableSlowDropDownCircle)

            Dim xVCutOffset As System.Xml.XmlElement = pdfXml.CreateElement("VCutOffset")
            xVCutOffset.InnerText = Str(detail.VCutOffset)
            root.AppendChild(xVCutOffset)
            Dim xTipCorrection As System.Xml.XmlElement = pdfXml.CreateElement("TipCorrection")
            xTipCorrection.InnerText = Str(detail.TipCorrection)
            root.AppendChild(xTipCorrection)
            Dim xTempoAttesaLamaBASSACorner As System.Xml.XmlElement = pdfXml.CreateElement("TempoAttesaLamaBASSACorner")
            xTempoAttesaLamaBASSACorner.InnerText = Str(detail.TempoAttesaLamaBASSACorner)
            root.AppendChild(xTempoAttesaLamaBASSACorner)

            'NOTE: Aggiungo alla fine del documento(dopo l'ultimo figlio)
            pdfXml.DocumentElement.InsertAfter(root, pdfXml.DocumentElement.LastChild)

            '-----Chiusura dello Stream in scrittura
            Dim fs As System.IO.FileStream = Nothing
            ' Truncate empties the file before the updated document is saved into it.
            fs = New System.IO.FileStream(pathSettings & "\settings\cuttingparameter.xml", IO.FileMode.Truncate, IO.FileAccess.Write, IO.FileShare.ReadWrite)
            pdfXml.Save(fs)
            fs.Close()
        Next


    End Sub
#End Region
#End Region

#Region "Restore Points"
    ''' <summary>
    ''' Copies the three data files into RestorePoint under a name proposed from the current time,
    ''' which the user can edit in frmRecoveryFileName. An empty name skips the copy.
    ''' </summary>
    Private Sub MenuCreatePoint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuCreatePoint.Click
        If System.IO.Directory.Exists(pathSettings & "\RestorePoint") = False Then
            System.IO.Directory.CreateDirectory(pathSettings & "\RestorePoint")
        End If

        'NOTE: Create a Folder Inside if not exists
        Dim newMonth As String

        ' Month, day, hour and minute are padded to two digits, so month 3 becomes 03 and minute 5
        ' becomes 05, giving names in the form MM-dd-yyyy at HH mm.
        If Now.Month.ToString.Length = 1 Then
            newMonth = "0" & Now.Month
        Else
            newMonth = "" & Now.Month
        End If

        Dim newDay As String
        If Now.Day.ToString.Length = 1 Then
            newDay = "0" & Now.Day
        Else
            newDay = "" & Now.Day
        End If

        Dim newHour As String
        ' Now.Hour runs from 0 to 23, so the hour part is in 24-hour form.
        If Now.Hour.ToString.Length = 1 Then
            newHour = "0" & Now.Hour
        Else
            newHour = "" & Now.Hour
        End If

        Dim newMinute As String
        If Now.Minute.ToString.Length = 1 Then
            newMinute = "0" & Now.Minute
        Else
            newMinute = "" & Now.Minute
        End If

        Dim myfrm As New frmRecoveryFileName
        myfrm.FileName = newMonth & "-" & newDay & "-" & Now.Year & " at " & newHour & " " & newMinute
        myfrm.ShowDialog()
        If myfrm.FileName <> "" Then
            Dim newpath As String = pathSettings & "\RestorePoint\Mats_" & myfrm.FileName & ".xml"
            Dim newpath1 As String = pathSettings & "\RestorePoint\CuttingParameter_" & myfrm.FileName & ".xml"
            Dim newpath2 As String = pathSettings & "\RestorePoint\MatDBCorrections_" & myfrm.FileName & ".xml"

            ' Only the Mats copy is checked. Because the proposed name changes once a minute, two
            ' points made within the same minute clash unless the name is edited.
            If System.IO.File.Exists(newpath) = True Then
                MsgBox(MLingua(8, "The file already exists! You can create a restore point for minute"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            'NOTE: Posso creare un restore point solo ogni minuto, differenza di nome file

            System.IO.File.Copy(pathSettings & "\settings\mats.xml", newpath, False)
            System.IO.File.Copy(pathSettings & "\settings\cuttingparameter.xml", newpath1, False)
            ' File.Copy with False throws when the target already exists, so a leftover
            ' CuttingParameter or MatDBCorrections file with this name stops the copy part way.
            System.IO.File.Copy(pathSettings & "\settings\MatDBCorrections.xml", newpath2, False)
            MsgBox(MLingua(9, "Restore point created!"), MsgBoxStyle.Information)
        End If
    End Sub

    ''' <summary>
    ''' The dialog is kept off the taskbar. The list is reloaded because a restore can replace the
    ''' data files.
    ''' </summary>
    Private Sub MenuRestorePoint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuRestorePoint.Click
        Dim frm As New frmRestorePoint
        frm.ShowInTaskbar = False
        frm.ShowDialog()
        'NOTE: Prevengo dal non visualizzare la schermata delle scelte di programma
        LoadMat()
    End Sub

#End Region


#Region "Menu"

#Region "Menu File"
    Private Sub MenuExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuExit.Click
        ' Closing runs frmMatDB_Closing, which may write the change marker.
        If MsgBox(MLingua(10, "Exit from Mat Database?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
        Me.Close()
    End Sub
#End Region

#End Region

#Region "Form Fuctions"

    ''' <summary>
    ''' Behaves like MenuExit_Click: asks for confirmation, then closes.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        If MsgBox(MLingua(10, "Exit from Mat Database?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
        Me.Close()
    End Sub

    ''' <summary>
    ''' A double-click opens MatSel in the editor just as cmdEditMat_Click does, then reloads.
    ''' </summary>
    Private Sub DataGridMats_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles DataGridMats.MouseDoubleClick
        Dim frm As New frmEditMat
        frm.Owner = Me
        frm.Left = Me.Left
        frm.Top = Me.Top
        frm.ShowInTaskbar = False
        frm.CurrentMat = MatSel
        frm.ShowDialog()
        LoadMat()
    End Sub

#End Region

#Region "Other Events"
    ''' <summary>
    ''' Keeps the current mats and cuttingparameter files as -old copies, overwriting earlier ones,
    ''' then replaces both with the Initial files from the settings root. MatDBCorrections.xml is
    ''' left as it is.
    ''' </summary>
    Private Sub MenuRestoreInitial_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MenuRestoreInitial.Click
        If MsgBox(MLingua(11, "Restore Mat Database to initial configuration?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub

        System.IO.File.Copy(pathSettings & "\settings\mats.xml", pathSettings & "\settings\mats-old.xml", True)
        System.IO.File.Copy(pathSettings & "\settings\cuttingparameter.xml", pathSettings & "\settings\cuttingparameter-old.xml", True)
        System.IO.File.Copy(pathSettings & "\InitialMats.xml", pathSettings & "\settings\mats.xml", True)
        System.IO.File.Copy(pathSettings & "\InitialCuttingParameter.xml", pathSettings & "\settings\cuttingparameter.xml", True)
        LoadMat()
    End Sub

    Private Sub help()
        ' Opens the help page for this window.
        OpenHelp(HelpTypes.Helpmatdb)
    End Sub

    ''' <summary>
    ''' Queues an empty handler at Background priority and waits for it. Invoke returns only after
    ''' higher-priority work such as layout and rendering has run, so the window can repaint in the
    ''' middle of a long handler.
    ''' </summary>
    Public Shared Sub DoEvents(dispatch As System.Windows.Threading.Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Does nothing; it exists only to be queued by DoEvents.
    ''' </summary>
    Private Shared Sub DoEventsHandler()
        ' no op
    End Sub

#End Region

#Region "PREFERITE-IGNORATE"


#Region "DataGrid Clicks"
    ''' <summary>
    ''' Toggles Preferite on the selected Mat, writes only that material with Mat.SaveMat, and
    ''' refreshes the grid so the new value shows. The list is not reloaded, so the current filter
    ''' and selection stay as they were.
    ''' </summary>
    Private Sub PreferiteColumnClick(sender As Object, e As RoutedEventArgs)

        'ASSOCIO AL MAT IL VALORE CORRETTO DI PREFERITE
        Dim tmat As Mat = DataGridMats.SelectedItem
        tmat.Preferite = Not tmat.Preferite

        'SALVO IL FILE
        Mat.SaveMat(pathSettings & "\settings\mats.xml", DataGridMats.SelectedItem)

        'REFRESH VIEW DATAGRID
        DataGridMats.Items.Refresh()
    End Sub
#End Region

    ''' <summary>
    ''' Toggles the favourites view, swaps the star image, saves the flag as the text True or False
    ''' to the _matdbview.ini file read at load, and reloads the grid with the new flag.
    ''' </summary>
    Private Sub cmdPref_Click(sender As Object, e As RoutedEventArgs) Handles cmdPref.Click

        If ViewPreferites = True Then
            ViewPreferites = False
            Me.imgViewPref.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/starempty.png", UriKind.Relative))
            System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\_matdbview.ini", False)
        Else
            ViewPreferites = True
            Me.imgViewPref.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/starfilled.png", UriKind.Relative))
            System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\_matdbview.ini", True)
        End If
        LoadMat()

    End Sub

#End Region

    'Materials Sharing
    Private Sub cmdShare_Click(sender As Object, e As RoutedEventArgs) Handles cmdShare.Click
        ' Shows a wait cursor while sharing. Per the messages shown, result 1 means shared, 0
        ' sharing unavailable, -1 a connection failure and -2 a sharing error; any other result
        ' shows nothing. The arrow cursor is restored afterwards.
        Me.Cursor = Cursors.Wait
        Select Case VStudioClassFW4.MDB_WebApi.ShareMats(VSettings.SharingCode, pathSettings & "\settings\mats.xml")
            Case 1
                MsgBox(MLingua(13, "*MDB Shared"))
            Case 0
                MsgBox(MLingua(14, "*MDB Sharing not available"), MsgBoxStyle.Critical)
            Case -1
                MsgBox(MLingua(12, "*Internet connection failure"), MsgBoxStyle.Critical)
            Case -2
                MsgBox(MLingua(15, "*MDB Sharing error"), MsgBoxStyle.Critical)
        End Select

        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Downloads the shared materials, merges them into mats.xml and reloads. Nothing happens when
    ''' the download returns Nothing or an empty string.
    ''' </summary>
    Private Sub cmdDownLoad_Click(sender As Object, e As RoutedEventArgs) Handles cmdDownLoad.Click
        Dim xmlDownload As String
        xmlDownload = VStudioClassFW4.MDB_WebApi.DownloadMats(VSettings.SharingCode)

        If xmlDownload IsNot Nothing AndAlso xmlDownload <> "" Then

            'Scrive l'XML all'interno della cartella del Programma
            IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\tmpMats.xml", xmlDownload)

            ' tlista is the local file and listaNew the downloaded data, written first to
            ' tmpMats.xml in the executable folder so Mat.LoadFromFile can read it.
            Dim tlista As List(Of Mat) = Mat.LoadFromFile(pathSettings & "\settings\mats.xml", False)
            Dim listaNew As List(Of Mat) = Mat.LoadFromFile(My.Application.Info.DirectoryPath & "\tmpMats.xml", False)

            'Update Mats
            For Each m As Mat In listaNew
                Dim matnewi As Mat = m
                ' Matching is by exact MatCode. A code not in the local file is inserted into the
                ' file at once; an existing one has only the listed fields overwritten in memory,
                ' so fields such as the Feeder times and Preferite keep their local values.
                Dim matOld As Mat = tlista.Find(Function(p) p.MatCode = matnewi.MatCode)

                If matOld Is Nothing Then
                    Mat.InsertNewMat(pathSettings & "\settings\mats.xml", matnewi)
                Else
                    matOld.BladeCode = matnewi.BladeCode
                    matOld.Brand = matnewi.Brand
                    matOld.Color = matnewi.Color
                    matOld.Description = matnewi.Description
                    matOld.Thickness = matnewi.Thickness
                    matOld.FeederSeparator = matnewi.FeederSeparator
                    matOld.FeederTilt = matnewi.FeederTilt
                    matOld.FirstPassPercent = matnewi.FirstPassPercent
                    matOld.HeadPressure = matnewi.HeadPressure
                    matOld.Note = matnewi.Note
                    matOld.ThicknessUM = matnewi.ThicknessUM
                End If
            Next

            ' Every local material is saved back, changed or not. Newly inserted ones are already
            ' in the file and are not in tlista.
            For Each m As Mat In tlista
                Mat.SaveMat(pathSettings & "\settings\mats.xml", m)
            Next

            'Reload Materials
            LoadMat()

            ' Records the update time in _LastMatsUpdate.Date and greys the download icon until
            ' the next check finds an update.
            IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\_LastMatsUpdate.Date", Now.ToString)

            Me.imgDownload.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/syncrogray.ico", UriKind.Relative))
            MsgBox(MLingua(16, "*Materials Updated"))

        End If

    End Sub

End Class
