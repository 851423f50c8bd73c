' Handlers and layout code for the cutting window. Two sets of twelve buttons each take the text
' of a numbered "TXTL" field from the left or right station and pass it to an external MatDB.exe.
' They wait for that program to exit, then reload accessories and flag any inconsistency. The Roxy
' button sends optional output commands, runs the Roxy routine and, where allowed, a Z preset, and
' reports failures on the error tab. CalcolaCanvasSize fits canvasPP to the machine's aspect
' ratio, redraws the clamps and their number labels (through SettaNumeroBloccaggio), and places
' the three rulers. Canvas elements are found again by their Tag: "CLAMP" rectangles,
' integer-tagged ellipses and "N"-prefixed label images.
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.IO
Imports System.Windows
Imports System
Imports System.Windows.Threading
Imports System.Windows.Media
Imports VStudioWDLL
Imports System.Windows.Controls
Imports VStudioClass
Imports System.Data.OleDb
Imports System.Text
Imports System.Windows.Shapes
Imports _0_WPFLibrary

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Handles the buttons without the "_2" suffix and always reads the field of the left station
    ''' (Sinistra). The process call blocks the UI thread until MatDB exits, so the accessories are
    ''' reloaded only after the external editing has finished.
    ''' </summary>
    Private Sub cmdMDB1_2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdMDB1.Click, cmdMDB2.Click, cmdMDB3.Click, cmdMDB4.Click, cmdMDB5.Click, cmdMDB6.Click, cmdMDB7.Click, cmdMDB8.Click, cmdMDB9.Click, cmdMDB10.Click, cmdMDB11.Click, cmdMDB12.Click
        Dim MatDB As String = ""
        ' With a debugger attached a fixed development path is used; otherwise the executable is
        ' expected in the application's own folder.
        If System.Diagnostics.Debugger.IsAttached Then
            MatDB = "C:\PROGETTI\DOTNET\WPF\Selnovel Designer Suite\MatDB\bin\Debug\MatDB.exe"
        Else
            MatDB = My.Application.Info.DirectoryPath & "\MatDB.exe"
        End If
        Dim Argomenti As String
        Dim NumeroTxt As String
        ' The last two characters of the button name give the field number. For example,
        ' "cmdMDB12" gives "12", while "cmdMDB5" gives "B5", which is not numeric, so the single
        ' last character "5" is used instead.
        NumeroTxt = Right(sender.name, 2)
        If Not IsNumeric(NumeroTxt) Then
            NumeroTxt = Right(sender.name, 1)
        End If
        ' The field's text is passed unchanged as the whole command-line argument string of MatDB.
        Argomenti = LayerGetObject("TXTL", NumeroTxt, EnumClass.Stazioni.Sinistra).text
        Using pro As Process = System.Diagnostics.Process.Start(MatDB, Argomenti)
            pro.WaitForExit()
        End Using
        LavorazioneShared.SetAccessories()
        SegnalaIncongruenzaAccessories()
    End Sub


    ''' <summary>
    ''' Handles the buttons whose names end in "_2" and reads the field of the right station
    ''' (Destra). Apart from the station and the way the number is parsed, it follows the same
    ''' launch, wait and reload sequence as the left-station handler.
    ''' </summary>
    Private Sub cmdMDB1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdMDB1_2.Click, cmdMDB2_2.Click, cmdMDB3_2.Click, cmdMDB4_2.Click, cmdMDB5_2.Click, cmdMDB6_2.Click, cmdMDB7_2.Click, cmdMDB8_2.Click, cmdMDB9_2.Click, cmdMDB10_2.Click, cmdMDB11_2.Click, cmdMDB12_2.Click
        Dim MatDB As String
        If System.Diagnostics.Debugger.IsAttached Then
            MatDB = "C:\PROGETTI\DOTNET\WPF\Selnovel Designer Suite\MatDB\bin\Debug\MatDB.exe"
        Else
            MatDB = My.Application.Info.DirectoryPath & "\MatDB.exe"
        End If

        Dim Argomenti As String
        Dim NumeroTxt As String

        ' Removing "_" plus the final character before taking the number gives, for example,
        ' "cmdMDB10_2" → "cmdMDB10" → "10". Likewise "cmdMDB3_2" → "cmdMDB3" → "B3", which is not
        ' numeric, so the next line falls back to "3".
        NumeroTxt = Right(sender.name.ToString.Replace("_" & Right(sender.name, 1), ""), 2)
        If Not IsNumeric(NumeroTxt) Then
            NumeroTxt = Right(sender.name.ToString.Replace("_" & Right(sender.name, 1), ""), 1)
        End If
        Argomenti = LayerGetObject("TXTL", NumeroTxt, EnumClass.Stazioni.Destra).text
        Using pro As Process = System.Diagnostics.Process.Start(MatDB, Argomenti)
            pro.WaitForExit()
        End Using
        LavorazioneShared.SetAccessories()
        SegnalaIncongruenzaAccessories()
    End Sub

    Private Sub cmdRoxy_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRoxy.Click


        ' Nothing is sent and no message is shown while the machine is not connected.
        If Not LavorazioneShared.Machine.Connected Then Exit Sub
        Try
            ' When TaTaSuRoxy is set, a G68 then G67 pair is sent for ABBASSA_TESTA and then for
            ' ABBASSA_LAMA, all before Roxy runs.
            If LavorazioneShared.Machine.TaTaSuRoxy Then
                LavorazioneShared.OutCommand("G68 P" & LavorazioneShared.Machine.ABBASSA_TESTA.ToString, False)
                LavorazioneShared.OutCommand("G67 P" & LavorazioneShared.Machine.ABBASSA_TESTA.ToString, False)
                LavorazioneShared.OutCommand("G68 P" & LavorazioneShared.Machine.ABBASSA_LAMA.ToString, False)
                LavorazioneShared.OutCommand("G67 P" & LavorazioneShared.Machine.ABBASSA_LAMA.ToString, False)
            End If
            LavorazioneShared.Roxy()
            ' frmC is disabled for the duration of the Z preset and enabled again once RoxyZPreset
            ' returns normally.
            If LavorazioneShared.Machine.AllowPresetFixedTool Then
                Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.frmC.IsEnabled = False
                LavorazioneShared.RoxyZPreset()
                Variabili_e_Funzioni_Pubbliche__ex_Lavorazione_.frmC.IsEnabled = True
            End If

        Catch ex As CNCException
            ' CNC errors show both the description and the message, put the machine in the alarm
            ' state and append a time-stamped line to Emergency.log.
            SetActiveMessageGrid(Me.TabItemError)
            Me.lblErr1.Content = ex.Description
            Me.lblErr2.Content = ex.Message
            Me.lblErr2.Visibility = Windows.Visibility.Visible
            Me.IsEnabled = True
            LavorazioneShared.StatoMacchina(EnumClass.MachineStatus.Allarme)
            ' Creating the folder first makes sure the log append has a directory to write to;
            ' CreateDirectory does nothing if the folder already exists.
            System.IO.Directory.CreateDirectory(LavorazioneShared.VSettings.DataRecordingPath)
            IO.File.AppendAllText(LavorazioneShared.VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
        Catch ex As Exception
            SetActiveMessageGrid(Me.TabItemError)
            ' LastIndexOf returns a zero-based index k, and Mid is one-based, so start k+2 skips
            ' the backslash and keeps the text after the last path separator. With no backslash, k
            ' is -1, and the whole stack trace is shown.
            Me.lblErr1.Content = ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2)
            Me.lblErr1.FontSize = 12
            Me.lblErr2.Visibility = Windows.Visibility.Hidden
            Me.IsEnabled = True

        End Try
    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' GestioneChange acts as a re-entry guard: it is cleared while the command is sent and
    ''' restored in Finally, so an exception cannot leave the slider permanently ignored.
    ''' </summary>
    Private Sub sldSpeedControl_ValueChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles sldSpeedControl.ValueChanged
        If GestioneChange Then
            GestioneChange = False
            Dim Stringa As String
            Dim Sb As New System.Text.StringBuilder(200)
            ' The slider value v is mapped to v*199/10-99 and terminated with a carriage return.
            ' For example, 10 gives 100, 0 gives -99, and 5 gives 0.5, which CInt rounds to 0.
            Stringa = "&30," & (CInt(((((Me.sldSpeedControl.Value) * (199)) / (10)) - (99)))).ToString & Chr(13)
            Try
                LavorazioneShared.CallTxcnc(Stringa, Sb)
            Finally
                GestioneChange = True
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Builds a clamp-number label as an Image on canvasPP. The label is tagged "N" plus the clamp
    ''' index, so CalcolaCanvasSize can find and remove it on the next redraw.
    ''' </summary>
    Private Sub SettaNumeroBloccaggio(PosX As Double, posY As Double, NumeroBloccaggio As String, tag As Integer, Lato As String)

        ' The target glyph width is 1/75 of the canvas width, doubled for two-character numbers.
        Dim ScalaX As Double = canvasPP.Width / 75
        Dim ScalaY As Double = canvasPP.Height / 75
        If NumeroBloccaggio.Length = 2 Then
            ScalaX *= 2
            ScalaY *= 2
        End If

        Dim PathText As Testo
        PathText = New Testo(1, 10, PosX, posY, NumeroBloccaggio, "Courier New", 2, 0)
        Dim FattoreOrizzonatale As Double
        FattoreOrizzonatale = PathText.Width / PathText.Height
        Dim st As New ScaleTransform
        ' Both factors are derived from ScalaX, and ScalaX/ratio/Height reduces to ScalaX/Width,
        ' so the text is scaled uniformly to ScalaX wide. For example, a 750 px canvas gives
        ' ScalaX 10, and a 4×2 text gives 2.5 on both axes.
        st.ScaleX = ScalaX / PathText.Width
        st.ScaleY = ScalaX / FattoreOrizzonatale / PathText.Height
        PathText.Scale(st)
        Dim GeoTesto As New GeometryDrawing
        GeoTesto.Brush = New SolidColorBrush(Colors.Transparent)
        GeoTesto.Pen = New Pen(New SolidColorBrush(Colors.Transparent), 1)
        ' The scaled path is converted into canvasPP screen coordinates, using the machine's real
        ' dimensions as the reference.
        GeoTesto.Geometry = Utility.PathGeometryToVideoCoord(PathText.PathGeo(0), Me.canvasPP, LavorazioneShared.Machine.Dimensione.Width, LavorazioneShared.Machine.Dimensione.Height)

        Dim GrpLibera As New DrawingGroup
        GrpLibera.Children.Add(GeoTesto)
        Dim GrpContenitoreTestoBordo As New DrawingGroup
        GrpContenitoreTestoBordo.Children.Add(GrpLibera)

        GrpContenitoreTestoBordo.Opacity = 0.99
        Dim DrawIm As New DrawingImage
        DrawIm.Drawing = GrpContenitoreTestoBordo
        Dim Img As New Image
        Img.Source = DrawIm
        Img.Tag = "N" & tag
        Me.canvasPP.Children.Add(Img)
        ' Half the bounding box is used to center the label. "L" and "R" put the left edge at PosX
        ' and center the label vertically on posY. "B" centers it horizontally on PosX with its
        ' top at posY. Any other Lato leaves the position unset.
        Dim BoundingBox As Rect = GeoTesto.Bounds
        Dim Dx As Double = BoundingBox.Width / 2
        Dim Dy As Double = BoundingBox.Height / 2

        Select Case Lato
            Case "L"
                Canvas.SetLeft(Img, PosX)
                Canvas.SetTop(Img, posY - Dy)
            Case "B"
                Canvas.SetLeft(Img, PosX - Dx)
                Canvas.SetTop(Img, posY)
            Case "R"
                Canvas.SetLeft(Img, PosX)
                Canvas.SetTop(Img, posY - Dy)
        End Select
        Panel.SetZIndex(Img, 1000)
    End Sub

    ''' <summary>
    ''' Must run after layout, because it reads ActualWidth/ActualHeight of grdDraw and grdRighelli,
    ''' which are zero before the window is measured. Each call removes the previous clamp shapes
    ''' before adding new ones, so repeated calls do not pile up elements.
    ''' </summary>
    Public Sub CalcolaCanvasSize()
        Dim ColorClamp As String = ""
        ' The theme name is compared in upper case, so "red" and "Red" both map to the same clamp
        ' color.
        Select Case LavorazioneShared.VSettings.ColorTheme.ToUpper
            Case "RED"
                ColorClamp = "#FFFF5E00"
            Case "BLUE"
                ColorClamp = "#FF00ADFF"
            Case "GREEN"
                ColorClamp = "#FFB0C81D"
            Case "WHITE"
                ColorClamp = "#FFFFFFFF"
            Case "YELLOW"
                ColorClamp = "#FFE0B509"
        End Select
        ' Creates a MachineModel if none exists yet, so the dimension reads below have an object
        ' to use; the serial number is re-read on every call.
        If LavorazioneShared.Machine Is Nothing Then LavorazioneShared.Machine = New MachineModel(True)
        LavorazioneShared.Machine.Matricola = (ParametriMacchina.LeggiMatricola)

        ' A 60 px margin is left inside grdDraw before fitting the machine's proportions.
        Me.canvasPP.Height = Me.grdDraw.ActualHeight - 60
        Me.canvasPP.Width = Me.grdDraw.ActualWidth - 60


        Dim ScreenCanvasRatio As Double = Me.canvasPP.Width / Me.canvasPP.Height
        Dim MachineRatio As Double = LavorazioneShared.Machine.Dimensione.Width / LavorazioneShared.Machine.Dimensione.Height

        ' Letterboxing keeps the machine's proportions. For example, a 1200×600 canvas (ratio 2)
        ' with a 3000×2000 machine (ratio 1.5) keeps height 600 and narrows the width to 900. A
        ' canvas narrower than the machine ratio keeps its width and shortens its height instead.
        If ScreenCanvasRatio > MachineRatio Then
            Me.canvasPP.Width = (Me.canvasPP.Height * MachineRatio)
        Else
            Me.canvasPP.Height = (Me.canvasPP.Width / MachineRatio)
        End If

        If (LavorazioneShared.Machine.TipoBloccaggi.ToUpper = "BOTTONI") And Not (LavorazioneShared.BarClampsON) Then
            Dim CanvasRectList As New List(Of UIElement)
            ' Elements are collected first and removed afterwards, because Children cannot be
            ' modified while it is being enumerated. This pass removes bar rectangles, old clamp
            ' ellipses and old "N" number labels.
            For Each Item As UIElement In Me.canvasPP.Children
                If TypeOf (Item) Is Rectangle Then
                    If CType(Item, Rectangle).Tag = "CLAMP" Then
                        CanvasRectList.Add(Item)
                    End If
                ElseIf TypeOf (Item) Is Ellipse AndAlso TypeOf CType(Item, Ellipse).Tag Is Integer Then
                    CanvasRectList.Add(Item)
                ElseIf TypeOf (Item) Is Image AndAlso TypeOf CType(Item, Image).Tag Is String AndAlso CStr(CType(Item, Image).Tag).StartsWith("N") AndAlso IsNumeric(CStr(CType(Item, Image).Tag).Substring(1)) Then
                    CanvasRectList.Add(Item)
                End If
            Next
            For Each Rect As UIElement In CanvasRectList
                Me.canvasPP.Children.Remove(Rect)
            Next

            ' One 26 mm ellipse is drawn per clamp position, tagged with its index i, which links
            ' it to NumerazioneBloccaggi(i) and to the label tag "N"&i.
            For i = 0 To LavorazioneShared.Machine.PosizioneBloccaggi.Count - 1
                Dim MyEllipse As New Ellipse
                MyEllipse.Width = Utility.XVideo(Utility.ConvertUM("mm", 26), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                MyEllipse.Height = Utility.YVideoTop(Utility.ConvertUM("mm", 26), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                MyEllipse.Tag = i
                MyEllipse.Stroke = New SolidColorBrush(Utility.Hex2RGB(ColorClamp))
                MyEllipse.Fill = New SolidColorBrush(Utility.Hex2RGB(ColorClamp))
                Panel.SetZIndex(MyEllipse, 1000)
                Me.canvasPP.Children.Add(MyEllipse)
                Canvas.SetLeft(MyEllipse, Utility.XVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.PosizioneBloccaggi(i).X), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(MyEllipse, Utility.YVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.PosizioneBloccaggi(i).Y), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                ' The label side is chosen from X. A negative X puts the label 35 mm to the right
                ' ("L"). A positive X more than 50 mm from the machine width puts it below ("B").
                ' A positive X within 50 mm of the right edge puts it to the left ("R"). For
                ' example, with width 3000, X=2980 gives "R" and X=1500 gives "B"; X of exactly 0,
                ' or exactly 50 mm from the edge, gets no label.
                If LavorazioneShared.Machine.PosizioneBloccaggi(i).X < 0 Then
                    Dim xPosLab As Double = Utility.XVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.PosizioneBloccaggi(i).X + 35), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                    Dim yPosLab As Double = Utility.YVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.PosizioneBloccaggi(i).Y - 13), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                    SettaNumeroBloccaggio(xPosLab, yPosLab, LavorazioneShared.Machine.NumerazioneBloccaggi(i), i, "L")
                End If
                If Math.Abs(LavorazioneShared.Machine.Dimensione.Width - LavorazioneShared.Machine.PosizioneBloccaggi(i).X) > 50 And LavorazioneShared.Machine.PosizioneBloccaggi(i).X > 0 Then
                    Dim xPosLab As Double = Utility.XVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.PosizioneBloccaggi(i).X + 13), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                    Dim yPosLab As Double = Utility.YVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.PosizioneBloccaggi(i).Y + 30), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                    SettaNumeroBloccaggio(xPosLab, yPosLab, LavorazioneShared.Machine.NumerazioneBloccaggi(i), i, "B")
                End If

                If Math.Abs(LavorazioneShared.Machine.Dimensione.Width - LavorazioneShared.Machine.PosizioneBloccaggi(i).X) < 50 And LavorazioneShared.Machine.PosizioneBloccaggi(i).X > 0 Then
                    Dim xPosLab As Double = Utility.XVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.PosizioneBloccaggi(i).X - 30), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                    Dim yPosLab As Double = Utility.YVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.PosizioneBloccaggi(i).Y - 13), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                    SettaNumeroBloccaggio(xPosLab, yPosLab, LavorazioneShared.Machine.NumerazioneBloccaggi(i), i, "R")
                End If
            Next
        ElseIf LavorazioneShared.Machine.TipoBloccaggi.ToUpper = "CLASSICI" Or LavorazioneShared.BarClampsON = True Then
            Dim EllipseList As New List(Of UIElement)
            For Each Item As UIElement In Me.canvasPP.Children
                If TypeOf (Item) Is Ellipse Then
                    If IsNumeric(CType(Item, Ellipse).Tag.ToString) Then
                        EllipseList.Add(Item)
                    End If
                ElseIf TypeOf (Item) Is Rectangle AndAlso "CLAMP".Equals(CType(Item, Rectangle).Tag) Then
                    EllipseList.Add(Item)
                End If
            Next
            For Each Rect As UIElement In EllipseList
                Me.canvasPP.Children.Remove(Rect)
            Next
            Dim MyRect As New Rectangle
            ' The horizontal bar starts at 8 mm. It is 8 mm shorter than the machine on a
            ' one-station machine and 16 mm shorter on a two-station one, leaving room for the
            ' second vertical bar at the right edge.
            If LavorazioneShared.Machine.Stations = 1 Then
                MyRect.Width = Utility.XVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width - 8), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
            Else
                MyRect.Width = Utility.XVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width - 16), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
            End If
            MyRect.Height = Utility.YVideoTop(Utility.ConvertUM("mm", 16), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
            MyRect.Stroke = New SolidColorBrush(Utility.Hex2RGB(ColorClamp))
            MyRect.Fill = New SolidColorBrush(Utility.Hex2RGB(ColorClamp))
            MyRect.Tag = "CLAMP"
            Me.canvasPP.Children.Add(MyRect)
            Canvas.SetLeft(MyRect, Utility.XVideo(Utility.ConvertUM("mm", 8), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
            Canvas.SetTop(MyRect, Utility.YVideo(Utility.ConvertUM("mm", 8), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

            ' The left vertical bar is 16 mm wide, starts at X −8 and spans the machine height
            ' plus 8 mm.
            Dim MyRect2 As New Rectangle
            MyRect2.Width = Utility.XVideo(Utility.ConvertUM("mm", 16), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
            MyRect2.Height = Utility.YVideoTop(Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height + 8), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
            MyRect2.Stroke = New SolidColorBrush(Utility.Hex2RGB(ColorClamp))
            MyRect2.Fill = New SolidColorBrush(Utility.Hex2RGB(ColorClamp))
            MyRect2.Tag = "CLAMP"
            Me.canvasPP.Children.Add(MyRect2)
            Canvas.SetLeft(MyRect2, Utility.XVideo(Utility.ConvertUM("mm", -8), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
            Canvas.SetTop(MyRect2, Utility.YVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

            ' Only two-station machines get a second vertical bar, placed at the right edge (width
            ' − 8).
            If LavorazioneShared.Machine.Stations = 2 Then
                Dim MyRect3 As New Rectangle
                MyRect3.Width = Utility.XVideo(Utility.ConvertUM("mm", 16), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                MyRect3.Height = Utility.YVideoTop(Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height + 8), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))
                MyRect3.Stroke = New SolidColorBrush(Utility.Hex2RGB(ColorClamp))
                MyRect3.Fill = New SolidColorBrush(Utility.Hex2RGB(ColorClamp))
                MyRect3.Tag = "CLAMP"
                Me.canvasPP.Children.Add(MyRect3)
                Canvas.SetLeft(MyRect3, Utility.XVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width - 8), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(MyRect3, Utility.YVideo(Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height), Me.canvasPP, Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))
            End If
        End If

        ' The ruler offsets assume canvasPP is centered in grdRighelli: half the spare width or
        ' height is the gap on each side. The left ruler is moved a further 30 px to the left so
        ' that it sits outside the canvas.
        Dim xR, yR As Double
        xR = ((Me.grdRighelli.ActualWidth - Me.canvasPP.Width) / 2) - 30
        yR = ((Me.grdRighelli.ActualHeight - Me.canvasPP.Height) / 2)
        Me.leftRuler.Height = Me.canvasPP.Height
        Me.leftRuler.RealHeight = Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)
        Me.leftRuler.Position = "L"
        Me.leftRuler.UM = LavorazioneShared.VSettings.UM
        Me.leftRuler.Margin = New Thickness(xR, yR, 0, 0)
        Me.leftRuler.UpdateVisual()
        Me.grdRighelli.InvalidateMeasure()

        Dim xB, yB As Double
        ' The bottom ruler sits at the lower edge of the centered canvas, with its width and real
        ' length matching the canvas and the machine.
        xB = ((Me.grdRighelli.ActualWidth - Me.canvasPP.Width) / 2)
        yB = Me.grdRighelli.ActualHeight - ((Me.grdRighelli.ActualHeight - Me.canvasPP.Height) / 2)
        Me.BottomRuler.Width = Me.canvasPP.Width
        Me.BottomRuler.RealWidth = Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)
        Me.BottomRuler.Position = "B"
        Me.BottomRuler.UM = LavorazioneShared.VSettings.UM
        Me.BottomRuler.Margin = New Thickness(xB, yB, 0, 0)
        Me.BottomRuler.UpdateVisual()

        Dim xTR, yTR As Double
        ' The right ruler starts at the canvas's right edge and shares the left ruler's top
        ' offset.
        xTR = Me.grdRighelli.ActualWidth - (Me.grdRighelli.ActualWidth - Me.canvasPP.Width) / 2
        yTR = yR
        Me.rightRuler.Height = Me.canvasPP.Height
        Me.rightRuler.RealHeight = Utility.ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)
        Me.rightRuler.Position = "R"
        Me.rightRuler.UM = LavorazioneShared.VSettings.UM
        Me.rightRuler.Margin = New Thickness(xTR, yTR, 0, 0)
        Me.rightRuler.UpdateVisual()

    End Sub
    ''' <summary>
    ''' The keypad opens as a modal dialog only when the machine is connected.
    ''' </summary>
    Private Sub cmdTastierino_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdTastierino.Click
        If Not LavorazioneShared.Machine.Connected Then Exit Sub
        Dim t As New KeypadWindow
        t.ShowDialog()
    End Sub

End Class
