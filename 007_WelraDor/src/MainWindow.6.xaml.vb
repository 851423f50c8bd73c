' Moves configuration values between the MySettings object and the controls of the settings panel,
' in both directions. CaricaSettingsTextBox copies each setting into a TextBox, ComboBox,
' RadioButton, CheckBox or tool Image. SalvaSetting reads the same controls back, converts them
' and persists the result with WriteToXml and then SalvaVelocitàG0. The two methods share the same
' encodings, so a change on one side must be mirrored on the other: letter codes for radio groups,
' 1-based backup mode, "COM n" ports, format strings and tool codes held in Image.Tag. LoadMat
' refills listaMatCode from mats.xml, and the material combo is built from that list.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports VStudioClass.EnumClass

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Methods"

    ''' <summary>
    ''' Carica i settings nei *TextBox.
    ''' </summary>
    Private Sub CaricaSettingsTextBox()
        'Lingua
        lstLanguages.Items.Clear()
        ' Each subfolder of lang under PathSettings becomes one ListBoxItem whose Content is the
        ' folder name. GetDirectories throws DirectoryNotFoundException if the lang folder does
        ' not exist.
        Dim dinfo As System.IO.DirectoryInfo = New DirectoryInfo(VariabiliGlobali.PathSettings + "\lang")
        Dim dinfoList As IO.DirectoryInfo() = dinfo.GetDirectories()
        For Each di In dinfoList
            Dim ListBoxItem As New ListBoxItem
            ListBoxItem.Content = di.Name
            lstLanguages.Items.Add(ListBoxItem)
        Next
        ' Content is an Object, so the comparison with Language is late-bound. If no folder name
        ' matches, nothing is selected, and SalvaSetting then leaves Language unchanged because it
        ' only writes when SelectedItem IsNot Nothing.
        For Each item In lstLanguages.Items
            If DirectCast(item, ListBoxItem).Content = Me.MySettings.Language Then lstLanguages.SelectedItem = item
        Next

        'Unità di misura
        Me.cboUm.Text = Me.MySettings.UM

        'Parametro di conversione
        Me.txtConvertFactor.Text = Me.MySettings.ConvertFactor

        'Incremento up&down
        Me.txtUpDownIncrement.Text = Me.MySettings.UpDownIncrement

        'textbox misure
        Select Case Me.MySettings.FormatString
            ' Only these four patterns select an item. Any other FormatString leaves the combo as
            ' it was, and SalvaSetting, whose four checks then match nothing, keeps the stored
            ' string untouched.
            Case "0.0"
                cboFormatString.SelectedItem = cboItemFormatStringSingle
            Case "0.00"
                cboFormatString.SelectedItem = cboItemFormatStringDouble
            Case "0.000"
                cboFormatString.SelectedItem = cboItemFormatStringTriple
            Case "0.0000"
                cboFormatString.SelectedItem = cboItemFormatStringQuad
        End Select

        'Tema colore
        Dim green, blue, red, white, yellow As Object
        ' Reflection over the static properties of Colors picks out five of them by name. The
        ' PropertyInfo objects themselves become the combo items, which is why SalvaSetting
        ' recovers the theme through CType(..., PropertyInfo).Name.
        For Each pi As PropertyInfo In GetType(System.Windows.Media.Colors).GetProperties()
            Select Case pi.Name
                Case "Green"
                    Me.cboThemeColors.Items.Add(pi)
                    green = pi
                Case "Blue"
                    Me.cboThemeColors.Items.Add(pi)
                    blue = pi
                Case "Red"
                    Me.cboThemeColors.Items.Add(pi)
                    red = pi
                Case "White"
                    Me.cboThemeColors.Items.Add(pi)
                    white = pi
                Case "Yellow"
                    Me.cboThemeColors.Items.Add(pi)
                    yellow = pi
            End Select
        Next


        ' Selection uses the PropertyInfo captured in the loop above. A ColorTheme outside these
        ' five names, or a name not found by reflection, leaves the variable Nothing or the
        ' selection unchanged.
        Select Case Me.MySettings.ColorTheme
            Case "Green"
                cboThemeColors.SelectedItem = green
            Case "Blue"
                cboThemeColors.SelectedItem = blue
            Case "Red"
                cboThemeColors.SelectedItem = red
            Case "White"
                cboThemeColors.SelectedItem = white
            Case "Yellow"
                cboThemeColors.SelectedItem = yellow
        End Select


        'Path LAN
        Me.txtLanPAth.Text = Me.MySettings.LanBackupPath

        'Backup Mode
        Me.cboBackupMode.SelectedIndex = Me.MySettings.BackupMode - 1

        'Cornici Dinamiche
        Me.chkDynamicOutside.IsChecked = Me.MySettings.DynamicOutside
        Me.chkSnapToBorder.IsChecked = Me.MySettings.SnapToBorder

        ' The match is case-sensitive and only "Top" and "Bottom" are recognised; SalvaSetting
        ' writes back exactly these two strings.
        Select Case Me.MySettings.ReferencedLayer
            Case "Top"
                Me.cboReferencedLayer.SelectedItem = Me.cboItemRefLayerTop
            Case "Bottom"
                Me.cboReferencedLayer.SelectedItem = Me.cboItemRefLayerBottom
        End Select

        'Modalità selezione forme
        If Me.MySettings.SelectionMode.ToUpper = "I" Then
            ' ToUpper makes "i" and "I" equivalent. Every other value, including the "C" that
            ' SalvaSetting writes, checks the contains option.
            Me.rdbInterscet.IsChecked = True
            Me.rdbContains.IsChecked = False
        Else
            Me.rdbInterscet.IsChecked = False
            Me.rdbContains.IsChecked = True
        End If

        'Modalità Quick Split
        Select Case Me.MySettings.QuickCutMode.ToUpper
            ' The letters are upper-cased before matching. An unknown letter checks none of the
            ' four radio buttons, so whichever was checked before stays checked.
            Case "F" 'Libera
                Me.rdbFree.IsChecked = True
            Case "A" 'Autotaglio
                Me.rdbAutoSize.IsChecked = True
            Case "B" 'Bordato
                Me.rdbBorder.IsChecked = True
            Case "E" 'Esterno
                Me.rdbExt.IsChecked = True
        End Select

        'Modalità SmartCut
        Select Case Me.MySettings.SmarCutExternalMode.ToUpper
            ' These five letters must stay in step with the five If statements in SalvaSetting
            ' that write them back; any other letter leaves the group untouched.
            Case "T" 'Traditional
                Me.rdbTraditional.IsChecked = True
            Case "L" 'Linear
                Me.rdbLinear.IsChecked = True
            Case "M" 'LMode
                Me.rdbLMode.IsChecked = True
            Case "R" 'LMode - Reverse
                Me.rdbLModeTL.IsChecked = True
            Case "B"
                Me.rdbTraditionalCCW.IsChecked = True
        End Select

        'Modalità Annidamento
        Select Case Me.MySettings.NestingMode.ToUpper
            ' Only "N" and "T" are recognised; other values leave both nesting radio buttons as
            ' they were.
            Case "N" 'Annidamento
                Me.rdbNestingNested.IsChecked = True
            Case "T" 'Utensili contenuti
                Me.rdbNestingTool.IsChecked = True
        End Select

        'Default Layer
        Me.updDefLayer.Text = Me.MySettings.DefaultLayerNumber

        'Distanze Layer
        Me.updLayerDistances.Text = Me.MySettings.LayerDistances

        'Cornici Esterne
        Me.updTopBorder.Text = Me.MySettings.TopBorder
        Me.updRightBorder.Text = Me.MySettings.RightBorder
        Me.updBottomBorder.Text = Me.MySettings.BottomBorder
        Me.updLeftBorder.Text = Me.MySettings.LeftBorder

        'Rapporto PLT-UI
        Select Case Me.MySettings.RatioPLTUI
            ' RatioPLTUI is matched as a number; only 10 and 16 have combo items, and SalvaSetting
            ' writes back the same two values.
            Case 10
                Me.cboRatioPltUi.SelectedItem = Me.cboItemRatioPltUI10
            Case 16
                Me.cboRatioPltUi.SelectedItem = Me.cboItemRatioPltUI16
        End Select

        'Path di spostamento PassePartout
        Me.txtDefaultPasspartoutPath.Text = Me.MySettings.DefaultPasspartoutPath

        'Altri path di spostamento
        Me.txtDefaultBoxPath.Text = Me.MySettings.BoxPath
        Me.txtDefaultCornerPath.Text = Me.MySettings.DefaultCornerPath

        'Path di spostamento PLT
        Me.txtDefaultPLTPath.Text = Me.MySettings.DefaultPLTPath

        'Porta seriale di comunicazione
        For i = 1 To 20
            ' The stored form is "COM n". Removing "COM " and converting gives n, which selects
            ' index n-1; for example "COM 3" gives 3 and selects index 2. Ports above 20 select
            ' nothing. A value that does not reduce to an integer makes CInt throw
            ' InvalidCastException.
            If CInt(Me.MySettings.SerialComPort.Replace("COM ", "")) = i Then
                Me.cboSerialComPort.SelectedIndex = i - 1
            End If
        Next

        'Cutting Speed
        Me.updCuttingSpeedStraightLines.Text = Me.MySettings.CuttingSpeedStraightLines
        Me.updCuttingSpeedRadialCuts.Text = Me.MySettings.CuttingSpeedRadialCuts
        Me.updCuttingSpeedDiagonalLines.Text = Me.MySettings.CuttingSpeedDiagonalLines

        'V-Grove Width Offset
        Me.updVGrooveWidthOffseteCW.Text = Me.MySettings.VGrooveWidthOffsetCW
        Me.updVGrooveWidthOffseteCCW.Text = Me.MySettings.VGrooveWidthOffsetCCW

        'Protezione da fresa
        Me.updProtection.Text = Me.MySettings.ProtectionThickness

        'Upstroke ovale
        Me.updOvalOvercut.Text = Me.MySettings.OvalOvercutLenght

        'DefaultTracePath
        Me.txtDefaultTracePath.Text = Me.MySettings.TraceDefaultPath

        'AutoSave
        Me.updAutoSave.Text = Me.MySettings.AutoSaveDelay

        'SmartText
        Me.chkCutInternal.IsChecked = Me.MySettings.TextCutInternal
        ' These settings are stored as combo positions, not values, so reordering the items of
        ' these combos changes which option a saved index means.
        Me.cboDefFontFamily.SelectedIndex = Me.MySettings.DefFontFamily
        Me.cboDefIntCut.SelectedIndex = Me.MySettings.TextCutModeInt
        Me.cboDefExtCut.SelectedIndex = Me.MySettings.TextCutModeExt

        'SmartMultiply
        Me.updMultipleW.Text = Me.MySettings.MultipleW
        Me.updMultipleH.Text = Me.MySettings.MultipleH
        Me.updMultipleSpace.Text = Me.MySettings.MultipleSpace

        'Carica tools
        ParametriMacchina.listaTools = VStudioClass.Tools.LoadToolsFromFile(VariabiliGlobali.PathSettings + "\settings\tools.xml", False)

        'Setting per utensili di default SmartText Testo
        Me.imgExtTool.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.TextToolExt) & ".ico", UriKind.Relative))
        Me.imgExtTool.ToolTip = Me.MySettings.TextToolExt & " - " & Utility.getToolDescriptionByCode(Me.MySettings.TextToolExt)
        Me.imgExtTool.Tag = Me.MySettings.TextToolExt

        ' The same icon, tooltip and Tag pattern applies to the internal text tool, which is saved
        ' from Tag into TextToolInt.
        Me.imgIntTool.Source = New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.TextToolInt) & ".ico", UriKind.Relative))
        Me.imgIntTool.ToolTip = Me.MySettings.TextToolInt & " - " & Utility.getToolDescriptionByCode(Me.MySettings.TextToolInt)
        Me.imgIntTool.Tag = Me.MySettings.TextToolInt

        'SmartText Fonts
        Dim Installed_Fonts As New System.Drawing.Text.InstalledFontCollection

        Dim IfontList As New List(Of String)
        ' Family names are listed in enumeration order and DefTTFFont is an index into this list.
        ' Installing or removing fonts can therefore shift which font a saved index selects.
        For Each Font_Family As System.Drawing.FontFamily In Installed_Fonts.Families
            IfontList.Add(Font_Family.Name)
        Next

        Me.cboDefTTFFont.ItemsSource = IfontList
        cboDefTTFFont.SelectedIndex = Me.MySettings.DefTTFFont

        ' GetFileSystemEntries returns full paths of both files and subfolders, so every entry in
        ' selnovelfonts appears in the combo. DefVFont is a position in this listing.
        Dim VfontList As New List(Of String)(System.IO.Directory.GetFileSystemEntries(VariabiliGlobali.PathSettings + "\fonts\selnovelfonts\"))

        For i = 0 To VfontList.Count - 1
            ' This keeps only the text after the last backslash, so "...\selnovelfonts\name"
            ' becomes "name".
            VfontList(i) = VfontList(i).Substring(VfontList(i).LastIndexOf("\") + 1)
        Next

        Me.cboDefVFont.ItemsSource = VfontList
        cboDefVFont.SelectedIndex = Me.MySettings.DefVFont

        ' Same treatment as the fonts above for the singlelinefonts folder, with DefSLFont as the
        ' saved position.
        Dim SLfontList As New List(Of String)(System.IO.Directory.GetFileSystemEntries(VariabiliGlobali.PathSettings + "\fonts\singlelinefonts\"))

        For i = 0 To SLfontList.Count - 1
            SLfontList(i) = SLfontList(i).Substring(SLfontList(i).LastIndexOf("\") + 1)
        Next

        Me.cboDefSLFont.ItemsSource = SLfontList
        cboDefSLFont.SelectedIndex = Me.MySettings.DefSLFont

        'Autocicle
        If Me.MySettings.StackedAutocicle = "S" Then
            Me.rdbStacked.IsChecked = True
        Else
            Me.rdbAutoCicle.IsChecked = True
        End If

        ' IsChecked is a Nullable(Of Boolean), so these Boolean settings are assigned directly and
        ' read back the same way in SalvaSetting.
        Me.chkLeaveClamp.IsChecked = Me.MySettings.LeaveItClamped
        Me.chkBottomUp.IsChecked = Me.MySettings.BottomUp
        Me.chkCutExternal.IsChecked = Me.MySettings.CutExternal
        Me.chkExternalAtEnd.IsChecked = Me.MySettings.ExternalAutocicleAtEnd

        'Show label
        If Me.MySettings.ShowPelLabel Then
            Me.chkShowLabel.IsChecked = True
        Else
            Me.chkShowLabel.IsChecked = False
        End If

        'Autenter
        If Me.MySettings.AutoEnter Then
            Me.chkAutoEnter.IsChecked = True
        Else
            Me.chkAutoEnter.IsChecked = False
        End If

        'Reversed Layer
        If Me.MySettings.ReversedLayer Then
            Me.chkReversedLayer.IsChecked = True
        Else
            Me.chkReversedLayer.IsChecked = False
        End If

        'Auto Z-index
        If Me.MySettings.AutoZIndex Then
            Me.chkAutoZindex.IsChecked = True
        Else
            Me.chkAutoZindex.IsChecked = False
        End If

        'Smartcut only pad mode
        If Me.MySettings.SmartCutOnlyPadMode Then
            Me.chkReduced.IsChecked = True
        Else
            Me.chkReduced.IsChecked = False
        End If

        'Path vxml e simili
        Me.txtDefaultVXMLPath.Text = Me.MySettings.VXMLDefaultPAth
        Me.txtDefaultDeletedVXMLPath.Text = Me.MySettings.VXMLDeletedDefaultPath

        'Eliminazione file EDIT VXML
        Me.chkAutoDeleteVXML.IsChecked = Me.MySettings.VXMLAutoDeleteFile

        'Path Hot Folder
        Me.txtHotFolderPath.Text = Me.MySettings.HotFolder

        'Maximized Window
        If Me.MySettings.SmartCutMaximized Then
            Me.chkMaximized.IsChecked = True
        Else
            Me.chkMaximized.IsChecked = False
        End If

        'Trasparenza massima
        Me.updMaxTrasp.Text = Me.MySettings.MaxTransparency

        'RectangularTSP
        Me.cboStartP.SelectedIndex = Me.MySettings.RectStartPoint

        'Modalità AP
        If Me.MySettings.APMode Then
            Me.chkAPMode.IsChecked = True
        Else
            Me.chkAPMode.IsChecked = False
        End If

        'Ignora avviso testina bassa
        If Me.MySettings.IgnoreHeadDepthMessage Then
            Me.chkIgnoraPomellone.IsChecked = True
        Else
            Me.chkIgnoraPomellone.IsChecked = False
        End If

        'Autostart puntismo
        If Me.MySettings.AutoEllipseStartPoint Then
            Me.chkEllipseStart.IsChecked = True
        Else
            Me.chkEllipseStart.IsChecked = False
        End If

        'Riempimenti
        If Me.MySettings.FillMode Then
            Me.chkFill.IsChecked = True
        Else
            Me.chkFill.IsChecked = False
        End If

        'Imposta ordinamento primi profili
        If Me.MySettings.PrimaProfiloLMode Then
            Me.chkPrimaProfili.IsChecked = True
        Else
            Me.chkPrimaProfili.IsChecked = False
        End If

        'Unione tracciati automatici
        If Me.MySettings.UnioneTracciatiAuto Then
            Me.chkUnioneTracciati.IsChecked = True
        Else
            Me.chkUnioneTracciati.IsChecked = False
        End If

        'Chiusura oggetti automatica
        If Me.MySettings.ChiusuraOggettiAuto Then
            Me.chkChiusuraAuto.IsChecked = True
        Else
            Me.chkChiusuraAuto.IsChecked = False
        End If

        'Ignora cutting group
        Me.chkIgnoraCuttingG.IsChecked = Me.MySettings.IgnoraCuttingGroup

        'MessaggiRidotti
        Me.chkMessRidotti.IsChecked = Me.MySettings.MessaggiRidotti

        'FineLavorazioneOgniPezzo
        Me.chkFineLav.IsChecked = Me.MySettings.FineLavorazioneOgniPezzo

        'OpenFileStandard
        Me.chkOpenStd.IsChecked = Me.MySettings.OpenFileStandard

        Me.chkInvertedVG.IsChecked = Me.MySettings.InvertedVGroove

        'Nuove station virtuali
        Me.chkVirtual2Stations.IsChecked = Me.MySettings.Virtual2Stations

        'Conveyor offset
        Me.updConveyorOffset.Text = Me.MySettings.ConveyorOffset

        'ImportaBarQRCodeInParlante
        Me.chkQRParlante.IsChecked = Me.MySettings.ImportDaBarQRCodeParlante

        'Modalità Installazione
        If Me.MySettings.InstallationMode = "H" Then
            ' "H" and "V" pick their radio buttons; every other value, including the "O" that
            ' SalvaSetting writes, checks the oblique option.
            Me.rdbHoriz.IsChecked = True
        ElseIf Me.MySettings.InstallationMode = "V" Then
            Me.rdbVert.IsChecked = True
        Else
            Me.rdbObl.IsChecked = True
        End If

        'Cutting Ratio
        Me.imgCRCut.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.CutTool) & ".ico", UriKind.Relative)))
        Me.imgCRCut.ToolTip = Me.MySettings.CutTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.CutTool)
        Me.imgCRCut.Tag = Me.MySettings.CutTool

        Me.imgCRHalfCut.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.HalfCutTool) & ".ico", UriKind.Relative)))
        Me.imgCRHalfCut.ToolTip = Me.MySettings.HalfCutTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.HalfCutTool)
        Me.imgCRHalfCut.Tag = Me.MySettings.HalfCutTool

        Me.imgCRInnerCut.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.InnerCutTool) & ".ico", UriKind.Relative)))
        Me.imgCRInnerCut.ToolTip = Me.MySettings.InnerCutTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.InnerCutTool)
        Me.imgCRInnerCut.Tag = Me.MySettings.InnerCutTool

        Me.imgCRCreasing.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.CreasingTool) & ".ico", UriKind.Relative)))
        Me.imgCRCreasing.ToolTip = Me.MySettings.CreasingTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.CreasingTool)
        Me.imgCRCreasing.Tag = Me.MySettings.CreasingTool

        Me.imgCRDecor.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.DecorTool) & ".ico", UriKind.Relative)))
        Me.imgCRDecor.ToolTip = Me.MySettings.DecorTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.DecorTool)
        Me.imgCRDecor.Tag = Me.MySettings.DecorTool

        Me.imgCRPerforating.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.PerforatingCutTool) & ".ico", UriKind.Relative)))
        Me.imgCRPerforating.ToolTip = Me.MySettings.PerforatingCutTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.PerforatingCutTool)
        Me.imgCRPerforating.Tag = Me.MySettings.PerforatingCutTool

        Me.imgCRVCut.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.VCutTool) & ".ico", UriKind.Relative)))
        Me.imgCRVCut.ToolTip = Me.MySettings.VCutTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.VCutTool)
        Me.imgCRVCut.Tag = Me.MySettings.VCutTool

        Me.imgCROsccillating.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.OscillatingCutTool) & ".ico", UriKind.Relative)))
        Me.imgCROsccillating.ToolTip = Me.MySettings.OscillatingCutTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.OscillatingCutTool)
        Me.imgCROsccillating.Tag = Me.MySettings.OscillatingCutTool

        Me.imgCRDebossing.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.DebossingTool) & ".ico", UriKind.Relative)))
        Me.imgCRDebossing.ToolTip = Me.MySettings.DebossingTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.DebossingTool)
        Me.imgCRDebossing.Tag = Me.MySettings.DebossingTool

        Me.imgCRReverse.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.ReverseCutTool) & ".ico", UriKind.Relative)))
        Me.imgCRReverse.ToolTip = Me.MySettings.ReverseCutTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.ReverseCutTool)
        Me.imgCRReverse.Tag = Me.MySettings.ReverseCutTool

        Me.imgCRVGroove.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.VGrooveTool) & ".ico", UriKind.Relative)))
        Me.imgCRVGroove.ToolTip = Me.MySettings.VGrooveTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.VGrooveTool)
        Me.imgCRVGroove.Tag = Me.MySettings.VGrooveTool

        Me.imgCRBevel.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.BevelCutTool) & ".ico", UriKind.Relative)))
        Me.imgCRBevel.ToolTip = Me.MySettings.BevelCutTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.BevelCutTool)
        Me.imgCRBevel.Tag = Me.MySettings.BevelCutTool

        Me.imgCRKiss.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.KissCutTool) & ".ico", UriKind.Relative)))
        Me.imgCRKiss.ToolTip = Me.MySettings.KissCutTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.KissCutTool)
        Me.imgCRKiss.Tag = Me.MySettings.KissCutTool

        Me.imgCRDrop.Source = (New BitmapImage(New Uri("/images/" & Utility.GetToolIconName(Me.MySettings.DropTool) & ".ico", UriKind.Relative)))
        Me.imgCRDrop.ToolTip = Me.MySettings.DropTool & " - " & Utility.getToolDescriptionByCode(Me.MySettings.DropTool)
        Me.imgCRDrop.Tag = Me.MySettings.DropTool

        'TypeOfCutOrder
        Dim arList() As String = Split(Me.MySettings.TypeOfCutOrder, ";")

        ' TypeOfCutOrder is a ";"-separated list of integer codes, each turned into a display name
        ' by GetCutTypeName. For example, "3;0;5" lists the names for 3, 0 and 5 in that order.
        Me.lstTypeOfCutOrder.Items.Clear()

        For i = 0 To arList.Count - 1
            Me.lstTypeOfCutOrder.Items.Add(GetCutTypeName(CInt(arList(i))))
        Next

        ' When 12 or fewer names were loaded, names for codes from the current count up to 12 are
        ' appended. With the three items above, i runs from 3 to 12, adding ten names for a total
        ' of thirteen. A stored list of thirteen entries skips this step.
        If lstTypeOfCutOrder.Items.Count <= 12 Then
            For i = lstTypeOfCutOrder.Items.Count To 12
                Me.lstTypeOfCutOrder.Items.Add(GetCutTypeName(i))
            Next
        End If

        'Messaggio Backup PC
        If Me.MySettings.BackupAlertMessage Then
            Me.chkMessageBackup.IsChecked = True
        Else
            Me.chkMessageBackup.IsChecked = False
        End If

        'MinutiPompaOFF
        Me.updMinutiPompa.Text = Me.MySettings.MinutiOFFPompa

        'Utilizzo cutterbar
        Me.cboHCuts.SelectedIndex = Me.MySettings.HExtCutsDirection
        Me.cboVCuts.SelectedIndex = Me.MySettings.VExtCutsDirection

        'UsaSoloStazione
        Me.cboUsaSoloStazione.SelectedIndex = CInt(Me.MySettings.UsaSoloStazione)

        'MatCode
        LoadMat()

        ' Index 0 is a placeholder, so each material code sits at its listaMatCode position plus
        ' one. LoadMat must run first so that the list reflects mats.xml.
        Me.cboMatCode.Items.Add("-----")
        For Each temp As MatCode In listaMatCode
            Me.cboMatCode.Items.Add(temp.MaterialCode)
        Next
        ' The placeholder is the default. The loop below moves the selection only on an exact
        ' string match with the saved MatCode and stops at the first match.
        Me.cboMatCode.SelectedIndex = 0

        For i = 0 To Me.cboMatCode.Items.Count - 1
            If Me.cboMatCode.Items(i).ToString = Me.MySettings.MatCode Then
                Me.cboMatCode.SelectedIndex = i
                Exit For
            End If
        Next
        Me.cboPos.Text = Me.MySettings.Pos
        Me.txtPosCommonPath.Text = Me.MySettings.PosCommonPath


        'VdataPath
        Me.txtDataRecordingPath.Text = Me.MySettings.DataRecordingPath

        'Securlink
        Me.cboShareMode.SelectedIndex = Me.MySettings.SharingMode
        Me.txtShareCode.Text = Me.MySettings.SharingCode

    End Sub

    ''' <summary>
    ''' Salva i *TextBox nei settings: the inverse of CaricaSettingsTextBox, field for field, then
    ''' writes settings.xml and the G0 speeds of the selected machine model.
    ''' </summary>
    Private Sub SalvaSetting()
        'Lingua
        If lstLanguages.SelectedItem IsNot Nothing Then Me.MySettings.Language = DirectCast(lstLanguages.SelectedItem, ListBoxItem).Content

        'Unità di misura, conversione, incremento
        Me.MySettings.UM = Me.cboUm.Text
        ' Val reads the leading numeric part of the text with a period as the decimal separator,
        ' whatever the culture. For example, "12.5mm" gives 12.5 and "abc" gives 0, so bad input
        ' is silently saved as zero instead of raising an error.
        Me.MySettings.ConvertFactor = Val(Me.txtConvertFactor.Text)
        Me.MySettings.UpDownIncrement = Val(Me.txtUpDownIncrement.Text)

        'textbox misure
        If cboFormatString.SelectedItem Is cboItemFormatStringSingle Then Me.MySettings.FormatString = "0.0"
        ' Identity (Is) comparison against the four item controls; if none is selected,
        ' FormatString keeps its previous value.
        If cboFormatString.SelectedItem Is cboItemFormatStringDouble Then Me.MySettings.FormatString = "0.00"
        If cboFormatString.SelectedItem Is cboItemFormatStringTriple Then Me.MySettings.FormatString = "0.000"
        If cboFormatString.SelectedItem Is cboItemFormatStringQuad Then Me.MySettings.FormatString = "0.0000"

        'Tema colore
        If cboThemeColors.SelectedItem IsNot Nothing Then Me.MySettings.ColorTheme = CType(cboThemeColors.SelectedItem, PropertyInfo).Name

        'Path LAN, Backup Mode
        Me.MySettings.LanBackupPath = Me.txtLanPAth.Text
        ' The combo is 0-based and BackupMode is 1-based, so index 0 is stored as 1;
        ' CaricaSettingsTextBox subtracts 1 on load. When nothing is selected (-1), the stored
        ' mode is kept.
        If Me.cboBackupMode.SelectedIndex <> -1 Then Me.MySettings.BackupMode = Me.cboBackupMode.SelectedIndex + 1

        'Cornici Dinamiche
        Me.MySettings.DynamicOutside = Me.chkDynamicOutside.IsChecked
        Me.MySettings.SnapToBorder = Me.chkSnapToBorder.IsChecked
        ' If neither item is selected, ReferencedLayer is left as it was.
        If Me.cboReferencedLayer.SelectedItem Is Me.cboItemRefLayerTop Then Me.MySettings.ReferencedLayer = "Top"
        If Me.cboReferencedLayer.SelectedItem Is Me.cboItemRefLayerBottom Then Me.MySettings.ReferencedLayer = "Bottom"

        'Modalità selezione forme
        If Me.rdbInterscet.IsChecked Then
            ' An unchecked or Nothing IsChecked falls to the Else branch and stores "C".
            Me.MySettings.SelectionMode = "I"
        Else
            Me.MySettings.SelectionMode = "C"
        End If

        'Modalità Quick Split
        If Me.rdbFree.IsChecked Then Me.MySettings.QuickCutMode = "F"
        ' These If statements are independent, so the last checked button in this order decides
        ' the letter. When none is checked, QuickCutMode is not changed.
        If Me.rdbAutoSize.IsChecked Then Me.MySettings.QuickCutMode = "A"
        If Me.rdbBorder.IsChecked Then Me.MySettings.QuickCutMode = "B"
        If Me.rdbExt.IsChecked Then Me.MySettings.QuickCutMode = "E"

        'Modalità SmartCut
        If Me.rdbTraditional.IsChecked Then Me.MySettings.SmarCutExternalMode = "T"
        If Me.rdbLinear.IsChecked Then Me.MySettings.SmarCutExternalMode = "L"
        If Me.rdbLMode.IsChecked Then Me.MySettings.SmarCutExternalMode = "M"
        ' Same rule as the Quick Split group: the last checked button in this order wins, and an
        ' empty group leaves SmarCutExternalMode unchanged.
        If Me.rdbLModeTL.IsChecked Then Me.MySettings.SmarCutExternalMode = "R"
        If Me.rdbTraditionalCCW.IsChecked Then Me.MySettings.SmarCutExternalMode = "B"

        'Modalità Annidamento
        If Me.rdbNestingNested.IsChecked Then Me.MySettings.NestingMode = "N"
        ' Only "N" or "T" can be written; if neither button is checked, NestingMode is kept.
        If Me.rdbNestingTool.IsChecked Then Me.MySettings.NestingMode = "T"

        'Layer, cornici esterne
        Me.MySettings.DefaultLayerNumber = Val(Me.updDefLayer.Text)
        Me.MySettings.LayerDistances = Val(Me.updLayerDistances.Text)
        Me.MySettings.TopBorder = Val(Me.updTopBorder.Text)
        Me.MySettings.RightBorder = Val(Me.updRightBorder.Text)
        Me.MySettings.BottomBorder = Val(Me.updBottomBorder.Text)
        Me.MySettings.LeftBorder = Val(Me.updLeftBorder.Text)

        'Rapporto PLT-UI
        If Me.cboRatioPltUi.SelectedItem Is Me.cboItemRatioPltUI10 Then Me.MySettings.RatioPLTUI = 10
        ' Any combo item other than these two leaves RatioPLTUI unchanged.
        If Me.cboRatioPltUi.SelectedItem Is Me.cboItemRatioPltUI16 Then Me.MySettings.RatioPLTUI = 16

        'Path di spostamento
        Me.MySettings.DefaultPasspartoutPath = Me.txtDefaultPasspartoutPath.Text
        Me.MySettings.BoxPath = Me.txtDefaultBoxPath.Text
        Me.MySettings.DefaultCornerPath = Me.txtDefaultCornerPath.Text
        Me.MySettings.DefaultPLTPath = Me.txtDefaultPLTPath.Text

        'Porta seriale di comunicazione
        If Me.cboSerialComPort.SelectedIndex <> -1 Then Me.MySettings.SerialComPort = "COM " & (Me.cboSerialComPort.SelectedIndex + 1)

        'Cutting Speed, V-Grove, protezione, upstroke ovale
        Me.MySettings.CuttingSpeedStraightLines = Val(Me.updCuttingSpeedStraightLines.Text)
        Me.MySettings.CuttingSpeedRadialCuts = Val(Me.updCuttingSpeedRadialCuts.Text)
        Me.MySettings.CuttingSpeedDiagonalLines = Val(Me.updCuttingSpeedDiagonalLines.Text)
        Me.MySettings.VGrooveWidthOffsetCW = Val(Me.updVGrooveWidthOffseteCW.Text)
        Me.MySettings.VGrooveWidthOffsetCCW = Val(Me.updVGrooveWidthOffseteCCW.Text)
        Me.MySettings.ProtectionThickness = Val(Me.updProtection.Text)
        Me.MySettings.OvalOvercutLenght = Val(Me.updOvalOvercut.Text)
        Me.MySettings.TraceDefaultPath = Me.txtDefaultTracePath.Text
        Me.MySettings.AutoSaveDelay = Val(Me.updAutoSave.Text)

        'SmartText
        Me.MySettings.TextCutInternal = Me.chkCutInternal.IsChecked
        Me.MySettings.DefFontFamily = Me.cboDefFontFamily.SelectedIndex
        Me.MySettings.TextCutModeInt = Me.cboDefIntCut.SelectedIndex
        Me.MySettings.TextCutModeExt = Me.cboDefExtCut.SelectedIndex
        ' Tag is an Object holding the code placed there on load or by a later tool choice; it is
        ' assigned to the setting as is.
        Me.MySettings.TextToolExt = Me.imgExtTool.Tag
        Me.MySettings.TextToolInt = Me.imgIntTool.Tag
        Me.MySettings.DefTTFFont = Me.cboDefTTFFont.SelectedIndex
        Me.MySettings.DefVFont = Me.cboDefVFont.SelectedIndex
        Me.MySettings.DefSLFont = Me.cboDefSLFont.SelectedIndex

        'SmartMultiply
        Me.MySettings.MultipleW = Val(Me.updMultipleW.Text)
        Me.MySettings.MultipleH = Val(Me.updMultipleH.Text)
        Me.MySettings.MultipleSpace = Val(Me.updMultipleSpace.Text)

        'Autocicle
        If Me.rdbStacked.IsChecked Then
            ' Mirrors the load, which treats only "S" as stacked.
            Me.MySettings.StackedAutocicle = "S"
        Else
            Me.MySettings.StackedAutocicle = "A"
        End If
        Me.MySettings.LeaveItClamped = Me.chkLeaveClamp.IsChecked
        Me.MySettings.BottomUp = Me.chkBottomUp.IsChecked
        Me.MySettings.CutExternal = Me.chkCutExternal.IsChecked
        Me.MySettings.ExternalAutocicleAtEnd = Me.chkExternalAtEnd.IsChecked

        Me.MySettings.ShowPelLabel = Me.chkShowLabel.IsChecked
        Me.MySettings.AutoEnter = Me.chkAutoEnter.IsChecked
        Me.MySettings.ReversedLayer = Me.chkReversedLayer.IsChecked
        Me.MySettings.AutoZIndex = Me.chkAutoZindex.IsChecked
        Me.MySettings.SmartCutOnlyPadMode = Me.chkReduced.IsChecked

        'Path vxml, hot folder
        Me.MySettings.VXMLDefaultPAth = Me.txtDefaultVXMLPath.Text
        Me.MySettings.VXMLDeletedDefaultPath = Me.txtDefaultDeletedVXMLPath.Text
        Me.MySettings.VXMLAutoDeleteFile = Me.chkAutoDeleteVXML.IsChecked
        Me.MySettings.HotFolder = Me.txtHotFolderPath.Text
        Me.MySettings.SmartCutMaximized = Me.chkMaximized.IsChecked
        Me.MySettings.MaxTransparency = Val(Me.updMaxTrasp.Text)
        Me.MySettings.RectStartPoint = Me.cboStartP.SelectedIndex
        Me.MySettings.APMode = Me.chkAPMode.IsChecked
        Me.MySettings.IgnoreHeadDepthMessage = Me.chkIgnoraPomellone.IsChecked
        Me.MySettings.AutoEllipseStartPoint = Me.chkEllipseStart.IsChecked
        Me.MySettings.FillMode = Me.chkFill.IsChecked
        Me.MySettings.PrimaProfiloLMode = Me.chkPrimaProfili.IsChecked
        Me.MySettings.UnioneTracciatiAuto = Me.chkUnioneTracciati.IsChecked
        Me.MySettings.ChiusuraOggettiAuto = Me.chkChiusuraAuto.IsChecked
        Me.MySettings.IgnoraCuttingGroup = Me.chkIgnoraCuttingG.IsChecked
        Me.MySettings.MessaggiRidotti = Me.chkMessRidotti.IsChecked
        Me.MySettings.FineLavorazioneOgniPezzo = Me.chkFineLav.IsChecked
        Me.MySettings.OpenFileStandard = Me.chkOpenStd.IsChecked
        Me.MySettings.InvertedVGroove = Me.chkInvertedVG.IsChecked
        Me.MySettings.Virtual2Stations = Me.chkVirtual2Stations.IsChecked
        Me.MySettings.ConveyorOffset = Val(Me.updConveyorOffset.Text)
        Me.MySettings.ImportDaBarQRCodeParlante = Me.chkQRParlante.IsChecked

        'Modalità Installazione
        If Me.rdbHoriz.IsChecked Then
            ' The Else branch stores "O" whenever neither horizontal nor vertical is checked.
            Me.MySettings.InstallationMode = "H"
        ElseIf Me.rdbVert.IsChecked Then
            Me.MySettings.InstallationMode = "V"
        Else
            Me.MySettings.InstallationMode = "O"
        End If

        'Cutting Ratio: the tool codes are kept in each image's Tag
        Me.MySettings.CutTool = Me.imgCRCut.Tag
        Me.MySettings.HalfCutTool = Me.imgCRHalfCut.Tag
        Me.MySettings.InnerCutTool = Me.imgCRInnerCut.Tag
        Me.MySettings.CreasingTool = Me.imgCRCreasing.Tag
        Me.MySettings.DecorTool = Me.imgCRDecor.Tag
        Me.MySettings.PerforatingCutTool = Me.imgCRPerforating.Tag
        Me.MySettings.VCutTool = Me.imgCRVCut.Tag
        Me.MySettings.OscillatingCutTool = Me.imgCROsccillating.Tag
        Me.MySettings.DebossingTool = Me.imgCRDebossing.Tag
        Me.MySettings.ReverseCutTool = Me.imgCRReverse.Tag
        Me.MySettings.VGrooveTool = Me.imgCRVGroove.Tag
        Me.MySettings.BevelCutTool = Me.imgCRBevel.Tag
        Me.MySettings.KissCutTool = Me.imgCRKiss.Tag
        Me.MySettings.DropTool = Me.imgCRDrop.Tag

        'TypeOfCutOrder
        Dim arList As New List(Of String)
        ' List order is the saved order: each display name is turned back into its code by
        ' GeEnumtCode, and the codes are joined with ";". For example, names for 3, 0 and 5 become
        ' "3;0;5".
        For Each item In Me.lstTypeOfCutOrder.Items
            arList.Add(GeEnumtCode(item.ToString))
        Next
        Me.MySettings.TypeOfCutOrder = Join(arList.ToArray, ";")

        Me.MySettings.BackupAlertMessage = Me.chkMessageBackup.IsChecked
        Me.MySettings.MinutiOFFPompa = Val(Me.updMinutiPompa.Text)
        Me.MySettings.HExtCutsDirection = Me.cboHCuts.SelectedIndex
        Me.MySettings.VExtCutsDirection = Me.cboVCuts.SelectedIndex
        Me.MySettings.UsaSoloStazione = Me.cboUsaSoloStazione.SelectedIndex

        'MatCode: index 0 is the "-----" placeholder
        If Me.cboMatCode.SelectedIndex > 0 Then
            ' Saves the displayed material code text; selecting the placeholder at index 0 clears
            ' MatCode to an empty string.
            Me.MySettings.MatCode = Me.cboMatCode.SelectedItem.ToString
        Else
            Me.MySettings.MatCode = ""
        End If
        Me.MySettings.Pos = Me.cboPos.Text
        Me.MySettings.PosCommonPath = Me.txtPosCommonPath.Text
        Me.MySettings.DataRecordingPath = Me.txtDataRecordingPath.Text
        Me.MySettings.SharingMode = Me.cboShareMode.SelectedIndex
        Me.MySettings.SharingCode = Me.txtShareCode.Text

        ' WriteToXml runs only after every field above has been copied, so the file holds the
        ' complete panel state. If it throws, SalvaVelocitàG0 is not reached.
        Me.MySettings.WriteToXml()
        SalvaVelocitàG0()
    End Sub

    ''' <summary>
    ''' Fills listaMatCode with the code of every material in mats.xml.
    ''' </summary>
    Private Sub LoadMat()
        ' Clearing first keeps repeated loads from accumulating duplicate entries in listaMatCode.
        listaMatCode.Clear()
        ' Each Mat read from settings\mats.xml under PathSettings contributes only its MatCode,
        ' wrapped in a new MatCode object, in file order; that order becomes the combo order after
        ' the placeholder.
        For Each m As Mat In Mat.LoadFromFile(VariabiliGlobali.PathSettings & "\settings\mats.xml", False)
            listaMatCode.Add(New MatCode With {.MaterialCode = m.MatCode})
        Next
    End Sub

#End Region

End Class
