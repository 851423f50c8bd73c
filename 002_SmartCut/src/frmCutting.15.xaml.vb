' Partial code of the cutting window that loads a plotter-style text file of pen-up, pen-down and
' tool-select commands into a WPassepartout, and handles left and right station controls on the
' form. CaricaPassFromPLT builds one PathFigure per pen-down run and records the tool number for
' each, then turns every figure into a PassElement shifted to the configured borders. The station
' handlers read and write shared state such as ListaPassLeft, ListaPassRight, VSettings and the
' session trim-first flag. The jog handlers zero the axes before each G0 move and log CNCException
' failures to Emergency.log.
Imports System.IO
Imports System.IO.Ports
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.ServiceModel

Imports VStudioClass.EnumClass
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports VStudioWDLL.Utility
Imports VStudioWDLL.WTaglio
Imports System.Windows.Media.Animation

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Reads the file line by line. PU starts a new open figure at the converted point, and PD
    ''' appends a LineSegment when the point moves. The first non-PD line after a run of segments
    ''' stores the figure together with the current tool number. Afterwards every stored figure
    ''' becomes its own PassElement, and the whole set is merged and optionally joined.
    ''' </summary>
    Private Function CaricaPassFromPLT(ByVal Path As String) As WPassepartout
        Dim Linea As String
        Dim X As Single, Y As Single
        Dim i As Integer
        Dim XOld As Single, yOld As Single
        ' Seeded far out of range so the first PD point replaces them; only PD end points update
        ' them, never PU start points.
        Dim PLTMinX As Single = 100000, PLTMinY As Single = 100000
        Dim PLTMaxX As Single = -100000, PLTMaxY As Single = -100000
        ' FreeFile supplies an unused file number for the legacy FileOpen/LineInput/EOF calls
        ' below.
        Dim NumFile As Integer = FreeFile()
        Dim Ps As New PathSegmentCollection  'path segment
        Dim PathFD As New PathFigure
        Dim PathFD_All As New PathFigureCollection
        Dim ToolNumber As Integer
        Dim ListaToolNumber As New List(Of Integer)
        Dim PassPt As New WPassepartout(1000, 1000)
        ' True while the current figure holds segments that are not yet stored in PathFD_All.
        Dim EsitoDoc As Boolean = False
        Dim PrevOrigX, PrevOrigY, PrevspanX, PrevspanY As Single

        ResetResume()
        FileOpen(NumFile, Path, OpenMode.Input)
        Dim FineFile As Boolean = False

        Try
        While Not FineFile
            ' After the last line, one more pass with an empty line stores the open figure.
            If EOF(NumFile) Then
                Linea = ""
                FineFile = True
            Else
                Linea = LineInput(NumFile)
            End If
            Linea = Linea.Trim
            '-------------------------------------------------------------
            If Not (Linea.StartsWith("PD")) And EsitoDoc = True Then
                PathFD.Segments = Ps
                PathFD = EliminaPuntiIntermediLineeOrtogonali(PathFD)
                If PathFD.Segments.Count = 1 Then
                    ' A single segment whose end equals its start when both are rounded to 3
                    ' decimals is dropped, e.g. start X 10.0004 and end X 10.0001 both give
                    ' "10.000"; the empty Then branch is the drop.
                    If Format(PathFD.StartPoint.X, "0.000") = Format(CType(PathFD.Segments(0), LineSegment).Point.X, "0.000") AndAlso Format(PathFD.StartPoint.Y, "0.000") = Format(CType(PathFD.Segments(0), LineSegment).Point.Y, "0.000") Then
                    Else
                        PathFD_All.Add(PathFD)
                        ListaToolNumber.Add(ToolNumber)
                    End If
                Else
                    PathFD_All.Add(PathFD)
                    ListaToolNumber.Add(ToolNumber)
                End If
                EsitoDoc = False
            End If
            '------------------------------------------------------------------
            If Linea.StartsWith("SP") Then
                ' "SP0" or "SP;" leaves ToolNumber as it was. Before any other SP, ToolNumber stays 0.
                If Val(Mid(Linea, 3).Replace(";", "")) = 0 Then
                Else
                    ' "SP2;" gives Mid = "2;", which becomes "2" and then tool 2.
                    ToolNumber = CInt(Mid(Linea, 3).Replace(";", ""))
                End If
            End If
            '------------------------------------------------------------------
            If Linea.StartsWith("PU") Then
                ' Expects "PU<x> <y>;" with one space between the numbers. X is read from
                ' character 3 up to that space and Y from after it, dropping the last character
                ' (the ";"). Example: "PD1200 450;" gives a space at 7, so X = Val("1200 ") = 1200
                ' and Y = Val("450") = 450. A bare PU with no space keeps the last coordinates,
                ' so the pen stays put.
                i = InStr(Linea, " ")
                If i > 0 Then
                    X = Val(Mid$(Linea, 3, i - 2))
                    Y = Val(Mid$(Linea, i + 1, Linea.Length - i - 1))
                End If
                ' Raw units are scaled by 25.4/(1000 + RatioPLTUI) and passed to ConvertUM with
                ' "mm". With RatioPLTUI 0, X 1200 becomes 1200*25.4/1000 = 30.48.
                PrevOrigX = CSng(ConvertUM("mm", CSng(X * 25.4 / (1000 + VSettings.RatioPLTUI))))
                PrevOrigY = CSng(ConvertUM("mm", CSng(Y * 25.4 / (1000 + VSettings.RatioPLTUI))))
                XOld = PrevOrigX
                yOld = PrevOrigY
                PathFD = New PathFigure
                PathFD.IsClosed = False
                Ps = New PathSegmentCollection
                Ps.Clear()
                PathFD.StartPoint = New Point(XOld, yOld)
            End If
            '------------------------------------------------------------------
            If Linea.StartsWith("PD") Then
                ' Parsed like PU, but with no check that the space exists, so every PD line must
                ' carry "x y".
                i = InStr(Linea, " ")
                X = Val(Mid$(Linea, 3, i - 2))
                Y = Val(Mid$(Linea, i + 1, Linea.Length - i - 1))
                PrevspanX = CSng(ConvertUM("mm", CSng(X * 25.4 / (1000 + VSettings.RatioPLTUI))))
                PrevspanY = CSng(ConvertUM("mm", CSng(Y * 25.4 / (1000 + VSettings.RatioPLTUI))))
                ' A PD to the current point adds nothing and does not set EsitoDoc, so repeated
                ' pen-down points cause no zero-length segments.
                If PrevspanX <> XOld Or PrevspanY <> yOld Then
                    EsitoDoc = True
                    Dim P As New LineSegment
                    P.Point = New Point(PrevspanX, PrevspanY)
                    PLTMinX = Math.Min(PLTMinX, PrevspanX)
                    PLTMinY = Math.Min(PLTMinY, PrevspanY)
                    PLTMaxX = Math.Max(PLTMaxX, PrevspanX)
                    PLTMaxY = Math.Max(PLTMaxY, PrevspanY)
                    Ps.Add(P)
                    XOld = PrevspanX
                    yOld = PrevspanY
                End If
            End If
        End While
        Finally
            ' Finally closes the file number even when parsing throws, so it is not left open for
            ' later FreeFile calls.
            FileClose(NumFile)
        End Try

        ' If no PD segment was ever stored, PathFD_All is empty and the loop adds nothing.
        For x1 As Integer = 0 To PathFD_All.Count - 1
            Dim geo As New PathGeometry

            geo.Figures.Add(PathFD_All(x1))
            ' Shifts each figure so the lowest PD point lands on the borders. For example, PLTMinX
            ' 12 with LeftBorder 5 adds -7 to every X.
            TrasformGeo.AddValToPoint(geo, EBSetting.LeftBorder - PLTMinX, EBSetting.BottomBorder - PLTMinY)
            Dim geoColl As New List(Of PathGeometry)
            geoColl.Add(geo)
            Dim vcollPathGeo As New _0_WPFLibrary.V000(geoColl)

            Dim ListInt As New List(Of Short)
            ' One entry of 1, matching the single geometry in geoColl.
            ListInt.Add(1)
            Dim ListTypeOfCut As New List(Of TypeOfCut)
            Dim ListTool As New List(Of String)

            ' Each figure's tool comes from the SP value in force when that figure was stored; 0
            ' means no SP was seen and falls back to normalCut.
            ToolNumber = ListaToolNumber(x1)
            If ToolNumber <> 0 Then
                ListTypeOfCut.Add(ConvertSPCodeInTypeOfCut(ToolNumber))
                ListTool.Add(GetToolDefaultPerTipoTaglio(ConvertSPCodeInTypeOfCut(ToolNumber), "EASYBOX"))
            Else
                ListTool.Add(GetToolDefaultPerTipoTaglio(TypeOfCut.normalCut, "EASYBOX"))
                ListTypeOfCut.Add(TypeOfCut.normalCut)
            End If
            Dim pass As New PassElement(vcollPathGeo, ListInt, ListTypeOfCut, ListTool, False, Nothing)

            PassPt.PassElements.Add(pass)
        Next
        ' Runs once on the complete passepartout after all elements are added; JoinPath follows
        ' only when ChiusuraOggettiAuto is set.
        UnioneTracciatiAutomatica(PassPt)

        If VSettings.ChiusuraOggettiAuto = True Then
            JoinPath(PassPt)
        End If

        Return PassPt

    End Function

    Private Sub chkNotRotateL_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkNotRotateL.Click
        ' Records that the user chose the multiple layout before MultipleCut recomputes the left
        ' station.
        UtenteHaFattoMultiplaL = True
        MultipleCut(Stazioni.LeftStation)
    End Sub

    Private Sub chkNotRotateR_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkNotRotateR.Click
        ' Same as the left handler, for the right station.
        UtenteHaFattoMultiplaR = True
        MultipleCut(Stazioni.RightStation)
    End Sub

    ''' <summary>
    ''' Shows the material size as the single pass's Width/Height plus the outside-cut distances.
    ''' For example, Width 300 with updDistX "20" gives "W: 320". The label is shown only when
    ''' outside cut is checked and the station has exactly one pass. The distance texts go through
    ''' CDbl, so they must be numeric.
    ''' </summary>
    Private Sub MatDimension()

        Dim ST As String

        If cbxOutsidecut.IsChecked = True AndAlso ListaPassLeft.Count = 1 Then
            ST = "W:  " & Format(ListaPassLeft(0).Width + CDbl(updDistX.Text), VSettings.FormatString) & _
             "  H:  " & Format(ListaPassLeft(0).Height + CDbl(updDistY.Text), VSettings.FormatString)
        Else
            ST = ""
        End If
        lblMatDimL.Content = ST
        If ST <> "" Then
            ' Only hides the trim checkbox; nothing here makes it visible again when the label is
            ' cleared.
            cbxRifiloL.Visibility = Windows.Visibility.Hidden
        End If

        If cbxOutsideCut1.IsChecked = True AndAlso ListaPassRight.Count = 1 Then
            ST = "W:  " & Format(ListaPassRight(0).Width + CDbl(updDistX1.Text), VSettings.FormatString) & _
              "  H:  " & Format(ListaPassRight(0).Height + CDbl(updDistY1.Text), VSettings.FormatString)
        Else
            ST = ""
        End If
        lblMatDimR.Content = ST
        If ST <> "" Then
            cbxRifiloR.Visibility = Windows.Visibility.Hidden
        End If

        AggiornaVisibilitaTrimFirst()
    End Sub

    Private Sub AggiornaVisibilitaTrimFirst()

        ' Returns without change while any of the four controls is still Nothing.
        If Me.chkTrimFirstL Is Nothing Or Me.chkTrimFirstR Is Nothing Or Me.cboOutMode Is Nothing Or Me.cboOutMode1 Is Nothing Then Exit Sub

        Dim bOutModeL As Boolean = False
        ' The trim-first box appears only for the two open-path output modes combined with a
        ' nesting or multiple layout on that station.
        If cboOutMode.SelectedIndex = ModOutput.MOCloseOpenPath Or cboOutMode.SelectedIndex = ModOutput.MOOpenPath Then
            bOutModeL = True
        End If
        Dim bisMultiL As Boolean = False
        If isNesting(Stazioni.LeftStation) <> False Or isMultipla(Stazioni.LeftStation) <> False Then
            bisMultiL = True
        End If

        If bOutModeL = True And bisMultiL = True Then
            chkTrimFirstL.Visibility = Windows.Visibility.Visible
        Else
            chkTrimFirstL.Visibility = Windows.Visibility.Hidden
        End If

        Dim bOutModeR As Boolean = False
        If cboOutMode1.SelectedIndex = ModOutput.MOCloseOpenPath Or cboOutMode1.SelectedIndex = ModOutput.MOOpenPath Then
            bOutModeR = True
        End If

        Dim bisMultiR As Boolean = False
        ' Comparing with 0 here works the same as comparing with False at the left station,
        ' because False converts to 0.
        If isNesting(Stazioni.RightStation) <> 0 Or isMultipla(Stazioni.RightStation) <> 0 Then
            bisMultiR = True
        End If

        If bOutModeR = True And bisMultiR = True Then
            chkTrimFirstR.Visibility = Windows.Visibility.Visible
        Else
            chkTrimFirstR.Visibility = Windows.Visibility.Hidden
        End If

    End Sub

    ''' <summary>
    ''' One handler for both stations. It keeps the two checkboxes and both stored flags equal, and
    ''' an IsChecked of Nothing counts as False.
    ''' </summary>
    Private Sub chkTrimFirst_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkTrimFirstL.Click, chkTrimFirstR.Click

        Dim b As Boolean = False

        If CType(sender, CheckBox).IsChecked Then
            b = True
        End If
        PrimaProfiloLModeSessione = b
        VSettings.PrimaProfiloLMode = b
        chkTrimFirstL.IsChecked = b
        chkTrimFirstR.IsChecked = b
    End Sub

    Private Sub cmdSetMultiL_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSetMultiL.Click
        ' Copies the default multiple sizes and spacing from VSettings into the left station's
        ' fields before MultipleCut reads them.
        updMatSizeX1.Text = VSettings.MultipleW
        updMatSizeY1.Text = VSettings.MultipleH
        updDistMulti1.Text = VSettings.MultipleSpace

        MultipleCut(Stazioni.LeftStation)

    End Sub

    Private Sub cmdSetMultiR_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSetMultiR.Click
        ' Same defaults, written into the right station's fields.
        updMatSizeX2.Text = VSettings.MultipleW
        updMatSizeY2.Text = VSettings.MultipleH
        updDistMulti2.Text = VSettings.MultipleSpace

        MultipleCut(Stazioni.RightStation)
    End Sub

    Private Sub cmdTo0Y_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdTo0Y.PreviewMouseLeftButtonUp, cmdTo0Y2.PreviewMouseLeftButtonUp
        ' The axes are zeroed before the rapid move, and AttendiFineIstruzioni blocks until the
        ' command sequence ends.
        AzzeramentoAssi()
        Try
            OutCommand("G0 Y0 F" & Machine.Velocità_G0, False)
            AttendiFineIstruzioni()
        Catch ex As CNCException
            SetActiveMessageGrid(TabItemError)
            lblErr1.Content = ex.Description
            lblErr2.Content = ex.Message
            lblErr2.Visibility = Windows.Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Machine_Status_Emergency)
            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString() & " " & Now.ToLongTimeString() & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
        End Try

    End Sub

    Private Sub cmdUpY_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles cmdUpY.PreviewMouseLeftButtonUp, cmdUpY2.PreviewMouseLeftButtonUp

        AzzeramentoAssi()
        Try
            ' Same flow as the Y0 move, but the target is the machine height in Y.
            OutCommand("G0 Y" & Machine.Dimensione.Height & " F" & Machine.Velocità_G0, False)
            AttendiFineIstruzioni()
        Catch ex As CNCException
            SetActiveMessageGrid(TabItemError)
            lblErr1.Content = ex.Description
            lblErr2.Content = ex.Message
            lblErr2.Visibility = Windows.Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Machine_Status_Emergency)
            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString() & " " & Now.ToLongTimeString() & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
        End Try

    End Sub

    ''' <summary>
    ''' After the modal preset dialog closes, the tool colours and fixed accessories are refreshed
    ''' and pending dispatcher work is pumped.
    ''' </summary>
    Private Sub cmdPreset_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPreset.Click
        Try
            Dim w As New frmPreset
            w.ShowDialog()
            cmdPresetColor()
            SetFixedToolAccessory()
            DoEvents(Me.Dispatcher)
        Catch ex As CNCException
            SetActiveMessageGrid(TabItemError)
            lblErr1.Content = ex.Description
            lblErr2.Content = ex.Message
            lblErr2.Visibility = Windows.Visibility.Visible
            Me.IsEnabled = True
            StatoMacchina(MachineStatus.Machine_Status_Emergency)
            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath & "\Emergency.log", Now.ToShortDateString() & " " & Now.ToLongTimeString() & " - " & ex.Description.ToString & " | " & ex.Message.ToString & vbCrLf)
        Catch ex As Exception
            SetActiveMessageGrid(TabItemError)
            ' Keeps the stack trace text after the last backslash. LastIndexOf is 0-based and Mid
            ' is 1-based, so a backslash at index 10 makes Mid start at character 12, right after
            ' it. Unlike the CNCException branch, this branch sets no emergency status and writes
            ' no log.
            lblErr1.Content = ex.Message & " " & Mid(ex.StackTrace, ex.StackTrace.LastIndexOf("\") + 2)
            lblErr1.FontSize = 12
            lblErr2.Visibility = Windows.Visibility.Hidden
            Me.IsEnabled = True
        End Try
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button4.Click
        Dim w As New MaterialSelectionWindow
        w.ShowDialog()
        ' On a selection, both material fields get the code and the distances reset to 0.
        ' updDistX_ButtonClick then runs before and again after ImpostaDistanzeEsterna, so it also
        ' reflects the outcome of that call.
        If w.MatSel Is Nothing = False Then
            txtL1.Text = w.MatSel.MatCode
            txtL1Bis.Text = w.MatSel.MatCode
            updDistX.Text = 0
            updDistY.Text = 0
            Call updDistX_ButtonClick(Me, Nothing)
            ImpostaDistanzeEsterna(Stazioni.LeftStation)
            Call updDistX_ButtonClick(Me, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Opens the keypad modally; no result is read back.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim w As New KeypadWindow
        w.ShowDialog()
    End Sub

    Private Sub imgAdvanced_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgAdvanced.MouseLeftButtonUp

        ' Opening the advanced group closes the change group, so these two handlers never leave
        ' both open. The arrow image points sx when a group is open and dx when it is closed.
        If Me.grpAdvanced.Visibility = Windows.Visibility.Visible Then
            Me.grpAdvanced.Visibility = Windows.Visibility.Hidden
            Me.imgAdvanced.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/rnd_fr_dx.png", UriKind.Relative))
        Else
            Me.grpChangeCmd.Visibility = Windows.Visibility.Hidden
            Me.imgChange.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/rnd_fr_dx.png", UriKind.Relative))

            Me.grpAdvanced.Visibility = Windows.Visibility.Visible
            Me.imgAdvanced.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/rnd_fr_sx.png", UriKind.Relative))
        End If

    End Sub

    Private Sub imgChange_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles imgChange.MouseLeftButtonUp
        ' Zeroes the axes on every click, whether the group opens or closes.
        AzzeramentoAssi()
        If Me.grpChangeCmd.Visibility = Windows.Visibility.Visible Then
            Me.grpChangeCmd.Visibility = Windows.Visibility.Hidden
            Me.imgChange.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/rnd_fr_dx.png", UriKind.Relative))
        Else
            Me.grpAdvanced.Visibility = Windows.Visibility.Hidden
            Me.imgAdvanced.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/rnd_fr_dx.png", UriKind.Relative))

            Me.grpChangeCmd.Visibility = Windows.Visibility.Visible
            Me.imgChange.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/rnd_fr_sx.png", UriKind.Relative))
        End If

    End Sub

    Private Sub cboCutOnlyLBis_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboCutOnlyLBis.SelectionChanged

        ' One-way copy: only the Bis combo's changes reach cboCutOnlyL.
        Me.cboCutOnlyL.SelectedIndex = Me.cboCutOnlyLBis.SelectedIndex

    End Sub

    Private Sub cmdRoxy2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRoxy2.Click

        ' Passes Nothing as the event args, so cmdRoxy_Click must not rely on e.
        cmdRoxy_Click(Me, Nothing)

    End Sub
End Class
