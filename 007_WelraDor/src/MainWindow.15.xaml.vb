' Handles several separate jobs in the main settings window: help pictures, a diagnostic hardcopy,
' crop-mark settings, F1 help keys and the tools grid. Focus handlers load a help picture into one
' of the help Image controls, and each Image's LayoutUpdated handler shows or hides its
' surrounding border depending on whether a picture is set. The hardcopy menu saves a JPEG of the
' window and builds a numbered hardcopy.txt from settings.xml, tools.xml and a MachineModel, then
' opens it in Notepad. Crop-mark settings move between MyCrSettings and the form through a
' load/save pair that ends in WriteToXml.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Windows.Interop
Imports System.Security.Permissions
Imports VStudioClass
Imports System.Windows
Imports System.Xaml
Imports System.Windows.Markup
Imports System.Windows.Automation
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Threading.Thread
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Controls
Imports System.Windows.Forms


Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Each GotFocus handler swaps the help picture for the field that just gained focus. The
    ''' relative URI is resolved against the application's resources. The picture's border then
    ''' appears through that Image's LayoutUpdated handler.
    ''' </summary>
    Private Sub updCameraY_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles updCameraY.GotFocus
        Me.imgHelp3.Source = New BitmapImage(New Uri("/images/CameraY-01.PNG", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' One handler serves both the X home field and the second-head X field, so both show the same
    ''' picture.
    ''' </summary>
    Private Sub updXAxisHome_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles updXAxisHome.GotFocus, upd2HeadX.GotFocus
        Me.imgHelp3.Source = New BitmapImage(New Uri("/images/FasciaX-01.PNG", UriKind.Relative))
    End Sub

    Private Sub updyAxisHome_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles updYAxisHome.GotFocus, upd2HeadY.GotFocus
        Me.imgHelp3.Source = New BitmapImage(New Uri("/images/FasciaY-01.PNG", UriKind.Relative))
    End Sub

    Private Sub updXAxisHomeright_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles updXAxisHomeRight.GotFocus
        Me.imgHelp3.Source = New BitmapImage(New Uri("/images/FasciaXRX-01.PNG", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' Both Z home fields share this picture.
    ''' </summary>
    Private Sub updzAxisHome_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles updZAxisHome.GotFocus, updZAxisHome2.GotFocus
        Me.imgHelp3.Source = New BitmapImage(New Uri("/images/FUV_RH-01.PNG", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' The V-groove offset fields write to imgHelp rather than imgHelp3, so their picture shows in
    ''' a different help panel from the axis fields.
    ''' </summary>
    Private Sub updVgrooveOffsetA_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles updVgrooveOffsetA.GotFocus
        Me.imgHelp.Source = New BitmapImage(New Uri("/images/VGO_CW-01.PNG", UriKind.Relative))
    End Sub

    Private Sub updVgrooveOffsetR_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles updVgrooveOffsetR.GotFocus
        Me.imgHelp.Source = New BitmapImage(New Uri("/images/VGO_CCW-01.PNG", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' LayoutUpdated runs after layout passes, so the border follows the Source set by the focus
    ''' handlers without those handlers touching it. Hidden, unlike Collapsed, keeps the border's
    ''' layout space, so the page does not shift when a picture appears or clears.
    ''' </summary>
    Private Sub imgHelp_LayoutUpdated(sender As Object, e As System.EventArgs) Handles imgHelp.LayoutUpdated
        If Not Me.imgHelp.Source Is Nothing Then
            Me.brdH.Visibility = Windows.Visibility.Visible
        Else
            Me.brdH.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
    Private Sub imgHelp1_LayoutUpdated(sender As Object, e As System.EventArgs) Handles imgHelp1.LayoutUpdated
        If Not Me.imgHelp1.Source Is Nothing Then
            Me.brdh1.Visibility = Windows.Visibility.Visible
        Else
            Me.brdh1.Visibility = Windows.Visibility.Hidden
        End If
    End Sub
    Private Sub imgHelp2_LayoutUpdated(sender As Object, e As System.EventArgs) Handles imgHelp2.LayoutUpdated
        If Not Me.imgHelp2.Source Is Nothing Then
            Me.brdH2.Visibility = Windows.Visibility.Visible
        Else
            Me.brdH2.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub imgHelp3_LayoutUpdated(sender As Object, e As System.EventArgs) Handles imgHelp3.LayoutUpdated
        If Not Me.imgHelp3.Source Is Nothing Then
            Me.brdH3.Visibility = Windows.Visibility.Visible
        Else
            Me.brdH3.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    Private Sub imgHelp5_LayoutUpdated(sender As Object, e As System.EventArgs) Handles imgHelp5.LayoutUpdated
        If Not Me.imgHelp5.Source Is Nothing Then
            Me.brdH5.Visibility = Windows.Visibility.Visible
        Else
            Me.brdH5.Visibility = Windows.Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Produces two outputs. A screenshot goes into the HardCopy folder under a unique name, and a
    ''' text report, overwritten on each click, goes to hardcopy.txt in the application folder. The
    ''' report's steps must run in order: SETTINGS is written with WriteAllText, which truncates the
    ''' file, and TOOLS and MACHINE are appended after it, before numbering.
    ''' </summary>
    Private Sub MenuHardCopy_Click(sender As Object, e As RoutedEventArgs) Handles MenuHardCopy.Click
        Dim NomeCartella As String = My.Application.Info.DirectoryPath + "\HardCopy"
        If Not IO.Directory.Exists(NomeCartella) Then
            IO.Directory.CreateDirectory(NomeCartella)
        End If


        ' The base name is "ScreenShot-" plus today's date, with slashes replaced so the name is
        ' valid on disk.
        NomeCartella += "\" + "ScreenShot" + "-" + Format(Now.Date, "MM/dd/yyyy").ToString.Replace("/", "-")
        ' Keeps adding or bumping a numeric suffix until no .jpg with that name exists. For
        ' example, if ScreenShot-D.jpg exists the name becomes ScreenShot-D_1. If that exists too,
        ' InStrRev finds the 1-based position of the last "_", so Substring(0, pos) keeps
        ' "ScreenShot-D_" and Substring(pos) yields "1", giving ScreenShot-D_2.
        While IO.File.Exists(NomeCartella + ".jpg")
            ' Only the file-name part is tested, so an underscore elsewhere in the folder path
            ' does not count as an existing suffix.
            If Not IO.Path.GetFileName(NomeCartella).Contains("_") Then
                NomeCartella += "_1"
            Else
                NomeCartella = NomeCartella.Substring(0, InStrRev(NomeCartella, "_")) + CType(CType(NomeCartella.Substring(InStrRev(NomeCartella, "_")), Integer) + 1, String)
            End If
        End While
        NomeCartella += ".jpg"

        ' The window is rendered at 96 DPI, which maps one device-independent unit to one pixel.
        ' The bitmap's pixel size therefore equals the window's ActualWidth and ActualHeight,
        ' rounded by CInt.
        Dim rtb As New RenderTargetBitmap( _
            CInt(Me.ActualWidth), CInt(Me.ActualHeight), _
            96, _
            96, _
            PixelFormats.Default)
        rtb.Render(Me)
        Dim encoder As New System.Windows.Media.Imaging.JpegBitmapEncoder
        encoder.Frames.Add(BitmapFrame.Create(rtb))
        ' OpenOrCreate creates a new file here, because the loop above guarantees that the name
        ' does not exist yet.
        Dim stream As FileStream = IO.File.Open(NomeCartella, IO.FileMode.OpenOrCreate)
        encoder.Save(stream)


        stream.Flush()
        stream.Close()


        'Imaging/Milling

        Dim strACapo() As String = IO.File.ReadAllLines(PathSettings + "\settings\settings.xml")
        ' Turns each XML line into "Name = Value". For "    <Model>ABC</Model>", InStrRev finds
        ' the last "<" at 1-based 15, and Substring(0, 15) keeps "    <Model>ABC<". Replacing "<"
        ' with an apostrophe and ">" with " = ", then stripping apostrophes and trimming, gives
        ' "Model = ABC".
        For i As Integer = 0 To strACapo.Count - 1

            strACapo(i) = strACapo(i).Replace("""", "'")
            strACapo(i) = strACapo(i).Replace("<?xml version='1.0' encoding='utf-8' standalone='yes'?>", "")
            strACapo(i) = strACapo(i).Replace("<NewDataSet>", "")
            strACapo(i) = strACapo(i).Replace("<Settings>", "'")
            ' A line with no "<" gives 0 here and becomes empty. Wrapper lines such as
            ' "</Settings>" reduce to just "<" and then to empty. Both are dropped by the empty
            ' check below.
            Dim Ind As String = InStrRev(strACapo(i), "<")
            strACapo(i) = strACapo(i).Substring(0, Ind)
            strACapo(i) = strACapo(i).Replace("<", "'")
            strACapo(i) = strACapo(i).Replace(">", " = ")
            strACapo(i) = strACapo(i).Replace("'", "")
            strACapo(i) = strACapo(i).Trim

        Next

        ' Only non-empty converted lines enter the report, so XML header and wrapper lines leave
        ' no blank lines.
        Dim str As String = "SETTINGS" + vbCrLf

        For i As Integer = 0 To strACapo.Count - 1
            If Not strACapo(i) = "" Then str += strACapo(i) + vbCrLf
        Next


        IO.File.WriteAllText(My.Application.Info.DirectoryPath + "\hardcopy.txt", str)

        'Tools
        str = ""
        strACapo = IO.File.ReadAllLines(PathSettings + "\settings\tools.xml")
        For i As Integer = 0 To strACapo.Count - 1

            strACapo(i) = strACapo(i).Replace("""", "'")
            strACapo(i) = strACapo(i).Replace("<?xml version='1.0' encoding='utf-8' standalone='yes'?>", "")
            strACapo(i) = strACapo(i).Replace("<NewDataSet>", "")
            strACapo(i) = strACapo(i).Replace("<Settings>", "'")
            Dim Ind As String = InStrRev(strACapo(i), "<")
            strACapo(i) = strACapo(i).Substring(0, Ind)
            strACapo(i) = strACapo(i).Replace("<", "'")
            strACapo(i) = strACapo(i).Replace(">", " = ")
            strACapo(i) = strACapo(i).Replace("'", "")
            strACapo(i) = strACapo(i).Trim

        Next

        ' The TOOLS section starts fresh here. The blank-string assignment above has no effect on
        ' what is appended.
        str = vbCrLf + "TOOLS" + vbCrLf

        For i As Integer = 0 To strACapo.Count - 1
            If Not strACapo(i) = "" Then
                ' Each tool's block starts with its ToolCode line, so a blank line is inserted
                ' before it to separate tools visually in the report.
                If strACapo(i).StartsWith("ToolCode") Then
                    str += vbCrLf + strACapo(i) + vbCrLf
                Else
                    str += strACapo(i) + vbCrLf
                End If

            End If
        Next

        IO.File.AppendAllText(My.Application.Info.DirectoryPath + "\hardcopy.txt", str)

        'macchina

        str = vbCrLf + "MACHINE" + vbCrLf

        ' The machine values come from a MachineModel built with True, not from an XML file. Each
        ' value is written as a "label = value" line, with points split into "X … Y …" and the
        ' size as "Width X Height".
        Dim mch As New MachineModel(True)
        str += "Model" + " = " + mch.Model + vbCrLf
        str += "Dimensione" + " = " & mch.Dimensione.Width & " X " & mch.Dimensione.Height & vbCrLf
        str += "Stations" + " = " & mch.Stations & vbCrLf
        str += "ParkPosition" + " = " & mch.ParkPosition & vbCrLf
        str += "FineCorsaAVANTIAttivi" + " = " & mch.FineCorsaAVANTIAttivi & vbCrLf
        str += "FineCorsaDIETROAttivi" + " = " & mch.FineCorsaDIETROAttivi & vbCrLf

        str += "HeadsNumber" + " = " & mch.HeadsNumber & vbCrLf
        str += "FixedTool" + " = " + mch.FixedTool + vbCrLf
        str += "TastieraABordo" + " = " & mch.TastieraABordo & vbCrLf
        str += "VisualizzareTastieraSoftware" + " = " & mch.VisualizzareTastieraSoftware & vbCrLf
        str += "ExtraCorsaDestra" + " = " & mch.ExtraCorsaDestra & vbCrLf
        str += "PLCModel" + " = " & mch.PLCModel & vbCrLf

        str += "ABBASSA_TESTA" + " = " & mch.ABBASSA_TESTA & vbCrLf
        str += "ABBASSA_LAMA" + " = " & mch.ABBASSA_LAMA & vbCrLf
        str += "BLOCCAGGIO_SX" + " = " & mch.BLOCCAGGIO_SX & vbCrLf
        str += "BLOCCAGGIO_DX" + " = " & mch.BLOCCAGGIO_DX & vbCrLf
        str += "TESTA_BASSA_1" + " = " & mch.TESTA_BASSA_1 & vbCrLf
        str += "TESTA_BASSA_2" + " = " & mch.TESTA_BASSA_2 & vbCrLf
        str += "LAMA_BASSA_1" + " = " & mch.LAMA_BASSA_1 & vbCrLf
        str += "BLOC_BASSI" + " = " & mch.BLOC_BASSI & vbCrLf
        str += "BLOC_BASSI_DX" + " = " & mch.BLOC_BASSI_DX & vbCrLf
        str += "GRUPPO_TESTE" + " = " & mch.GRUPPO_TESTE & vbCrLf

        str += "START_DX" + " = " & mch.START_DX & vbCrLf
        str += "START_SX" + " = " & mch.START_SX & vbCrLf

        str += "HOME_X" + " = " & mch.HOME_X & vbCrLf
        str += "HOME_Y" + " = " & mch.HOME_Y & vbCrLf
        str += "Velocità_G0" + " = " & mch.Velocità_G0 & vbCrLf
        str += "AccelerazioneXY_Roxy" + " = " & mch.AccelerazioneXY_Roxy & vbCrLf
        str += "AccelerazioneXY_G1_Lineare" + " = " & mch.AccelerazioneXY_G1_Lineare & vbCrLf
        str += "AccelerazioneXY_G1_Misto" + " = " & mch.AccelerazioneXY_G1_Misto & vbCrLf
        str += "AccelerazioneXY_G1_Obliqui" + " = " & mch.AccelerazioneXY_G1_Obliqui & vbCrLf
        str += "AccelerazioneXY_G0" + " = " & mch.AccelerazioneXY_G0 & vbCrLf
        str += "AccelerazioneZ_Roxy" + " = " & mch.AccelerazioneZ_Roxy & vbCrLf
        str += "AccelerazioneZ_G1_Lineare" + " = " & mch.AccelerazioneZ_G1_Lineare & vbCrLf
        str += "AccelerazioneXY_G1_Obliqui" + " = " & mch.AccelerazioneXY_G1_Obliqui & vbCrLf
        str += "AccelerazioneZ_G1_Misto" + " = " & mch.AccelerazioneZ_G1_Misto & vbCrLf
        str += "AccelerazioneZ_G1_Obliqui" + " = " & mch.AccelerazioneZ_G1_Obliqui & vbCrLf
        str += "AccelerazioneZ_G0" + " = " & mch.AccelerazioneZ_G0 & vbCrLf

        str += "LimiteVelocitàG1_Lineare" + " = " & mch.LimiteVelocitàG1_Lineare & vbCrLf
        str += "LimiteVelocitàG1_Misto" + " = " & mch.LimiteVelocitàG1_Misto & vbCrLf
        str += "LimiteVelocitàG1_Obliqui" + " = " & mch.LimiteVelocitàG1_Obliqui & vbCrLf
        str += "XY_HeadChangePosition" + " = " + "X " & mch.XY_HeadChangePosition.X & " Y " & mch.XY_HeadChangePosition.Y & vbCrLf
        str += "Z_HeadChangePosition" + " = " & mch.Z_HeadChangePosition & vbCrLf
        str += "XY_BladeChangePosition" + " = " + "X " & mch.XY_BladeChangePosition.X & " Y " & mch.XY_BladeChangePosition.Y & vbCrLf
        str += "Macchina" + " = " + "X " & mch.ZeroPezzo.X & " Y " & mch.ZeroPezzo.Y & vbCrLf
        str += "X_ZeroPezzoDX" + " = " & mch.X_ZeroPezzoDX & vbCrLf
        str += "ZeroLama" + " = " & mch.ZeroLama & vbCrLf

        str += "ProfonditàIncisione" + " = " & mch.ProfonditàIncisione & vbCrLf

        str += "OffsetTesta2" + " = " + "X " & mch.OffsetTesta2.X & " Y " & mch.OffsetTesta2.Y & vbCrLf
        str += "OffsetCamera" + " = " + "X " & mch.OffsetCamera.X & " Y " & mch.OffsetCamera.Y & vbCrLf
        str += "ProfonditàIncisione" + " = " & mch.ProfonditàIncisione & vbCrLf

        str += "Tempo_Attesa_Lama_Bassa" + " = " & mch.Tempo_Attesa_Lama_Bassa & vbCrLf
        str += "Tempo_Attesa_Lama_Alta" + " = " & mch.Tempo_Attesa_Lama_Alta & vbCrLf

        str += "Tempo_Attesa_Testa_Bassa" + " = " & mch.Tempo_Attesa_Testa_Bassa & vbCrLf
        str += "Tempo_Attesa_Testa_Alta" + " = " & mch.Tempo_Attesa_Testa_Alta & vbCrLf

        str += "Tempo_Attesa_Lama_Bassa_Corners" + " = " & mch.Tempo_Attesa_Lama_Bassa_Corners & vbCrLf

        str += "Tempo_Attesa_Lama_Bassa" + " = " & mch.Tempo_Attesa_Lama_Bassa & vbCrLf

        IO.File.AppendAllText(My.Application.Info.DirectoryPath + "\hardcopy.txt", str)

        ' The whole file is re-read after the three sections are written, so the numbering covers
        ' SETTINGS, TOOLS and MACHINE together. Format "000" gives 000, 001 and so on, with at
        ' least three digits.
        strACapo = IO.File.ReadAllLines(My.Application.Info.DirectoryPath + "\hardcopy.txt")
        For i As Integer = 0 To strACapo.Count - 1
            strACapo(i) = Format(i, "000") & " -> " + strACapo(i)
        Next

        IO.File.WriteAllLines(My.Application.Info.DirectoryPath + "\hardcopy.txt", strACapo)

        ' The finished report is opened in Notepad. The screenshot is not opened.
        Process.Start("notepad.exe", My.Application.Info.DirectoryPath + "\hardcopy.txt")

    End Sub

    ''' <summary>
    ''' Creating the folder first ensures that Process.Start, given a directory path, has something
    ''' for the shell to open, even before any screenshot has been taken.
    ''' </summary>
    Private Sub MenuHardCopyFolder_Click(sender As Object, e As RoutedEventArgs) Handles MenuHardCopyFolder.Click
        Dim NomeCartella As String = My.Application.Info.DirectoryPath + "\HardCopy"
        If Not IO.Directory.Exists(NomeCartella) Then
            IO.Directory.CreateDirectory(NomeCartella)
        End If
        Process.Start(NomeCartella)
    End Sub

#Region " Settings Crop Mark"
    ''' <summary>
    ''' Copies MyCrSettings into the crop-mark controls, mirroring SalvaSettingsCR field for field.
    ''' Any CropMarkType other than "S" selects the C radio button.
    ''' </summary>
    Private Sub AggiornaInterfacciaCRSettings()
        Me.updCropMarkDimension.Text = MyCrSettings.CropMarkDimensionMM

        If MyCrSettings.CropMarkType = "S" Then
            rdbCropMarkTypeS.IsChecked = True
        Else
            rdbCropMarkTypeC.IsChecked = True
        End If

        updCapturedAreaW.Text = MyCrSettings.MMShotX
        updCapturedAreaH.Text = MyCrSettings.MMShotY
        txtCMSVGpath.Text = MyCrSettings.SVGDefaultPath
        updCapturedAreaWTM.Text = MyCrSettings.MMShotXThickMat
        updCapturedAreaHTM.Text = MyCrSettings.MMShotYThickMat
    End Sub
    ''' <summary>
    ''' Reads the form back into MyCrSettings and then persists it with WriteToXml. The Double
    ''' conversions throw on text that is not numeric. If one fails before the last line, WriteToXml
    ''' is not reached, so nothing is written to disk even though earlier fields were already
    ''' assigned in memory.
    ''' </summary>
    Private Sub SalvaSettingsCR()
        MyCrSettings.CropMarkDimensionMM = CType(Me.updCropMarkDimension.Text, Double)

        If rdbCropMarkTypeS.IsChecked Then
            MyCrSettings.CropMarkType = "S"
        Else
            MyCrSettings.CropMarkType = "C"
        End If

        MyCrSettings.MMShotX = updCapturedAreaW.Text
        MyCrSettings.MMShotY = updCapturedAreaH.Text
        MyCrSettings.SVGDefaultPath = txtCMSVGpath.Text
        MyCrSettings.MMShotXThickMat = CType(updCapturedAreaWTM.Text, Double)
        MyCrSettings.MMShotYThickMat = CType(updCapturedAreaHTM.Text, Double)

        MyCrSettings.WriteToXml()
    End Sub


    ''' <summary>
    ''' Uses the Windows Forms folder dialog. The path box changes only when the user confirms with
    ''' OK, so cancelling keeps the previous path.
    ''' </summary>
    Private Sub Button9_Click(sender As Object, e As RoutedEventArgs) Handles Button9.Click
        Dim fbd As New FolderBrowserDialog
        If fbd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then Me.txtCMSVGpath.Text = fbd.SelectedPath
    End Sub


    ''' <summary>
    ''' The saving handler is called with Nothing for its event arguments, so it must not read e.
    ''' The window closes only after that call returns.
    ''' </summary>
    Private Sub cmdSaveExitTool_Click(sender As Object, e As RoutedEventArgs) Handles cmdSaveExitTool.Click
        Button6_Click(Me, Nothing)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Shared by both machine "save and exit" buttons. It saves through cmdSalva_Click first, then
    ''' closes the window.
    ''' </summary>
    Private Sub cmdSaveExitMachine_Click(sender As Object, e As RoutedEventArgs) Handles cmdSaveExitMachine.Click, cmdSaveExitMachine2.Click
        cmdSalva_Click(Me, Nothing)
        Me.Close()
    End Sub
#End Region

    ''' <summary>
    ''' Only F1 is acted on. Other keys reach the text boxes unchanged, because e.Handled is never
    ''' set.
    ''' </summary>
    Private Sub txtDefaultBoxPath_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtM3Path.KeyDown, txtDefaultBoxPath.KeyDown
        If e.Key = System.Windows.Input.Key.F1 Then
            Lingua.OpenHelp(16)
        End If
    End Sub

    ''' <summary>
    ''' All four border fields share this handler, so F1 opens the same help entry whichever of them
    ''' has focus.
    ''' </summary>
    Private Sub updEBBorderR_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles updEBBorderL.KeyDown, updEBBorderR.KeyDown, updEBBorderT.KeyDown, updEBBorderB.KeyDown
        If e.Key = System.Windows.Input.Key.F1 Then
            Lingua.OpenHelp(17)
        End If
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only when attached to a control's GotFocus in markup or
    ''' code.
    ''' </summary>
    Private Sub updOpenAngleCorrectionEnd_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.imgHelp.Source = New BitmapImage(New Uri("/images/angApeArr.bmp", UriKind.Relative))
    End Sub



    Private Sub updOpenAngleCorrectionRevc_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.imgHelp.Source = New BitmapImage(New Uri("/images/angapeRC.bmp", UriKind.Relative))
    End Sub

    Private Sub updOpenAngleCorrectionEndRevC_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.imgHelp.Source = New BitmapImage(New Uri("/images/angApeArrRC.bmp", UriKind.Relative))
    End Sub

#Region "Traduzione"

    ''' <summary>
    ''' Applies the language to the tab control and title once the grid has loaded, so the controls
    ''' it translates already exist.
    ''' </summary>
    Private Sub Grid70_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Grid70.Loaded
        Lingua.ImpostaLingua(Me.TabControl1, Me.Title)
    End Sub

#End Region

    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs) Handles Me.StateChanged
        Dim currentState As System.Windows.WindowState = Me.WindowState
    End Sub

    ''' <summary>
    ''' Fills the tools grid according to the selected filter. Enabled passes True to
    ''' LoadToolsFromFile, while All and Disabled pass False. Disabled then removes the enabled
    ''' tools itself. If no radio button is checked, Tool stays Nothing and the grid gets no items.
    ''' </summary>
    Private Sub PopolaGrigliaTools()
        Dim Tool As List(Of Tools)
        If rbEnabled.IsChecked Then Tool = Tools.LoadToolsFromFile(PathSettings + "\settings\tools.xml", True)
        If rbAll.IsChecked Then Tool = Tools.LoadToolsFromFile(PathSettings + "\settings\tools.xml", False)
        If rbDisabled.IsChecked Then
            Tool = Tools.LoadToolsFromFile(PathSettings + "\settings\tools.xml", False)
            Dim NewTool As New List(Of Tools)

            ' Enabled tools are collected in a separate list first, because removing items from
            ' Tool while enumerating it with For Each would throw.
            For Each tl As Tools In Tool
                If tl.Enabled Then NewTool.Add(tl)
            Next

            For Each tl As Tools In NewTool
                Tool.Remove(tl)
            Next

        End If


        grdTools.ItemsSource = Tool

        DoEvents(Me.Dispatcher)
        ' Selecting index 0 highlights the first tool. Any exception from setting the selection is
        ' discarded so that filling the grid still completes.
        Try
            grdTools.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub

End Class
