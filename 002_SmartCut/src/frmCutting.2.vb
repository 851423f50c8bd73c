' Event handlers and helpers for the cutting window. Buttons switch the message panel, acknowledge
' prompts and reset the work state, re-enabling the controls. Other helpers send a vacuum output
' command and mark each layer whose accessory code does not match its tool code. GeneraPass builds
' a single-opening passepartout from a template code and saves it. Most prompt handlers share one
' pattern: show the work-message tab, then, when VSettings.ImportDaBarQRCodeParlante is on, move
' focus to txtQR. Shared state lives in form-wide flags such as LavorazioneON, FaseDiTaglio,
' StazioneAttiva and VacuumOFF, and in VSettings, which those handlers check for Nothing first.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.IO
Imports Microsoft.Win32
Imports _0_WPFLibrary
Imports VStudioWDLL
Imports VStudioClass.EnumClass
Imports System.Windows.Markup
Imports System.Windows.Input
Imports System.Windows.Markup.XamlWriter
Imports System.Deployment.Application
Imports System.Windows.Interop
Imports System.Windows.Forms
Imports VStudioWDLL.LavorazioneShared
Imports OC_Library
Partial Public Class frmCutting
    Inherits System.Windows.Window



    ''' <summary>
    ''' Shows the Boolean carried by testEventSource.Evento in a message box.
    ''' </summary>
    Private Sub OnTestEventFired(ByVal te As TestEvent, ByVal i As Boolean) Handles testEventSource.Evento
        MsgBox("Evento ... " & i)
    End Sub

    ''' <summary>
    ''' Calls test(20) on the same testEventSource whose Evento is handled by OnTestEventFired.
    ''' </summary>
    Private Sub DoWork2()
        testEventSource.test(20)
    End Sub

    Private Sub cmdProve_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdProve.Click
        ' Toggles the message panel: from TabItemIniLav it goes to TabItemMessLav, and from any
        ' other tab it returns to TabItemIniLav.
        If IsActiveMessageGrid(TabItemIniLav) Then
            SetActiveMessageGrid(TabItemMessLav)
        Else
            SetActiveMessageGrid(TabItemIniLav)
        End If
    End Sub

    Private Sub Button3_Click(sender As Object, e As RoutedEventArgs) Handles Button3.Click

        ' Clears the work flags first, so the station is Nessuna and no clamps are pending before
        ' the controls are unlocked below.
        LavorazioneON = False
        FaseDiTaglio = False
        StazioneAttiva = EnumClass.Stazioni.Nessuna
        BloccaggiDaAbbassare = False
        cmdRoxy.IsEnabled = True
        cmdOrigin.IsEnabled = True
        cmdBArClamp.IsEnabled = True

        ' Both piece counters on frmC, left and right, restart from zero.
        frmC.lblCounterPezziL.Content = 0
        frmC.lblCounterPezziR.Content = 0
        Delay(0.3)
        SetActiveMessageGrid(TabItemIniLav)
        tabcontrolLayer.IsEnabled = True
        grpCuttingProperty.IsEnabled = True
        cmdOpen.IsEnabled = True
        cmdWizard.IsEnabled = True
        cmdCreate.IsEnabled = True
        cmdEasyBox.IsEnabled = True
        cmdImageCut.IsEnabled = True
        cmdSettings.IsEnabled = True
        cmdBarCode.IsEnabled = True
        cmdPreset.IsEnabled = True
        cmdBArClamp.IsEnabled = True
        cmdProtezione.IsEnabled = True
        cmdOrigin.IsEnabled = True
        cmdExtDir.IsEnabled = True
        cmdTagli.IsEnabled = True
        Button7.IsEnabled = True
        cmdLifeSaver.IsEnabled = True
        cmdPool.IsEnabled = True
        Try
            ' Each external-tool button is shown only while a process with that exact name is
            ' running. If GetProcessesByName throws, the empty Catch leaves that button's
            ' visibility as it was.
            Dim xProc() As Process = System.Diagnostics.Process.GetProcessesByName("Create")
            If xProc.Length > 0 Then cmdCreate.Visibility = Windows.Visibility.Visible Else cmdCreate.Visibility = Windows.Visibility.Hidden
        Catch ex As Exception

        End Try
        Try
            Dim xProc() As Process = System.Diagnostics.Process.GetProcessesByName("EasyBox")
            If xProc.Length > 0 Then cmdEasyBox.Visibility = Windows.Visibility.Visible Else cmdEasyBox.Visibility = Windows.Visibility.Hidden
        Catch ex As Exception

        End Try
        Try
            Dim xProc() As Process = System.Diagnostics.Process.GetProcessesByName("ImageCut")
            If xProc.Length > 0 Then cmdImageCut.Visibility = Windows.Visibility.Visible Else cmdImageCut.Visibility = Windows.Visibility.Hidden
        Catch ex As Exception

        End Try
        Try
            Dim xProc() As Process = System.Diagnostics.Process.GetProcessesByName("WelraDor")
            If xProc.Length > 0 Then cmdSettings.Visibility = Windows.Visibility.Visible Else cmdSettings.Visibility = Windows.Visibility.Hidden
        Catch ex As Exception

        End Try

        ' The hot-folder timer starts only when the configured path is not blank after trimming.
        If VSettings.HotFolder.Trim <> "" Then
            tmrHotFolder.Start()
        End If

        ' Only with "BOTTONI" clamps and BarClampsON off are the clamp markers recoloured. And is
        ' not short-circuiting, so both sides are always evaluated.
        If Machine.TipoBloccaggi.ToUpper = "BOTTONI" And BarClampsON = False Then
            Dim Color As String = ""
            ' Maps the theme name, compared in upper case, to an ARGB hex colour.
            Select Case VSettings.ColorTheme.ToUpper
                Case "RED"
                    Color = "#FFFF5E00" 'VArancio
                Case "BLUE"
                    Color = "#FF00ADFF" 'VBlue
                Case "GREEN"
                    Color = "#FFB0C81D" 'VGreen
                Case "WHITE"
                    Color = "#FFFFFFFF"
                Case "YELLOW"
                    Color = "#FFE0B509"
            End Select
            For Each aa As UIElement In frmC.canvasPP.Children
                ' Matches by the runtime type name, so only elements whose class is exactly
                ' Ellipse are filled.
                If aa.GetType.Name.ToUpper = "ELLIPSE" Then
                    CType(aa, Ellipse).Fill = New SolidColorBrush(Utility.Hex2RGB(Color))
                End If
            Next
        End If

    End Sub

    Public Sub cmdVuoto_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdVuoto.Click
        ' Does nothing when the machine is not connected.
        If Machine.Connected Then
            ' Uscita is read at ACCENSIONE_VUOTO + 1, one above the P number sent. With
            ' ACCENSIONE_VUOTO = 5, Uscita(6) is checked: when it is set "G67 P5" is sent,
            ' otherwise "G68 P5".
            If Uscita(Machine.ACCENSIONE_VUOTO + 1) Then
                OutCommand("G67 P" & Machine.ACCENSIONE_VUOTO.ToString, False)
            Else
                OutCommand("G68 P" & Machine.ACCENSIONE_VUOTO.ToString, False)
            End If
        End If
    End Sub

    Private Sub SegnalaIncongruenzaAccessories()
        ' Hides every layer marker from 1 to 9 on both stations first, so only mismatches found in
        ' this pass stay visible.
        For xLayer As Integer = 1 To 9
            LayerGetObject("IMG", xLayer, EnumClass.Stazioni.Sinistra).visibility = Windows.Visibility.Hidden
            LayerGetObject("IMG", xLayer, EnumClass.Stazioni.Destra).visibility = Windows.Visibility.Hidden
        Next

        For Each PP As WPassepartout In ListaPassLeft
            For Each pe As PassElement In PP.PassElements
                For Each kk As Apertura In pe.Apertures
                    ' Only tool codes containing "-" are checked. For these, the expected code
                    ' comes from the layer's material and the base tool code.
                    If kk.UtensileCode.Contains("-") Then
                        Dim ck As String = CodLamaCartone(MatCode(kk.Layer), ToolCodeBase(kk.UtensileCode))
                        ' An empty expected code means nothing to compare, so the marker is shown
                        ' only when a code exists and differs from the accessory derived from the
                        ' full tool code.
                        If ck <> "" And Utility.GetAccessoryCodeByToolCode(kk.UtensileCode) <> ck Then LayerGetObject("IMG", kk.Layer, EnumClass.Stazioni.Sinistra).visibility = Windows.Visibility.Visible
                    End If

                Next
            Next
        Next
        ' Same check for the right station, setting the Destra markers.
        For Each PP As WPassepartout In ListaPassRight
            For Each pe As PassElement In PP.PassElements
                For Each kk As Apertura In pe.Apertures
                    If kk.UtensileCode.Contains("-") Then
                        Dim ck As String = CodLamaCartone(MatCode(kk.Layer), ToolCodeBase(kk.UtensileCode))
                        If ck <> "" And Utility.GetAccessoryCodeByToolCode(kk.UtensileCode) <> ck Then LayerGetObject("IMG", kk.Layer, EnumClass.Stazioni.Destra).visibility = Windows.Visibility.Visible
                    End If

                Next
            Next
        Next
    End Sub

    Private Sub cmdOkVuoto_Click(sender As Object, e As RoutedEventArgs) Handles cmdOkVuoto.Click
        ' Switches to the work-message tab before the optional focus move, and pumps the
        ' dispatcher so the switch is processed first.
        SetActiveMessageGrid(TabItemMessLav)
        DoEvents(Me.Dispatcher)
        If VSettings IsNot Nothing Then
            If VSettings.ImportDaBarQRCodeParlante Then
                DoEvents(Me.Dispatcher)
                ' The DoEvents calls around Focus let pending UI work run, so the keyboard focus
                ' ends on txtQR for the next scan. Handled stops the click from routing further.
                txtQR.Focus()
                DoEvents(Me.Dispatcher)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub imgMes1_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles imgMes1.MouseLeftButtonDown
        ' Shows the full text of lblConnect2 in a message box.
        MsgBox(lblConnect2.Content)
    End Sub

    Private Sub Image10_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Image10.MouseLeftButtonDown
        ' Shows the full text of lblErr1 in a message box.
        MsgBox(lblErr1.Content)
    End Sub

    Private Sub cmdOkAsp_Click(sender As Object, e As RoutedEventArgs) Handles cmdOkAsp.Click
        ' Clears the pending extractor request. Unlike the other prompts, this one does not change
        ' the message tab.
        Lav.ResetAspiratoreRichiesto()
        If VSettings IsNot Nothing Then
            If VSettings.ImportDaBarQRCodeParlante Then
                DoEvents(Me.Dispatcher)
                txtQR.Focus()
                DoEvents(Me.Dispatcher)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub cmdProsegui_Click(sender As Object, e As RoutedEventArgs) Handles cmdProsegui.Click
        ' Sets VacuumOFF before returning to the work-message tab.
        VacuumOFF = True

        SetActiveMessageGrid(TabItemMessLav)
        If VSettings IsNot Nothing Then
            If VSettings.ImportDaBarQRCodeParlante Then
                DoEvents(Me.Dispatcher)
                txtQR.Focus()
                DoEvents(Me.Dispatcher)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub cmdOkAttesaVuoto_Click(sender As Object, e As RoutedEventArgs) Handles cmdOkAttesaVuoto.Click
        ' Same return-and-focus pattern as cmdOkVuoto_Click, without the extra DoEvents before the
        ' check.
        SetActiveMessageGrid(TabItemMessLav)
        If VSettings IsNot Nothing Then
            If VSettings.ImportDaBarQRCodeParlante Then
                DoEvents(Me.Dispatcher)
                txtQR.Focus()
                DoEvents(Me.Dispatcher)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub RegistraLastLoaded(p As String)
        ' CreateDirectory does nothing if the folder exists. WriteAllText replaces LastLoaded.Dat
        ' each time, so only the latest value is kept.
        IO.Directory.CreateDirectory(VSettings.DataRecordingPath)
        IO.File.WriteAllText(VSettings.DataRecordingPath & "\LastLoaded.Dat", p)
    End Sub

    Private Sub GeneraPass(MatW As Double, MAtH As Double, templateCode As String, W As Double, H As Double)
        'S001
        Dim xPass As New Passepartout(MatW, MAtH)
        ' Builds one passepartout of MatW by MatH with a single opening of W by H on layer 1. The
        ' opening uses an internal cut and the default tool for that cut type.
        xPass.Notes = ""
        xPass.isBox = False

        Dim Lay As New List(Of Short)
        Lay.Add(1)
        Dim tCut As New List(Of TypeOfCut)
        tCut.Add(TypeOfCut.Internal)
        Dim TCode As New List(Of String)
        TCode.Add(Utility.GetToolDefaultPerTipoTaglio(TypeOfCut.Internal))
        ' Template codes other than S001 to S010 add no element, but the empty passepartout is
        ' still saved below.
        Select Case templateCode
            Case "S001"
                Dim PWidth, PHeight, TX, Ty As Double

                ' MM stays empty, so every template receives a count of 1 and an empty list.
                Dim MM As New List(Of Double)

                PWidth = W : PHeight = H
                ' Centres the opening. With xPass.Width 500 and W 300, TX = (500 - 300) / 2 = 100.
                TX = (xPass.Width - PWidth) / 2
                Ty = (xPass.Height - PHeight) / 2
                Dim xTemplate As New S001(PWidth, PHeight, MM.Count + 1, MM, TX, Ty)
                Dim xPElement As New PassElement(xTemplate, Lay, tCut, TCode, False, Nothing)
                xPass.PassElements.Add(xPElement)

            Case "S002"
                Dim PWidth, PHeight, TX, Ty As Double

                Dim MM As New List(Of Double)

                PWidth = W : PHeight = H
                TX = (xPass.Width - PWidth) / 2
                Ty = (xPass.Height - PHeight) / 2
                Dim xTemplate As New S002(PWidth, PHeight, MM.Count + 1, MM, TX, Ty)
                Dim xPElement As New PassElement(xTemplate, Lay, tCut, TCode, False, Nothing)
                xPass.PassElements.Add(xPElement)

            Case "S003"
                Dim PWidth, PHeight, TX, Ty As Double
                Dim MM As New List(Of Double)
                PWidth = W : PHeight = H
                ' A provisional template at origin 0,0 is built only to read its offsets. The size
                ' is then reduced by OffsetGlobalInternalSize and the position is shifted by
                ' OffsetOriginPosition. With Width 500, W 300, a width offset of 20 and an origin
                ' offset of 10: PWidth = 280 and TX = (500 - 280) / 2 + 10 = 120.
                Dim xTemplate As New S003(PWidth, PHeight, MM.Count + 1, MM, 0, 0)
                PWidth -= xTemplate.OffsetGlobalInternalSize.Width
                PHeight -= xTemplate.OffsetGlobalInternalSize.Height
                TX = (xPass.Width - PWidth) / 2 + xTemplate.OffsetOriginPosition.Width
                Ty = (xPass.Height - PHeight) / 2 + xTemplate.OffsetOriginPosition.Height
                ' Rebuilt with the reduced size and the final position. The origin offset used
                ' here was read from the full-size template.
                xTemplate = New S003(PWidth, PHeight, MM.Count + 1, MM, TX, Ty)
                Dim xPElement As New PassElement(xTemplate, Lay, tCut, TCode, False, Nothing)
                xPass.PassElements.Add(xPElement)

            Case "S004"
                Dim PWidth, PHeight, TX, Ty As Double
                Dim MM As New List(Of Double)
                PWidth = W : PHeight = H
                Dim xTemplate As New S004(PWidth, PHeight, MM.Count + 1, MM, 0, 0)
                PWidth -= xTemplate.OffsetGlobalInternalSize.Width
                PHeight -= xTemplate.OffsetGlobalInternalSize.Height
                TX = (xPass.Width - PWidth) / 2 + xTemplate.OffsetOriginPosition.Width
                Ty = (xPass.Height - PHeight) / 2 + xTemplate.OffsetOriginPosition.Height
                xTemplate = New S004(PWidth, PHeight, MM.Count + 1, MM, TX, Ty)
                Dim xPElement As New PassElement(xTemplate, Lay, tCut, TCode, False, Nothing)
                xPass.PassElements.Add(xPElement)

            Case "S005"
                Dim PWidth, PHeight, TX, Ty As Double
                Dim MM As New List(Of Double)
                PWidth = W : PHeight = H
                Dim xTemplate As New S005(PWidth, PHeight, MM.Count + 1, MM, 0, 0)
                PWidth -= xTemplate.OffsetGlobalInternalSize.Width
                PHeight -= xTemplate.OffsetGlobalInternalSize.Height
                ' Unlike S003 and S004, an intermediate template with the reduced size is built,
                ' so the origin offset is read from the reduced template.
                xTemplate = New S005(PWidth, PHeight, MM.Count + 1, MM, 0, 0)
                TX = (xPass.Width - PWidth) / 2 + xTemplate.OffsetOriginPosition.Width
                Ty = (xPass.Height - PHeight) / 2 + xTemplate.OffsetOriginPosition.Height
                xTemplate = New S005(PWidth, PHeight, MM.Count + 1, MM, TX, Ty)
                Dim xPElement As New PassElement(xTemplate, Lay, tCut, TCode, False, Nothing)
                xPass.PassElements.Add(xPElement)

            Case "S006"
                Dim PWidth, PHeight, TX, Ty As Double
                Dim MM As New List(Of Double)
                PWidth = W : PHeight = H
                Dim xTemplate As New S006(PWidth, PHeight, MM.Count + 1, MM, 0, 0)
                PWidth -= xTemplate.OffsetGlobalInternalSize.Width
                PHeight -= xTemplate.OffsetGlobalInternalSize.Height
                ' Same two-step offset reading as S005.
                xTemplate = New S006(PWidth, PHeight, MM.Count + 1, MM, 0, 0)
                TX = (xPass.Width - PWidth) / 2 + xTemplate.OffsetOriginPosition.Width
                Ty = (xPass.Height - PHeight) / 2 + xTemplate.OffsetOriginPosition.Height
                xTemplate = New S006(PWidth, PHeight, MM.Count + 1, MM, TX, Ty)
                Dim xPElement As New PassElement(xTemplate, Lay, tCut, TCode, False, Nothing)
                xPass.PassElements.Add(xPElement)

            Case "S007"
                Dim PWidth, PHeight, TX, Ty As Double
                Dim MM As New List(Of Double)
                PWidth = W : PHeight = H
                Dim xTemplate As New S007(PWidth, PHeight, MM.Count + 1, MM, 0, 0)
                PWidth -= xTemplate.OffsetGlobalInternalSize.Width
                PHeight -= xTemplate.OffsetGlobalInternalSize.Height
                ' Same two-step offset reading as S005.
                xTemplate = New S007(PWidth, PHeight, MM.Count + 1, MM, 0, 0)
                TX = (xPass.Width - PWidth) / 2 + xTemplate.OffsetOriginPosition.Width
                Ty = (xPass.Height - PHeight) / 2 + xTemplate.OffsetOriginPosition.Height
                xTemplate = New S007(PWidth, PHeight, MM.Count + 1, MM, TX, Ty)
                Dim xPElement As New PassElement(xTemplate, Lay, tCut, TCode, False, Nothing)
                xPass.PassElements.Add(xPElement)

            Case "S008"
                Dim PWidth, PHeight, TX, Ty As Double
                Dim MM As New List(Of Double)
                PWidth = W : PHeight = H
                ' Like S001 and S002, S008 to S010 are centred directly with no template offsets.
                TX = (xPass.Width - PWidth) / 2
                Ty = (xPass.Height - PHeight) / 2
                Dim xTemplate As New S008(PWidth, PHeight, MM.Count + 1, MM, TX, Ty)
                Dim xPElement As New PassElement(xTemplate, Lay, tCut, TCode, False, Nothing)
                xPass.PassElements.Add(xPElement)

            Case "S009"
                Dim PWidth, PHeight, TX, Ty As Double
                Dim MM As New List(Of Double)
                PWidth = W : PHeight = H
                TX = (xPass.Width - PWidth) / 2
                Ty = (xPass.Height - PHeight) / 2
                Dim xTemplate As New S009(PWidth, PHeight, MM.Count + 1, MM, TX, Ty)
                Dim xPElement As New PassElement(xTemplate, Lay, tCut, TCode, False, Nothing)
                xPass.PassElements.Add(xPElement)

            Case "S010"
                Dim PWidth, PHeight, TX, Ty As Double
                Dim MM As New List(Of Double)
                PWidth = W : PHeight = H
                TX = (xPass.Width - PWidth) / 2
                Ty = (xPass.Height - PHeight) / 2
                Dim xTemplate As New S010(PWidth, PHeight, MM.Count + 1, MM, TX, Ty)
                Dim xPElement As New PassElement(xTemplate, Lay, tCut, TCode, False, Nothing)
                xPass.PassElements.Add(xPElement)

        End Select
        ' The result is written to AppPass.vds under PathSettings, whichever template was chosen.
        Salva(xPass, VStudioWDLL.LavorazioneShared.PathSettings & "\" & "AppPass.vds")

    End Sub
End Class
