' Sets the mat thickness and the camera's framed area in millimetres. At 5 or less, OK stores the
' thickness and shrinks the original frame linearly with it. Above 5, the first OK connects,
' launches the external webcam program and reveals width and height boxes, prefilled from
' CamDimension.ini. The second OK saves the typed frame size and thickness to that file, closes
' the camera and disconnects. primaVolta selects between these two stages.
Imports System.IO
Imports System.Windows
Imports System.Windows.Markup
Imports ZenviTroWDLL
Imports ZenviTroClass
Partial Public Class frmSetMatThickness

    Public SpessoreCartone As Double

    ''' <summary>
    ''' Stays True until the first OK with a thickness above 5; after that, OK commits the typed
    ''' frame size instead.
    ''' </summary>
    Private primaVolta As Boolean = True

    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

        Lingua.ImpostaLingua(Me, Title)
        updMatThickness.Text = Format(SpessoreCartone, LavorazioneShared.VSettings.FormatString)

    End Sub

    Private Sub cmdAnnulla_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAnnulla.Click
        ' The main form's thickness button is re-enabled on every closing path: here and on both
        ' OK branches.
        VariabiliGlobali.frmI.cmdSetMatThickness.IsEnabled = True
        ChiudiCamera(False)
        Disconnessione(False, False)
        Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click

        'uso IsNumeric per assorbire eventuali precisioni su VB
        If IsNumeric(updMatThickness.Text) Then
            ' Compares the text with 5 through implicit conversion, in the units shown in the box;
            ' IsNumeric above guarantees that the conversion succeeds.
            If updMatThickness.Text <= 5 Then
                'spessore minore di 5 chiudo la finestra
                SpessoreCartone = Format(CDbl(updMatThickness.Text), LavorazioneShared.VSettings.FormatString)
                VariabiliGlobali.frmI.lblMatThickness.Content = SpessoreCartone

                'Beh lo spessore non dovrebbe mica essere relativo...

                'aggiorno dimensioni area inquadrata
                Dim diff = Millimetri(SpessoreCartone)
                ' Linear interpolation: at zero thickness the frame keeps its original size, and
                ' at SpessoreCartoneAlto it reaches the MMShot size. For example, a width of 300,
                ' MMShotX 200, SpessoreCartoneAlto 10 and diff 5 give dw 50, so the width becomes
                ' 250.
                Dim dw As Double = (VariabiliGlobali.InquadraturaOriginale.Width - VariabiliGlobali.CRSettings.MMShotXThickMat) / VariabiliGlobali.SpessoreCartoneAlto * diff
                Dim dh As Double = (VariabiliGlobali.InquadraturaOriginale.Height - VariabiliGlobali.CRSettings.MMShotYThickMat) / VariabiliGlobali.SpessoreCartoneAlto * diff

                AreaInquadrataMM.Width = VariabiliGlobali.InquadraturaOriginale.Width - dw
                AreaInquadrataMM.Height = VariabiliGlobali.InquadraturaOriginale.Height - dh

                frmI.cmdSetMatThickness.IsEnabled = True
                Me.Close()
            Else
                If primaVolta Then
                    Connessione()
                    Me.Cursor = System.Windows.Input.Cursors.Wait
                    ' The pad, webcam and arrow timer start only after a successful connection;
                    ' the size boxes below appear either way.
                    If RisultatoConnessione > 0 Then
                        frmI.PadON()

                        'lanciare interfaccia camera con binding
                        Dim p = System.Diagnostics.Process.Start(My.Application.Info.DirectoryPath & "\cam\webcam.exe")
                        ' Polls until the webcam shows a main window or exits, pumping the
                        ' dispatcher so this window keeps repainting.
                        Do Until p.HasExited OrElse p.MainWindowHandle <> 0
                            'aspetto partenza processo
                            DoEvents(Me.Dispatcher)
                        Loop
                        VariabiliGlobali.frmI.tmrFrecce.Start()

                    End If
                    Me.Cursor = System.Windows.Input.Cursors.Arrow

                    Me.Height = 233
                    ' The thickness box is locked so that the value saved on the second OK matches
                    ' the one that triggered this stage.
                    updMatThickness.IsEnabled = False
                    lblCartoneTroppoAlto.Visibility = Visibility.Visible
                    lblW.Visibility = Visibility.Visible
                    lblH.Visibility = Visibility.Visible
                    updW.Visibility = Visibility.Visible
                    updH.Visibility = Visibility.Visible

                    'carico item salvato solo se spessore troppo alto e pertanto compaiono le caselle di testo per cambiare le dimensioni della camera
                    If System.IO.File.Exists(LavorazioneShared.PathSettings & "\CamDimension.ini") Then
                        Try
                            lblRelativeTo.Visibility = Visibility.Visible
                            lblSpessoreInquadrature.Visibility = Visibility.Visible

                            Dim words() As String
                            ' The file holds width;height;thickness in millimetres, as written
                            ' below, and each value is converted to the display unit. A malformed
                            ' file is ignored and the boxes keep their current text.
                            words = Split(System.IO.File.ReadAllText(LavorazioneShared.PathSettings & "\CamDimension.ini"), ";")

                            updW.Text = Format(ConvertUM("mm", Val(words(0))), LavorazioneShared.VSettings.FormatString)
                            updH.Text = Format(ConvertUM("mm", Val(words(1))), LavorazioneShared.VSettings.FormatString)

                            lblSpessoreInquadrature.Content = Format(ConvertUM("mm", Val(words(2))), LavorazioneShared.VSettings.FormatString) & " " & LavorazioneShared.VSettings.UM

                        Catch ex As Exception

                        End Try
                    End If

                    DoEvents(Me.Dispatcher)
                    ' From now on, OK takes the Else branch and commits the frame size.
                    primaVolta = False
                Else
                    ' If either box is not numeric, the message is shown and the window stays open
                    ' with the camera still running.
                    If IsNumeric(updW.Text) And IsNumeric(updH.Text) Then
                        SpessoreCartone = Format(CDbl(updMatThickness.Text), LavorazioneShared.VSettings.FormatString)
                        VariabiliGlobali.frmI.lblMatThickness.Content = SpessoreCartone

                        ' The boxes hold display units, and Millimetri converts them so that
                        ' AreaInquadrataMM is stored in millimetres.
                        AreaInquadrataMM.Width = Millimetri(CType(updW.Text, Double))
                        AreaInquadrataMM.Height = Millimetri(CType(updH.Text, Double))

                        'salvo item
                        System.IO.File.WriteAllText(LavorazioneShared.PathSettings & "\CamDimension.ini", Str(AreaInquadrataMM.Width) & ";" & Str(AreaInquadrataMM.Height) & ";" & Str(Millimetri(CType(updMatThickness.Text, Double))))

                        ' The camera and connection are released only after the sizes are saved.
                        ChiudiCamera(False)
                        Disconnessione(False, False)
                        VariabiliGlobali.frmI.PadOFF()

                        VariabiliGlobali.frmI.cmdSetMatThickness.IsEnabled = True
                        Me.Close()
                    Else
                        MsgBox(ZenviTroClass.SharedLingua.MLingua(10000, "Valori non validi"), MsgBoxStyle.Critical)
                    End If
                End If
            End If
        End If
    End Sub

End Class
