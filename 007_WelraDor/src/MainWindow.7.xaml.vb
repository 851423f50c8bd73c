' Keeps several settings in XML files under VariabiliGlobali.PathSettings: the G0 speeds of the
' selected machine model, a list of restore-point files, and two parallel tables of default sizes
' for mats and openings, stored in DefaultMats.xml and DefaultOpenings.xml. For each table, a
' loader reads every MatSizes element into a list bound to a DataGrid. The grid's selection
' handler copies the chosen row into the edit controls and into a shared selection field. Insert,
' update and delete routines rewrite the file, then the button handlers call the loader again so
' the grid mirrors the file, and restore a selection afterwards. Openings reuse the MatSizes
' element name and the DefaultSizes type.
Imports System.Xml
Imports System.ComponentModel
Imports System.Windows.Media.Animation
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Timers
Imports System.Xml.Linq
Imports inirionAPI
Imports dorvoNix
Imports EventControls
Imports System.Windows.Controls
Imports System.Collections.Generic
Imports System.Windows


Partial Public Class MainWindow
    Inherits Window


    Private Sub SalvaVelocitàG0()

        ' Only the first model whose Selected value converts to True is changed, and the file is
        ' saved before leaving the loop. If no model is selected, nothing is written. The
        ' conversion from text to Boolean is late-bound, so text that is neither a boolean word
        ' nor a number throws.
        Dim xmlFile As XDocument = XDocument.Load(VariabiliGlobali.PathSettings & "\settings\machinemodels.xml")

        For Each upg As Object In xmlFile.Descendants("MachineModels")
            If upg.Element("Selected").Value Then
                ' CLng throws on non-numeric text and rounds fractions to the nearest even number,
                ' so "2.5" is stored as 2.
                upg.Element("Velocità_G0").SetValue(CLng(updSpeedG0.Text))
                upg.Element("Velocità_G0_Park").SetValue(CLng(updSpeedG0Park.Text))
                xmlFile.Save(VariabiliGlobali.PathSettings & "\settings\machinemodels.xml")
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lists only file names, not full paths, from the RestorePoint folder that begin with the
    ''' prefix. The StartsWith comparison is case-sensitive.
    ''' </summary>
    Private Sub loadRestorePointInList(Optional ByVal StartW As String = "Settings-")
        Dim fileEntries As String()
        Dim fInfo As FileInfo
        lstRestorePoint.Items.Clear()
        fileEntries = Directory.GetFiles(VariabiliGlobali.PathSettings & "\RestorePoint")
        For Each fileName As String In fileEntries
            fInfo = New FileInfo(fileName)
            If fInfo.Name.ToString().StartsWith(StartW) = True Then
                lstRestorePoint.Items.Add(fInfo.Name)
            End If

        Next
        ' Switches to the first outer tab and then to the restore-point page so the refreshed list
        ' is visible.
        TabEsterno.SelectedIndex = 0
        TabPreferences.SelectedItem = TabItemRestorePoint
    End Sub

    ''' <summary>
    ''' Rebuilds ListaMats from every MatSizes element. Val reads the leading number with a period
    ''' as separator, so "12.5" gives 12.5 in any culture and empty text gives 0. A missing child
    ''' element throws, and the message box reports it.
    ''' </summary>
    Private Sub LoadDefMatInGridFromFile()
        Try
            ListaMats.Clear()
            Dim Xmls As XDocument = XDocument.Load(VariabiliGlobali.PathSettings & "\DefaultMats.xml")

            ListaMats = (From mats In Xmls.Descendants("MatSizes")
                         Select New DefaultSizes With
                            {
                                .Description = mats.Element("Description").Value,
                                .SizeX = Val(mats.Element("SizeX").Value),
                                .SizeY = Val(mats.Element("SizeY").Value),
                                .Um = mats.Element("Um").Value,
                                .IsDefault = mats.Element("IsDefault").Value
                            }).ToList()

            DataGridDefMatSizes.ItemsSource = ListaMats
            ' Setting index 0 raises SelectionChanged, which fills the edit fields with the first
            ' row.
            DataGridDefMatSizes.SelectedIndex = 0

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' MatSel is the row that UpdateSelectedMAt and DeleteSelectedMat later use to find the XML
    ''' element by description. Any error, such as a Nothing selection while the grid is rebuilt, is
    ''' swallowed.
    ''' </summary>
    Private Sub DataGridDefMatSizes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DataGridDefMatSizes.SelectionChanged
        Try
            Dim dg As DataGrid = DirectCast(sender, DataGrid)
            MatSel = dg.SelectedItem
            txtDefMatDescr.Text = MatSel.Description
            txtDefMatSizeX.Text = MatSel.SizeX
            txtDefMatSizeY.Text = MatSel.SizeY
            ' Units are matched case-sensitively; any other text leaves the combo box as it was.
            Select Case MatSel.Um
                Case "mm"
                    cboDefMatUnit.SelectedItem = cboItemDefMatMM
                Case "Cm"
                    cboDefMatUnit.SelectedItem = cboItemDefMatCm
                Case "inch"
                    cboDefMatUnit.SelectedItem = cboItemDefMatInch

            End Select

            ' Any non-zero IsDefault value checks the box.
            If MatSel.IsDefault = 0 Then
                chkDefMatDef.IsChecked = False
            Else
                chkDefMatDef.IsChecked = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Refuses a new default row when ListaMats already holds one, and refuses a description
    ''' already in ListaMats using an exact string comparison. ListaMats itself is not changed here;
    ''' callers reload it from the file.
    ''' </summary>
    Private Sub InsertNewDefMat(ByVal newMat As DefaultSizes)
        If newMat.IsDefault = True Then
            Dim gt As DefaultSizes
            For Each gt In ListaMats
                If gt.IsDefault = True Then
                    MsgBox("You have already choose a default mat", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            Next
        End If
        Dim ms As DefaultSizes
        For Each ms In ListaMats
            If ms.Description = newMat.Description Then
                MsgBox(Lingua.MLingua(14, "You have already a mat with this description"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        Next


        ' The read stream is closed in Finally before the same file is reopened for writing.
        ' Setting XmlResolver to Nothing stops external resources from being fetched during Load.
        Dim fs As New FileStream(VariabiliGlobali.PathSettings & "\DefaultMats.xml", FileMode.Open, System.IO.FileAccess.Read, FileShare.ReadWrite)
        Dim doc As New System.Xml.XmlDocument()
        doc.XmlResolver = Nothing
        Try
            doc.Load(fs)
        Finally
            fs.Close()
        End Try

        Dim newElem As System.Xml.XmlElement = doc.CreateElement("MatSizes")

        Dim newElemDes As System.Xml.XmlElement = doc.CreateElement("Description")
        newElemDes.InnerText = newMat.Description
        newElem.AppendChild(newElemDes)
        Dim newElemSizeX As System.Xml.XmlElement = doc.CreateElement("SizeX")
        ' Str adds a leading space to positive numbers, so 120 is written as " 120"; Val ignores
        ' that space when reloading.
        newElemSizeX.InnerText = Str(newMat.SizeX)
        newElem.AppendChild(newElemSizeX)
        Dim newElemSizeY As System.Xml.XmlElement = doc.CreateElement("SizeY")
        newElemSizeY.InnerText = Str(newMat.SizeY)
        newElem.AppendChild(newElemSizeY)
        Dim newElemUm As System.Xml.XmlElement = doc.CreateElement("Um")
        newElemUm.InnerText = newMat.Um
        newElem.AppendChild(newElemUm)
        Dim newElemIsDef As System.Xml.XmlElement = doc.CreateElement("IsDefault")
        newElemIsDef.InnerText = newMat.IsDefault
        newElem.AppendChild(newElemIsDef)

        ' Inserting after LastChild puts the new row at the end, and cmdNewDefMat_Click relies on
        ' this when it selects the last grid item.
        doc.DocumentElement.InsertAfter(newElem, doc.DocumentElement.LastChild)

        ' Truncate empties the existing file before saving and throws if the file does not exist.
        Dim files As New FileStream(VariabiliGlobali.PathSettings & "\DefaultMats.xml", FileMode.Truncate, FileAccess.Write, FileShare.ReadWrite)
        doc.Save(files)
        files.Close()

    End Sub

    ''' <summary>
    ''' Removes the first element whose description matches MatSel and whose IsDefault equals 0, so
    ''' the default row is never removed here. MatSel is cleared whether or not the user confirms.
    ''' </summary>
    Private Sub DeleteSelectedMat()
        Dim xmlFile As XDocument
        If MatSel IsNot Nothing Then
            If MsgBox(Lingua.MLingua(20, "Sure to delete selected item?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                xmlFile = XDocument.Load(VariabiliGlobali.PathSettings & "\DefaultMats.xml")

                For Each mats As Object In xmlFile.Descendants("MatSizes")
                    ' The late-bound comparison of the text with the number 0 is numeric, so "0"
                    ' and " 0" both match.
                    If mats.Element("Description").Value = MatSel.Description AndAlso mats.Element("IsDefault").Value = 0 Then
                        CType(mats.Element("Description"), XElement).Parent.Remove()
                        xmlFile.Save(VariabiliGlobali.PathSettings & "\DefaultMats.xml")
                        Exit For
                    End If
                Next
                MatSel = Nothing
            Else
                MatSel = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the edited row is default, the loop walks the file: it clears the first element holding
    ''' "1", saves, and stops. Every element passed before that resets in-memory rows marked "1",
    ''' except the one with the new description. Example: with A as default and B selected, A is
    ''' first, so it becomes "0" and is saved, and B is then written with 1.
    ''' </summary>
    Private Sub UpdateSelectedMAt(ByVal mat As DefaultSizes)

        If mat.IsDefault = True Then
            Dim xF As XDocument = XDocument.Load(VariabiliGlobali.PathSettings & "\DefaultMats.xml")
            For Each def As Object In xF.Descendants("MatSizes")
                If def.Element("IsDefault").Value = "1" Then
                    def.Element("IsDefault").SetValue("0")
                    xF.Save(VariabiliGlobali.PathSettings & "\DefaultMats.xml")
                    Exit For
                Else
                    Dim ms As DefaultSizes
                    For Each ms In ListaMats
                        If ms.IsDefault = "1" And ms.Description <> mat.Description Then
                            ms.IsDefault = "0"
                        End If
                    Next
                End If
            Next
        End If

        ' Reloading picks up the default flag saved just above.
        Dim xmlFile As XDocument = XDocument.Load(VariabiliGlobali.PathSettings & "\DefaultMats.xml")

        For Each mats As Object In xmlFile.Descendants("MatSizes")
            ' The element is found by the description it had when it was selected, which is what
            ' allows renaming.
            If mats.Element("Description").Value = MatSel.Description Then
                mats.Element("Description").SetValue(mat.Description)
                mats.Element("SizeX").SetValue(Str(mat.SizeX))
                mats.Element("SizeY").SetValue(Str(mat.SizeY))
                mats.Element("Um").SetValue(mat.Um)
                mats.Element("IsDefault").SetValue(mat.IsDefault)
                xmlFile.Save(VariabiliGlobali.PathSettings & "\DefaultMats.xml")
                Exit For

            End If
        Next

    End Sub

    ''' <summary>
    ''' Acts only when the description box is not empty. It then overwrites the description with a
    ''' placeholder and unchecks the default box, so a second click is refused while a row with that
    ''' placeholder exists.
    ''' </summary>
    Private Sub cmdNewDefMat_Click(sender As Object, e As RoutedEventArgs) Handles cmdNewDefMat.Click

        If txtDefMatDescr.Text <> "" Then
            txtDefMatDescr.Text = "New Default Mat Size"

            chkDefMatDef.IsChecked = False
            Dim newMat As DefaultSizes = New DefaultSizes(txtDefMatDescr.Text, txtDefMatSizeX.Text, txtDefMatSizeY.Text, cboDefMatUnit.Text, IIf(chkDefMatDef.IsChecked, 1, 0))

            InsertNewDefMat(newMat)
            LoadDefMatInGridFromFile()

            ' The last row is the new one only if the insert was accepted; otherwise the last
            ' existing row is selected.
            DataGridDefMatSizes.SelectedIndex = DataGridDefMatSizes.Items.Count - 1
            DataGridDefMatSizes.ScrollIntoView(DataGridDefMatSizes.Items(DataGridDefMatSizes.Items.Count - 1))

            txtDefMatDescr.Focus()
            txtDefMatDescr.SelectAll()
        End If
    End Sub


    ''' <summary>
    ''' After deleting and reloading, the previous row is selected, so index 3 leads to 2, while 0
    ''' or -1 leads to 0.
    ''' </summary>
    Private Sub cmdDelDefMat_Click(sender As Object, e As RoutedEventArgs) Handles cmdDelDefMat.Click

        Dim idx As Long = DataGridDefMatSizes.SelectedIndex

        DeleteSelectedMat()
        LoadDefMatInGridFromFile()

        If idx - 1 < 0 Then
            DataGridDefMatSizes.SelectedIndex = 0
        Else
            DataGridDefMatSizes.SelectedIndex = idx - 1
        End If


    End Sub


    Private Sub cmdOkDefMat_Click(sender As Object, e As RoutedEventArgs) Handles cmdOkDefMat.Click
        Dim idx As Long = DataGridDefMatSizes.SelectedIndex
        ' IIf maps the checkbox to 1 or 0, and the size text boxes feed the DefaultSizes
        ' constructor.
        Dim newMat As DefaultSizes = New DefaultSizes(txtDefMatDescr.Text, txtDefMatSizeX.Text, txtDefMatSizeY.Text, cboDefMatUnit.Text, IIf(chkDefMatDef.IsChecked, 1, 0))

        UpdateSelectedMAt(newMat)

        LoadDefMatInGridFromFile()

        ' Restores the index taken before the reload, because reloading resets the selection to 0.
        DataGridDefMatSizes.SelectedIndex = idx

        ' Appends "OK" to a marker file, which AppendAllText creates if it is missing.
        File.AppendAllText(VariabiliGlobali.PathSettings & "\SettingChanged.ok", "OK")
    End Sub


    ''' <summary>
    ''' Mirrors LoadDefMatInGridFromFile for DefaultOpenings.xml, filling ListaOpen and the openings
    ''' grid.
    ''' </summary>
    Private Sub LoadDefOpenInGridFromFile()
        Try
            ListaOpen.Clear()
            Dim Xmls As XDocument = XDocument.Load(VariabiliGlobali.PathSettings & "\DefaultOpenings.xml")

            ListaOpen = (From mats In Xmls.Descendants("MatSizes")
                         Select New DefaultSizes With
                            {
                                .Description = mats.Element("Description").Value,
                                .SizeX = Val(mats.Element("SizeX").Value),
                                .SizeY = Val(mats.Element("SizeY").Value),
                                .Um = mats.Element("Um").Value,
                                .IsDefault = mats.Element("IsDefault").Value
                            }).ToList()

            DataGridDefOpeningSizes.ItemsSource = ListaOpen
            DataGridDefOpeningSizes.SelectedIndex = 0

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' OpenSel plays the same role for the opening routines that MatSel plays for mats.
    ''' </summary>
    Private Sub DataGridDefOpenigsSizes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DataGridDefOpeningSizes.SelectionChanged
        Try
            Dim dg As DataGrid = DirectCast(sender, DataGrid)
            OpenSel = dg.SelectedItem
            txtDefOpenDescr.Text = OpenSel.Description
            txtDefOpenSizeX.Text = OpenSel.SizeX
            txtDefOpenSizeY.Text = OpenSel.SizeY
            Select Case OpenSel.Um
                Case "mm"
                    cboDefOpenUnit.SelectedItem = cboItemDefOpenMM
                Case "Cm"
                    cboDefOpenUnit.SelectedItem = cboItemDefOpenCm
                Case "inch"
                    cboDefOpenUnit.SelectedItem = cboItemDefOpenInch

            End Select

            If OpenSel.IsDefault = 0 Then
                chkDefOpenDef.IsChecked = False
            Else
                chkDefOpenDef.IsChecked = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same default and duplicate-description checks against ListaOpen, then appends a
    ''' row to DefaultOpenings.xml.
    ''' </summary>
    Private Sub InsertNewDefOpen(ByVal newOpen As DefaultSizes)
        If newOpen.IsDefault = True Then
            Dim gt As DefaultSizes
            For Each gt In ListaOpen
                If gt.IsDefault = True Then
                    MsgBox("You have already choose a default opening", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            Next
        End If
        Dim ms As DefaultSizes
        For Each ms In ListaOpen
            If ms.Description = newOpen.Description Then
                MsgBox(Lingua.MLingua(15, "You have already a opening with this description"), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
        Next


        ' The read stream is closed before the file is reopened with Truncate below, so the two
        ' streams never overlap.
        Dim fs As New FileStream(VariabiliGlobali.PathSettings & "\DefaultOpenings.xml", FileMode.Open, System.IO.FileAccess.Read, FileShare.ReadWrite)
        Dim doc As New System.Xml.XmlDocument()
        doc.XmlResolver = Nothing
        Try
            doc.Load(fs)
        Finally
            fs.Close()
        End Try

        Dim newElem As System.Xml.XmlElement = doc.CreateElement("MatSizes")

        Dim newElemDes As System.Xml.XmlElement = doc.CreateElement("Description")
        newElemDes.InnerText = newOpen.Description
        newElem.AppendChild(newElemDes)
        Dim newElemSizeX As System.Xml.XmlElement = doc.CreateElement("SizeX")
        newElemSizeX.InnerText = Str(newOpen.SizeX)
        newElem.AppendChild(newElemSizeX)
        Dim newElemSizeY As System.Xml.XmlElement = doc.CreateElement("SizeY")
        newElemSizeY.InnerText = Str(newOpen.SizeY)
        newElem.AppendChild(newElemSizeY)
        Dim newElemUm As System.Xml.XmlElement = doc.CreateElement("Um")
        newElemUm.InnerText = newOpen.Um
        newElem.AppendChild(newElemUm)
        Dim newElemIsDef As System.Xml.XmlElement = doc.CreateElement("IsDefault")
        newElemIsDef.InnerText = newOpen.IsDefault
        newElem.AppendChild(newElemIsDef)

        ' Appending keeps the new opening last, in the same way as for mats.
        doc.DocumentElement.InsertAfter(newElem, doc.DocumentElement.LastChild)

        Dim files As New FileStream(VariabiliGlobali.PathSettings & "\DefaultOpenings.xml", FileMode.Truncate, FileAccess.Write, FileShare.ReadWrite)
        doc.Save(files)
        files.Close()


    End Sub

    ''' <summary>
    ''' Deletes like DeleteSelectedMat, but the IsDefault test here compares text, so only the exact
    ''' text "0" matches.
    ''' </summary>
    Private Sub DeleteSelectedOpen()
        Dim xmlFile As XDocument
        If OpenSel IsNot Nothing Then
            If MsgBox(Lingua.MLingua(21, "Sure to delete selected item?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                xmlFile = XDocument.Load(VariabiliGlobali.PathSettings & "\DefaultOpenings.xml")
                For Each mats As Object In xmlFile.Descendants("MatSizes")
                    If mats.Element("Description").Value = OpenSel.Description AndAlso mats.Element("IsDefault").Value = "0" Then
                        CType(mats.Element("Description"), XElement).Parent.Remove()
                        xmlFile.Save(VariabiliGlobali.PathSettings & "\DefaultOpenings.xml")
                        Exit For
                    End If
                Next
                OpenSel = Nothing
            Else
                OpenSel = Nothing
            End If
        End If
    End Sub


End Class
