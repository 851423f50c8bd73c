Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports VStudioClass

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Aggiorna i valori di una Misura di Apertura di Default nel file DefaultOpenings.xml
    ''' </summary>
    ''' <param name="Open">Oggetto DefaultSizes con le nuove proprieta'</param>
    ''' <remarks></remarks>
    Private Sub UpdateSelectedOpen(ByVal Open As DefaultSizes)

        '****************************************************************************************************
        ' Aggiorna le proprieta' della misura di apertura selezionata nel file DefaultOpenings.xml
        '****************************************************************************************************

        ' Se l'apertura che sto salvando ha il flag Default = 1,
        ' devo mettere a 0 tutti gli altri flag che sono a 1, altrimenti avrei piu' aperture di default
        ' Metto a 0 TUTTI i flag che sono a 1, poi salvo l'apertura selezionata, che ho gia' settato al valore =1
        If Open.IsDefault Then
            '' Va impostato a 0 cercando il valore 1 nel file xml.
            Dim xd As XDocument = XDocument.Load(PathSettings & "\DefaultOpenings.xml")
            For Each tool In xd.Descendants("MatSizes")
                If tool.Element("IsDefault").Value = "1" Then
                    tool.Element("IsDefault").SetValue("0")
                    xd.Save(PathSettings & "\DefaultOpenings.xml")
                    Exit For
                Else
                    '// Aggiorno la lista delle aperture standad in basse all'apertura Open
                    '// Se l'apertura selezionata in wpf a la proprieta' Default = 1 allora 
                    '// allora devo spegnere tutte le aperture di default passate nella proprieta' 
                    '// Method delle apertyre standard nel file DefaultOpening.xml
                    For Each apertura In ListaOpen
                        If apertura.IsDefault = "1" And apertura.Description <> Open.Description Then
                            apertura.IsDefault = "0"
                        End If
                    Next

                End If
            Next
        End If

        Dim d As XDocument = XDocument.Load(PathSettings & "\DefaultOpenings.xml")
        For Each tool In d.Descendants("MatSizes")
            If tool.Element("Description").Value = OpenSel.Description Then
                tool.Element("Description").SetValue(Open.Description)
                tool.Element("SizeX").SetValue(Open.SizeX)
                tool.Element("SizeY").SetValue(Open.SizeY)
                tool.Element("Um").SetValue(Open.Um)
                tool.Element("IsDefault").SetValue(Open.IsDefault)
                d.Save(PathSettings & "\DefaultOpenings.xml")
                Exit For
            End If
        Next

    End Sub

    Private Sub cmdNewDefOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdNewDefOp.Click
        '****************************************************************************************************
        ' Creazione di una nuova Misura di Apertura nel file  DefaultOpenings.xml
        '****************************************************************************************************
        If txtDefOpenDescr.Text = "" Then Exit Sub
        Me.txtDefOpenDescr.Text = "New Default Opening Size"
        Me.chkDefOpenDef.IsChecked = False

        Dim apertura As New DefaultSizes(Me.txtDefOpenDescr.Text, Me.txtDefOpenSizeX.Text, Me.txtDefOpenSizeY.Text, Me.cboDefOpenUnit.Text, CStr(IIf(Me.chkDefOpenDef.IsChecked.Value, 1, 0)))
        InsertNewDefOpen(apertura)
        LoadDefOpenInGridFromFile()

        Me.DataGridDefOpeningSizes.SelectedIndex = Me.DataGridDefOpeningSizes.Items.Count - 1
        Me.DataGridDefOpeningSizes.ScrollIntoView(Me.DataGridDefOpeningSizes.Items(Me.DataGridDefOpeningSizes.Items.Count - 1))
        Me.txtDefOpenDescr.Focus()
        Me.txtDefOpenDescr.SelectAll()

    End Sub

    Private Sub cmdDelDefOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDelDefOp.Click
        '****************************************************************************************************
        ' Cancella la Misura di Apertura selezionata dal file  DefaultOpenings.xml
        '****************************************************************************************************
        Dim indice As Long = Me.DataGridDefOpeningSizes.SelectedIndex
        DeleteSelectedOpen()
        LoadDefOpenInGridFromFile()
        If indice - 1 < 0 Then
            Me.DataGridDefOpeningSizes.SelectedIndex = 0
        Else
            Me.DataGridDefOpeningSizes.SelectedIndex = CInt(indice - 1)
        End If

    End Sub


    Private Sub cmdOkDefOpen_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOkDefOp.Click
        '****************************************************************************************************
        ' Salva la Misura di Apertura selezionata
        '****************************************************************************************************
        Dim indice As Long = Me.DataGridDefOpeningSizes.SelectedIndex

        Dim aperturas As New DefaultSizes(Me.txtDefOpenDescr.Text, Me.txtDefOpenSizeX.Text, Me.txtDefOpenSizeY.Text, Me.cboDefOpenUnit.Text, CStr(IIf(Me.chkDefOpenDef.IsChecked.Value, 1, 0)))
        UpdateSelectedOpen(aperturas)
        LoadDefOpenInGridFromFile()

        Me.DataGridDefOpeningSizes.SelectedIndex = CInt(indice)
        'scroll
        Dim dependencyObject As System.Windows.DependencyObject = Media.VisualTreeHelper.GetChild(Me.DataGridDefOpeningSizes, 0)
        Dim decorator As System.Windows.Controls.Decorator = TryCast(dependencyObject, System.Windows.Controls.Decorator)
        If (decorator IsNot Nothing) Then
            Dim scrollViewer As System.Windows.Controls.ScrollViewer = TryCast(decorator.Child, System.Windows.Controls.ScrollViewer)
            If (scrollViewer IsNot Nothing) Then
                scrollViewer.ScrollToEnd()
            End If
        End If
        File.AppendAllText(PathSettings & "\SettingChanged.ok", "OK")
    End Sub


    ''' <summary>
    ''' Inserisce gli utenti e password del programma di base
    ''' </summary>
    ''' <param name="sender">Bottone di OK</param>
    ''' <param name="e">Evento</param>
    ''' <remarks></remarks>
    Private Sub cmdSaveUser_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSaveUser.Click


        '// se L'utente vuole effettivamente cancellare gli utenti inseriti vado avanti
        If MsgBox(MLingua(16, "Sure to change LogIn and Password to all users?"), vbQuestion + vbYesNo) = vbNo Then Exit Sub

        '// carico il file utente come dataset
        Dim dUser As New DataSet
        dUser.ReadXmlSchema(PathSettings & "\user.xml")

        '// creo tre righe vuote, in cui inserisco i dati
        dUser.Tables("userTab").Rows.Add()
        dUser.Tables("userTab").Rows.Add()
        dUser.Tables("userTab").Rows.Add()

        '// popolo il file utente con i tre modelli base: user, superuser, Administrator
        dUser.Tables("userTab").Rows(0).Item("username") = Sicurezza.Encode(txtUserUser.Text)
        dUser.Tables("userTab").Rows(0).Item("pwd") = Sicurezza.Encode(txtPwdUser.Text)
        dUser.Tables("userTab").Rows(0).Item("role") = Sicurezza.Encode(txtRoleUser.Text, txtPwdUser.Text, txtPwdUser.Text)

        dUser.Tables("userTab").Rows(1).Item("username") = Sicurezza.Encode(txtUserSuperUser.Text)
        dUser.Tables("userTab").Rows(1).Item("pwd") = Sicurezza.Encode(txtPwdSuperUser.Text)
        dUser.Tables("userTab").Rows(1).Item("role") = Sicurezza.Encode(txtRoleSuperUser.Text, txtPwdSuperUser.Text, txtPwdSuperUser.Text)

        dUser.Tables("userTab").Rows(2).Item("username") = Sicurezza.Encode(txtUserAdmin.Text)
        dUser.Tables("userTab").Rows(2).Item("pwd") = Sicurezza.Encode(txtPwdAdmin.Text)
        dUser.Tables("userTab").Rows(2).Item("role") = Sicurezza.Encode(txtRoleAdmin.Text, txtPwdAdmin.Text, txtPwdAdmin.Text)

        '// scrivo il file standard criptato.
        dUser.WriteXml(PathSettings & "\user.xml")
        MsgBox(MLingua(17, "Changes applied!"), vbInformation)

    End Sub

    Private Sub cmdDiscardUser_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancelUser.Click
        Dim risp As Integer
        risp = MsgBox(MLingua(18, "Restore user configuration to precedent settings?"), vbQuestion + vbYesNo)
        If risp = vbNo Then Exit Sub
        CaricaUtenti()
    End Sub

    ''' <summary>
    ''' Fills the user tab from user.xml (one user per role A, S, U).
    ''' </summary>
    Private Sub CaricaUtenti()
        '// carico il file utente     
        Dim dUser As New DataSet
        dUser.ReadXml(PathSettings & "\user.xml")

        '-----------------------------------------------------------
        '//leggo i dati di user
        '-----------------------------------------------------------
        For Each w In dUser.Tables("UserTab").Rows
            Dim usr = Sicurezza.Decode(w.item("Username"))
            Dim pwd = Sicurezza.Decode(w.item("Pwd"))
            Dim role = Sicurezza.Decode(CStr(w.item("Role")), pwd, pwd)
            Select Case role
                Case "A"
                    txtUserAdmin.Text = usr
                    txtPwdAdmin.Text = pwd
                    txtRoleAdmin.Text = role

                Case "S"

                    txtUserSuperUser.Text = usr
                    txtPwdSuperUser.Text = pwd
                    txtRoleSuperUser.Text = role

                Case "U"
                    txtUserUser.Text = usr
                    txtPwdUser.Text = pwd
                    txtRoleUser.Text = role

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Quando premi su un tool su Grid tool, carica i valori nelle textbox
    ''' di Tool Correction (inferiore) e nella tab centrale cutting parameters
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub grdToolss_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles grdTools.SelectionChanged
        '*****************************************************************
        ' Cambiato il tool di lavorazione
        '*****************************************************************
        Try

            If CType(sender, DataGrid).Items.Count > 0 And Not CType(sender, DataGrid).SelectedItem Is Nothing Then

                DoEvents(Me.Dispatcher)

                'aggiorna le proprieta' del tool attivo prima di aggiornare l'interfaccia
                SaveActualToolCorrection()

                '' ADD 8.5.4
                SaveActualTool()
                '' ADD 8.5.4

                'Questo assegna il valore di actualTool al tool selezionato in griglia toolParameters
                actualTool = CType(CType(sender, DataGrid).SelectedItem, Tools)

                ' Carica i valori di Grinder - non più utili
                LoadDetTool()

                ' topguide   Carica i parametri di taglio del toolParameter selezionato e li mette in
                ' una possibile tabella con anteprima modalita' di taglio.
                FillTextBoxes()

                'Carica le textBox della toolCorrection se presenti
                PopolaTextBoxToolCorr(actualTool.ToolCode, cboCutTypeT.Text, cboSideT.Text)

                ' MILL
                ' Carica gli accessori collegabili al tool.
                PopolaGrigliaToolAccessoriesSuTool(actualTool.ToolCode)

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub


    Private Sub FillTextBoxes()

        'Cbox Code Blade
        Try
            cbxBladeCode.Items.Clear()
            cbxBladeCode.Items.Add("-----")
            For Each acc As ToolAccessories In lstToolAccessories
                If acc.ToolCodes = "" Or Array.IndexOf(acc.ToolCodes.Split(";"), actualTool.ToolCode) >= 0 Then cbxBladeCode.Items.Add(acc.Code)
            Next

        Catch ex As Exception

        End Try

        imgToolIco.Source = New BitmapImage(New Uri("/images/" & actualTool.Icon & ".ico", UriKind.Relative))

        With actualTool
            lblToolCodeDescr.Content = .ToolCode
            cbxToolDefault.IsChecked = .IsDefault
            cbxToolEnabled.IsChecked = .Enabled              '//abilitato all'uso
            updVgrooveOffsetA.Text = Format(.VGrooveOffsetA, "0.00")
            updVgrooveOffsetR.Text = Format(.VGrooveOffsetR, "0.00")
            updBordrerDistancesCW.Text = Format(.BorderDistancesCW, "0.00")
            updBordrerDistancesCCW.Text = Format(.BorderDistancesCCW, "0.00")
            updOvercutActH.Text = Format(.OvercutActivationHeight, "0.00")
            updStopOvercut.Text = Format(.StopAnticipatoOvercut, "0.00")
            updRoxyZ.Text = Format(.RoxyZCorrection, "0.00")
            updRoxyZ2.Text = Format(.RoxyZCorrection2, "0.00")
            updZeroBlade.Text = Format(.ZeroBlade, "0.00")
            updKResDritto.Text = Format(.KResizingDiritto, "0.00")
            updKResRovescio.Text = Format(.KResizingRovescio, "0.00")
            updOffsetX.Text = Format(.OffsetX, "0.00")
            updOffsetY.Text = Format(.OffsetY, "0.00")
            updWaitToolDown.Text = Format(.WaitToolDown, "0.00")
            cbxDefaultOutside.IsChecked = .DefaultOutside
            updTipCorrection.Text = Format(.TipCorrection, "0.00")
            updZeroH.Text = Format(.ZeroHeadDepth, "0.00")

            cbxBladeCode.SelectedItem = .BitCode
            updBladeUp.Text = Format(.Tempo_Attesa_Lama_Alta, "0.00")
            updBladeDown.Text = Format(.Tempo_Attesa_Lama_Bassa, "0.00")
            updBladeDownCorners.Text = Format(.Tempo_Attesa_Lama_Bassa_Corners, "0.00")
            updExternalAdjustmentX.Text = Format(.ExternalAdjustmentX, "0.00")
            updExternalAdjustmentY.Text = Format(.ExternalAdjustmentY, "0.00")
            chkIgnoreHeadMess.IsChecked = .IgnoreHeadDepthMessage

            If .DefaultSideCut = "FU" Then
                cboDefCutSide.SelectedIndex = 0
            Else
                cboDefCutSide.SelectedIndex = 1
            End If

            updOffsetX_Blade2.Text = Format(.OffsetX_Blade2, "0.00")
            updOffsetY_Blade2.Text = Format(.OffsetY_Blade2, "0.00")


        End With
    End Sub

End Class
