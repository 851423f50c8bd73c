' Edits one material in a WPF window. On load it reads unit settings and fills the header fields
' from CurrentMat. It then loads the tool, colour, correction and cutting-parameter lists from the
' XML files under pathSettings. CurrentCutPar, the cutting parameter picked in DataGridDettaglio,
' drives the detail text boxes, the blade combos and the correction views, and switching rows
' saves pending changes first. Closing is blocked until cmdSaveExit_Click has saved the thickness,
' corrections, details and colours.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Xml
Imports System.Windows.Markup
Imports System.Xml.Linq
Imports VStudioClass

Partial Public Class frmEditMat
    Inherits System.Windows.Window

    ''' <summary>
    ''' Window_Closing cancels every close while this is False, and only cmdSaveExit_Click sets it
    ''' True, right before Me.Close.
    ''' </summary>
    Dim CanClose = False
    ''' <summary>
    ''' Cutting parameters of the current material, bound to DataGridDettaglio; LoadDetail replaces
    ''' the whole list from file rather than editing it in place.
    ''' </summary>
    Dim listaCutPar As New List(Of CuttingParameter)
    Dim ListaTools As New List(Of Tools)
    ''' <summary>
    ''' Both tool lists come from the same tools.xml but with a different flag; GetToolByCode
    ''' searches this one, not ListaTools.
    ''' </summary>
    Dim ListaToolsTutti As New List(Of Tools)
    Dim listaColori As New List(Of MatColors)
    ''' <summary>
    ''' True while AggiornaTextBoxDettaglio clears and refills the blade combos, and False again
    ''' once their selections are set.
    ''' </summary>
    Dim InibisciCbxBladeChange As Boolean = False
    ''' <summary>
    ''' When True, DataGridDettaglio_SelectionChanged saves the row being left before switching and
    ''' then resets it to False.
    ''' </summary>
    Dim modified As Boolean = False

    Public Sub New()  ' costruttore

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Linear search with an exact, case-sensitive string comparison; returns the first tool with a
    ''' matching code, or Nothing when none matches.
    ''' </summary>
    Private Function GetToolByCode(ByVal ToolCode As String) As Tools
        'cerca e restituisce un certo attrezzo in base al CODICE
        For Each Tool As Tools In ListaToolsTutti
            If Tool.ToolCode = ToolCode Then
                Return Tool
            End If
        Next
        ' non trovato
        Return Nothing
    End Function

    ''' <summary>
    ''' Invoke blocks until the empty handler runs at Background priority, so work queued at higher
    ''' priority, such as layout and rendering, is processed first.
    ''' </summary>
    Public Shared Sub DoEvents(dispatch As Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
    End Sub

    Private Shared Sub DoEventsHandler()

    End Sub

    ''' <summary>
    ''' Settings are loaded first because the unit is used both by the text boxes and the thickness
    ''' step below.
    ''' </summary>
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        'carica impostazioni (unità di misura)
        VSettings = New Setting(pathSettings & "\settings\settings.xml")

        MyTextBox.UserControl1.UM = VSettings.UM

        Lingua.GeneraFileLingua(Me, Me.Title)
        Lingua.ImpostaLingua(Me, Me.Title)

        DoEvents(Me.Dispatcher)

        ' carica i valori di testa dal parametro corrispondente
        txtMatCode.Text = CurrentMat.MatCode
        txtBrand.Text = CurrentMat.Brand
        txtDescr.Text = CurrentMat.Description
        txtColor.Text = CurrentMat.Color
        txtNote.Text = CurrentMat.Note
        ' Thickness is held twice: updThickness gets the stored value and updThicknessUM the value
        ' in user units. On save-exit, updThickness is overwritten from updThicknessUM through
        ' Millimetri.
        updThickness.Text = CurrentMat.Thickness
        updThicknessUM.Text = CurrentMat.ThicknessUM
        updHeadPressure.Text = CurrentMat.HeadPressure
        updBladeTimingDelay.Text = CurrentMat.BladeTimingDelay
        updFirstPassPercent.Text = CurrentMat.FirstPassPercent

        chkBascula.IsChecked = CurrentMat.FeederTilt
        chkSeparatore.IsChecked = CurrentMat.FeederSeparator
        updQuotaCarico.Text = CurrentMat.FeederQuotaCarico
        updSfoglia.Text = CurrentMat.FeederOffsetSfoglia
        updInerziaSensore.Text = CurrentMat.FeederInerzia
        updTempoDiscesa.Text = CurrentMat.FeederTempoDiscesa
        updTempoInversione.Text = CurrentMat.FeederTempoInversione

        '  carica elenco attrezzi e accessori
        ListaTools = Tools.LoadToolsFromFile(pathSettings & "\settings\tools.xml", True)

        ' carica elenco attrezzi e accessori
        ListaToolsTutti = Tools.LoadToolsFromFile(pathSettings & "\settings\tools.xml", False)

        listaColori = MatColors.LoadFromFile(pathSettings & "\settings\MatColors.xml", CurrentMat.MatCode)
        dgrdLstCol.ItemsSource = listaColori

        '   carica parameters
        lstMatDBCorrections = MatDBCorrections.LoadFromFile(pathSettings & "\Settings\MatDBCorrections.xml")
        ' Corrections are kept ordered by CompareMatDBCorr for every later lookup.
        lstMatDBCorrections.Sort(AddressOf CompareMatDBCorr)

        ' LoadDetail sets CurrentCutPar to the first row when rows exist, so it must run before
        ' the Nothing check below. With no rows it leaves CurrentCutPar unchanged.
        LoadDetail()

        If Not CurrentCutPar Is Nothing Then
            PopolaGrigliaMatDBCorrections()
            AggiornaTextBoxDettaglio()
            PopolaFiltriMatDBCorr()
            PopolaTextBoxMatDBCorr(CurrentCutPar.ToolCode, cboCutTypeT.Text, cboSideT.Text, cbxBladeCode.Text)
        End If

        ' With no cutting parameters the detail fields are disabled, since there is no row for
        ' them to edit.
        If listaCutPar.count <= 0 Then
            AbilitaDisabiltaCampi(False)
        Else
            AbilitaDisabiltaCampi(True)
        End If

        ' ToUpper makes the unit test case-insensitive; any unit other than MM or CM gets the
        ' 0.004 step.
        If VSettings.UM.ToUpper = "MM" Then
            updThicknessUM.StepValue = 0.1
        ElseIf VSettings.UM.ToUpper = "CM" Then
            updThicknessUM.StepValue = 0.01
        Else
            updThicknessUM.StepValue = 0.004
        End If

        ' Speed limits come from the machine settings, so a material cannot store a speed above
        ' them.
        updVelLinear.MaxValue = VSettings.CuttingSpeedStraightLines
        updVelMisto.MaxValue = VSettings.CuttingSpeedRadialCuts
        updVelObliqui.MaxValue = VSettings.CuttingSpeedDiagonalLines

        DoEvents(Me.Dispatcher)

    End Sub

    Private Sub Window_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If CanClose = False Then
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The thickness is converted back to mm first, so the saves that follow read the mm value.
    ''' </summary>
    Private Sub cmdSaveExit_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdSaveExit.Click

        'recupera valore spessore in mm. 
        updThickness.Text = Millimetri(updThicknessUM.Text)

        SaveActualMatDBCorrection()

        SaveDet(True)

        MatColors.WriteToXml(lingua.pathSettings & "\settings\MatColors.xml", listaColori, CurrentMat.MatCode)

        ' Must be set before Close, otherwise Window_Closing would cancel it.
        CanClose = True

        Me.Close()
    End Sub

    ''' <summary>
    ''' Rewrites the "Mats" element whose MatCode matches the current material, taking values from
    ''' the header controls, and saves mats.xml.
    ''' </summary>
    Private Sub saveMat()

        Dim xdoc As XDocument
        xdoc = XDocument.Load(lingua.pathSettings & "\settings\mats.xml")

        For Each xItem As Object In xdoc.Descendants("Mats")

            If xItem.Element("MatCode").Value = CurrentMat.MatCode Then
                xItem.Element("Description").SetValue(txtDescr.Text)
                xItem.Element("Brand").SetValue(txtBrand.Text)
                xItem.Element("Color").SetValue(txtColor.Text)
                xItem.Element("Note").SetValue(txtNote.Text)

                xItem.Element("Thickness").SetValue(Str(updThickness.Text))
                xItem.Element("HeadPressure").SetValue(Str(updHeadPressure.Text))
                xItem.Element("BladeTimingDelay").SetValue(Str(updBladeTimingDelay.Text))
                xItem.Element("FirstPassPercent").SetValue(Str(updFirstPassPercent.Text))

                xItem.Element("FeederTilt").SetValue(chkBascula.IsChecked)
                xItem.Element("FeederSeparator").SetValue(chkSeparatore.IsChecked)
                xItem.Element("FeederQuotaCarico").SetValue(Str(updQuotaCarico.Text))
                xItem.Element("FeederTempoInversione").SetValue(Str(updTempoInversione.Text))
                xItem.Element("FeederInerzia").SetValue(Str(updInerziaSensore.Text))
                xItem.Element("FeederTempoDiscesa").SetValue(Str(updTempoDiscesa.Text))
                xItem.Element("FeederOffsetSfoglia").SetValue(Str(updSfoglia.Text))

                xItem.Element("Preferite").SetValue(CurrentMat.Preferite)

                ' The file is saved only when a match is found, and the loop stops at the first
                ' match.
                xdoc.Save(lingua.pathSettings & "\settings\mats.xml")

                Exit For

            End If

        Next

        ' Set whether or not a matching material was found.
        Costanti.MirrorNeeded = True

    End Sub

    ''' <summary>
    ''' Reloads the parameters from cuttingparameter.xml; any exception is shown in a message box
    ''' instead of being propagated.
    ''' </summary>
    Private Sub LoadDetail()

        Try
            listaCutPar.Clear()
            ' abbinamento tra listaCutPar.CodTool e Tools.ToolCode per lingua..

            listaCutPar = CuttingParameter.loadMatDet(lingua.pathSettings & "\settings\cuttingparameter.xml", CurrentMat.MatCode)

            DataGridDettaglio.ItemsSource = listaCutPar
            ' Setting SelectedIndex can raise DataGridDettaglio_SelectionChanged, which itself
            ' refreshes the detail and correction views for the selected row.
            DataGridDettaglio.SelectedIndex = 0

            If listaCutPar.Count > 0 Then
                CurrentCutPar = listaCutPar(0)
            End If

            'memorizza attrezzo selezionato e carica i valori di contouring

            If Not CurrentCutPar Is Nothing Then
                AggiornaTextBoxDettaglio()
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Requires CurrentCutPar to be non-null. It rereads toolaccessories.xml on every call and
    ''' fills both blade combos with the same filtered accessory list.
    ''' </summary>
    Private Sub AggiornaTextBoxDettaglio()
        InibisciCbxBladeChange = True
        ' aggiorna dati utente 
        'carica i tool accessories presenti nel DB
        Dim ElencoLame As List(Of ToolAccessories) = ToolAccessories.LoadFromFile(pathSettings & "\settings\toolaccessories.xml", "")

        'carica i valori per le regole della lama
        'carica adesso gli accessori
        cbxBladeCode.Items.Clear()
        ' The "-----" placeholder always sits at index 0 and is the default selection.
        Dim item As New ComboBoxItem
        item.Content = "-----"
        cbxBladeCode.Items.Add(item)

        For Each ToolAcc As ToolAccessories In ElencoLame
            ' se in Toolcodes compare il codice tool del parametro appartiene 
            If ToolAcc.ToolCodes = "" Or ToolAcc.ToolCodes.Contains(CurrentCutPar.ToolCode) Then
                item = New ComboBoxItem
                item.Content = ToolAcc.Code
                cbxBladeCode.Items.Add(item)
            End If
        Next
        ' cbxBladeCode always stays on the placeholder here; only cbxBladeCodeOld is matched
        ' against BitCode below.
        cbxBladeCode.SelectedIndex = 0    '  come default mette quella vuota
        'quello che vedo come codice regola per ora lascio che sia il bitcode tanto per effettuare un cambio lama e basta
        'ripopola anche per mantenere compatibilità col legacy dell'usato del vecchio DB
        cbxBladeCodeOld.Items.Clear()
        cbxBladeCodeOld.Items.Add("-----")
        For Each ToolAcc As ToolAccessories In ElencoLame
            ' se in Toolcodes compare il codice tool del parametro appartiene 
            If ToolAcc.ToolCodes = "" Or ToolAcc.ToolCodes.Contains(CurrentCutPar.ToolCode) Then
                cbxBladeCodeOld.Items.Add(ToolAcc.Code)
            End If
        Next
        cbxBladeCodeOld.SelectedIndex = 0    '  come default mette quella vuota
        ' Selects the first item whose text equals BitCode, falling back to the placeholder at
        ' index 0 when none matches.
        For i As Integer = 0 To (cbxBladeCodeOld.Items.Count - 1)
            If cbxBladeCodeOld.Items(i).ToString() = CurrentCutPar.BitCode Then
                cbxBladeCodeOld.SelectedIndex = i
                Exit For
            End If

        Next
        InibisciCbxBladeChange = False
        lblCurrentParameter.Content = CurrentCutPar.Description
        ' The icon is a relative pack resource named "/immagini/" plus the parameter's Icon plus
        ' ".ico".
        imgToolIcon.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & CurrentCutPar.Icon & ".ico", UriKind.Relative))
        ' carica parametri contouring
        updOffsetZCWCorner.Text = CurrentCutPar.OffsetZCWCorner
        updOffsetZCCWCorner.Text = CurrentCutPar.OffsetZCCWCorner
        updOffsetZCWNoCorner.Text = CurrentCutPar.OffsetZCWNoCorner
        updOffsetZCCWNoCorner.Text = CurrentCutPar.OffsetZCCWNoCorner
        updPerforatingCutL.Text = CurrentCutPar.PerforatingCutL
        updPerforatingSpaceL.Text = CurrentCutPar.PerforatingSpaceL
        updExternalAdjustmentX.Text = CurrentCutPar.ExternalAdjustmentX
        updExternalAdjustmentY.Text = CurrentCutPar.ExternalAdjustmentY
        updExternalAdjustmentXFD.Text = CurrentCutPar.ExternalAdjustmentXFDCut
        updExternalAdjustmentYFD.Text = CurrentCutPar.ExternalAdjustmentYFDCut
        updHeadDepthOffset.Text = CurrentCutPar.HeadDepthOffset
        updBladeDepthOffset.Text = CurrentCutPar.BladeDepthOffset

        If cbxBladeCodeOld.Items.Contains(CurrentCutPar.BitCode) Then cbxBladeCodeOld.SelectedItem = CurrentCutPar.BitCode


        updLamaBassa.Text = CurrentCutPar.TempoAttesaLamaBASSA
        updLamaAlta.Text = CurrentCutPar.TempoAttesaLamaALTA
        UpdTestaAlta.Text = CurrentCutPar.TempoAttesaTestaALTA
        updTestaBassa.Text = CurrentCutPar.TempoAttesaTestaBASSA

        chkUseSlow.IsChecked = CurrentCutPar.UseSlowDropDownSquare
        chkDisableSlow.IsChecked = CurrentCutPar.DisableSlowDropDownCircle
        updLamaBassaCorner.Text = CurrentCutPar.TempoAttesaLamaBASSACorner
    End Sub

    ''' <summary>
    ''' Pending changes are saved while CurrentCutPar still points at the row being left, and only
    ''' then is it reassigned.
    ''' </summary>
    Private Sub DataGridDettaglio_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles DataGridDettaglio.SelectionChanged
        Try

            ' solo se modified = true

            If Not CurrentCutPar Is Nothing AndAlso modified Then

                SaveActualMatDBCorrection()

                SaveDet(True)

                modified = False

            End If


            ' SelectedItem can be Nothing, for example when the grid has no rows, and then the
            ' refresh below is skipped.
            CurrentCutPar = CType(CType(sender, DataGrid).SelectedItem, CuttingParameter)


            If Not CurrentCutPar Is Nothing Then
                AggiornaTextBoxDettaglio()
                ' AggiornaTextBoxDettaglio must run first, because it refills cbxBladeCode, whose
                ' Text is passed here.
                PopolaFiltriMatDBCorr()
                PopolaTextBoxMatDBCorr(CurrentCutPar.ToolCode, cboCutTypeT.Text, cboSideT.Text, cbxBladeCode.Text)
                PopolaGrigliaMatDBCorrections()
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Saves the visible detail and opens SceltaTool modally with the tools already in use. If a
    ''' tool is chosen it inserts a detail, reloads from file and selects the last row.
    ''' </summary>
    Private Sub cmdNewDet_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdNewDet.Click


        'salva il multiplo attualmente visibile
        SaveDet(True)

        'lancia la selezione del nuovo tool
        Dim frm As New SceltaTool

        'passa la lista dei tool attualmente presenti

        frm.listaToolGiaUsati = listaCutPar

        frm.ShowInTaskbar = False
        frm.ShowDialog()

        'inserisci nuovo dettaglio se si è scelto un tool
        If Not frm.ChosenCode = "" Then
            InsertDet(frm.ChosenCode, frm.ChosenIcon)
            'refresh e selezione ultimo elemento
            LoadDetail()
            DataGridDettaglio.SelectedIndex = ListaCutPar.Count - 1
        End If


        ' Re-checks the row count, since a tool may have just been added to a material that had
        ' none.
        If listaCutPar.Count <= 0 Then
            AbilitaDisabiltaCampi(False)
        Else
            AbilitaDisabiltaCampi(True)
        End If

    End Sub

End Class
