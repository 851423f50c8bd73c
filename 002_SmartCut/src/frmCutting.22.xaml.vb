' Handles operator actions on the cutting window. These cover ending a processing run and
' re-enabling the UI, toggling the vacuum output, acknowledging message panels, flagging layers
' whose tool and accessory codes disagree, and building a one-opening mat from a template code
' that is then saved to a fixed file. The handlers share global state from the shared library
' (VSettings, Machine, the left and right pass lists) and switch the visible message panel through
' SetActiveMessageGrid. When the QR-code import setting is on, each acknowledge handler ends with
' the same step, which moves keyboard focus back to txtQR.
Imports VStudioWDLL
Imports VStudioClass
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Partial Public Class frmCutting
    Inherits System.Windows.Window


    ''' <summary>
    ''' Receives Evento from testEventSource and shows the boolean it carries in a message box.
    ''' </summary>
    Private Sub OnTestEventFired(te As TestEvent, i As Boolean) Handles testEventSource.Evento
        MsgBox("Evento ... " & i)
    End Sub
    ''' <summary>
    ''' Calls test on the same source whose Evento is handled above, so any Evento raised by that
    ''' call reaches OnTestEventFired.
    ''' </summary>
    Private Sub DoWork2()
        testEventSource.test(20)
    End Sub



    ''' <summary>
    ''' Flips between the two message panels: if the initial panel is showing it switches to the
    ''' processing-messages panel, otherwise it goes back to the initial panel.
    ''' </summary>
    Private Sub cmdProve_Click(sender As Object, e As RoutedEventArgs) Handles cmdProve.Click
        If IsActiveMessageGrid(TabItemIniLav) Then
            SetActiveMessageGrid(TabItemMessLav)
        Else
            SetActiveMessageGrid(TabItemIniLav)
        End If
    End Sub

    ''' <summary>
    ''' Ends a processing run. It clears the run flags, sets StazioneAttiva to -100 and zeroes both
    ''' piece counters on frmC. After a short Delay it shows the initial panel and re-enables the
    ''' editing and machine buttons that a run leaves disabled.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As RoutedEventArgs) Handles Button3.Click
        LavorazioneON = False
        FaseDiTaglio = False
        StazioneAttiva = -100
        BloccaggiDaAbbassare = False
        Me.cmdRoxy.IsEnabled = True
        Me.cmdOrigin.IsEnabled = True
        Me.cmdBArClamp.IsEnabled = True
        frmC.lblCounterPezziL.Content = 0
        frmC.lblCounterPezziR.Content = 0
        Delay(0.3)
        SetActiveMessageGrid(TabItemIniLav)
        Me.tabcontrolLayer.IsEnabled = True
        Me.grpCuttingProperty.IsEnabled = True
        Me.cmdOpen.IsEnabled = True
        Me.cmdWizard.IsEnabled = True
        Me.cmdCreate.IsEnabled = True
        Me.cmdEasyBox.IsEnabled = True
        Me.cmdImageCut.IsEnabled = True
        Me.cmdSettings.IsEnabled = True
        Me.cmdBarCode.IsEnabled = True
        Me.cmdPreset.IsEnabled = True
        Me.cmdBArClamp.IsEnabled = True
        Me.cmdProtezione.IsEnabled = True
        Me.cmdOrigin.IsEnabled = True
        Me.cmdExtDir.IsEnabled = True
        Me.cmdTagli.IsEnabled = True
        Me.Button7.IsEnabled = True
        Me.cmdLifeSaver.IsEnabled = True
        Me.cmdPool.IsEnabled = True

        ' Each external-process check sits in its own Try, so a failure leaves that one button's
        ' visibility unchanged and the remaining checks still run. Hidden, unlike Collapsed, keeps
        ' the button's layout space reserved.
        Try
            If System.Diagnostics.Process.GetProcessesByName("Create").Length > 0 Then
                Me.cmdCreate.Visibility = Windows.Visibility.Visible
            Else
                Me.cmdCreate.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try
        Try
            If System.Diagnostics.Process.GetProcessesByName("EasyBox").Length > 0 Then
                Me.cmdEasyBox.Visibility = Windows.Visibility.Visible
            Else
                Me.cmdEasyBox.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try
        Try
            If System.Diagnostics.Process.GetProcessesByName("ImageCut").Length > 0 Then
                Me.cmdImageCut.Visibility = Windows.Visibility.Visible
            Else
                Me.cmdImageCut.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try
        Try
            If System.Diagnostics.Process.GetProcessesByName("WelraDor").Length > 0 Then
                Me.cmdSettings.Visibility = Windows.Visibility.Visible
            Else
                Me.cmdSettings.Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception

        End Try
        ' The hot-folder timer is only started when a non-blank hot-folder path is configured.
        If VSettings.HotFolder.Trim <> "" Then
            tmrHotFolder.Start()
        End If
        ' Only with button-type clamps and bar clamps off are the clamp markers recoloured, using
        ' the colour that matches the current theme name.
        If Machine.TipoBloccaggi.ToUpper = "BOTTONI" And Not BarClampsON Then
            Dim colCorrente As String = ""
            Select Case VStudioWDLL.LavorazioneShared.VSettings.ColorTheme.ToUpper
                Case "RED"
                    colCorrente = "#FFFF5E00"
                Case "BLUE"
                    colCorrente = "#FF00ADFF"
                Case "GREEN"
                    colCorrente = "#FFB0C81D"
                Case "WHITE"
                    colCorrente = "#FFFFFFFF"
                Case "YELLOW"
                    colCorrente = "#FFE0B509"
            End Select


            ' Children are matched by runtime type name, so only Ellipse shapes on canvasPP get
            ' the theme brush; other shapes keep their fill. Each ellipse receives its own new
            ' brush.
            For Each ellps As UIElement In frmC.canvasPP.Children
                If ellps.GetType.Name.ToUpper = "ELLIPSE" Then

                    DirectCast(ellps, Ellipse).Fill = New SolidColorBrush(Utility.Hex2RGB(colCorrente))


                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Toggles the vacuum output, and only while the machine is connected. It reads output
    ''' ACCENSIONE_VUOTO + 1 and, depending on that state, sends G67 or G68 with P set to
    ''' ACCENSIONE_VUOTO. For example, ACCENSIONE_VUOTO = 5 reads Uscita(6) and sends "G67 P5" when
    ''' it is True, otherwise "G68 P5".
    ''' </summary>
    Public Sub cmdVuoto_Click(sender As Object, e As RoutedEventArgs) Handles cmdVuoto.Click
        If Machine.Connected Then
            If VStudioWDLL.LavorazioneShared.Uscita(VStudioWDLL.LavorazioneShared.Machine.ACCENSIONE_VUOTO + 1) Then
                VStudioWDLL.LavorazioneShared.OutCommand("G67 P" & VStudioWDLL.LavorazioneShared.Machine.ACCENSIONE_VUOTO.ToString(), False)
            Else
                VStudioWDLL.LavorazioneShared.OutCommand("G68 P" & VStudioWDLL.LavorazioneShared.Machine.ACCENSIONE_VUOTO.ToString(), False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks layers whose tool does not match the accessory expected for their material. It first
    ''' hides the warning image for layers 1 to 9 on both sides (column 0 left, column 1 right),
    ''' then shows it again only for layers with a mismatch. Because everything is hidden first, a
    ''' warning from a previous check never lingers once the mismatch is gone.
    ''' </summary>
    Private Sub SegnalaIncongruenzaAccessories()
        For i = 1 To 9
            LayerGetObject("IMG", i, 0).visibility = Windows.Visibility.Hidden
            LayerGetObject("IMG", i, 1).visibility = Windows.Visibility.Hidden
        Next
        ' Left-side mats report into column 0. Only tool codes containing a dash are checked. The
        ' expected accessory comes from the layer's material code and the base tool code, and an
        ' empty expected code skips the comparison. With a non-short-circuit And,
        ' GetAccessoryCodeByToolCode is still evaluated when accCode is empty.
        For Each Rigapassepartout In VStudioWDLL.LavorazioneShared.ListaPassLeft
            For Each elemento In DirectCast(Rigapassepartout, VStudioWDLL.Passepartout).PassElements
                For Each aperturaX In elemento.Apertures

                    If aperturaX.UtensileCode.Contains("-") Then
                        Dim accCode As String = VStudioWDLL.LavorazioneShared.CodLamaCartone(VStudioWDLL.LavorazioneShared.MatCode(aperturaX.Layer), VStudioWDLL.LavorazioneShared.ToolCodeBase(aperturaX.UtensileCode))
                        If accCode <> "" And Utility.GetAccessoryCodeByToolCode(aperturaX.UtensileCode) <> accCode Then
                            LayerGetObject("IMG", aperturaX.Layer, 0).visibility = Windows.Visibility.Visible
                        End If
                    End If
                Next
            Next
        Next
        ' Same check for right-side mats, reporting into column 1 of the warning images.
        For Each Rigapassepartout In VStudioWDLL.LavorazioneShared.ListaPassRight
            For Each elemento In DirectCast(Rigapassepartout, VStudioWDLL.Passepartout).PassElements
                For Each aperturaX In elemento.Apertures

                    If aperturaX.UtensileCode.Contains("-") Then
                        Dim accCode As String = VStudioWDLL.LavorazioneShared.CodLamaCartone(VStudioWDLL.LavorazioneShared.MatCode(aperturaX.Layer), VStudioWDLL.LavorazioneShared.ToolCodeBase(aperturaX.UtensileCode))
                        If accCode <> "" And Utility.GetAccessoryCodeByToolCode(aperturaX.UtensileCode) <> accCode Then
                            LayerGetObject("IMG", aperturaX.Layer, 1).visibility = Windows.Visibility.Visible
                        End If
                    End If
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Acknowledges the vacuum message by returning to the processing-messages panel. Queued
    ''' dispatcher work is processed before and after focusing txtQR. Setting Handled stops the
    ''' routed click from bubbling further up the element tree.
    ''' </summary>
    Private Sub cmdOkVuoto_Click(sender As Object, e As RoutedEventArgs) Handles cmdOkVuoto.Click
        SetActiveMessageGrid(TabItemMessLav)

        ' Processes pending dispatcher work so the panel switch is applied before the focus step
        ' below runs.
        DoEvents(Dispatcher)
        'Import Da BarQR Code parlante
        If Not VStudioWDLL.LavorazioneShared.VSettings Is Nothing AndAlso VStudioWDLL.LavorazioneShared.VSettings.ImportDaBarQRCodeParlante Then
            DoEvents(Dispatcher)
            txtQR.Focus()
            DoEvents(Dispatcher)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Shows the full text of lblConnect2 when its icon is clicked.
    ''' </summary>
    Private Sub imgMes1_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles imgMes1.MouseLeftButtonDown
        MsgBox(Me.lblConnect2.Content)
    End Sub

    ''' <summary>
    ''' Shows the full text of lblErr1 when its icon is clicked.
    ''' </summary>
    Private Sub Image10_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Image10.MouseLeftButtonDown
        MsgBox(Me.lblErr1.Content)
    End Sub

    ''' <summary>
    ''' Clears the pending aspirator request on Processing. Unlike the other acknowledge handlers,
    ''' it does not change the visible message panel.
    ''' </summary>
    Private Sub cmdOkAsp_Click(sender As Object, e As RoutedEventArgs) Handles cmdOkAsp.Click
        Me.Processing.ResetAspiratoreRichiesto()
        'Import Da BarQR Code parlante
        If Not VStudioWDLL.LavorazioneShared.VSettings Is Nothing AndAlso VStudioWDLL.LavorazioneShared.VSettings.ImportDaBarQRCodeParlante Then
            DoEvents(Dispatcher)
            txtQR.Focus()
            DoEvents(Dispatcher)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Lets processing continue without vacuum by setting VacuumOFF before returning to the
    ''' messages panel.
    ''' </summary>
    Private Sub cmdProsegui_Click(sender As Object, e As RoutedEventArgs) Handles cmdProsegui.Click
        VacuumOFF = True
        SetActiveMessageGrid(TabItemMessLav)

        'Import Da BarQR Code parlante
        If Not VStudioWDLL.LavorazioneShared.VSettings Is Nothing AndAlso VStudioWDLL.LavorazioneShared.VSettings.ImportDaBarQRCodeParlante Then
            DoEvents(Dispatcher)
            txtQR.Focus()
            DoEvents(Dispatcher)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Same acknowledge sequence as cmdOkVuoto_Click, except there is no dispatcher pump before the
    ''' focus check.
    ''' </summary>
    Private Sub cmdOkAttesaVuoto_Click(sender As Object, e As RoutedEventArgs) Handles cmdOkAttesaVuoto.Click
        SetActiveMessageGrid(TabItemMessLav)

        'Import Da BarQR Code parlante
        If Not VStudioWDLL.LavorazioneShared.VSettings Is Nothing AndAlso VStudioWDLL.LavorazioneShared.VSettings.ImportDaBarQRCodeParlante Then
            DoEvents(Dispatcher)
            txtQR.Focus()
            DoEvents(Dispatcher)
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' Records p as the last loaded item. The folder is created first, and CreateDirectory does
    ''' nothing if it already exists. WriteAllText overwrites LastLoaded.Dat, so the file only ever
    ''' holds the most recent value.
    ''' </summary>
    Private Sub RegistraLastLoaded(p As String)
        System.IO.Directory.CreateDirectory(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath)
        System.IO.File.WriteAllText(VStudioWDLL.LavorazioneShared.VSettings.DataRecordingPath & "\LastLoaded.Dat", p)

    End Sub

    ''' <summary>
    ''' Builds a mat of size MatW by MAtH holding one opening of the given template, centred on the
    ''' mat, and saves it to AppPass.vds under PathSettings. The opening uses a single pass (st), a
    ''' Normal cut (Ts) and that cut's default tool (Is1). An unrecognised templateCode adds no
    ''' element, but the empty mat is still saved.
    ''' </summary>
    Private Sub GeneraPass(MatW As Double, MAtH As Double, templateCode As String, W As Double, H As Double)
        Dim n1 As Passepartout = New VStudioWDLL.Passepartout(MatW, MAtH)
        n1.Notes = ""
        n1.isBox = False
        Dim st As New List(Of Short)
        st.Add(1)
        Dim Ts As New List(Of EnumClass.TypeOfCut)
        Ts.Add(EnumClass.TypeOfCut.Normal)
        Dim Is1 As New List(Of String)
        Is1.Add(Utility.GetToolDefaultPerTipoTaglio(EnumClass.TypeOfCut.Normal))
        Dim x, y, cx, cy As Double
        ' S001, S002 and S008 to S010 use W and H directly and centre them. For example, MatW 500
        ' with W 300 gives x = (500 - 300) / 2 = 100. The empty prs list means 1 is passed as its
        ' count-plus-one argument.
        Select Case templateCode
            Case "S001"
                Dim prs As New List(Of Double)

                cx = W
                cy = H
                x = (n1.Width - cx) / 2
                y = (n1.Height - cy) / 2

                Dim t1 As New _0_WPFLibrary.S001(cx, cy, prs.Count + 1, prs, x, y)
                Dim st1 As PassElement = New PassElement(t1, st, Ts, Is1, False, Nothing)
                n1.PassElements.Add(st1)
            Case "S002"
                Dim prs As New List(Of Double)

                cx = W
                cy = H
                x = (n1.Width - cx) / 2
                y = (n1.Height - cy) / 2

                Dim t1 As New _0_WPFLibrary.S002(cx, cy, prs.Count + 1, prs, x, y)
                Dim st1 As PassElement = New PassElement(t1, st, Ts, Is1, False, Nothing)
                n1.PassElements.Add(st1)
            ' S003 and S004 first build a throw-away instance at the origin to read its offsets.
            ' OffsetGlobalInternalSize is subtracted from the requested size and
            ' OffsetOriginPosition is added to the centred position. For example, W 300 with an
            ' internal offset of 20 gives cx 280, so on a 500-wide mat x = 110 plus the origin
            ' offset width.
            Case "S003"
                Dim prs As New List(Of Double)

                cx = W
                cy = H
                Dim t1 As New _0_WPFLibrary.S003(cx, cy, prs.Count + 1, prs, 0, 0)
                cx -= t1.OffsetGlobalInternalSize.Width
                cy -= t1.OffsetGlobalInternalSize.Height
                x = (n1.Width - cx) / 2 + t1.OffsetOriginPosition.Width
                y = (n1.Height - cy) / 2 + t1.OffsetOriginPosition.Height
                Dim pcv1 As New _0_WPFLibrary.S003(cx, cy, prs.Count + 1, prs, x, y)
                Dim st1 As PassElement = New PassElement(pcv1, st, Ts, Is1, False, Nothing)
                n1.PassElements.Add(st1)

            Case "S004"
                Dim prs As New List(Of Double)

                cx = W
                cy = H
                Dim pcv1a = New _0_WPFLibrary.S004(cx, cy, prs.Count + 1, prs, 0, 0)
                cx -= pcv1a.OffsetGlobalInternalSize.Width
                cy -= pcv1a.OffsetGlobalInternalSize.Height
                x = (n1.Width - cx) / 2 + pcv1a.OffsetOriginPosition.Width
                y = (n1.Height - cy) / 2 + pcv1a.OffsetOriginPosition.Height
                Dim pcv12 As _0_WPFLibrary.S004 = New _0_WPFLibrary.S004(cx, cy, prs.Count + 1, prs, x, y)
                Dim st1 As PassElement = New PassElement(pcv12, st, Ts, Is1, False, Nothing)
                n1.PassElements.Add(st1)
            ' S005 to S007 add one step: after shrinking the size they build a second origin
            ' instance with the reduced size and read OffsetOriginPosition from it. The origin
            ' offset therefore matches the final size, whereas S003 and S004 take it from the
            ' full-size instance.
            Case "S005"
                Dim prs As New List(Of Double)

                cx = W
                cy = H
                Dim t1 As New _0_WPFLibrary.S005(cx, cy, prs.Count + 1, prs, 0, 0)
                cx -= t1.OffsetGlobalInternalSize.Width
                cy -= t1.OffsetGlobalInternalSize.Height
                t1 = New _0_WPFLibrary.S005(cx, cy, prs.Count + 1, prs, 0, 0)
                x = (n1.Width - cx) / 2 + t1.OffsetOriginPosition.Width
                y = (n1.Height - cy) / 2 + t1.OffsetOriginPosition.Height
                Dim pcv1 As _0_WPFLibrary.S005 = New _0_WPFLibrary.S005(cx, cy, prs.Count + 1, prs, x, y)
                Dim st1 As PassElement = New PassElement(pcv1, st, Ts, Is1, False, Nothing)
                n1.PassElements.Add(st1)
            Case "S006"
                Dim prs As New List(Of Double)

                cx = W
                cy = H
                Dim t1 As _0_WPFLibrary.S006 = New _0_WPFLibrary.S006(cx, cy, prs.Count + 1, prs, 0, 0)
                cx -= t1.OffsetGlobalInternalSize.Width
                cy -= t1.OffsetGlobalInternalSize.Height
                t1 = New _0_WPFLibrary.S006(cx, cy, prs.Count + 1, prs, 0, 0)
                x = (n1.Width - cx) / 2 + t1.OffsetOriginPosition.Width
                y = (n1.Height - cy) / 2 + t1.OffsetOriginPosition.Height
                Dim pcv1 As _0_WPFLibrary.S006 = New _0_WPFLibrary.S006(cx, cy, prs.Count + 1, prs, x, y)
                Dim st1 As PassElement = New PassElement(pcv1, st, Ts, Is1, False, Nothing)
                n1.PassElements.Add(st1)
            Case "S007"
                Dim prs As New List(Of Double)

                cx = W
                cy = H
                Dim pc1 As New _0_WPFLibrary.S007(cx, cy, prs.Count + 1, prs, 0, 0)
                cx -= pc1.OffsetGlobalInternalSize.Width
                cy -= pc1.OffsetGlobalInternalSize.Height
                pc1 = New _0_WPFLibrary.S007(cx, cy, prs.Count + 1, prs, 0, 0)
                x = (n1.Width - cx) / 2 + pc1.OffsetOriginPosition.Width
                y = (n1.Height - cy) / 2 + pc1.OffsetOriginPosition.Height
                Dim pcv1 As _0_WPFLibrary.S007 = New _0_WPFLibrary.S007(cx, cy, prs.Count + 1, prs, x, y)
                Dim st1 As PassElement = New PassElement(pcv1, st, Ts, Is1, False, Nothing)
                n1.PassElements.Add(st1)
            Case "S008"
                Dim prs As New List(Of Double)

                cx = W
                cy = H
                x = (n1.Width - cx) / 2
                y = (n1.Height - cy) / 2

                Dim t1 As New _0_WPFLibrary.S008(cx, cy, prs.Count + 1, prs, x, y)
                Dim st1 As PassElement = New PassElement(t1, st, Ts, Is1, False, Nothing)
                n1.PassElements.Add(st1)
            Case "S009"
                Dim prs As New List(Of Double)

                cx = W
                cy = H
                x = (n1.Width - cx) / 2
                y = (n1.Height - cy) / 2

                Dim t1 As New _0_WPFLibrary.S009(cx, cy, prs.Count + 1, prs, x, y)
                Dim st1 As PassElement = New PassElement(t1, st, Ts, Is1, False, Nothing)
                n1.PassElements.Add(st1)
            Case "S010"
                Dim prs As New List(Of Double)

                cx = W
                cy = H
                x = (n1.Width - cx) / 2
                y = (n1.Height - cy) / 2

                Dim t1 As New _0_WPFLibrary.S010(cx, cy, prs.Count + 1, prs, x, y)
                Dim st1 As PassElement = New PassElement(t1, st, Ts, Is1, False, Nothing)
                n1.PassElements.Add(st1)
        End Select
        ' Saving happens for every templateCode, overwriting AppPass.vds with the mat built here.
        Salva(n1, VStudioWDLL.LavorazioneShared.PathSettings & "\AppPass.vds")
    End Sub



End Class
