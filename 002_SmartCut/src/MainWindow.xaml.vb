' Code-behind for the cutting window, covering five areas: the head-change button, buttons hidden
' when their external process is gone, outside-cut mode choices driven by the selected tools, the
' outside-cut checkboxes and the multiple-cut inputs. Left and right stations run the same logic
' on parallel controls (cboOutMode/cboOutMode1, updDistX/updDistX1 and so on) and share state
' through LavorazioneShared. ImpostaTipoTaglioEsterno enables or disables mode items and may
' change the selected index. That change fires the SelectionChanged handlers, which reset the
' offsets, apply the station defaults and redraw when canvasPP exists.
Imports Ong.Converters
Imports System.ServiceModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports VStudioWDLL
Imports VStudioClass

Partial Public Class frmCutting
    Inherits System.Windows.Window

    Private Sub cmdCambioTesta_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles cmdCambioTesta.PreviewMouseLeftButtonUp, cmdCambioTesta2.PreviewMouseLeftButtonUp
        Try
            ' Zeroing the axes runs before head-change positioning; any CNCException from either
            ' call skips the dialog and goes to the catch block.
            LavorazioneShared.AzzeramentoAssi()
            LavorazioneShared.PosizionaPerCambioTesta()

            ' `And` evaluates both operands. The dialog opens only for two-head machines where the
            ' second head has no independent Z.
            If (LavorazioneShared.Machine.HeadsNumber = 2 And Not LavorazioneShared.Machine.RoxyZIndipendenteTesta2) Then
                'Gestione Macchine 3 teste o 2 teste Simultanee
                'in questa situazione è necessario risalire lo slitta fino al fermo per avere accesso alla viterìa di fissaggio della testa

                '06/02/2019 . Introdotta gestione teste indipendenti ( R1F-34 )
                Dim newWin As New frmHeadChange
                ' AttendiFineIstruzioni is called before the modal dialog. ShowDialog then blocks
                ' this handler until the dialog closes.
                LavorazioneShared.AttendiFineIstruzioni()
                newWin.ShowDialog()
            End If

        Catch exs As CNCException
            ' Only CNCException is caught here; any other exception propagates to the caller.
            SetActiveMessageGrid(TabItemError)
            lblErr1.Content = exs.Description
            lblErr2.Content = exs.Message
            lblErr2.Visibility = Windows.Visibility.Visible
            ' The window is re-enabled explicitly, so the error tab stays usable even if the
            ' window was disabled when the fault occurred.
            Me.IsEnabled = True

            LavorazioneShared.StatoMacchina(EnumClass.MachineStatus.IN_STAND_BY)

            ' CreateDirectory does nothing when the folder already exists. This makes sure the
            ' append below has a target folder.
            Directory.CreateDirectory(LavorazioneShared.VSettings.DataRecordingPath)
            ' Each fault adds one line, such as "date time - description | message", ending with
            ' CRLF.
            File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & exs.Description.ToString & " | " & exs.Message.ToString & vbCrLf)
        End Try

    End Sub

    Private Sub Grid1_MouseMove(sender As Object, e As MouseEventArgs) Handles Grid1.MouseMove
        ' Pending dispatcher work is pumped on every mouse move, before the process checks run.
        DoEvents(Me.Dispatcher)

        ' Each button is checked only while it is visible. Once collapsed because its process is
        ' gone, this handler never shows it again.
        If cmdCreate.Visibility = Visibility.Visible Then
            Try

                ' An empty result means no process with that name is running, so the button is
                ' collapsed.
                Dim CreateWin() As Process = Process.GetProcessesByName("Create")
                If CreateWin.Length > 0 Then
                    cmdCreate.Visibility = Visibility.Visible
                Else
                    cmdCreate.Visibility = Visibility.Collapsed
                End If
            Catch ex As Exception
            End Try
        End If

        If cmdEasyBox.Visibility = Visibility.Visible Then
            Try
                Dim EasyBoxWin() As Process = Process.GetProcessesByName("EasyBox")
                If EasyBoxWin.Length > 0 Then
                    cmdEasyBox.Visibility = Visibility.Visible
                Else
                    cmdEasyBox.Visibility = Visibility.Collapsed
                End If
            Catch ex As Exception
            End Try
        End If

        If cmdImageCut.Visibility = Visibility.Visible Then
            Try
                Dim ImageCut() As Process = Process.GetProcessesByName("ImageCut")
                If ImageCut.Length > 0 Then
                    cmdImageCut.Visibility = Visibility.Visible
                Else
                    cmdImageCut.Visibility = Visibility.Collapsed
                End If
            Catch ex As Exception
            End Try
        End If
        If cmdSettings.Visibility = Visibility.Visible Then
            Try
                Dim WelraDor() As Process = Process.GetProcessesByName("WelraDor")
                If WelraDor.Length > 0 Then
                    cmdSettings.Visibility = Visibility.Visible
                Else
                    cmdSettings.Visibility = Visibility.Collapsed
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub



    Public Sub ImpostaTipoTaglioEsterno()
        ' The tool code is read from the image tooltip. The tool found decides which left
        ' outside-cut modes the combo allows.
        Dim tool = LavorazioneShared.GetToolByCode(CStr(imgOutsideTool.ToolTip))

        ' For a Bilama tool, only the linear and LModeLLT items stay enabled.
        If tool.Bilama = True Then
            AroundL.IsEnabled = False
            LinearL.IsEnabled = True
            LModeL.IsEnabled = False
            LModeLLT.IsEnabled = True
            BevelledL.IsEnabled = False
            'se cambio utensile ho impostato around o beve., ho selezionato una nuova bilama ora non lo prende, lo disabilito e lo piloto su dritto 
            If (cboOutMode.Items(cboOutMode.SelectedIndex).isenabled = False) Then
                cboOutMode.SelectedItem = LinearL
            End If

        Else
            AroundL.IsEnabled = True
            LModeL.IsEnabled = True
            BevelledL.IsEnabled = True

            ' A cutting angle other than 90 disables linear cutting for this tool.
            If tool.CuttingAngle <> 90 Then
                LinearL.IsEnabled = False
                'se ho pi di 1 pass left, non possibile gestire il ribatimento in unico passaggio, quindi l LMode non  abilitabile
                If LavorazioneShared.ListaPassLeft.Count = 1 Or IO.File.Exists(My.Application.Info.DirectoryPath & "\LModeBevel.flg") Then
                    LModeL.IsEnabled = True
                    LModeLLT.IsEnabled = True
                Else
                    LModeL.IsEnabled = False
                    LModeLLT.IsEnabled = False
                End If

                'se ero sul taglio a 'L' al cambio utensile mi riporto sul d'orizzontale
                If (cboOutMode.SelectedIndex = 1) Or _
                   (cboOutMode.SelectedIndex = 2 And LModeL.IsEnabled = False) Or _
                   (cboOutMode.SelectedIndex = 3 And LModeLLT.IsEnabled = False) Then
                    cboOutMode.SelectedIndex = 0
                End If
            Else
                ' A 90-degree tool that is not Bilama enables every left mode.
                LinearL.IsEnabled = True
                LModeL.IsEnabled = True
                LModeLLT.IsEnabled = True
            End If
        End If

        ' The right station repeats the same rules, using the second tool image and
        ' ListaPassRight.
        tool = LavorazioneShared.GetToolByCode(CStr(imgOutsideTool1.ToolTip))
        If tool.Bilama = True Then
            AroundR.IsEnabled = False
            LinearR.IsEnabled = True
            LModeR.IsEnabled = False
            LModeRLT.IsEnabled = True
            BevelledR.IsEnabled = False
            'se cambio utensile ho impostato around o beve., ho selezionato una nuova bilama ora non lo prende, lo disabilito e lo piloto su dritto 
            If (cboOutMode1.Items(cboOutMode1.SelectedIndex).isenabled = False) Then
                cboOutMode1.SelectedItem = LinearR
            End If

        Else
            AroundR.IsEnabled = True
            LModeR.IsEnabled = True
            BevelledR.IsEnabled = True
            If tool.CuttingAngle <> 90 Then
                LinearR.IsEnabled = False
                'se ho pi di 1 pass right, non possibile gestire il ribatimento in unico passaggio, quindi l LMode non  abilitabile
                If LavorazioneShared.ListaPassRight.Count = 1 Or IO.File.Exists(My.Application.Info.DirectoryPath & "\LModeBevel.flg") Then
                    LModeR.IsEnabled = True
                    LModeRLT.IsEnabled = True
                Else
                    LModeR.IsEnabled = False
                    LModeRLT.IsEnabled = False
                End If

                'se ero sul taglio a 'L' al cambio utensile mi riporto sul d'orizzontale
                If (cboOutMode1.SelectedIndex = 1) Or (cboOutMode1.SelectedIndex = 2 And LModeR.IsEnabled = False) Or (cboOutMode1.SelectedIndex = 3 And LModeRLT.IsEnabled = False) Then
                    cboOutMode1.SelectedIndex = 0
                End If
            Else
                LinearR.IsEnabled = True
                LModeR.IsEnabled = True
                LModeRLT.IsEnabled = True
            End If
        End If

    End Sub

    Private Sub cboOutMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOutMode.SelectionChanged
        ' Offsets are zeroed and the canvas redrawn first. Then the station defaults are applied
        ' and it is redrawn again, so the last drawing uses the defaults.
        updDistX.Text = 0
        updDistY.Text = 0
        ' The redraw is skipped while canvasPP is Nothing, so selection changes before the canvas
        ' exists only update the fields.
        If canvasPP IsNot Nothing Then
            updDistX_ButtonClick(Me, Nothing)
        End If
        ImpostaDistanzeEsterna(EnumClass.Stazioni.Left)
        If canvasPP IsNot Nothing Then
            updDistX_ButtonClick(Me, Nothing)
        End If

        'Visualizzazione rifilo
        If LavorazioneShared.ListaPassLeft.Count <= 1 Then
            cbxRifiloL.IsChecked = True
            cbxRifiloL.Visibility = Windows.Visibility.Collapsed
        Else
            ' Otherwise the trim checkbox is shown only for modes other than index 0. The sender
            ' is read late-bound.
            If sender.selectedindex = 0 Then
                cbxRifiloL.Visibility = Windows.Visibility.Collapsed
            Else
                cbxRifiloL.Visibility = Windows.Visibility.Visible
            End If
        End If

        AggiornaVisibilitaTrimFirst()
    End Sub

    Private Sub cboOutMode1_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOutMode1.SelectionChanged
        ' The right-station version follows the same order: zero, redraw, defaults, redraw.
        updDistX1.Text = 0
        updDistY1.Text = 0
        If canvasPP IsNot Nothing Then
            updDistX1_ButtonClick(Me, Nothing)

        End If
        ImpostaDistanzeEsterna(EnumClass.Stazioni.Right)
        If canvasPP IsNot Nothing Then
            updDistX1_ButtonClick(Me, Nothing)
        End If

        'Visualizzazione rifilo
        If LavorazioneShared.ListaPassRight.Count <= 1 Then
            cbxRifiloR.IsChecked = True
            cbxRifiloR.Visibility = Windows.Visibility.Collapsed
        Else
            If sender.selectedindex = 0 Then
                cbxRifiloR.Visibility = Windows.Visibility.Collapsed
            Else
                cbxRifiloR.Visibility = Windows.Visibility.Visible
            End If
        End If

        AggiornaVisibilitaTrimFirst()
    End Sub


    ''' <summary>
    ''' This handles all four left multi-cut inputs. The flag is set before MultipleCut recomputes
    ''' the left station, then MatDimension runs.
    ''' </summary>
    Private Sub updMatSizeX1_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updMatSizeX1.ButtonClick, updMatSizeY1.ButtonClick, updDistMulti1.ButtonClick, updNpezziMultL.ButtonClick
        UtenteHaFattoMultiplaL = True

        MultipleCut(EnumClass.Stazioni.Left)
        MatDimension()

    End Sub
    ''' <summary>
    ''' This mirrors the left handler for the right station's four inputs.
    ''' </summary>
    Private Sub updMatSizeX2_ButtonClick(sender As Object, e As RoutedEventArgs) Handles updMatSizeX2.ButtonClick, updMatSizeY2.ButtonClick, updDistMulti2.ButtonClick, updNpezziMultR.ButtonClick
        UtenteHaFattoMultiplaR = True
        MultipleCut(EnumClass.Stazioni.Right)
        MatDimension()

    End Sub
    '---------------------------------------------------------------------------------------------------------------------
    'NOME                   :   cbxOutsideCut_Unchecked()
    'DESCRIZIONE            :   resetto l'offset nel caso l'utente abbia scelto di togliere la spunta al taglio fuori asse  e aggiorni il canvas
    'INPUT                  :   
    'OUTPUT                 :      
    '-------------------------------------------------------------------------------------------------------------------
    Private Sub cbxOutsideCut_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbxOutsidecut.Unchecked
        ' Unchecking zeroes the left offsets and redraws when the canvas exists.
        updDistX.Text = 0
        updDistY.Text = 0
        If canvasPP IsNot Nothing Then
            updDistX_ButtonClick(Me, Nothing)
        End If
    End Sub

    '---------------------------------------------------------------------------------------------------------------------
    'NOME                   :   cbxOutsideCut_Checked()
    'DESCRIZIONE            :   se ho messo la spunta devo impostare le distanze al valore default
    'INPUT                  :   
    'OUTPUT                 :      
    '-------------------------------------------------------------------------------------------------------------------
    Private Sub cbxOutsideCut_Checked(sender As Object, e As RoutedEventArgs) Handles cbxOutsidecut.Checked
        ' Checking applies the defaults directly, without zeroing first as the selection handler
        ' does, then redraws.
        ImpostaDistanzeEsterna(EnumClass.Stazioni.Left) ' cambio di default le distanze
        If canvasPP IsNot Nothing Then
            updDistX_ButtonClick(Me, Nothing)
        End If
    End Sub


    Private Sub cbxOutsideCut1_Unchecked(sender As Object, e As RoutedEventArgs) Handles cbxOutsideCut1.Unchecked
        ' Right-station counterpart: offsets go back to 0 before the redraw.
        updDistX1.Text = 0
        updDistY1.Text = 0
        If canvasPP IsNot Nothing Then
            updDistX1_ButtonClick(Me, Nothing)

        End If
    End Sub

    Private Sub cbxOutsideCut1_Checked(sender As Object, e As RoutedEventArgs) Handles cbxOutsideCut1.Checked
        ' Right-station defaults are applied, then the right canvas redraw runs if canvasPP
        ' exists.
        ImpostaDistanzeEsterna(EnumClass.Stazioni.Right) ' cambio di default le distanze
        If canvasPP IsNot Nothing Then
            updDistX1_ButtonClick(Me, Nothing)
        End If
    End Sub

End Class
