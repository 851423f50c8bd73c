' Handles events for the settings window: folder pickers, tool pickers for the kiss and drop
' images, per-tool wait-time defaults, and a tab of tool accessories. Accessories live in the
' shared lstToolAccessories list. Every add, edit, delete or import changes that list first, then
' rewrites ToolAccessories.xml from the whole list, then rebuilds a grid. The main grid is
' filtered from memory, while dgrdToolAcc2 is reloaded from the file, so it shows only what was
' last written. Before deleting an accessory, the code checks the correction files and the three
' settings objects for any use of it.
Imports System.Windows.Controls.Primitives
Imports VStudioClass
Imports <xmlns:ns="http://schemas.microsoft.com/office/excel/2006/main">
Imports System.Xml.Linq
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Each time the grid loads, ImpostaLingua gets the tab control and the window title.
    ''' </summary>
    Private Sub Grid702_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Grid702.Loaded
        ImpostaLingua(Me.TabControl1, Me.Title)

    End Sub

    ''' <summary>
    ''' The PDF path is built from the application's own folder. Nothing catches the exception
    ''' Process.Start raises if helpMirror.pdf is missing there.
    ''' </summary>
    Private Sub Image1_MouseLeftButtonDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Image1.MouseLeftButtonDown
        System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\" & "helpMirror.pdf")
    End Sub

    ''' <summary>
    ''' Keeps the box checked. Any click that leaves it unchecked sets it back at once.
    ''' </summary>
    Private Sub cbxToolDefault_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cbxToolDefault.Click
        If cbxToolDefault.IsChecked = False Then cbxToolDefault.IsChecked = True

    End Sub

    ''' <summary>
    ''' The text box changes only when the dialog returns OK. Cancel keeps the previous path.
    ''' </summary>
    Private Sub cmdImportPath_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdImportPath.Click
        Dim d As New Forms.FolderBrowserDialog
        If d.ShowDialog() = Forms.DialogResult.OK Then txtImportPath.Text = d.SelectedPath

    End Sub

    ''' <summary>
    ''' First finds the selected machine model in the settings folder. Then it fills in wait times
    ''' for tools in listaTools, and writes every tool's three wait times back into tools.xml. If no
    ''' model is selected, mothermodel stays Nothing, and the first tool that meets the condition
    ''' below throws.
    ''' </summary>
    Private Sub VerificaTempiValidi()
        Dim mothermodel As MachineModel
        Dim pList As List(Of MachineModel) = MachineModel.GetMachineList(PathSettings & "\settings")
        For Each m As MachineModel In pList
            ' The first selected model wins, and any later selected models are ignored.
            If m.Selected Then mothermodel = m : Exit For
        Next


        For Each t In listaTools

            ' All three values must equal -1000 for the tool to take the model's times. For
            ' example, Alta = -1000 and Bassa = 200 leaves all three values of that tool
            ' unchanged.
            If t.Tempo_Attesa_Lama_Alta = -1000 And t.Tempo_Attesa_Lama_Bassa = -1000 And t.Tempo_Attesa_Lama_Bassa_Corners = -1000 Then

                t.Tempo_Attesa_Lama_Alta = mothermodel.Tempo_Attesa_Lama_Alta
                t.Tempo_Attesa_Lama_Bassa = mothermodel.Tempo_Attesa_Lama_Bassa
                t.Tempo_Attesa_Lama_Bassa_Corners = mothermodel.Tempo_Attesa_Lama_Bassa_Corners
            End If
        Next


        ' The file is loaded once, and the XDocument is changed in memory for all tools.
        Dim doc As XDocument = XDocument.Load(PathSettings & "\settings\tools.xml")

        For Each val As Tools In listaTools
            ' rItem is typed Object, so Element and Value are late-bound. A Tools element without
            ' a ToolCode child throws at the comparison.
            For Each rItem As Object In doc.Descendants("Tools")
                If rItem.Element("ToolCode").Value = val.ToolCode Then
                    With val
                        ' SetValue stores each number as its text form in the existing child
                        ' element. A missing child element throws.
                        rItem.Element("Tempo_Attesa_Lama_Alta").SetValue(.Tempo_Attesa_Lama_Alta)
                        rItem.Element("Tempo_Attesa_Lama_Bassa").SetValue(.Tempo_Attesa_Lama_Bassa)
                        rItem.Element("Tempo_Attesa_Lama_Bassa_Corners").SetValue(.Tempo_Attesa_Lama_Bassa_Corners)
                    End With

                    'salviamo il doc (basta farlo una volta, ma intanto...)
                    doc.Save(PathSettings & "\settings\tools.xml")
                    ' Only the first element with a matching ToolCode is updated. A tool with no
                    ' matching element is not added to the file.
                    Exit For
                End If

            Next
        Next


    End Sub

    Private Sub cmdHotFolderPath_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdHotFolderPath.Click
        Dim d As New Forms.FolderBrowserDialog
        If d.ShowDialog() = Forms.DialogResult.OK Then txtHotFolderPath.Text = d.SelectedPath

    End Sub

#Region "Intelligent Perforate Tools"

    ''' <summary>
    ''' Opens the SceltaTooldet picker with the current tooltip as OldTool. That is the full "code -
    ''' description" text set by an earlier choice, not the bare code. The picker, icon, tooltip and
    ''' Tag are set up the same way in the five handlers below. Only the target image and
    ''' TipoDiTaglio (12 or 13) change.
    ''' </summary>
    Private Sub cmdCRKiss_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCRKiss.Click
        Dim t As New SceltaTooldet

        t.TipoDiTaglio = 12
        t.OldTool = imgCRKiss.ToolTip()
        If t.OldTool Is Nothing Then t.OldTool = ""

        If Not t.TipoDiTaglio = "" Then
            t.ShowDialog()
            ' An empty ChosenCode means no tool was picked, and the image keeps its icon, tooltip
            ' and Tag.
            If Not t.ChosenCode = "" Then
                ' The icon is a relative pack URI under /images/, named by
                ' Utility.GetToolIconName, so that name must exist as an image resource.
                imgCRKiss.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(t.ChosenCode) & ".ico", UriKind.Relative))
                ' Replace strips any "code - " prefix already in Description, so it is not
                ' doubled. For example, code T7 with description "T7 - blade" gives "T7 - blade",
                ' not "T7 - T7 - blade".
                imgCRKiss.ToolTip = t.ChosenCode & " - " & t.Description.Replace(t.ChosenCode & " - ", "").Trim()
                ' Tag keeps the bare code, while the tooltip keeps the display text.
                imgCRKiss.Tag = t.ChosenCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as cmdCRKiss_Click, with TipoDiTaglio 13 and imgCRDrop.
    ''' </summary>
    Private Sub cmdCRDrop_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCRDrop.Click
        Dim t As New SceltaTooldet

        t.TipoDiTaglio = 13
        t.OldTool = imgCRDrop.ToolTip()
        If t.OldTool Is Nothing Then t.OldTool = ""

        If Not t.TipoDiTaglio = "" Then
            t.ShowDialog()
            If Not t.ChosenCode = "" Then
                imgCRDrop.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(t.ChosenCode) & ".ico", UriKind.Relative))
                imgCRDrop.ToolTip = t.ChosenCode & " - " & t.Description.Replace(t.ChosenCode & " - ", "").Trim()
                imgCRDrop.Tag = t.ChosenCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as cmdCRKiss_Click, with TipoDiTaglio 12 and imgEBKiss.
    ''' </summary>
    Private Sub cmdEBKiss_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdEBKiss.Click
        Dim t As New SceltaTooldet

        t.TipoDiTaglio = 12
        t.OldTool = imgEBKiss.ToolTip()
        If t.OldTool Is Nothing Then t.OldTool = ""

        If Not t.TipoDiTaglio = "" Then
            t.ShowDialog()
            If Not t.ChosenCode = "" Then
                imgEBKiss.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(t.ChosenCode) & ".ico", UriKind.Relative))
                imgEBKiss.ToolTip = t.ChosenCode & " - " & t.Description.Replace(t.ChosenCode & " - ", "").Trim()
                imgEBKiss.Tag = t.ChosenCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as cmdCRKiss_Click, with TipoDiTaglio 13 and imgEBDrop.
    ''' </summary>
    Private Sub cmdEBDrop_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdEBDrop.Click
        Dim t As New SceltaTooldet

        t.TipoDiTaglio = 13
        t.OldTool = imgEBDrop.ToolTip()
        If t.OldTool Is Nothing Then t.OldTool = ""

        If Not t.TipoDiTaglio = "" Then
            t.ShowDialog()
            If Not t.ChosenCode = "" Then
                imgEBDrop.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(t.ChosenCode) & ".ico", UriKind.Relative))
                imgEBDrop.ToolTip = t.ChosenCode & " - " & t.Description.Replace(t.ChosenCode & " - ", "").Trim()
                imgEBDrop.Tag = t.ChosenCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as cmdCRKiss_Click, with TipoDiTaglio 12 and imgICKiss.
    ''' </summary>
    Private Sub cmdICKiss_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdICKiss.Click
        Dim t As New SceltaTooldet

        t.TipoDiTaglio = 12
        t.OldTool = imgICKiss.ToolTip()
        If t.OldTool Is Nothing Then t.OldTool = ""

        If Not t.TipoDiTaglio = "" Then
            t.ShowDialog()
            If Not t.ChosenCode = "" Then
                imgICKiss.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(t.ChosenCode) & ".ico", UriKind.Relative))
                imgICKiss.ToolTip = t.ChosenCode & " - " & t.Description.Replace(t.ChosenCode & " - ", "").Trim()
                imgICKiss.Tag = t.ChosenCode
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as cmdCRKiss_Click, with TipoDiTaglio 13 and imgICDrop.
    ''' </summary>
    Private Sub cmdICDrop_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdICDrop.Click
        Dim t As New SceltaTooldet

        t.TipoDiTaglio = 13
        t.OldTool = imgICDrop.ToolTip()
        If t.OldTool Is Nothing Then t.OldTool = ""

        If Not t.TipoDiTaglio = "" Then
            t.ShowDialog()
            If Not t.ChosenCode = "" Then
                imgICDrop.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(t.ChosenCode) & ".ico", UriKind.Relative))
                imgICDrop.ToolTip = t.ChosenCode & " - " & t.Description.Replace(t.ChosenCode & " - ", "").Trim()
                imgICDrop.Tag = t.ChosenCode
            End If
        End If
    End Sub

    Private Sub cboDefCutSide_DropDownOpened(sender As System.Object, e As System.EventArgs) Handles cboDefCutSide.DropDownOpened
        ' This handler enables or disables the two cut-side items from the current tool each
        ' time the dropdown opens.
        cboitemFD.IsEnabled = actualTool.ReverseCut
        cboitemFU.IsEnabled = actualTool.TopSideCut
    End Sub

#End Region

    ''' <summary>
    ''' Opens the form modally, and nothing is read back from it afterwards.
    ''' </summary>
    Private Sub cmdColoriAssociati_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdColoriAssociati.Click
        Dim frmColoriAssociati As New frmColoriAssociati

        frmColoriAssociati.ShowDialog()
    End Sub

#Region "Tool Accessories"

    ''' <summary>
    ''' Reads the accessory code from column 0 of the selected row and finds that accessory in
    ''' lstToolAccessories. ToolAccessories is a class, so the form edits the list's own element,
    ''' and saving the list is enough to keep the change.
    ''' </summary>
    Private Sub ToolAccEditColumnClick(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim dg As System.Windows.Controls.DataGridRow = GetRow(dgrdToolAcc, dgrdToolAcc.SelectedIndex)
        Dim c As DataGridCell = GetCell(dgrdToolAcc, dg, 0)
        ' The cast works only while column 0 renders a TextBlock. Find returns Nothing when no
        ' code matches, and then the form gets Nothing.
        Dim Ta As ToolAccessories = lstToolAccessories.Find(Function(x As ToolAccessories) x.code = CType(c.Content, TextBlock).Text)
        Dim fToolAccessories = New frmToolAccessories With {
            .EditedTool = Ta
        }
        fToolAccessories.ApriPerEdit()

        ' Nothing is written unless the form was confirmed. The grid rebuild resets the selection
        ' to row 0, so the loop looks for the edited code and selects it again.
        If fToolAccessories.Confirmed Then
            ToolAccessories.WriteToXml(PathSettings & "\Settings\ToolAccessories.xml", lstToolAccessories)

            PopolaGrigliaToolAccessories()
            For i As Integer = 0 To dgrdToolAcc.Items.Count - 1
                If dgrdToolAcc.Items(i).Code = Ta.Code Then
                    dgrdToolAcc.SelectedIndex = i
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Asks first, then refuses if AccessorioUsato finds the code in use. An accessory that is in
    ''' use stays in both the list and the file.
    ''' </summary>
    Private Sub ToolAccDeleteColumnClick()
        If MsgBox(MLingua(42, "*Confermi eliminazione accessorio?"), vbYesNo) = MsgBoxResult.Yes Then
            Dim dg As System.Windows.Controls.DataGridRow = GetRow(dgrdToolAcc, dgrdToolAcc.SelectedIndex)
            Dim c As DataGridCell = GetCell(dgrdToolAcc, dg, 0)
            If AccessorioUsato(CType(c.Content, TextBlock).Text) Then
                MsgBox(MLingua(43, "*Accessorio in uso, impossibile eliminarlo"))

                Exit Sub
            End If
            Dim Ta As ToolAccessories = lstToolAccessories.Find(Function(x As ToolAccessories) x.code = CType(c.Content, TextBlock).Text)
            lstToolAccessories.Remove(Ta)

            ' The file is rewritten from the list after the removal, so list and file agree.
            ToolAccessories.WriteToXml(PathSettings & "\Settings\ToolAccessories.xml", lstToolAccessories)

            PopolaGrigliaToolAccessories()

        End If
    End Sub

    ''' <summary>
    ''' Same flow as ToolAccEditColumnClick, except the form opens through ApriPerAdvanced.
    ''' </summary>
    Private Sub ToolAccAdvancedColumnClick()

        Dim dg As System.Windows.Controls.DataGridRow = GetRow(dgrdToolAcc, dgrdToolAcc.SelectedIndex)
        Dim c As DataGridCell = GetCell(dgrdToolAcc, dg, 0)
        Dim Ta As ToolAccessories = lstToolAccessories.Find(Function(x As ToolAccessories) x.code = CType(c.Content, TextBlock).Text)
        Dim fToolAccessories = New frmToolAccessories With {
            .EditedTool = Ta
        }
        fToolAccessories.ApriPerAdvanced()

        If fToolAccessories.Confirmed Then
            ToolAccessories.WriteToXml(PathSettings & "\Settings\ToolAccessories.xml", lstToolAccessories)

            PopolaGrigliaToolAccessories()
            For i As Integer = 0 To dgrdToolAcc.Items.Count - 1
                If dgrdToolAcc.Items(i).Code = Ta.Code Then
                    dgrdToolAcc.SelectedIndex = i
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each new filter choice rebuilds the grid from the in-memory list.
    ''' </summary>
    Private Sub cboToolCodeA_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboToolCodeA.SelectionChanged
        PopolaGrigliaToolAccessories()
    End Sub

    ''' <summary>
    ''' Collapses every entry except "All" whose tool Utility.ToolEnabled rejects. This handler
    ''' never sets an entry back to Visible.
    ''' </summary>
    Private Sub cboToolCodeA_DropDownOpened(sender As System.Object, e As System.EventArgs) Handles cboToolCodeA.DropDownOpened
        For Each itm As ComboBoxItem In cboToolCodeA.Items
            If itm.Content <> "All" Then
                If Utility.ToolEnabled(itm.Content) = False Then
                    itm.Visibility = Visibility.Collapsed
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The new accessory is added to the list only when the form is confirmed, so a cancelled blank
    ''' entry is never stored or written.
    ''' </summary>
    Private Sub cmdAddTa_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdAddTa.Click
        Dim dg As System.Windows.Controls.DataGridRow = GetRow(dgrdToolAcc, dgrdToolAcc.SelectedIndex)
        Dim c As DataGridCell = GetCell(dgrdToolAcc, dg, 0)
        Dim Ta As New ToolAccessories
        Dim fToolAccessories = New frmToolAccessories With {
            .EditedTool = Ta
        }
        fToolAccessories.ApriPerNew()
        If fToolAccessories.Confirmed Then
            lstToolAccessories.Add(Ta)
            ToolAccessories.WriteToXml(PathSettings & "\Settings\ToolAccessories.xml", lstToolAccessories)

            PopolaGrigliaToolAccessories()

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid and then switches the machine-settings tab control to its tab at index 3.
    ''' </summary>
    Private Sub trvToolAccessories_Selected(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles trvToolAccessories.Selected
        PopolaGrigliaToolAccessories()
        tabControlMachineSettings.SelectedIndex = 3
    End Sub

    ''' <summary>
    ''' Builds a new filtered list on each call. A Nothing or empty lstToolAccessories clears the
    ''' grid and returns before the filter runs.
    ''' </summary>
    Private Sub PopolaGrigliaToolAccessories()
        Dim ToolAccList As New List(Of ToolAccessories)

        If lstToolAccessories Is Nothing OrElse lstToolAccessories.Count = 0 Then
            dgrdToolAcc.ItemsSource = Nothing
            DoEvents(Me.Dispatcher)

            Exit Sub
        End If
        Dim AddThis As Boolean

        For Each Ta In lstToolAccessories
            ' Index 0 lists every accessory. Any other selection keeps only accessories whose
            ' ';'-separated ToolCodes string has the selected item's text as one of its codes.
            If cboToolCodeA.SelectedIndex <> 0 Then
                ' Split breaks the codes at each ';', and IndexOf needs an exact, case-sensitive
                ' match. For example, ToolCodes "T1;T2" with "T2" selected gives index 1, so the
                ' accessory is kept, while a selection of "T" matches neither code.
                If Array.IndexOf(Ta.ToolCodes.Split(";"), CStr(cboToolCodeA.SelectedItem.content)) >= 0 Then
                    AddThis = True
                Else
                    AddThis = False
                End If
            Else
                AddThis = True
            End If

            ' Set when at least one of the accessory's codes is enabled by Utility.ToolEnabled. An
            ' accessory passes only if both this test and the combo filter succeed.
            Dim BelongsToActualConfiguration As Boolean

            Dim s() As String = Ta.ToolCodes.Split(";")
            For Each ss As String In s
                If Utility.ToolEnabled(ss) Then
                    BelongsToActualConfiguration = True
                    Exit For
                End If
            Next

            If AddThis And BelongsToActualConfiguration Then
                ToolAccList.Add(Ta)
            End If

            ' VB locals declared inside a loop body keep their value between iterations. Without
            ' these resets, one accessory's True would carry over to the next.
            AddThis = False
            BelongsToActualConfiguration = False

        Next


        ' A filtered list with no items is still assigned here, unlike the Nothing set in the
        ' empty-source case above. After DoEvents, row 0 is selected.
        dgrdToolAcc.ItemsSource = ToolAccList
        DoEvents(Me.Dispatcher)

        dgrdToolAcc.SelectedIndex = 0


    End Sub

    ''' <summary>
    ''' Reads accessories for one tool straight from ToolAccessories.xml rather than from
    ''' lstToolAccessories. A missing or empty result clears dgrdToolAcc2.
    ''' </summary>
    Private Sub PopolaGrigliaToolAccessoriesSuTool(ToolCode As String)

        Dim ToolAccList As List(Of ToolAccessories)

        ToolAccList = ToolAccessories.LoadFromFile(PathSettings & "\settings\ToolAccessories.xml", ToolCode)
        If ToolAccList Is Nothing OrElse ToolAccList.Count = 0 Then
            dgrdToolAcc2.ItemsSource = Nothing
            DoEvents(Me.Dispatcher)

            Exit Sub
        End If

        dgrdToolAcc2.ItemsSource = ToolAccList
        DoEvents(Me.Dispatcher)

        dgrdToolAcc2.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Opens frmTastaPer0Pezzo modally and reads nothing back from it.
    ''' </summary>
    Private Sub cmdTasta_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim frmTastaPer0Pezzo As New frmTastaPer0Pezzo

        frmTastaPer0Pezzo.ShowDialog()
    End Sub

    ''' <summary>
    ''' Returns True as soon as the code appears as a BitCode in MatdbCorrections.xml or
    ''' CuttingParameter.xml. Both files are read on each call. Otherwise the tool strings in the
    ''' three settings objects decide.
    ''' </summary>
    Private Function AccessorioUsato(ByVal CodAcc As String) As Boolean
        Dim b As Boolean

        'Verifichiamo il cpf
        Dim MatDBCorrectionsList As List(Of MatDBCorrections) = MatDBCorrections.LoadFromFile(PathSettings & "\settings\MatdbCorrections.xml")
        For Each r As MatDBCorrections In MatDBCorrectionsList
            If r.BitCode = CodAcc Then
                AccessorioUsato = True
                Exit Function
            End If
        Next
        'vediamo il cpf di settaggio parametri di tool (quello specifico della macchina)
        Dim MatDetList As List(Of CuttingParameter) = CuttingParameter.loadMatDet(PathSettings & "\settings\CuttingParameter.xml", "")

        For Each r As CuttingParameter In MatDetList
            If r.BitCode = CodAcc Then
                AccessorioUsato = True
                Exit Function
            End If
        Next


        'infine vediamo se ci sono dei tool con quell'accessorio
        b = (MySettings.CutTool.Contains("-" & CodAcc) Or MySettings.InnerCutTool.Contains("-" & CodAcc) Or MySettings.KissCutTool.Contains("-" & CodAcc) _
            Or MySettings.OscillatingCutTool.Contains("-" & CodAcc) Or MySettings.PerforatingCutTool.Contains("-" & CodAcc) Or MySettings.ReverseCutTool.Contains("-" & CodAcc) _
            Or MySettings.VCutTool.Contains("-" & CodAcc) Or MySettings.VGrooveTool.Contains("-" & CodAcc) Or MySettings.BevelCutTool.Contains("-" & CodAcc) Or MySettings.CreasingTool.Contains("-" & CodAcc) _
            Or MySettings.DebossingTool.Contains("-" & CodAcc) Or MySettings.DecorTool.Contains("-" & CodAcc) Or MySettings.DropTool.Contains("-" & CodAcc) _
            Or MySettings.HalfCutTool.Contains("-" & CodAcc))
        b = b Or (MyICSettings.CutTool.Contains("-" & CodAcc) Or MyICSettings.InnerCutTool.Contains("-" & CodAcc) Or MyICSettings.KissCutTool.Contains("-" & CodAcc) _
            Or MyICSettings.OscillatingCutTool.Contains("-" & CodAcc) Or MyICSettings.PerforatingCutTool.Contains("-" & CodAcc) Or MyICSettings.ReverseCutTool.Contains("-" & CodAcc) _
            Or MyICSettings.VCutTool.Contains("-" & CodAcc) Or MyICSettings.BevelCutTool.Contains("-" & CodAcc) Or MyICSettings.CreasingTool.Contains("-" & CodAcc) _
            Or MyICSettings.DebossingTool.Contains("-" & CodAcc) Or MyICSettings.DecorTool.Contains("-" & CodAcc) Or MyICSettings.DropTool.Contains("-" & CodAcc) _
            Or MyICSettings.HalfCutTool.Contains("-" & CodAcc))
        b = b Or (MyEBSettings.CutTool.Contains("-" & CodAcc) Or MyEBSettings.InnerCutTool.Contains("-" & CodAcc) Or MyEBSettings.KissCutTool.Contains("-" & CodAcc) _
            Or MyEBSettings.OscillatingCutTool.Contains("-" & CodAcc) Or MyEBSettings.PerforatingCutTool.Contains("-" & CodAcc) Or MyEBSettings.ReverseCutTool.Contains("-" & CodAcc) _
            Or MyEBSettings.VCutTool.Contains("-" & CodAcc) Or MyEBSettings.BevelCutTool.Contains("-" & CodAcc) Or MyEBSettings.CreasingTool.Contains("-" & CodAcc) _
            Or MyEBSettings.DebossingTool.Contains("-" & CodAcc) Or MyEBSettings.DecorTool.Contains("-" & CodAcc) Or MyEBSettings.DropTool.Contains("-" & CodAcc) _
            Or MyEBSettings.HalfCutTool.Contains("-" & CodAcc))

        AccessorioUsato = b
    End Function

#End Region

    Private Sub cmdDataRecordingPath_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdDataRecordingPath.Click
        Dim d As New Forms.FolderBrowserDialog
        If d.ShowDialog() = Forms.DialogResult.OK Then txtDataRecordingPath.Text = d.SelectedPath

    End Sub

    ''' <summary>
    ''' Passes the "ToolAccessories-" prefix to loadRestorePointInList.
    ''' </summary>
    Private Sub cmdImportTA_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdImportTA.Click
        loadRestorePointInList("ToolAccessories-")
    End Sub

    ''' <summary>
    ''' SelectionChanged bubbles up from selectors nested in TabControl1. The check on SelectedItem
    ''' makes every raise set the same visibility. Hidden keeps the layout space of the blade-2
    ''' controls, and the choice follows actualTool.Bilama.
    ''' </summary>
    Private Sub TabControl1_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabControl1.SelectionChanged
        If TabControl1.SelectedItem Is tabItemTool2 Then
            If actualTool.Bilama = False Then
                lblB1.Visibility = Visibility.Hidden
                lblB2.Visibility = Visibility.Hidden
                updOffsetX_Blade2.Visibility = Visibility.Hidden
                updOffsetY_Blade2.Visibility = Visibility.Hidden

                cmdCorr3_2.Visibility = Visibility.Hidden
                cmdCorr4_2.Visibility = Visibility.Hidden
            Else
                lblB1.Visibility = Visibility.Visible
                lblB2.Visibility = Visibility.Visible
                updOffsetX_Blade2.Visibility = Visibility.Visible
                updOffsetY_Blade2.Visibility = Visibility.Visible

                cmdCorr3_2.Visibility = Visibility.Visible
                cmdCorr4_2.Visibility = Visibility.Visible
            End If

        End If

    End Sub

    ''' <summary>
    ''' Same OK-only update as the other folder pickers.
    ''' </summary>
    Private Sub cmdDefaultTracePath_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdDefaultTracePath.Click
        Dim d As New Forms.FolderBrowserDialog
        If d.ShowDialog() = Forms.DialogResult.OK Then txtDefaultTracePath.Text = d.SelectedPath
    End Sub

#Region "Importa custodia"

    ''' <summary>
    ''' Loads the standard accessories for actualTool from STD_ToolAccessories.xml. An accessory
    ''' whose code is new is appended. For an existing one, ToolCodes and Description are replaced
    ''' and its other fields are kept. For example, an existing ToolCodes "T1;T2" with a standard
    ''' "T3" becomes "T3".
    ''' </summary>
    Private Sub cmdImportToolAcc_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdImportToolAcc.Click
        'Carichiamo gli STD_ToolAccessories.xml relativi a questo tool
        Dim tmpSTDToolAccList As List(Of ToolAccessories) = ToolAccessories.LoadFromFile(PathSettings & "\settings\STD_ToolAccessories.xml", actualTool.ToolCode)

        'SE ci sono acc da importare
        For Each AccessorioDaImportare As ToolAccessories In tmpSTDToolAccList

            'verificare che l'acc sia già rpesente nelle liste generali. Se NON lo è, va aggiunto, senno vanno replicati i suoi tool code
            Dim AccEsistente As ToolAccessories = lstToolAccessories.Find(Function(x) x.Code = AccessorioDaImportare.Code)
            If AccEsistente Is Nothing Then
                lstToolAccessories.Add(AccessorioDaImportare)
            Else
                AccEsistente.ToolCodes = AccessorioDaImportare.ToolCodes
                AccEsistente.Description = AccessorioDaImportare.Description
            End If
        Next

        'Aggiorniamo il file gira acc
        ToolAccessories.WriteToXml(PathSettings & "\settings\ToolAccessories.xml", lstToolAccessories)

        'Aggiorniamo la lista (interna)
        PopolaGrigliaToolAccessoriesSuTool(actualTool.ToolCode)


    End Sub

#End Region


End Class
