Imports System.Drawing.Imaging
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.IO
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Diagnostics.Process
Imports System.Windows.Interop
Imports System.Drawing.Printing
Imports VStudioClass.GCodeExt
Imports VStudioClass.Utility
Imports ImageProcessor
Imports VStudioWDLL.LavorazioneShared
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports MyTextBox
Imports VStudioClass
Imports VStudioWDLL
Imports _0_WPFLibrary

Partial Public Class MainWindow
    Inherits Window

#Region "Property"
#End Region

#Region "Controls"
#End Region

#Region "Sub"
    Private Sub AbortLettura(Optional ByVal ChiudiCollegamento As Boolean = True)

        letturaInCorso = False
        ripartireDaSecondoCrocino = False
        ripartireDaTerzoCrocino = False
        ripartireDaQuartoCrocino = False

        LetturaBordiON = False
        LetturaCornerON = False
        SoloLetturaCrocini = False
        lstPosiozioneCrociniLetta.Clear()
        lstPosiozioneCrociniRicalcolata.Clear()
        lstBorderPointFD.Clear()
        lstBorderPointFU.Clear()

        FotoPronta = True
        SettingFirstCropmarkPosition = False
        mnuItemFirstCropmarkPosition.IsEnabled = True
        LuceTelecamera(False)

        cmdSetMatThickness.IsEnabled = True
        If CicloAutoOn = False Then
            StackPanelFUFS.IsEnabled = True
            StackPanelModo.IsEnabled = True
        End If


        Machine = New VStudioClass.MachineModel(True)

        Try
            'END LASER
            If CicloAutoOn = False Then
                SetVelocità(EnumClass.Velocità.None, EnumClass.TipoTratto.normal, 0)
                GoToPosition(New Point(0, 0), -10000)
            End If

        Catch CEx As CNCException
            Dim newF As New frmEmergenza
            newF.Mess = CEx.Description
            newF.ShowDialog()
            IO.File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString() & " " & Now.ToLongTimeString() & " - " & CEx.Description.ToString() & " | " & CEx.Message.ToString & vbNewLine)
        Catch ex As Exception
        End Try
        If ChiudiCollegamento = True Then
            If CicloAutoOn = False Then AttendiFineIstruzioni()
            Disconnessione(ChiudiCollegamento, False)

        End If
        Me.tmrCorcini.Stop()
        Me.cmdStartWebCam.IsEnabled = True
        Me.cmdFound.IsEnabled = True
        PadOFF()
        Dim uri As New Uri("immagini\Cam.ico", UriKind.Relative)
        ImageCam.Source = New BitmapImage(uri)
        Me.cmdStartWebCam.Tag = "OFF"

        If CicloAutoOn = False Then cmdAuto.IsEnabled = True
        ripartireDaSecondoCrocino = False
        ripartireDaTerzoCrocino = False
        ripartireDaQuartoCrocino = False

        RimuoviArea()
        RimuoviRettangoli()

        RipartireDaLettura = 0
        FunzioniMacchina.MessageToWebCamApp(" ")
        DoEvents(Me.Dispatcher)
        ChiudiCamera(ChiudiCollegamento)

        IO.File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
    End Sub
    Public Sub AbortLetturaDaEmergenza()

        letturaInCorso = False
        mnuItemFirstCropmarkPosition.IsEnabled = True

        LetturaBordiON = False
        LetturaCornerON = False
        SoloLetturaCrocini = False
        lstPosiozioneCrociniLetta.Clear()
        lstPosiozioneCrociniRicalcolata.Clear()
        lstBorderPointFD.Clear()
        lstBorderPointFU.Clear()


        cmdSetMatThickness.IsEnabled = True
        StackPanelFUFS.IsEnabled = True
        StackPanelModo.IsEnabled = True
        LuceTelecamera(False)

        Disconnessione(True, False)
        Me.tmrCorcini.Stop()
        Me.cmdStartWebCam.IsEnabled = True
        Me.cmdFound.IsEnabled = True
        PadOFF()
        Dim uri As New Uri("immagini\Cam.ico", UriKind.Relative)
        ImageCam.Source = New BitmapImage(uri)
        Me.cmdStartWebCam.Tag = "OFF"

        cmdAuto.IsEnabled = True
        ripartireDaSecondoCrocino = False
        ripartireDaTerzoCrocino = False
        ripartireDaQuartoCrocino = False

        RimuoviArea()
        RimuoviRettangoli()

        RipartireDaLettura = 0
        FunzioniMacchina.MessageToWebCamApp(" ")
        DoEvents(Me.Dispatcher)
        ChiudiCamera(True)

        IO.File.Delete(My.Application.Info.DirectoryPath & "\cam\click.bmp")
        AbortLetturaLetturaMultipla()

        If CicloAutoOn = True Then TerminaCicloAuto("N")
    End Sub

#End Region

#Region "Event handler"
#Region "Passepartout"
    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Dim newfrmOffset As New frmOffset
        newfrmOffset.ShowDialog()

        If newfrmOffset.OffsetX <> 0 Or newfrmOffset.OffsetY <> 0 Then

            addStepToUndoRedoList(True)

            Dim ImgLst As New List(Of Controls.Image)

            'isolo tutti i simboli selezionati
            For Each u As UIElement In selectedElements
                If TypeOf u Is Image Then
                    ImgLst.Add(DirectCast(u, Image))
                End If
            Next

            For Each t As Image In ImgLst
                CanvasPP.Children.Remove(t)
            Next

            For Each pe As PassElement In SelectedPassElements
                Dim layers As New List(Of Short)
                Dim cuttype As New List(Of EnumClass.TypeOfCut)
                Dim codiciutensile As New List(Of String)
                layers.Clear()
                cuttype.Clear()
                codiciutensile.Clear()

                DirectCast(pe.ObjTemplate, V000).Position = New Point(DirectCast(pe.ObjTemplate, V000).Position.X + newfrmOffset.OffsetX, DirectCast(pe.ObjTemplate, V000).Position.Y + newfrmOffset.OffsetY)

                For i = 0 To pe.ObjTemplate.pathgeo.count - 1
                    layers.Add(pe.Apertures(i).Layer)
                    cuttype.Add(pe.Apertures(i).CutType)
                    codiciutensile.Add(pe.Apertures(i).UtensileCode)
                Next

                pe.MoveTo(DirectCast(pe.ObjTemplate, V000).Position.X, DirectCast(pe.ObjTemplate, V000).Position.Y)
                pe.UpdateTemplateGeometry()
                pe.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                pe.isSelected = False
            Next

            DeselectAll()
            AggiornaInterfaccia()


        End If

        addStepToUndoRedoList()


    End Sub

    Private Sub MenuItem2_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSaveAs.Click
        Dongle = New Vkey
        If Dongle.NoKeyFound = True Then
            MsgBox(SharedLingua.MLingua(6, "Dongle not found. DEMO LICENSE CAN'T SAVE"), MsgBoxStyle.Exclamation)
            Exit Sub
        ElseIf Dongle.Moduli.ElementAt(3) = "0" Then
            MsgBox(SharedLingua.MLingua(13, "Licenza non valida per image cut"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Dim dlg2 As New Microsoft.Win32.SaveFileDialog
        dlg2.InitialDirectory = VSettings.DefaultPasspartoutPath
        dlg2.Filter = "Files (.vds)|*.vds"

        Dim result2 As Boolean = dlg2.ShowDialog()
        If result2 = True Then
            If Not dlg2.FileName.ToUpper.EndsWith(".VDS") Then dlg2.FileName = dlg2.FileName & ".VDS"
            MyPassP.Path = dlg2.FileName
            Salva(dlg2.FileName)
            dopNamePass.Content = dlg2.SafeFileName
        End If
    End Sub

    Private Sub MenuItem3_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSave.Click
        Dongle = New Vkey
        If Dongle.NoKeyFound = True Then
            MsgBox(SharedLingua.MLingua(6, "Dongle not found. DEMO LICENSE CAN'T SAVE"), MsgBoxStyle.Exclamation)
            Exit Sub
        ElseIf Dongle.Moduli.ElementAt(3) = "0" Then
            MsgBox(SharedLingua.MLingua(13, "Licenza non valida per image cut"), MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        If MyPassP.Path = "" Then
            Dim dlg2 As New Microsoft.Win32.SaveFileDialog
            dlg2.InitialDirectory = VSettings.DefaultPasspartoutPath
            dlg2.Filter = "Passepartout files (.vds)|*.vds"

            Dim result2 As Boolean = dlg2.ShowDialog()
            If result2 = True Then
                If Not dlg2.FileName.ToUpper.EndsWith(".VDS") Then dlg2.FileName = dlg2.FileName & ".VDS"
                Salva(dlg2.FileName)
                dopNamePass.Content = dlg2.SafeFileName
            End If
        Else
            If MsgBox(SharedLingua.MLingua(7, "Sure to save and overwrite the file?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Salva(MyPassP.Path)
            End If
        End If
    End Sub

    Private Sub cmdScale_Click(sender As Object, e As RoutedEventArgs) Handles cmdScale.Click
        Dim newfrmScale As New frmScale
        newfrmScale.ShowDialog()

        If newfrmScale.scale <> -1 Then
            addStepToUndoRedoList(True)

            Dim ImgLst As New List(Of Controls.Image)

            'isolo tutti i simboli selezionati
            For Each u As UIElement In selectedElements
                If TypeOf u Is Image Then
                    ImgLst.Add(DirectCast(u, Image))
                End If
            Next

            For Each t As Image In ImgLst
                CanvasPP.Children.Remove(t)
            Next

            For Each pe As PassElement In SelectedPassElements
                Dim layers As New List(Of Short)
                Dim cuttype As New List(Of EnumClass.TypeOfCut)
                Dim codiciutensile As New List(Of String)
                layers.Clear()
                cuttype.Clear()
                codiciutensile.Clear()

                Dim LeftButtom As New Point(DirectCast(pe.ObjTemplate, V000).Position.X, DirectCast(pe.ObjTemplate, V000).Position.Y)

                Dim ScaleX As Double = (100 + newfrmScale.scale) / 100
                Dim ScaleY As Double = (100 + newfrmScale.scaleY) / 100

                For i = 0 To pe.ObjTemplate.pathgeo.count - 1
                    layers.Add(pe.Apertures(i).Layer)
                    cuttype.Add(pe.Apertures(i).CutType)
                    codiciutensile.Add(pe.Apertures(i).UtensileCode)
                Next

                'Ridisegno la geometria
                DirectCast(pe.ObjTemplate, V000).Redraw(DirectCast(pe.ObjTemplate, V000).Width * ScaleX, DirectCast(pe.ObjTemplate, V000).Height * ScaleY, DirectCast(pe.ObjTemplate, V000).Position.X, DirectCast(pe.ObjTemplate, V000).Position.Y, Nothing)

                'stabilisco il nuovo percorso di foratura elemento
                pe.ReBuild(pe.ObjTemplate.clone, layers, cuttype, codiciutensile, True)

                pe.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
                pe.MoveTo(LeftButtom.X, LeftButtom.Y)
                pe.UpdateTemplateGeometry()
                pe.isSelected = False
            Next


            DeselectAll()
            AggiornaInterfaccia()
        End If
        addStepToUndoRedoList()

    End Sub

#End Region
    Private Sub mnuItemSVGRotated_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSVGRot.Click

        OpenSVG(True, "")
    End Sub

    Private Sub mnuItemSVG_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemSVG.Click
        OpenSVG(False, "")
    End Sub
#End Region

#Region "Function"
#Region "Color to type of cut"

    Private Function coloreCrocino(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\CropMarkColor.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\CropMarkColor.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function IsNormalCut(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBlack.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsCreasing(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenRed.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenRed.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsInnerCut(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenGreen.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsDecor(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBlue.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsHalfCut(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenYellow.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsReverseCut(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBrown.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsVCut(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenCyan.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsDebossing(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenMagenta.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsVGroove(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenOrange.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsOscillatingCut(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenPink.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenPink.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsPerforatingCut(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenIndigo.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsBevelCut(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenViolet.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsKissCut(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenGray.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenGray.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Function IsDrop(ByVal Colore As String) As Boolean
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\PenRed2.ini") = False Then
            Return False
        End If
        If System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini").Contains(Colore) Then
            Return True
        Else
            Return False
        End If
    End Function


    Public Function ConvertColorCodeInTypeOfCut(ByVal Colore As System.Windows.Media.Color) As VStudioClass.EnumClass.TypeOfCut

        If IsNormalCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.NormalCut
        ElseIf IsCreasing(Colore.ToString) Then
            Return EnumClass.TypeOfCut.Creasing
        ElseIf IsInnerCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.InnerCut
        ElseIf IsDecor(Colore.ToString) Then
            Return EnumClass.TypeOfCut.Decor
        ElseIf IsHalfCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.HalfCut
        ElseIf IsReverseCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.ReverseCut
        ElseIf IsVCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.Vcut
        ElseIf IsDebossing(Colore.ToString) Then
            Return EnumClass.TypeOfCut.Debossing
        ElseIf IsVGroove(Colore.ToString) Then
            Return EnumClass.TypeOfCut.VGroove
        ElseIf IsOscillatingCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.OscillatingCut
        ElseIf IsPerforatingCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.Perforating
        ElseIf IsBevelCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.Bevel
        ElseIf IsKissCut(Colore.ToString) Then
            Return EnumClass.TypeOfCut.KissCut
        ElseIf IsDrop(Colore.ToString) Then
            Return EnumClass.TypeOfCut.Drop
        Else
            If ICSetting.EnableUnknownCutType = True Then
                Return EnumClass.TypeOfCut.UnknownCut
            Else
                Dim newPenColor As New frmPenColor
                newPenColor.open(Colore.ToString)
                Return newPenColor.TipoLavorazione
            End If
        End If
    End Function
#End Region
#Region "Crocini"


    Public Function IsRettangolo(pf As Windows.Media.PathFigure) As Boolean
        If pf.Segments.Count > 10 Then Return False
        Dim dellist As New List(Of LineSegment)
        For i = 0 To pf.Segments.Count - 2
            For j = i + 1 To pf.Segments.Count - 1
                If Format(CType(pf.Segments(i), LineSegment).Point.X, "0.00") = Format(CType(pf.Segments(j), LineSegment).Point.X, "0.00") And Format(CType(pf.Segments(i), LineSegment).Point.Y, "0.00") = Format(CType(pf.Segments(j), LineSegment).Point.Y, "0.00") Then
                    dellist.Add(CType(pf.Segments(j), LineSegment))
                End If
            Next
        Next

        'rimuovo i collegamenti doppi dichiarati
        For i = 0 To dellist.Count - 1
            pf.Segments.Remove(dellist(i))
        Next

        If pf.Segments.Count <> 4 Then Return False

        If Math.Truncate(Direzione(pf.StartPoint, (CType(pf.Segments(0), LineSegment).Point)) * 10) / 10 Mod 90 Then Return False

        For i = 0 To pf.Segments.Count - 2
            If Math.Truncate(Direzione(CType(pf.Segments(i), LineSegment).Point, (CType(pf.Segments(i + 1), LineSegment).Point)) * 10) / 10 Mod 90 Then Return False
        Next

        Return True

    End Function

    Public Function IsEllisseOCerchio(pf As Windows.Media.PathFigure) As Boolean
        If pf.Segments.Count < 20 Then Return False
        Dim pt As New Windows.Media.PathGeometry
        pt.Figures.Add(pf)

        Dim [error] As Single = 0.1

        Dim XMin As Single = pt.Bounds.Left
        Dim YMin As Single = Math.Min(pt.Bounds.Top, pt.Bounds.Bottom)
        Dim XMax As Single = pt.Bounds.Right
        Dim YMax As Single = Math.Max(pt.Bounds.Top, pt.Bounds.Bottom)

        Dim a As Single = (XMax - XMin) / 2 'semiasse orizzontale
        Dim b As Single = (YMax - YMin) / 2 'semiasse verticale

        Dim Xc As Single = XMin + a 'coordinata x del centro
        Dim Yc As Single = YMin + b 'coordinata y del centro 

        Dim val As Single

        For i = 0 To pf.Segments.Count - 1
            val = ((CType(pf.Segments(i), LineSegment).Point.X - Xc) ^ 2 / (a ^ 2)) + ((CType(pf.Segments(i), LineSegment).Point.Y - Yc) ^ 2 / (b ^ 2))

            If val < 1 - [error] Or val > 1 + [error] Then
                Return False
            End If
        Next

        Return True

    End Function
#End Region
#End Region

End Class
