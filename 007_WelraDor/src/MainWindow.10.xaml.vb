' Manages the tool-detail records kept in settings\toolsdetail.xml, saves tool data and reports
' the connection state, finds rows and cells inside a DataGrid, and fills the machine-parameter
' fields. The tool-detail routines share ActualDetTool: LoadDetTool sets it to the first record
' for actualTool, and the save and delete routines find that record's XML element by its
' ToolsDetailCode. The DataGrid helpers make WPF build a row or cell container when it does not
' exist yet. LoadMachineParam reads the model list from machinemodels.xml, but it takes the
' numeric fields from a MachineModel built in memory.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Xml.Linq
Imports VStudioClass
Imports VStudioClassFW4
Imports System.Data.SqlClient
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.CodeDom.Compiler
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "DICHIARAZIONE VARIABILI"
#End Region

#Region "CONTROLLI"

#End Region

#Region "GESTIONE UTENSILI"
    ''' <summary>
    ''' Loads the details for actualTool.ToolCode and selects the first one. If none are found,
    ''' ActualDetTool keeps whatever record it held before.
    ''' </summary>
    Private Sub LoadDetTool()
        listaDetTools.Clear()
        listaDetTools = VStudioClass.ToolsDetail.LoadToolsDetails(actualTool.ToolCode, PathSettings & "\settings\toolsdetail.xml")
        If listaDetTools.Count > 0 Then
            ActualDetTool = listaDetTools(0)
        End If
    End Sub
    ''' <summary>
    ''' Looks for the element whose ToolsDetailCode matches ActualDetTool and writes Description,
    ''' Offset and OffsetL into it. Only the first match is updated, and the file is saved only when
    ''' a match is found. tdet is typed Object, so its Element and SetValue calls are late-bound and
    ''' resolved at run time.
    ''' </summary>
    Private Sub SaveActualDetTool()
        Dim myXdoc As XDocument
        myXdoc = XDocument.Load(PathSettings & "\settings\toolsdetail.xml")
        For Each tdet As Object In myXdoc.Descendants("ToolsDetail")
            If (tdet.Element("ToolsDetailCode").Value = ActualDetTool.ToolsDetailCode) Then
                With ActualDetTool
                    tdet.Element("Description").SetValue(.Description)
                    tdet.element("Offset").setvalue(.Offset)
                    tdet.element("OffsetL").setvalue(.OffsetL)
                End With
                myXdoc.Save(PathSettings & "\settings\toolsdetail.xml")
                Exit For
            End If
        Next

    End Sub
    ''' <summary>
    ''' Each DoEvents call runs the dispatcher, so the "saving" label is drawn before the save
    ''' starts and is hidden before the backup step. The tool corrections are saved before the tool
    ''' itself.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As RoutedEventArgs) Handles Button6.Click
        DoEvents(Me.Dispatcher)
        lblSaveTools.Visibility = Windows.Visibility.Visible
        DoEvents(Me.Dispatcher)
        SaveActualToolCorrection()
        SaveActualTool()
        DoEvents(Me.Dispatcher)
        lblSaveTools.Visibility = Windows.Visibility.Hidden
        DoEvents(Me.Dispatcher)
        ' The wait cursor is set only after saving, so it covers just the backup and the status
        ' update.
        Me.Cursor = Cursors.Wait
        ' Connection state 1 runs a backup. State 2 writes "1" to _parmodified.dat, which marks
        ' the parameters as changed. State 0 does neither.
        If (RisultatoConnessione = 1) Then
            Dim lng As Integer = SincroBackup.CreateBackup(Me.MySettings.BackupMode, MatricolaBackup, PathSettings)
            ' A result of -1 shows no message. Any other result is used as a language text index:
            ' for example, 7 with BackupAlertMessage on shows MLingua(7) as a critical box.
            If (Not (lng = -1) And Me.MySettings.BackupAlertMessage) Then
                MsgBox(Lingua.MLingua(lng, ""), MsgBoxStyle.Critical)
            End If
        ElseIf RisultatoConnessione = 2 Then
            IO.File.WriteAllText(PathSettings & "\_parmodified.dat", CStr(1))
        End If

        Select Case RisultatoConnessione
            Case 0
                ' The connection state is always shown in the last item of the status bar.
                CType(StatusBar.Items(StatusBar.Items.Count - 1), StatusBarItem).Content = "DISCONNECTED"
                CType(StatusBar.Items(StatusBar.Items.Count - 1), StatusBarItem).Foreground = New SolidColorBrush(Colors.Red)
            Case 1
                CType(StatusBar.Items(StatusBar.Items.Count - 1), StatusBarItem).Content = "CONNECTED"
                CType(StatusBar.Items(StatusBar.Items.Count - 1), StatusBarItem).Foreground = New SolidColorBrush(Colors.Green)
            Case 2
                CType(StatusBar.Items(StatusBar.Items.Count - 1), StatusBarItem).Content = "BATCH MODE"
                CType(StatusBar.Items(StatusBar.Items.Count - 1), StatusBarItem).Foreground = New SolidColorBrush(Colors.LightBlue)
        End Select
        Me.Cursor = Input.Cursors.Arrow
    End Sub

    Private Sub cmdSaveToolDetails_Click(sender As Object, e As RoutedEventArgs) Handles cmdSaveToolDetails.Click
        SaveActualDetTool()
    End Sub

    ''' <summary>
    ''' Reloads after the delete, so ActualDetTool moves to the first remaining detail of the
    ''' current tool.
    ''' </summary>
    Private Sub cmdDeleteToolsDetail_Click(sender As Object, e As RoutedEventArgs) Handles cmdDeleteToolsDetail.Click
        DeleteSelectedToolsDet()
        LoadDetTool()
    End Sub
    ''' <summary>
    ''' If the user answers No, the file is left unchanged. Otherwise only the first element whose
    ''' code matches is removed.
    ''' </summary>
    Private Sub DeleteSelectedToolsDet()
        If MsgBox(Lingua.MLingua(22, "Sure to delete selected item?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Dim myXml As XDocument

            myXml = XDocument.Load(PathSettings & "\settings\toolsdetail.xml")
            For Each tdet As Object In myXml.Descendants("ToolsDetail")
                If tdet.Element("ToolsDetailCode").Value = ActualDetTool.ToolsDetailCode Then
                    ' The parent of the code element is the ToolsDetail record itself, so the
                    ' whole record is removed.
                    CType(tdet.Element("ToolsDetailCode"), XElement).Parent.Remove()
                    myXml.Save(PathSettings & "\settings\toolsdetail.xml")
                    Exit For
                End If
            Next

        End If

    End Sub

    Private Sub cmdNewToolsDetail_Click(sender As Object, e As RoutedEventArgs) Handles cmdNewToolsDetail.Click

    End Sub
    ''' <summary>
    ''' Searches depth-first, following the order of the visual children. It returns the first
    ''' descendant of type T, or Nothing if the subtree has none.
    ''' </summary>
    Public Function GetVisualChild(Of T As Visual)(parent As Visual) As T
        Dim child As T = Nothing
        Dim numVisuals As Integer = VisualTreeHelper.GetChildrenCount(parent)

        For i As Integer = 0 To numVisuals - 1
            Dim v As Visual = DirectCast(VisualTreeHelper.GetChild(parent, i), Visual)
            child = TryCast(v, T)
            If child Is Nothing Then
                child = GetVisualChild(Of T)(v)
            End If
            If child IsNot Nothing Then
                Exit For
            End If
        Next
        Return child
    End Function
    ''' <summary>
    ''' With virtualization on, a row that is off-screen may have no container yet. UpdateLayout and
    ''' ScrollIntoView make the grid create it. An index outside Items raises an exception.
    ''' </summary>
    Public Function GetRow(grid As DataGrid, index As Integer) As DataGridRow
        Dim row As DataGridRow = DirectCast(grid.ItemContainerGenerator.ContainerFromIndex(index), DataGridRow)
        If row Is Nothing Then
            grid.UpdateLayout()
            grid.ScrollIntoView(grid.Items(index))
            row = DirectCast(grid.ItemContainerGenerator.ContainerFromIndex(index), DataGridRow)
        End If
        Return row
    End Function
    ''' <summary>
    ''' The cell presenter may be missing when the row has not been laid out yet. Scrolling to that
    ''' row and column builds it before the second search. A Nothing row gives Nothing.
    ''' </summary>
    Public Function GetCell(grid As DataGrid, row As DataGridRow, column As Integer) As DataGridCell
        If row IsNot Nothing Then
            Dim presenter As DataGridCellsPresenter = GetVisualChild(Of DataGridCellsPresenter)(row)

            If presenter Is Nothing Then
                grid.ScrollIntoView(row.Item, grid.Columns(column))
                presenter = GetVisualChild(Of DataGridCellsPresenter)(row)
            End If
            Return DirectCast(presenter.ItemContainerGenerator.ContainerFromIndex(column), DataGridCell)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' The file is read with FileShare.ReadWrite, so other open handles do not block the read. The
    ''' stream is closed in Finally even when the load fails.
    ''' </summary>
    Private Sub InsertNewDetTools(ByVal newDetTool As ToolsDetail)
        Dim fs As New FileStream(PathSettings & "\settings\toolsdetail.xml", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim xmlDoc As New XmlDocument
        ' With no resolver, the load does not fetch any external DTDs or entities.
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.Load(fs)
        Finally
            fs.Close()
        End Try

        ' The new record holds only Description, ToolCode and ToolsDetailCode.
        Dim targa As XmlElement = xmlDoc.CreateElement("ToolsDetail")

        Dim x1 As XmlElement = xmlDoc.CreateElement("Description")
        x1.InnerText = newDetTool.Description
        targa.AppendChild(x1)

        Dim x2 As XmlElement = xmlDoc.CreateElement("ToolCode")
        x2.InnerText = newDetTool.ToolsCode
        targa.AppendChild(x2)

        Dim x3 As XmlElement = xmlDoc.CreateElement("ToolsDetailCode")
        x3.InnerText = newDetTool.ToolsDetailCode
        targa.AppendChild(x3)

        ' Inserting after the root's last child appends the record at the end of the file.
        xmlDoc.DocumentElement.InsertAfter(targa, xmlDoc.DocumentElement.LastChild)

        ' Truncate empties the existing file before the updated document is written into it.
        Dim fsxml As New FileStream(PathSettings & "\settings\toolsdetail.xml", FileMode.Truncate, FileAccess.Write, FileShare.ReadWrite)
        xmlDoc.Save(fsxml)
        fsxml.Close()
    End Sub
#End Region

#Region "MODELLI DI MACCHINA"
    ''' <summary>
    ''' Builds lstMach with one MachineModel for each MachineModels element. Any exception while
    ''' reading the values is swallowed, and lstMach then keeps its previous contents.
    ''' </summary>
    Private Sub LoadMachineParam()
        Dim myXml As XDocument

        myXml = XDocument.Load(PathSettings & "\settings\machinemodels.xml")
        Dim m As New VStudioClass.MachineModel(True)

        Try

            Me.lstMach = (From tdet In myXml.Descendants("MachineModels")
                          Select New VStudioClass.MachineModel With {.Model = tdet.Element("Model").Value, .Selected = CBool(tdet.Element("Selected").Value), .Stations = CInt(tdet.Element("Stations").Value),
                                                                     .LamaMotorizzata = CBool(tdet.Element("LamaMotorizzata").Value), .HeadsNumber = CInt(Val(tdet.Element("HeadsNumber").Value))}).ToList

        Catch ex As Exception

        End Try
        Dim rdbIndex As Integer = 0
        ' If more than one model is marked Selected, the last one wins the text box.
        For Each mac As VStudioClass.MachineModel In lstMach
            If mac.Selected Then
                txtMachineModel.Text = mac.Model
            End If
            rdbIndex = rdbIndex + 1
        Next

        ' These values come from m, created in this method, and not from the selected entry of
        ' lstMach. They are shown with two decimals.
        updXAxisHome.Text = Format(m.ZeroPezzo.X, "0.00")
        updYAxisHome.Text = Format(m.ZeroPezzo.Y, "0.00")
        updXAxisHomeRight.Text = Format(m.X_ZeroPezzoDX, "0.00")
        updZAxisHome.Text = Format(m.Z_ZeroPezzo, "0.00")
        updZAxisHome2.Text = Format(m.Z_ZeroPezzo_Testa2, "0.00")
        updMinBorderDistCW.Text = Format(m.DistanzaBattutaCW, "0.00")
        updMinBorderDistCCW.Text = Format(m.DistanzaBattutaCCW, "0.00")
        updBladeDepth.Text = Format(m.ZeroLama, "0.00")
        updVGrooveDepth.Text = Format(m.ProfonditàIncisione, "0.00")
        upd2HeadX.Text = Format(m.OffsetTesta2.X, "0.00")
        upd2HeadY.Text = Format(m.OffsetTesta2.Y, "0.00")
        updCameraX.Text = Format(m.OffsetCamera.X, "0.00")
        updCameraY.Text = Format(m.OffsetCamera.Y, "0.00")
        updHeadUp.Text = Format(m.Tempo_Attesa_Testa_Alta, "0.00")
        updHeadDown.Text = Format(m.Tempo_Attesa_Testa_Bassa, "0.00")
        updHeadChPosX.Text = Format(m.XY_HeadChangePosition.X, "0.00")
        updHeadChPosY.Text = Format(m.XY_HeadChangePosition.Y, "0.00")
        updBladeChPosX.Text = Format(m.XY_BladeChangePosition.X, "0.00")
        updBladeChPosY.Text = Format(m.XY_BladeChangePosition.Y, "0.00")
        cboCameraOrient.Text = Format(m.GradiRotazioneCamera, "0")

        ' -1 after rounding means the model has no value, so the window's own ratios are shown
        ' instead. For example, StepRatioX -0.998 becomes "-1.00", which is -1, so it falls back.
        ' If either X or Y is -1, both fall back together.
        If CDbl(Format(m.StepRatioX, "0.00")) = -1 Or CDbl(Format(m.StepRatioY, "0.00")) = -1 Then
            updStepRatioX.Text = Format(StepRatioX, "0.00")
            updStepRatioY.Text = Format(StepRatioY, "0.00")
        Else
            updStepRatioX.Text = Format(m.StepRatioX, "0.00")
            updStepRatioY.Text = Format(m.StepRatioY, "0.00")
        End If
        If CDbl(Format(m.StepRatioC, "0.00")) = -1 Then
            updStepRatioC.Text = Format(StepRatioC, "0.00")
        Else
            updStepRatioC.Text = Format(m.StepRatioC, "0.00")
        End If
        If CDbl(Format(m.StepRatioU, "0.00")) = -1 Then
            updStepRatioU.Text = Format(StepRatioU, "0.00")
        Else
            updStepRatioU.Text = Format(m.StepRatioU, "0.00")
        End If
        If CDbl(Format(m.StepRatioV, "0.00")) = -1 Then
            updStepRatioV.Text = Format(StepRatioV, "0.00")
        Else
            updStepRatioV.Text = Format(m.StepRatioV, "0.00")
        End If

        ' The park position picks a radio button by name, e.g. ParkPosition 2 selects "ParkPositionRadio2". A
        ' control with that name must exist in the window, or IsChecked is set on Nothing.
        CType(FindName("ParkPositionRadio" & CInt(m.ParkPosition)), RadioButton).IsChecked = True

        ' The probe offset is the only field shown with three decimals.
        updOffsetTast.Text = Format(m.OffsetTastatore, "0.000")
    End Sub
#End Region

End Class
