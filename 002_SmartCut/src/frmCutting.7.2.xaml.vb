' Code-behind for a WPF cutting window. It saves a passepartout layout to a DataSet XML file,
' resets one or both stations after the wizard, resets controller communication and the UI, and
' starts or pauses a run. Salva writes one "Passepartout" table, then for each element a
' "PassElement-i-" table, a "Template-i-" table filled by salvaCase and one "Apertura-i-j" table
' per aperture, and finally calls WriteXml. Start and Stop share Machine.Pause: Stop sends Chr(2)
' and sets it, and the next Start sends Chr(3) and clears it instead of setting StartSoftware.
#Region "Imports"

Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Controls

Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports System.Windows.Threading
Imports System.Windows.Markup
Imports _0_WPFLibrary.CaricaESalva
Imports System.Windows.WEHelpers

#End Region

Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Variables"

#End Region

    ''' <summary>
    ''' Salvataggio su file .vds
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="Pass"></param>
    ''' <remarks></remarks>
    Sub Salva(ByVal path As String, ByVal Pass As VStudioWDLL.WPassepartout)
        ' Notes is cleared on the caller's object itself, not just in the output, so the saved
        ' Notes column is always empty and the passed Pass loses its notes as well.
        Pass.Notes = ""
        Dim myDS As New DataSet
        Dim mydatatable0 As New DataTable
        mydatatable0.TableName = "Passepartout"
        myDS.Tables.Add(mydatatable0)
        mydatatable0.Columns.Add("width")
        mydatatable0.Columns.Add("Height")
        mydatatable0.Columns.Add("Notes")
        mydatatable0.Columns.Add("Path")
        mydatatable0.Columns.Add("UM")
        mydatatable0.Columns.Add("IsBox")
        mydatatable0.Columns.Add("CodNesting")
        mydatatable0.Columns.Add("IsFloat")
        mydatatable0.Columns.Add("Floats")
        mydatatable0.Columns.Add("FaceDownCut")
        mydatatable0.Columns.Add("Info")

        ' Every table in this method gets exactly one row, addressed as Rows(0). Columns added by
        ' name default to String, so booleans and numbers are stored as their text forms.
        mydatatable0.Rows.Add()
        ' Str always uses a period as the decimal separator and puts a leading space before
        ' non-negative numbers, so a width of 120.5 is stored as " 120.5" whatever the regional
        ' settings.
        mydatatable0.Rows(0).Item("width") = Str(Pass.Width)
        ' The column was added as "Height" but is written as "height". Column lookup falls back to
        ' a case-insensitive match, so both names reach the same column.
        mydatatable0.Rows(0).Item("height") = Str(Pass.Height)
        mydatatable0.Rows(0).Item("Notes") = Pass.Notes
        ' The ToUpper makes the test case-insensitive. When the target is the working file, the
        ' Path column keeps Pass.Path. Any other target stores the destination path itself.
        If path.ToUpper.Contains("ACTUALWPASS") Then
            mydatatable0.Rows(0).Item("Path") = Pass.Path
        Else
            mydatatable0.Rows(0).Item("Path") = path
        End If

        ' The unit of measure comes from the global settings, not from the passepartout.
        mydatatable0.Rows(0).Item("UM") = VSettings.UM
        mydatatable0.Rows(0).Item("IsBox") = Pass.isBox
        mydatatable0.Rows(0).Item("CodNesting") = Pass.CodNesting
        mydatatable0.Rows(0).Item("IsFloat") = Pass.isFloat
        Dim floatdata As String = ""
        ' Each float is followed by "#", so two floats give "a#b#" with a trailing separator, and
        ' an empty list gives an empty string.
        For i = 0 To Pass.Floats.Count - 1
            floatdata = floatdata & Pass.Floats(i).ToStringFormat() & "#"
        Next
        mydatatable0.Rows(0).Item("Floats") = floatdata
        mydatatable0.Rows(0).Item("FaceDownCut") = Pass.FaceDownCut
        mydatatable0.Rows(0).Item("Info") = Pass.Info

        'Passatto salvaCase a CaricaESalva e aggiunto la parte Template

        Dim IndexPel As Integer = 0
        ' IndexPel counts elements from 0 and goes into every table name built for the element.
        ' This keeps names unique, which a DataSet requires.
        For Each Pel As PassElement In Pass.PassElements
            Dim myDataTable1 As New DataTable
            myDataTable1.TableName = "PassElement-" & IndexPel & "-"
            myDS.Tables.Add(myDataTable1)

            myDataTable1.Columns.Add("PelId")
            myDataTable1.Columns.Add("Name")
            myDataTable1.Columns.Add("OriginalTopSize")
            myDataTable1.Columns.Add("OriginalBottomSize")
            myDataTable1.Columns.Add("OriginalPosition")
            myDataTable1.Columns.Add("TemplateCode")

            myDataTable1.Columns.Add("Position")
            myDataTable1.Columns.Add("Acceleration")

            myDataTable1.Columns.Add("Speed")
            myDataTable1.Columns.Add("LiftBlade")
            myDataTable1.Columns.Add("MyType")
            myDataTable1.Columns.Add("TopBoundsReal")
            myDataTable1.Columns.Add("BottomBoundsReal")
            myDataTable1.Columns.Add("Groups")
            myDataTable1.Columns.Add("VMirrored")
            myDataTable1.Columns.Add("OMirrored")
            myDataTable1.Columns.Add("NumeroAperture")
            myDataTable1.Columns.Add("RotationAngle")
            myDataTable1.Columns.Add("CutIndex")
            myDataTable1.Columns.Add("VCutAlignment")
            myDataTable1.Columns.Add("OvalOvercut")


            myDataTable1.Rows.Add()
            ' The column was added as "PelId" and is written as "PelID", which resolves through
            ' the case-insensitive lookup. Its value is the loop index, the same number used in
            ' this element's template and aperture table names.
            myDataTable1.Rows(0).Item("PelID") = IndexPel
            myDataTable1.Rows(0).Item("Name") = Pel.Name

            ' Geometry and position values are stored as XAML text from XamlWriter.Save, so
            ' reading them back needs a XAML parse, not a plain conversion.
            myDataTable1.Rows(0).Item("OriginalTopSize") = XamlWriter.Save(Pel.OriginalTopSize)
            myDataTable1.Rows(0).Item("OriginalBottomSize") = XamlWriter.Save(Pel.OriginalBottomSize)
            myDataTable1.Rows(0).Item("OriginalPosition") = XamlWriter.Save(Pel.OriginalPosition)
            myDataTable1.Rows(0).Item("TemplateCode") = Pel.TemplateCode


            myDataTable1.Rows(0).Item("Position") = XamlWriter.Save(Pel.Position)
            myDataTable1.Rows(0).Item("Acceleration") = Pel.Acceleration
            myDataTable1.Rows(0).Item("Speed") = Pel.Speed
            myDataTable1.Rows(0).Item("LiftBlade") = Pel.LiftBlade
            myDataTable1.Rows(0).Item("MyType") = Pel.MyType
            myDataTable1.Rows(0).Item("TopBoundsReal") = XamlWriter.Save(Pel.TopBoundsreal)
            myDataTable1.Rows(0).Item("BottomBoundsReal") = XamlWriter.Save(Pel.bottomBoundsreal)
            ' Group ids are joined with ";", so the list {1, 4, 7} becomes "1;4;7" and an empty
            ' list becomes "".
            myDataTable1.Rows(0).Item("Groups") = String.Join(";", Pel.Groups.ConvertAll(Of String)(Function(i As Integer) i.ToString()).ToArray)
            myDataTable1.Rows(0).Item("VMirrored") = Pel.VMirrored
            myDataTable1.Rows(0).Item("OMirrored") = Pel.OMirrored
            ' Only the aperture count is stored here. The apertures themselves go into the
            ' separate Apertura tables written below.
            myDataTable1.Rows(0).Item("NumeroAperture") = Pel.Apertures.Count
            ' This goes through Str like the width, so the angle also gets a period separator and
            ' a leading space when not negative.
            myDataTable1.Rows(0).Item("RotationAngle") = Str(Pel.RotationAngle)
            myDataTable1.Rows(0).Item("CutIndex") = Pel.CutIndex
            myDataTable1.Rows(0).Item("VCutAlignment") = Pel.VCutAlignment
            myDataTable1.Rows(0).Item("OvalOvercut") = Pel.OvalOvercut

            ' The template table is added to the DataSet while still empty, and salvaCase then
            ' fills its columns and rows for this element.
            Dim template As New DataTable()
            template.TableName = "Template-" & IndexPel & "-"
            myDS.Tables.Add(template)
            salvaCase(template, Pel, IndexPel)

            Dim IndexAPert As Integer = 0
            For Each Apt As Apertura In Pel.Apertures
                Dim myDataTable2 As New DataTable
                ' Aperture tables are named "Apertura-i-j" with no trailing dash. IndexAPert
                ' restarts at 0 for each element, so the pair of indexes keeps names unique.
                myDataTable2.TableName = "Apertura-" & IndexPel & "-" & IndexAPert
                myDS.Tables.Add(myDataTable2)

                myDataTable2.Columns.Add("PelID")
                myDataTable2.Columns.Add("GeoDraw")
                myDataTable2.Columns.Add("GeoDrawVideo")
                myDataTable2.Columns.Add("Layer")
                myDataTable2.Columns.Add("CutType")
                myDataTable2.Columns.Add("UtensileCode")
                myDataTable2.Columns.Add("Number")
                myDataTable2.Columns.Add("CuttingGroup")

                myDataTable2.Rows.Add()
                myDataTable2.Rows(0).Item("PelID") = IndexPel
                myDataTable2.Rows(0).Item("GeoDraw") = XamlWriter.Save(Apt.GeoDraw)
                myDataTable2.Rows(0).Item("GeoDrawVideo") = XamlWriter.Save(Apt.GeoDrawVideo)
                myDataTable2.Rows(0).Item("Layer") = Apt.Layer
                ' The cut type is stored as its integer enum value.
                myDataTable2.Rows(0).Item("CutType") = CInt(Apt.CutType)
                myDataTable2.Rows(0).Item("UtensileCode") = Apt.UtensileCode
                myDataTable2.Rows(0).Item("Number") = Apt.Number
                myDataTable2.Rows(0).Item("CuttingGroup") = Apt.CuttingGroup
                IndexAPert += 1
            Next
            IndexPel += 1
        Next
        ' WriteXml(path) creates or overwrites the file and writes data only, without an inline
        ' schema.
        myDS.WriteXml(path)
    End Sub

    ''' <summary>
    ''' The wizard is modal. Its Lleft and Rright flags then decide which stations have their saved
    ''' files, layers, dimension fields and square-cut lists reset.
    ''' </summary>
    Private Sub cmdWizard_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdWizard.Click
        ResetResume()
        Dim myWizard As New frmWizard
        myWizard.ShowDialog()
        ' The wait cursor is set, then DoEvents pumps the dispatcher so the cursor is shown before
        ' the file and layer work starts.
        Me.Cursor = Cursors.Wait
        DoEvents(Me.Dispatcher)

        ' The saved working passepartout of a station is deleted only if the file exists and the
        ' wizard selected that station.
        If IO.File.Exists(PathSettings & "\ActualWPassL.vds") And myWizard.Lleft Then IO.File.Delete(PathSettings & "\ActualWPassL.vds")
        If IO.File.Exists(PathSettings & "\ActualWPassR.vds") And myWizard.Rright Then IO.File.Delete(PathSettings & "\ActualWPassR.vds")

        'imposta il piano  se si vuole lavorare solo a sinistra
        If myWizard.Lleft Then
            If IO.File.Exists(PathSettings & "\DimNesting\LFaceDown.txt") Then IO.File.Delete(PathSettings & "\DimNesting\LFaceDown.txt")
            If IO.File.Exists(PathSettings & "\DimNesting\LNest.txt") Then IO.File.Delete(PathSettings & "\DimNesting\LNest.txt")
            ' The layers are taken from the last passepartout in the left list. The list must hold
            ' at least one item, because Item(Count - 1) on an empty list throws.
            SetLayer(LayerPresentiPass(ListaPassLeft.Item(ListaPassLeft.Count - 1)), VStudioClass.EnumClass.Stazioni.Left)
            ' Each numeric field gets both Text and PreviousText set to 0, so the current and
            ' previous values agree after the reset.
            updDistMulti1.Text = 0
            updDistMulti1.PreviousText = 0
            updDistX.Text = 0
            updDistX.PreviousText = 0
            updDistY.Text = 0
            updDistY.PreviousText = 0
            updMatSizeX1.Text = 0
            updMatSizeX1.PreviousText = 0
            updMatSizeY1.Text = 0
            updMatSizeY1.PreviousText = 0
            lstTagliSquadraSX.Clear()
        End If

        'imposta il piano  se si vuole lavorare solo a destra
        If myWizard.Rright Then
            If IO.File.Exists(PathSettings & "\DimNesting\RFaceDown.txt") Then IO.File.Delete(PathSettings & "\DimNesting\RFaceDown.txt")
            If IO.File.Exists(PathSettings & "\DimNesting\RNest.txt") Then IO.File.Delete(PathSettings & "\DimNesting\RNest.txt")
            ' This mirrors the left-side reset with the right station's list, fields and files.
            ' ListaPassRight must likewise be non-empty.
            SetLayer(LayerPresentiPass(ListaPassRight.Item(ListaPassRight.Count - 1)), VStudioClass.EnumClass.Stazioni.Right)
            updDistMulti2.Text = 0
            updDistMulti2.PreviousText = 0
            updDistX1.Text = 0
            updDistX1.PreviousText = 0
            updDistY1.Text = 0
            updDistY1.PreviousText = 0
            updMatSizeX2.Text = 0
            updMatSizeX2.PreviousText = 0
            updMatSizeY2.Text = 0
            updMatSizeY2.PreviousText = 0
            lstTagliSquadraDX.Clear()
        End If

        ' In this single-line If, both checkboxes are set only when external cutting is enabled.
        ' When it is off, neither is touched.
        If VSettings.CutExternal Then cbxOutsidecut.IsChecked = True : cbxOutsideCut1.IsChecked = True

        '******************************
        frmC.VerificaCongruenzaLayer()
        '*******************************
        'definizione delle quote e della disponibilità delle quote stesse.
        'quota attiva in verde altrimenti rossa (disattivata)
        '******************************
        SetAccessories()
        '*******************************

        '******************************
        'SmartCut 1.0.13
        SegnalaIncongruenzaAccessories()
        'End SmartCut 1.0.13
        '******************************


        MatDimension()

        ' The arrow cursor is restored only here. If any call above throws, the wait cursor stays.
        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' The reset sends controller commands first. Only if they succeed does it clear run flags and
    ''' cached machine values, re-enable the controls and return the machine to Ready.
    ''' </summary>
    Private Sub cmdReset_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdReset.Click
        RemoveFixedToolAccessory()
        frmC.IsEnabled = True
        'End SmartCutUndici

        'End SmartCut 1.2.3


        RoxyInCorso = False 'SMARTCUTX Non utilizzato

        '******************************
        'azzera la comunicazione con il plc
        '******************************
        'comando bottoni
        Try
            ' Chr(16) and then Chr(12) are sent to the controller, and only the second response is
            ' checked.
            PlcRetVal = CallTxCnc(Chr(16), PlcResponse)

            PlcRetVal = CallTxCnc(Chr(12), PlcResponse)
            ' InStr returns a position greater than 0 when the response contains "_", which counts
            ' as True and is raised as a CNCException.
            If InStr(PlcResponse.ToString(), "_") Then
                Throw New CNCException(1, PlcResponse.ToString(), "")
            End If
        Catch ex As CNCException
            ' On a controller error, the description and message are shown and the reset stops.
            ' Flags, counters and controls after this point stay as they were.
            lblErr1.Content = ex.Description
            lblErr2.Content = ex.Message
            lblErr2.Visibility = Windows.Visibility.Visible
            Exit Sub
        End Try
        'End SmartCut 1.0.13
        '******************************

        cmdRoxy.IsEnabled = True
        cmdOrigin.IsEnabled = True
        cmdBArClamp.IsEnabled = True
        '******************************
        'End SmartCut 1.2.5
        '******************************
        frmC.lblCounterPezziL.Content = 0
        ' Both station piece counters on the main form are set back to 0.
        frmC.lblCounterPezziR.Content = 0
        '******************************
        'resetta M30 senza intervento della macchina
        '******************************
        Try
            ' After a one-unit Delay, an empty command is sent. A CNCException here also aborts
            ' the rest of the reset.
            Delay(1)
            OutCommand("", False)
        Catch ex As CNCException
            lblErr1.Content = ex.Description
            lblErr2.Content = ex.Message
            lblErr2.Visibility = Windows.Visibility.Visible
            Exit Sub
        End Try

        'End SmartCut 1.0.13
        '******************************

        SaveLog(True)

        '******************************
        'End SmartCut 1.2.5
        '******************************

        If Machine.Stations = 2 Then OutCommand("T15", False)

        ' Clearing these flags marks that no job and no cutting phase are running.
        LavorazioneON = False
        FaseDiTaglio = False

        '******************************
        'SmartCut 1.0.13
        'M14 M15
        PausaBarriereOFF()
        'End SmartCut 1.0.13
        '******************************

        OutCommand(Chr(3), False)
        '******************************
        'Gruppo Utensili
        'End SmartCut 1.1.2
        '******************************
        Machine.Pause = False
        ' The cached last tool, blade and head positions, speed and acceleration are set to -100
        ' or an empty string, replacing whatever values the previous run left.
        PausaFinePezzo = False
        Machine.lastTool = ""
        Machine.lastBladePosition1 = -100
        Machine.lastBladePosition2 = -100
        Machine.lastHeadPosition1 = -100
        Machine.lastHeadPosition2 = -100
        Machine.lastSpeed = -100
        Machine.lastAcc = ""
        '******************************
        'SmartCut 1.4.0
        AutoStart = 0
        ' The auto-start counters go back to 0 along with AutoStart.
        AutoStartPezzi = 0
        'SmartCut 1.2.6
        AutoStartDone = 0
        'End SmartCut 1.2.6
        'End SmartCut 1.4.0
        '******************************
        'End SmartCut 1.0.13
        '******************************

        '******************************
        'smartcut 1.1.2
        Fucode = ""
        ' Fucode and the two Fpos values are cleared the same way, to "" and -100.
        Fpos1 = -100
        Fpos2 = -100
        ' T12 and T13 go out only on two-station machines, and "}" is added only when that
        ' machine's PLC type is IFA.
        If Machine.Stations = 2 Then
            OutCommand("T12", False)
            OutCommand("T13", False)
            If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.IFA Then
                OutCommand("}", True)
            End If
        End If
        'End SmartCut 1.1.2
        '******************************
        'SmartCut 1.1.4
        If Machine.PLCBy = VStudioClass.EnumClass.PLCBYCODE.IFA Then
            ' This command is sent for any IFA PLC, whatever the station count.
            OutCommand("@202#0", False)
        End If
        'End SmartCut 1.1.4
        '******************************
        '******************************
        'SmartCut 1.4.4
        SetActiveMessageGrid(TabItemIniLav)
        'SmartCut Undici
        DoEvents(Me.Dispatcher)        'End SmartCut 1.4.4
        'End SmartCut Undici
        tabcontrolLayer.IsEnabled = True
        ' The main controls are re-enabled only after every controller command above has
        ' succeeded.
        grpCuttingProperty.IsEnabled = True
        cmdOpen.IsEnabled = True
        cmdWizard.IsEnabled = True
        cmdCreate.IsEnabled = True
        cmdEasyBox.IsEnabled = True
        cmdImageCut.IsEnabled = True
        cmdSettings.IsEnabled = True
        cmdBarCode.IsEnabled = True
        cmdPreset.IsEnabled = True
        'SmartCut 1.5.8
        cmdBArClamp.IsEnabled = True
        'End SmartCut 1.5.8
        'SmartCut 1.5.8.2
        cmdProtezione.IsEnabled = True
        cmdOrigin.IsEnabled = True
        'End SmartCut 1.5.8.2
        'SmartCut 1.6.4.3
        cmdExtDir.IsEnabled = True
        'End SmartCut 1.6.4.3
        'SmartCut 1.6.6.2
        cmdTagli.IsEnabled = True
        'End SmartCut 1.6.6.2
        'SmartCut 1.6.6.4
        Button7.IsEnabled = True
        'End SmartCut 1.6.6.4
        cmdLifeSaver.IsEnabled = True
        cmdPool.IsEnabled = True
        ' The error label is hidden here because this line is reached only when neither try block
        ' caught a controller error.
        lblErr2.Visibility = System.Windows.Visibility.Hidden ' Visibility.Visible

        Try
            ' Each launcher button is visible only while a process with the matching name is
            ' running. A failed process query is swallowed and leaves that button's visibility
            ' unchanged.
            If Process.GetProcessesByName("Create").Length > 0 Then
                cmdCreate.Visibility = Visibility.Visible
            Else
                cmdCreate.Visibility = System.Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try
        Try
            If Process.GetProcessesByName("EasyBox").Length > 0 Then
                cmdEasyBox.Visibility = Visibility.Visible
            Else
                cmdEasyBox.Visibility = System.Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try
        Try
            If Process.GetProcessesByName("ImageCut").Length > 0 Then
                cmdImageCut.Visibility = Visibility.Visible
            Else
                cmdImageCut.Visibility = System.Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try

        Try
            If Process.GetProcessesByName("WelraDor").Length > 0 Then
                cmdSettings.Visibility = Visibility.Visible
            Else
                cmdSettings.Visibility = System.Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try


        '******************************
        If VSettings.HotFolder.Trim <> "" Then
            ' The hot-folder timer starts only when a folder is set, meaning a non-blank value
            ' after Trim.
            tmrHotFolder.Start()
        End If
        '******************************


        StatoMacchina(VStudioClass.EnumClass.MachineStatus.Ready)

        '******************************
        'smartcut 1.5.8
        If Machine.TipoBloccaggi.ToUpper = "BOTTONI" And BarClampsON = False Then
            ' When clamps are driven by buttons and are off, the clamp ellipses on the canvas are
            ' recolored with the hex color mapped from the theme name.
            Dim themeColor As String = ""
            Select Case VSettings.ColorTheme.ToUpper
                Case "RED" : themeColor = "#FFFF5E00"
                Case "BLUE" : themeColor = "#FF00ADFF"
                Case "GREEN" : themeColor = "#FFB0C81D"
                Case "WHITE" : themeColor = "#FFFFFFFF"
                Case "YELLOW" : themeColor = "#FFE0B509"
                Case Else
            End Select
            ' Children are matched by runtime type name, so only Ellipse shapes are cast and
            ' filled. Other elements are skipped.
            For Each Elem As System.Windows.UIElement In frmC.canvasPP.Children
                If Elem.GetType().Name.ToUpper = "ELLIPSE" Then
                    CType(Elem, System.Windows.Shapes.Ellipse).Fill = New SolidColorBrush(Utility.Hex2RGB(themeColor))
                End If
            Next
        End If
        'End SmartCut 1.5.8
        '******************************


        'End SmartCut 1.0.13
        '******************************

        '****************************
        'SmartCut 1.7
        If Not (VSettings Is Nothing) AndAlso VSettings.ImportDaBarQRCodeParlante Then
            ' With QR import on, the dispatcher is pumped before and after focusing the QR box,
            ' and the click is marked handled so the text box keeps focus.
            DoEvents(Me.Dispatcher)
            txtQR.Focus()
            DoEvents(Me.Dispatcher)
            e.Handled = True
        End If
        'End SmartCutSett
        '****************************
    End Sub

    ''' <summary>
    ''' The run starts only if some passepartout is loaded and at least one layer on the active
    ''' station is checked.
    ''' </summary>
    Private Sub cmdStart_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdStart.Click
        Dim Layer As Integer = -1
        'SmartCut 1.1.0.3
        For iLayer As Integer = 1 To 12
            ' Layers 1 to 12 of the active station are scanned, and Layer becomes 0 as soon as any
            ' layer's CBOLEN checkbox is checked.
            If StazioneAttiva = VStudioClass.EnumClass.Stazioni.Left Then
                If LayerGetObject("CBOLEN", iLayer, VStudioClass.EnumClass.Stazioni.Left).ischecked = True Then
                    Layer = 0
                End If
            Else
                If LayerGetObject("CBOLEN", iLayer, VStudioClass.EnumClass.Stazioni.Right).ischecked = True Then
                    Layer = 0
                End If
            End If
        Next
        'End SmartCut 1.1.0.3


        If ListaPassLeft.Count = 0 And ListaPassRight.Count = 0 Then Exit Sub

        ' If no layer checkbox is checked, Layer stays -1 and the click does nothing.
        If Layer <> 0 Then Exit Sub

        ' A paused run resumes: Chr(3) is sent, then a 0.4 Delay, then the pause is cleared.
        ' Without a pause, StartSoftware is set to begin a new run.
        If Machine.Pause Then
            OutCommand(Chr(3), False)
            Delay(0.4)
            Machine.Pause = False
        Else
            StartSoftware = True
        End If

        PausaFinePezzo = False      'Smartcut Multipasse 1.1.0.4

        ' Start is disabled while cutting, and Stop and Stop-at-end-of-piece are enabled.
        ' cmdStop_Click uses the disabled Start button to tell that a run is active.
        cmdStart.IsEnabled = False
        cmdStop.IsEnabled = True
        cmdStopFP.IsEnabled = True
        cmdStop.Focus()

        '1.6.2.2
        '******************************
        StatoMacchina(VStudioClass.EnumClass.MachineStatus.Cutting)
        'End 1.6.2.2
        '******************************
    End Sub

    ''' <summary>
    ''' Stop acts only while Start is disabled. It sends Chr(2), sets Machine.Pause, gives focus
    ''' back to Start and disables both stop buttons on the main form, so the next Start click
    ''' resumes the run.
    ''' </summary>
    Public Sub cmdStop_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdStop.Click
        If cmdStart.IsEnabled = False Then
            OutCommand(Chr(2), False)
            Machine.Pause = True
            cmdStart.IsEnabled = True
            cmdStart.Focus()
            Keyboard.Focus(cmdStart)

            '18-03-2016 Modifica per disabilitare bottoni a fine lavorazione e fine pezzo.
            frmC.cmdStop.IsEnabled = False
            frmC.cmdStopFP.IsEnabled = False
            '18-03-2016 FINE

            '1.6.2.2
            '******************************
            StatoMacchina(VStudioClass.EnumClass.MachineStatus.Pause)
            'End 1.6.2.2
            '******************************
        End If


    End Sub


End Class
