' Manages a pool of cutting jobs kept in PoolTable and saved as Pool.xml in the POOL folder under
' PathSettings. Each row is one layer of a job and points to a .VDS file written by Salva. Jobs
' come in three ways: a semicolon CSV read by ImportCSV, a V2P list of XML job files read by
' XMLImport, or scanned QR text that txtQR_TextChanged turns into a temporary CSV for ImportCSV.
' The grid dgv shows PoolTable through bs, and each rebind restores its filter and sort. Calculate
' and Preview load the selected rows into WPool and run GeneraPiazzamento, and a confirmed preview
' records the quantities done, saves and closes.
Imports _0_WPFLibrary
Imports VStudioClass
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media

Public Class frmPool

    ''' <summary>
    ''' Column order is fixed when the window is initialized, and SetGrid and the cell handlers rely
    ''' on it by index: 0 Selected, 1 Job, 2 Layer, 3 VDSName, 4 Width, 5 Height, 6 UM, 7 MatCode, 8
    ''' Qty, 9 Done, 10 Balance, 11 FaceDown, 12 Deleted. Index 13 is the button column that SetGrid
    ''' appends.
    ''' </summary>
    Public PoolTable As New DataTable
    ''' <summary>
    ''' Set to True only after the preview window confirms a cut, right before this window closes.
    ''' </summary>
    Public CutPool As Boolean = False

    ''' <summary>
    ''' Sits between PoolTable and dgv, so every filter and sort here is applied to the DataTable's
    ''' view and not to the table itself.
    ''' </summary>
    Dim bs As New System.Windows.Forms.BindingSource
    ''' <summary>
    ''' Stays True until the Loaded handler finishes. cboFilter_SelectionChanged and
    ''' dgv_SelectionChanged exit while it is set, so control setup during initialization does not
    ''' rebind the grid.
    ''' </summary>
    Private atLoad As Boolean = True
    ''' <summary>
    ''' Filled from the preview window's stations when a preview is confirmed for cutting.
    ''' </summary>
    Public StationsPool As String

    ''' <summary>
    ''' OldValue8 and OldValue9 hold the Qty (column 8) and Done (column 9) values captured when a
    ''' cell edit begins, so a failed edit can put them back.
    ''' </summary>
    Dim OldValue8 As Integer
    Dim OldValue9 As Integer

    ''' <summary>
    ''' Commits any cell still in edit, then saves the whole pool, so closing by any route persists
    ''' the grid's state.
    ''' </summary>
    Private Sub frmPool_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        dgv.EndEdit()
        dgv.Refresh()

        ' The folder is created first because WriteXml cannot create missing directories.
        If IO.Directory.Exists(PathSettings & "\Pool") = False Then IO.Directory.CreateDirectory(PathSettings & "\Pool")
        PoolTable.WriteXml(PathSettings & "\POOL\Pool.xml")
    End Sub

    ''' <summary>
    ''' Prepares the grid, defines the PoolTable schema and loads any saved pool, then fills the
    ''' board size, spacing and option controls from the settings, the machine model or the last
    ''' values in WPool.
    ''' </summary>
    Private Sub frmCutInterface_SourceInitialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SourceInitialized
        Try

            ' DoubleBuffered is a protected member of the WinForms grid, so reflection with
            ' NonPublic binding is the only way to switch it on from here.
            dgv.GetType.InvokeMember("DoubleBuffered", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.SetProperty, Nothing, dgv, New Object() {True})

            Lingua.ImpostaLingua(Me, Me.Title)

            ' These four combo items are the filter choices that cboFilter_SelectionChanged reads
            ' by index (0 to do, 1 done, 2 deleted, 3 all).
            cboIoemCurrent.Content = SharedLingua.MLingua(66, "DaFare")
            cboIoemDone.Content = SharedLingua.MLingua(67, "Fatti")
            cboItemDeleted.Content = SharedLingua.MLingua(68, "Eliminati")
            cboItemAll.Content = SharedLingua.MLingua(69, "Tutti")

            ' The table name and typed columns are set before ReadXml, so the saved elements map
            ' onto columns with the right types. Without the types, the Balance>0 filter would
            ' compare text.
            PoolTable.TableName = "PoolTable"
            PoolTable.Columns.Add("Selected", GetType(Boolean))
            PoolTable.Columns.Add("Job", GetType(String))
            PoolTable.Columns.Add("Layer", GetType(Integer))
            PoolTable.Columns.Add("VDSName", GetType(String))
            PoolTable.Columns.Add("Width", GetType(Double))
            PoolTable.Columns.Add("Height", GetType(Double))
            PoolTable.Columns.Add("UM", GetType(String))
            PoolTable.Columns.Add("MatCode", GetType(String))
            PoolTable.Columns.Add("Qty", GetType(Integer))
            PoolTable.Columns.Add("Done", GetType(Integer))
            PoolTable.Columns.Add("Balance", GetType(Integer))
            PoolTable.Columns.Add("FaceDown", GetType(Boolean))
            PoolTable.Columns.Add("Deleted", GetType(Boolean))

            ' With no saved pool the grid stays unbound and has no columns. The import handlers
            ' detect this and call SetGrid themselves after the first import.
            If IO.File.Exists(PathSettings & "\POOL\Pool.xml") Then
                PoolTable.ReadXml(PathSettings & "\POOL\Pool.xml")
                bs.DataSource = PoolTable
                dgv.DataSource = bs
                ' The default view hides rows that are finished (Balance 0 or less) or
                ' soft-deleted.
                bs.Filter = "Balance>0 AND Deleted=FALSE"
                bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"

                SetGrid()
            End If

            ' The machine model is read here only to supply its size when the saved multiple size
            ' is zero.
            Dim MyMac As MachineModel = New MachineModel(True)


            updW.Text = VSettings.MultipleW
            updH.Text = VSettings.MultipleH
            updSpacing.Text = VSettings.MultipleSpace

            ' If either dimension is zero, both are replaced by the machine size converted from
            ' mm. CInt throws on non-numeric text, which lands in the Catch below and skips the
            ' rest of the setup.
            If (CInt(updW.Text) = 0 Or CInt(updH.Text) = 0) Then
                updW.Text = Utility.ConvertUM("mm", MyMac.Dimensione.Width)
                updH.Text = Utility.ConvertUM("mm", MyMac.Dimensione.Height)

            End If

            ' A nonzero width in WPool means a calculation already ran in this session, so its
            ' width, height, spacing and options take priority over the stored settings.
            If WPool.Widht <> 0 Then
                updW.Text = WPool.Widht
                updH.Text = WPool.Height
                updSpacing.Text = WPool.Spacing
                chkFD.IsChecked = WPool.FaceDown
                chkMatStylus.IsChecked = WPool.matStylus
                ' The material stylus option is only available when face-down cutting is checked,
                ' matching the chkFD handlers.
                If chkFD.IsChecked <> True Then
                    chkMatStylus.IsEnabled = False
                End If

                rdbNested.IsChecked = WPool.PriorityToNest
                rdbExternal.IsChecked = Not WPool.PriorityToNest

            Else
                rdbNested.IsChecked = True
                rdbExternal.IsChecked = False

            End If

            ' Shows the border values held in WPool, prefixed by "- ".
            lblBXVal.Content = "- " & WPool.BorderX
            lblBYVal.Content = "- " & WPool.BorderY
            DoEvents(Dispatcher)

            grdListJob.InvalidateVisual()

            DoEvents(Me.Dispatcher)

        Catch ex As Exception
            ' Any failure during setup is only shown as a message. The window stays open, but
            ' whatever follows the failing step is left unset.
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub frmCutInterface_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' In QR reading mode the hidden text box takes keyboard focus so scanner input flows
        ' straight into txtQR_TextChanged.
        If VSettings.ImportDaBarQRCodeParlante Then
            cmdReader.Visibility = Windows.Visibility.Visible
            txtQR.Focus()
            Keyboard.Focus(txtQR)
            DoEvents(Me.Dispatcher)
        Else
            txtQR.Visibility = Windows.Visibility.Hidden
            cmdReader.Visibility = Windows.Visibility.Hidden
        End If


        DoEvents(Me.Dispatcher)

        grdListJob.InvalidateVisual()

        DoEvents(Me.Dispatcher)

        ' From here on, filter and selection events are handled normally.
        atLoad = False

    End Sub

    Private Sub SetGrid()


        ' The cast assumes the WPF background is a SolidColorBrush. Its ARGB is copied into a
        ' System.Drawing color for the WinForms grid.
        Dim mCol As System.Windows.Media.Color = CType(grdListJob.Background, SolidColorBrush).Color

        dgv.BackgroundColor = System.Drawing.Color.FromArgb(mCol.A, mCol.R, mCol.G, mCol.B)
        dgv.GridColor = System.Drawing.Color.DimGray

        dgv.ColumnHeadersVisible = True
        dgv.RowHeadersVisible = False

        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToOrderColumns = False
        dgv.AllowUserToResizeRows = False

        dgv.ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.DimGray
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.White
        dgv.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None

        dgv.DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(255, 56, 54, 54)
        dgv.DefaultCellStyle.ForeColor = System.Drawing.Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New System.Drawing.Font("Segoe UI", 9, System.Drawing.FontStyle.Regular)
        dgv.DefaultCellStyle.Font = New System.Drawing.Font("Segoe UI", 9)

        ' The selection background matches the normal cell background, so a selected row is marked
        ' only by the theme-coloured text from ColoreTema.
        dgv.DefaultCellStyle.SelectionForeColor = ColoreTema()
        dgv.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(255, 56, 54, 54)

        dgv.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect

        'DataGridViewButtonColumn -------------------------------------------------

        Dim ButtonColColor As New System.Windows.Forms.DataGridViewButtonColumn
        ' The button shows the fixed text "..." in every row, and clicks on it are handled in
        ' dgv_CellClick by column index 13.
        ButtonColColor.UseColumnTextForButtonValue = True
        ButtonColColor.Text = "..."
        ButtonColColor.Name = ""
        ButtonColColor.ToolTipText = SharedLingua.MLingua(57, "Select mat code")


        dgv.Columns.Add(ButtonColColor)
        ' The button column is index 13 in the Columns collection but is displayed in position 8,
        ' directly after MatCode.
        dgv.Columns(dgv.Columns.Count - 1).DisplayIndex = 8

        ' Only Selected (0), Qty (8) and Done (9) stay editable. Balance (10) is kept by
        ' dgv_CellEndEdit, and the material code changes only through the button.
        dgv.Columns(1).ReadOnly = True
        dgv.Columns(2).ReadOnly = True
        dgv.Columns(3).ReadOnly = True
        dgv.Columns(4).ReadOnly = True
        dgv.Columns(5).ReadOnly = True
        dgv.Columns(6).ReadOnly = True
        dgv.Columns(7).ReadOnly = True

        dgv.Columns(10).ReadOnly = True
        dgv.Columns(11).ReadOnly = True
        dgv.Columns(12).ReadOnly = True

        ' FaceDown and Deleted are kept in the data for filtering and checks but are not shown.
        dgv.Columns(11).Visible = False
        dgv.Columns(12).Visible = False


        ' Auto sizing is off so the fixed pixel widths below are kept. Indices 0 to 12 follow the
        ' PoolTable column order.
        dgv.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.None

        dgv.Columns(0).Width = 65
        dgv.Columns(1).Width = 270
        dgv.Columns(2).Width = 55
        dgv.Columns(3).Width = 240
        dgv.Columns(4).Width = 55
        dgv.Columns(5).Width = 55
        dgv.Columns(6).Width = 45
        dgv.Columns(7).Width = 112
        dgv.Columns(8).Width = 45
        dgv.Columns(9).Width = 45
        dgv.Columns(10).Width = 50
        dgv.Columns(11).Width = 80
        dgv.Columns(12).Width = 65

        dgv.Columns(13).Width = 25
        dgv.Height = 482

    End Sub

    ''' <summary>
    ''' Captures Qty and Done before any edit. The empty Catch ignores values that cannot convert to
    ''' Integer, such as DBNull, and leaves the previous snapshot in place.
    ''' </summary>
    Private Sub dgv_CellBeginEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles dgv.CellBeginEdit

        Try

            OldValue8 = dgv.Rows(e.RowIndex).Cells(8).Value
            OldValue9 = dgv.Rows(e.RowIndex).Cells(9).Value

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Raised when the grid cannot commit a typed value, for example letters in the Integer Qty
    ''' column. Qty and Done go back to the values captured at edit start.
    ''' </summary>
    Private Sub dgv_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgv.DataError
        dgv.Rows(e.RowIndex).Cells(8).Value = OldValue8
        dgv.Rows(e.RowIndex).Cells(9).Value = OldValue9
    End Sub

    ''' <summary>
    ''' Recomputes Balance as Qty minus Done after any edit, and Done is never allowed above Qty.
    ''' </summary>
    Private Sub dgv_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv.CellEndEdit


        Try
            ' Example: Qty 10 and Done 12 gives -2, so Done is clamped to 10 and Balance set to 0.
            If (CType(dgv.Rows(e.RowIndex).Cells(8).Value, Integer) - CType(dgv.Rows(e.RowIndex).Cells(9).Value, Integer)) < 0 Then
                dgv.Rows(e.RowIndex).Cells(10).Value = 0
                dgv.Rows(e.RowIndex).Cells(9).Value = CType(dgv.Rows(e.RowIndex).Cells(8).Value, Integer)
            Else


                ' Example: Qty 10 and Done 10 gives 0, so the row is unticked, because a finished
                ' item should not stay selected for optimization. With Done 3 the result is 3 less
                ' than Qty, so Balance becomes 7 and Selected is left alone.
                If (CType(dgv.Rows(e.RowIndex).Cells(8).Value, Integer) - CType(dgv.Rows(e.RowIndex).Cells(9).Value, Integer)) <= 0 Then
                    dgv.Rows(e.RowIndex).Cells(0).Value = False
                End If

                dgv.Rows(e.RowIndex).Cells(10).Value = CType(dgv.Rows(e.RowIndex).Cells(8).Value, Integer) - CType(dgv.Rows(e.RowIndex).Cells(9).Value, Integer)

            End If
        Catch ex As Exception
            ' A failed conversion restores both editable counters to their values at edit start.
            dgv.Rows(e.RowIndex).Cells(8).Value = OldValue8
            dgv.Rows(e.RowIndex).Cells(9).Value = OldValue9
        End Try

    End Sub

    ''' <summary>
    ''' Handles clicks on the "..." button column (index 13). A RowIndex of -1 means the header was
    ''' clicked and is ignored.
    ''' </summary>
    Private Sub dgv_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv.CellClick

        If e.ColumnIndex = 13 And e.RowIndex >= 0 Then
            Dim mfrmMatSel As MaterialSelectionWindow = New MaterialSelectionWindow


            mfrmMatSel.ShowDialog()

            ' Closing the dialog without a choice leaves MatSel as Nothing, which clears the row's
            ' material code.
            If Not mfrmMatSel.MatSel Is Nothing Then
                dgv.Rows(e.RowIndex).Cells(7).Value = mfrmMatSel.MatSel.MatCode
            Else
                dgv.Rows(e.RowIndex).Cells(7).Value = ""

            End If

            ' Commits the new MatCode into PoolTable and redraws the row.
            dgv.EndEdit()
            dgv.Refresh()

        End If
    End Sub

    ''' <summary>
    ''' Saves the pool, then re-sorts the current view.
    ''' </summary>
    Private Sub cmdSort_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSort.Click
        dgv.EndEdit()
        dgv.Refresh()
        PoolTable.WriteXml(PathSettings & "\POOL\Pool.xml")

        ' Clearing Sort first makes the next assignment a real change, so rows edited since the
        ' last sort are re-ordered.
        bs.Sort = ""
        bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"


    End Sub

    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdImport.Click

        Dim OfDialg As New System.Windows.Forms.OpenFileDialog
        OfDialg.Filter = "CSV files|*.CSV"
        OfDialg.InitialDirectory = "c:\"
        OfDialg.ShowDialog()

        ' A cancelled dialog leaves FileName empty, so nothing is imported.
        If OfDialg.FileName <> "" Then
            ImportCSV(OfDialg.FileName)

        End If


    End Sub

    ''' <summary>
    ''' Returns True when any aperture of the pass uses a tool with TopSideCut off and ReverseCut
    ''' on. A pass with no elements or apertures returns False. The result fills the FaceDown column
    ''' of new pool rows.
    ''' </summary>
    Private Function LayerFaceDown(ByVal pass As Passepartout) As Boolean

        Dim Tutensili As New List(Of Tools)

        For Each PellElem As PassElement In pass.PassElements
            For Each mApe As Apertura In PellElem.Apertures
                Tutensili.Add(GetToolByCode(mApe.UtensileCode))
            Next
        Next

        For Each UtensileLoc As Tools In Tutensili
            If Not UtensileLoc.TopSideCut And UtensileLoc.ReverseCut Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Turns a semicolon CSV into pool layers. All lines are parsed and checked first, any conflict
    ''' with existing job names is settled with the user, then for each job and each layer 1 to 9 a
    ''' .VDS file is saved with Salva and a PoolTable row is added.
    ''' </summary>
    Private Sub ImportCSV(ByVal filename As String)

        If Not IO.Directory.Exists(PathSettings & "\Pool") Then IO.Directory.CreateDirectory(PathSettings & "\Pool")

        ' Records whether the grid was never bound, so SetGrid runs only once at the end and no
        ' second button column is added.
        Dim NoEsistingColumn As Boolean = False
        If dgv.Columns.Count = 0 Then NoEsistingColumn = True

        ' This in-memory table holds the parsed lines only, and its column names are independent
        ' of PoolTable.
        Dim VirtualTable As New DataTable
        'Define da table
        VirtualTable.TableName = "PoolTable"
        VirtualTable.Columns.Add("Job", GetType(String))
        VirtualTable.Columns.Add("Material", GetType(String))
        VirtualTable.Columns.Add("Layer", GetType(Integer))
        VirtualTable.Columns.Add("Width", GetType(Double))
        VirtualTable.Columns.Add("Height", GetType(Double))
        VirtualTable.Columns.Add("Top", GetType(Double))
        VirtualTable.Columns.Add("Left", GetType(Double))
        VirtualTable.Columns.Add("Right", GetType(Double))
        VirtualTable.Columns.Add("Bottom", GetType(Double))
        VirtualTable.Columns.Add("Template", GetType(String))
        VirtualTable.Columns.Add("Tool", GetType(String))
        VirtualTable.Columns.Add("CutType", GetType(String))
        VirtualTable.Columns.Add("UM", GetType(String))
        VirtualTable.Columns.Add("Qty", GetType(Integer))

        'Load da csv

        Dim righe() As String = IO.File.ReadAllLines(filename)
        ' Each line needs at least 14 semicolon fields and there is no header line: Job, Material,
        ' Layer, Width, Height, Bottom, Left, Top, Right, Template, Tool, CutType, UM, Qty.
        For r As Integer = 0 To righe.Length - 1
            Dim Colonne() As String = Split(righe(r), ";")
            Dim NewRow As DataRow = VirtualTable.NewRow
            With NewRow
                .Item("Job") = Colonne(0)
                .Item("Material") = Colonne(1)
                .Item("Layer") = Colonne(2)
                ' Val reads the leading number with a dot as the decimal separator and returns 0
                ' for text that does not start with a number. This matches the Str output that
                ' txtQR_TextChanged writes.
                .Item("Width") = Val(Colonne(3))
                .Item("Height") = Val(Colonne(4))
                ' The file stores the margins in the order Bottom, Left, Top, Right, which differs
                ' from the column order of VirtualTable.
                .Item("Bottom") = Val(Colonne(5))
                .Item("Left") = Val(Colonne(6))
                .Item("Top") = Val(Colonne(7))
                .Item("Right") = Val(Colonne(8))
                .Item("Template") = Colonne(9)
                .Item("Tool") = Colonne(10)
                .Item("CutType") = Colonne(11)
                ' GetUM normalizes the unit text. An unknown unit yields Nothing.
                .Item("UM") = GetUM(Colonne(12).ToString)
                .Item("Qty") = Colonne(13)

            End With
            'Test se le linee sono giuste
            If VStudioClass.Utility.LayerValido(NewRow.Item("Layer")) = False Then
                ' The first invalid line stops the whole import. PoolTable and the POOL folder are
                ' not touched yet, because rows are only added after every line has passed.
                MsgBox(SharedLingua.MLingua(52, "Layer non valido"))
                Exit Sub
            End If
            If VStudioClass.Utility.LavorazioneValida(NewRow.Item("CutType")) = False Then
                MsgBox(SharedLingua.MLingua(53, "Tipo lavorazione non valido"))
                Exit Sub
            End If
            Dim ElencoTools As New List(Of Tools)
            ' The tool list is read again from tools.xml for every line and used for the tool
            ' checks below.
            ElencoTools = Tools.LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)

            If VStudioClass.Utility.ToolValido(NewRow.Item("Tool"), ElencoTools) = False Then
                MsgBox(SharedLingua.MLingua(54, "Untesile non valido"))
                Exit Sub
            End If
            If VStudioClass.Utility.ToolELavCongrui(NewRow.Item("Tool"), NewRow.Item("CutType"), ElencoTools) = False Then
                MsgBox(SharedLingua.MLingua(55, "Tool e lavorazione non congrui"))
                Exit Sub
            End If
            ' The line is kept only once all four checks pass.
            VirtualTable.Rows.Add(NewRow)

        Next

        'Lista degli passepartout        

        Dim JobList As New List(Of String)

        ' Existing jobs are either replaced (names to delete) or left untouched (names to skip).
        ' New names go to neither list.
        Dim JobNamesToDelete As New List(Of String)
        Dim JobNamesToSkip As New List(Of String)

        Dim AllJobNames As New List(Of String)

        ' Builds the distinct job names, so each one is asked about at most once even when it
        ' spans several lines.
        For Each row As DataRow In VirtualTable.Rows
            If Not AllJobNames.Contains(row.Item("Job")) Then AllJobNames.Add(row.Item("Job"))
        Next

        ' JobNameValido returns False when PoolTable already has the name, ignoring case,
        ' including done and soft-deleted rows.
        For Each JobName As String In AllJobNames
            If Not JobNameValido(JobName) Then
                If MsgBox("Job " & JobName & " " & SharedLingua.MLingua(58, "esiste già, si vuole sovracriverlo ?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    JobNamesToDelete.Add(JobName)
                Else
                    JobNamesToSkip.Add(JobName)
                End If
            End If
        Next

        ' Replaced jobs lose their pool rows and .VDS files before the new layers are written, so
        ' the new files with the same names do not collide.
        For Each JobLocalName As String In JobNamesToDelete
            RimuoviJobName(JobLocalName)
        Next

        ' The outer loop visits every line, but JobList below lets only the first line of each job
        ' build its layers.
        For Each RowPart As DataRow In VirtualTable.Rows

            If Not JobNamesToSkip.Contains(RowPart.Item("job")) Then

                Dim dv As New DataView(VirtualTable)
                ' Single quotes are doubled so a job name containing an apostrophe stays a valid
                ' filter literal. Sorting by Layer keeps each job's lines in layer order.
                dv.RowFilter = "Job ='" & RowPart.Item("job").ToString.Replace("'", "''") & "'"
                dv.Sort = "Layer ASC"

                Dim tableImport As New DataTable
                tableImport = dv.ToTable

                ' JobList records jobs already built in this import.
                If Not JobList.Contains(RowPart.Item("job")) Then

                    ' One Passepartout is reused for all layers of the job. Its elements are
                    ' cleared after each saved layer, and its size starts at 0 by 0.
                    Dim MyPass As New Passepartout(0, 0)
                    MyPass.PassElements.Clear()

                    ' Layers are limited to 1 through 9. A line with another layer value was
                    ' rejected by LayerValido or is never matched here.
                    For i As Integer = 1 To 9  'Trattamento passepartout

                        Dim ElementoTrovato As Boolean = False

                        For Each RigaImport As DataRow In tableImport.Rows       'Trattamento elemento layer1

                            If RigaImport.Item("Layer") = i Then

                                ' The outer size is the opening plus both margins. Example: Width
                                ' 300, Left 50 and Right 50 give 400, and the pass grows to the
                                ' largest size of any line on this layer.
                                Dim widthL As Double = CDbl(RigaImport.Item("Width")) + CDbl(RigaImport.Item("Left")) + CDbl(RigaImport.Item("Right"))
                                Dim HeightL As Double = CDbl(RigaImport.Item("Height")) + CDbl(RigaImport.Item("Top")) + CDbl(RigaImport.Item("Bottom"))

                                If MyPass.Width < widthL Then MyPass.Width = widthL
                                If MyPass.Height < HeightL Then MyPass.Height = HeightL

                                ' An EMPTY template sets the pass to the bare Width and Height of
                                ' the line, replacing any size from the margins.
                                If RigaImport.Item("Template").ToString.ToUpper = "EMPTY" Then
                                    widthL = RigaImport.Item("Width")
                                    HeightL = RigaImport.Item("Height")
                                    MyPass.Width = widthL
                                    MyPass.Height = HeightL
                                End If

                                MyPass.UM = RigaImport.Item("UM")

                                ' Starts as an element built with Nothing. A template code not
                                ' listed below keeps this element, and it is added only if it has
                                ' apertures.
                                Dim MyElem As New PassElement(Nothing)


                                ' Each listed template code builds the library shape of the same
                                ' name, with the opening size, 1, an empty list, and the Left and
                                ' Bottom margins as position. It is wrapped in a PassElement
                                ' holding one layer, one cut type (CutType converted with CInt)
                                ' and one tool code.
                                Select Case RigaImport.Item("Template").ToString.ToUpper
                                    Case "S001"
                                        Dim MyS000 As _0_WPFLibrary.S001

                                        MyS000 = New _0_WPFLibrary.S001(RigaImport.Item("Width"), RigaImport.Item("Height"), 1, New List(Of Double), RigaImport.Item("Left"), RigaImport.Item("Bottom"))

                                        Dim LeadLocal As New List(Of EnumClass.TypeOfCut)
                                        Dim LayerLocal As New List(Of Short)
                                        Dim TermLocal As New List(Of String)
                                        LeadLocal.Add(CInt(RigaImport.Item("CutType")))
                                        LayerLocal.Add(RigaImport.Item("Layer"))
                                        TermLocal.Add(RigaImport.Item("Tool"))
                                        MyElem = New PassElement(MyS000, LayerLocal, LeadLocal, TermLocal, False, Nothing)

                                    Case "S002"
                                        Dim MyS001 As _0_WPFLibrary.S002

                                        MyS001 = New _0_WPFLibrary.S002(RigaImport.Item("Width"), RigaImport.Item("Height"), 1, New List(Of Double), RigaImport.Item("Left"), RigaImport.Item("Bottom"))

                                        Dim LeadLocal As New List(Of EnumClass.TypeOfCut)
                                        Dim LayerLocal As New List(Of Short)
                                        Dim TermLocal As New List(Of String)
                                        LeadLocal.Add(CInt(RigaImport.Item("CutType")))
                                        LayerLocal.Add(RigaImport.Item("Layer"))
                                        TermLocal.Add(RigaImport.Item("Tool"))
                                        MyElem = New PassElement(MyS001, LayerLocal, LeadLocal, TermLocal, False, Nothing)


                                    Case "S003"
                                        Dim MyS001 As _0_WPFLibrary.S003

                                        MyS001 = New _0_WPFLibrary.S003(RigaImport.Item("Width"), RigaImport.Item("Height"), 1, New List(Of Double), RigaImport.Item("Left"), RigaImport.Item("Bottom"))

                                        Dim LeadLocal As New List(Of EnumClass.TypeOfCut)
                                        Dim LayerLocal As New List(Of Short)
                                        Dim TermLocal As New List(Of String)
                                        LeadLocal.Add(CInt(RigaImport.Item("CutType")))
                                        LayerLocal.Add(RigaImport.Item("Layer"))
                                        TermLocal.Add(RigaImport.Item("Tool"))
                                        MyElem = New PassElement(MyS001, LayerLocal, LeadLocal, TermLocal, False, Nothing)
                                    Case "S004"
                                        Dim MyS001 As _0_WPFLibrary.S004

                                        MyS001 = New _0_WPFLibrary.S004(RigaImport.Item("Width"), RigaImport.Item("Height"), 1, New List(Of Double), RigaImport.Item("Left"), RigaImport.Item("Bottom"))

                                        Dim LeadLocal As New List(Of EnumClass.TypeOfCut)
                                        Dim LayerLocal As New List(Of Short)
                                        Dim TermLocal As New List(Of String)
                                        LeadLocal.Add(CInt(RigaImport.Item("CutType")))
                                        LayerLocal.Add(RigaImport.Item("Layer"))
                                        TermLocal.Add(RigaImport.Item("Tool"))
                                        MyElem = New PassElement(MyS001, LayerLocal, LeadLocal, TermLocal, False, Nothing)


                                    Case "S005"
                                        Dim MyS005 As _0_WPFLibrary.S005

                                        MyS005 = New _0_WPFLibrary.S005(RigaImport.Item("Width"), RigaImport.Item("Height"), 1, New List(Of Double), RigaImport.Item("Left"), RigaImport.Item("Bottom"))

                                        Dim LeadLocal As New List(Of EnumClass.TypeOfCut)
                                        Dim LayerLocal As New List(Of Short)
                                        Dim TermLocal As New List(Of String)
                                        LeadLocal.Add(CInt(RigaImport.Item("CutType")))
                                        LayerLocal.Add(RigaImport.Item("Layer"))
                                        TermLocal.Add(RigaImport.Item("Tool"))
                                        MyElem = New PassElement(MyS005, LayerLocal, LeadLocal, TermLocal, False, Nothing)

                                    Case "S006"
                                        Dim MyS006 As _0_WPFLibrary.S006

                                        MyS006 = New _0_WPFLibrary.S006(RigaImport.Item("Width"), RigaImport.Item("Height"), 1, New List(Of Double), RigaImport.Item("Left"), RigaImport.Item("Bottom"))

                                        Dim LeadLocal As New List(Of EnumClass.TypeOfCut)
                                        Dim LayerLocal As New List(Of Short)
                                        Dim TermLocal As New List(Of String)
                                        LeadLocal.Add(CInt(RigaImport.Item("CutType")))
                                        LayerLocal.Add(RigaImport.Item("Layer"))
                                        TermLocal.Add(RigaImport.Item("Tool"))
                                        MyElem = New PassElement(MyS006, LayerLocal, LeadLocal, TermLocal, False, Nothing)

                                    Case "S007"
                                        Dim MyS007 As _0_WPFLibrary.S007

                                        MyS007 = New _0_WPFLibrary.S007(RigaImport.Item("Width"), RigaImport.Item("Height"), 1, New List(Of Double), RigaImport.Item("Left"), RigaImport.Item("Bottom"))

                                        Dim LeadLocal As New List(Of EnumClass.TypeOfCut)
                                        Dim LayerLocal As New List(Of Short)
                                        Dim TermLocal As New List(Of String)
                                        LeadLocal.Add(CInt(RigaImport.Item("CutType")))
                                        LayerLocal.Add(RigaImport.Item("Layer"))
                                        TermLocal.Add(RigaImport.Item("Tool"))
                                        MyElem = New PassElement(MyS007, LayerLocal, LeadLocal, TermLocal, False, Nothing)

                                    Case "S008"
                                        Dim MyS001 As _0_WPFLibrary.S008

                                        MyS001 = New _0_WPFLibrary.S008(RigaImport.Item("Width"), RigaImport.Item("Height"), 1, New List(Of Double), RigaImport.Item("Left"), RigaImport.Item("Bottom"))

                                        Dim LeadLocal As New List(Of EnumClass.TypeOfCut)
                                        Dim LayerLocal As New List(Of Short)
                                        Dim TermLocal As New List(Of String)
                                        LeadLocal.Add(CInt(RigaImport.Item("CutType")))
                                        LayerLocal.Add(RigaImport.Item("Layer"))
                                        TermLocal.Add(RigaImport.Item("Tool"))
                                        MyElem = New PassElement(MyS001, LayerLocal, LeadLocal, TermLocal, False, Nothing)
                                    Case "S009"
                                        Dim MyS001 As _0_WPFLibrary.S009

                                        MyS001 = New _0_WPFLibrary.S009(RigaImport.Item("Width"), RigaImport.Item("Height"), 1, New List(Of Double), RigaImport.Item("Left"), RigaImport.Item("Bottom"))

                                        Dim LeadLocal As New List(Of EnumClass.TypeOfCut)
                                        Dim LayerLocal As New List(Of Short)
                                        Dim TermLocal As New List(Of String)
                                        LeadLocal.Add(CInt(RigaImport.Item("CutType")))
                                        LayerLocal.Add(RigaImport.Item("Layer"))
                                        TermLocal.Add(RigaImport.Item("Tool"))
                                        MyElem = New PassElement(MyS001, LayerLocal, LeadLocal, TermLocal, False, Nothing)
                                    Case "S010"
                                        Dim MyS001 As _0_WPFLibrary.S010

                                        MyS001 = New _0_WPFLibrary.S010(RigaImport.Item("Width"), RigaImport.Item("Height"), 1, New List(Of Double), RigaImport.Item("Left"), RigaImport.Item("Bottom"))

                                        Dim LeadLocal As New List(Of EnumClass.TypeOfCut)
                                        Dim LayerLocal As New List(Of Short)
                                        Dim TermLocal As New List(Of String)
                                        LeadLocal.Add(CInt(RigaImport.Item("CutType")))
                                        LayerLocal.Add(RigaImport.Item("Layer"))
                                        TermLocal.Add(RigaImport.Item("Tool"))
                                        MyElem = New PassElement(MyS001, LayerLocal, LeadLocal, TermLocal, False, Nothing)

                                End Select


                                ElementoTrovato = True

                                ' Elements without apertures are dropped, but ElementoTrovato was
                                ' already set, so the layer still gets a pool row and a file.
                                If MyElem.Apertures.Count <> 0 Then MyPass.PassElements.Add(MyElem)

                            End If

                        Next

                        ' A pool row and a .VDS file are produced only for layer numbers that had
                        ' at least one line.
                        If ElementoTrovato = True Then

                            Dim NewRowPool As DataRow = PoolTable.NewRow

                            NewRowPool.Item("Selected") = False
                            NewRowPool.Item("Job") = RowPart.Item("Job")
                            NewRowPool.Item("Layer") = i
                            ' The file name is the sanitized job name, a hyphen and the layer
                            ' number. Example: job "A/1" layer 2 becomes FileNameValido("A/1") &
                            ' "-2.VDS". cmdCalculate_Click and RimuoviJobName find the file by
                            ' this stored name.
                            NewRowPool.Item("VDSName") = VStudioClass.Utility.FileNameValido(RowPart.Item("Job")) & "-" & i & ".VDS"

                            NewRowPool.Item("Width") = MyPass.Width
                            NewRowPool.Item("Height") = MyPass.Height

                            ' UM, MatCode and Qty come from RowPart, the first line of the job,
                            ' not from the line of this layer. Balance starts equal to Qty and
                            ' Done at 0.
                            NewRowPool.Item("UM") = RowPart.Item("UM")

                            NewRowPool.Item("MatCode") = RowPart.Item("Material")
                            NewRowPool.Item("Qty") = RowPart.Item("Qty")
                            NewRowPool.Item("Done") = 0
                            NewRowPool.Item("Balance") = RowPart.Item("Qty")

                            NewRowPool.Item("FaceDown") = LayerFaceDown(MyPass)

                            NewRowPool.Item("Deleted") = False

                            PoolTable.Rows.Add(NewRowPool)
                            ' The .VDS file is written under the same name stored in VDSName, so
                            ' the two always match.
                            Salva(MyPass, PathSettings & "\POOL\" & VStudioClass.Utility.FileNameValido(RowPart.Item("job")) & "-" & i & ".VDS")

                            ' Clearing the elements readies the same Passepartout for the next
                            ' layer number.
                            MyPass.PassElements.Clear()
                            ElementoTrovato = False


                        End If

                    Next

                    JobList.Add(RowPart.Item("job"))


                End If

            End If

        Next

        ' Saving and reading back rebuilds the table from disk, so all new rows are in the
        ' Unchanged state, and rebinding restores the default filter and sort.
        PoolTable.WriteXml(PathSettings & "\POOL\Pool.xml")

        PoolTable.Clear()
        PoolTable.ReadXml(PathSettings & "\POOL\Pool.xml")
        bs.DataSource = PoolTable
        dgv.DataSource = bs
        bs.Filter = "Balance>0 AND Deleted=FALSE"
        bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
        If NoEsistingColumn Then
            SetGrid()
        End If


    End Sub

    ''' <summary>
    ''' Checking face-down makes the material stylus option available.
    ''' </summary>
    Private Sub chkFD_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkFD.Checked
        chkMatStylus.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Unchecking face-down also clears the stylus option, so WPool never gets stylus on with
    ''' face-down off.
    ''' </summary>
    Private Sub chkFD_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles chkFD.Unchecked
        chkMatStylus.IsEnabled = False
        chkMatStylus.IsChecked = False

    End Sub

    ''' <summary>
    ''' Estimates how many boards the selected rows need. It places the selected layers repeatedly
    ''' with GeneraPiazzamento until nothing is left or no progress is made. No quantities are
    ''' written back.
    ''' </summary>
    Private Sub cmdCalculate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCalculate.Click

        ' Mixed face-down or material prompts, a face-down pool with chkFD off, or a unit mismatch
        ' all stop here.
        If ControllaCongruenzaJobSelezionati() = False Then Exit Sub

        Cursor = Cursors.Wait
        DoEvents(Dispatcher)

        ' Both lists are emptied so passes from an earlier run are not counted again.
        WPool.ListaWPassBase.Clear()
        WPool.ListaWPassDef.Clear()

        WPool.Widht = CDbl(updW.Text)
        WPool.Height = CDbl(updH.Text)
        WPool.Spacing = CDbl(updSpacing.Text)
        WPool.FaceDown = chkFD.IsChecked

        WPool.matStylus = chkMatStylus.IsChecked
        WPool.PriorityToNest = rdbNested.IsChecked

        Dim mCancInIns As Boolean
        dgv.EndEdit()
        mCancInIns = True
        ' Each ticked row loads its .VDS file from the POOL folder. The pass takes the row's
        ' remaining Balance as its quantity and starts with nothing done.
        For Each LocalRow As DataRow In PoolTable.Rows
            If CBool(LocalRow.Item("Selected")) = True Then
                Dim loPass As New WPassepartout(PathSettings & "\POOL\" & LocalRow.Item("VDSName"))
                If loPass.PassElements.Count = 0 OrElse loPass.PassElements(0).Apertures.Count = 0 Then
                    ' JobPool must be built as Job & "-" & Layer. cmdPreview matches it back to
                    ' pool rows in exactly that form. A pass with no elements, or whose first element has
                    ' no openings, counts as layer 1.
                    loPass.JobPool = LocalRow.Item("Job") & "-1"
                Else
                    loPass.JobPool = LocalRow.Item("Job") & "-" & loPass.PassElements(0).Apertures(0).Layer

                End If
                ' Balance, not Qty, is used, so quantities already cut are left out of the
                ' estimate.
                loPass.QtaPool = LocalRow.Item("Balance")
                loPass.DonePool = 0
                WPool.ListaWPassBase.Add(loPass)
                mCancInIns = False
            End If

        Next
        ' mCancInIns stays True only when no row in PoolTable is ticked, hidden rows included.
        If mCancInIns Then
            MsgBox(SharedLingua.MLingua(59, "No item selected"), MsgBoxStyle.Exclamation)
            Me.Cursor = Cursors.Arrow
            Exit Sub
        End If
        If WPool.ListaWPassBase.Count = 0 Then
            MsgBox(SharedLingua.MLingua(60, "No optimization possible"), MsgBoxStyle.Exclamation)
            Me.Cursor = Cursors.Arrow
            Exit Sub
        End If

        ' Each GeneraPiazzamento call is one board. The loop relies on it lowering
        ' WPool.RimanenzaTotale and counts only the calls that placed at least one pass in
        ' ListaWPassDef.
        Dim StepQuantità As Integer = 0
        ' The sentinel differs from any real remainder, so the first pass through the loop never
        ' counts as a stall.
        Dim RimanenzaOld As Double = -1000
        While WPool.RimanenzaTotale > 0

            ' An unchanged remainder means the last board placed nothing. The count is reset to 0
            ' and the run is reported as impossible. Example: remainders 10, 6, 6 stop with 0,
            ' while 10, 6, 2, 0 report 3.
            If RimanenzaOld = WPool.RimanenzaTotale Then
                StepQuantità = 0
                Exit While
            End If
            RimanenzaOld = WPool.RimanenzaTotale
            WPool.GeneraPiazzamento()
            If WPool.ListaWPassDef.Count > 0 Then StepQuantità = StepQuantità + 1
            WPool.ListaWPassDef.Clear()
        End While

        Me.Cursor = Cursors.Arrow


        ' A count of 0 covers both a stall and a first call that placed nothing.
        If StepQuantità = 0 Then
            MsgBox(SharedLingua.MLingua(61, "cartone troppo piccolo, impossibile completare il lavoro"), MsgBoxStyle.Information)
            Exit Sub
        End If

        MsgBox(SharedLingua.MLingua(62, "Ti servono tot passe") & " " & StepQuantità, MsgBoxStyle.Information)

    End Sub

    ''' <summary>
    ''' Builds the same WPool input as cmdCalculate_Click but places only one board and shows it in
    ''' frmPoolPreview. If the user confirms the cut, the placed quantities are added to Done and
    ''' the window closes.
    ''' </summary>
    Private Sub cmdPreview_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdPreview.Click

        If ControllaCongruenzaJobSelezionati() = False Then Exit Sub

        Cursor = Cursors.Wait
        DoEvents(Dispatcher)

        WPool.ListaWPassBase.Clear()
        WPool.ListaWPassDef.Clear()

        WPool.Widht = CDbl(updW.Text)
        WPool.Height = CDbl(updH.Text)
        WPool.Spacing = CDbl(updSpacing.Text)
        WPool.FaceDown = chkFD.IsChecked
        WPool.matStylus = chkMatStylus.IsChecked
        WPool.PriorityToNest = rdbNested.IsChecked

        Dim mCancInIns As Boolean
        dgv.EndEdit()
        mCancInIns = True
        For Each LocalRow As DataRow In PoolTable.Rows
            If CBool(LocalRow.Item("Selected")) = True Then
                Dim loPass As New WPassepartout(PathSettings & "\POOL\" & LocalRow.Item("VDSName"))
                ' JobPool is built the same way as in cmdCalculate_Click, so the matching by Job
                ' and Layer further down works.
                If loPass.PassElements.Count = 0 OrElse loPass.PassElements(0).Apertures.Count = 0 Then
                    loPass.JobPool = LocalRow.Item("Job") & "-1"
                Else
                    loPass.JobPool = LocalRow.Item("Job") & "-" & loPass.PassElements(0).Apertures(0).Layer
                End If
                loPass.QtaPool = LocalRow.Item("Balance")
                loPass.DonePool = 0
                WPool.ListaWPassBase.Add(loPass)
                mCancInIns = False
            End If

        Next
        If mCancInIns Then
            MsgBox(SharedLingua.MLingua(59, "No item selected"), MsgBoxStyle.Exclamation)
            Cursor = Cursors.Arrow
            Exit Sub
        End If

        If WPool.ListaWPassBase.Count = 0 Then
            MsgBox(SharedLingua.MLingua(60, "No optimization possible"), MsgBoxStyle.Exclamation)
            Cursor = Cursors.Arrow
            Exit Sub
        End If

        ' Only one board is generated here, unlike the loop in cmdCalculate_Click.
        WPool.GeneraPiazzamento()
        Cursor = Cursors.Arrow

        DoEvents(Dispatcher)

        Dim MyPreviewPool As New frmPoolPreview
        MyPreviewPool.ShowDialog()

        ' CutPool on the preview window is set by that window when the user confirms the cut.
        If MyPreviewPool.CutPool = True Then
            StationsPool = MyPreviewPool.stations

            For Each LocalPassPool As WPassepartout In WPool.ListaWPassBase
                For Each LocalRow As DataRow In PoolTable.Rows
                    ' Rows are matched by the text Job & "-" & Layer, the same form given to
                    ' JobPool when the passes were loaded.
                    If LocalPassPool.JobPool = LocalRow.Item("Job") & "-" & LocalRow.Item("Layer") Then
                        ' Example: Qty 20, Done 5 and DonePool 8 give Done 13 and Balance 7. A
                        ' Balance of 0 or less unticks the row and moves it into the Done filter.
                        LocalRow.Item("Done") = CInt(LocalRow.Item("Done")) + LocalPassPool.DonePool
                        LocalRow.Item("Balance") = CInt(LocalRow.Item("Qty")) - CInt(LocalRow.Item("Done"))
                        If CInt(LocalRow.Item("Balance")) <= 0 Then
                            LocalRow.Item("Selected") = False
                        End If


                    End If
                Next
            Next

            ' The updated counts are saved before closing. The Closing handler saves once more.
            PoolTable.WriteXml(PathSettings & "\POOL\Pool.xml")
            CutPool = True
            WPool.SendingToCutNow = True
            ' The caller can read CutPool, StationsPool and WPool.SendingToCutNow after the window
            ' closes.
            Close()

        End If


    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes one pass to a .VDS XML file as a DataSet. It holds a Passepartout table with one row
    ''' of pass data, then for each kept element a PassElement-n- table, a Template-n- table, and
    ''' one Apertura-n-m table per aperture.
    ''' </summary>
    Private Sub Salva(ByVal MyPassLoc As Passepartout, ByVal Path As String)

        Dim TheSet As New DataSet
        Dim table As DataTable

        table = New DataTable
        table.TableName = "Passepartout"
        TheSet.Tables.Add(table)

        table.Columns.Add("width")
        table.Columns.Add("Height")
        table.Columns.Add("Notes")
        table.Columns.Add("Path")
        table.Columns.Add("UM")
        table.Columns.Add("IsBox")
        table.Columns.Add("IsFloat")
        table.Columns.Add("Floats")
        table.Columns.Add("FaceDownCut")
        table.Columns.Add("Info")

        table.Rows.Add()
        ' Str always uses a dot as decimal separator and adds a leading space for non-negative
        ' values, so the text does not depend on the regional settings.
        table.Rows(0).Item("width") = Str(MyPassLoc.Width)
        table.Rows(0).Item("height") = Str(MyPassLoc.Height)
        table.Rows(0).Item("Notes") = "-"
        table.Rows(0).Item("Path") = Path
        ' The unit is taken from the current settings, not from the pass, so ImportCSV and
        ' XMLImport files carry VSettings.UM.
        table.Rows(0).Item("UM") = VSettings.UM
        table.Rows(0).Item("IsBox") = MyPassLoc.isBox
        table.Rows(0).Item("IsFloat") = MyPassLoc.isFloat
        Dim Floatstring As String = ""
        ' Each float is written in its ToStringFormat text followed by "#", so the string ends
        ' with a "#" when there is at least one float.
        For i As Integer = 0 To MyPassLoc.Floats.Count - 1
            Floatstring = Floatstring & MyPassLoc.Floats.Item(i).ToStringFormat & "#"

        Next

        table.Rows(0).Item("Floats") = Floatstring
        table.Rows(0).Item("FaceDownCut") = MyPassLoc.FaceDownCut
        table.Rows(0).Item("Info") = MyPassLoc.Info

        ' Counts only the elements actually written, so table numbers stay contiguous even when
        ' elements are skipped.
        Dim indexPasselement As Integer = 0
        For Each ElementoLoc As PassElement In MyPassLoc.PassElements
            ' Bounds are refreshed first because the zero-size test and the saved bounds use them.
            ElementoLoc.UpdatePositionAndBounds()

            ' Elements whose bottom bounds have zero width and zero height are not saved.
            If ElementoLoc.bottomBoundsreal.Width <> 0 Or ElementoLoc.bottomBoundsreal.Height <> 0 Then
                ' Elements with templates S999 or S998 are not saved.
                If ElementoLoc.TemplateCode <> "S999" And ElementoLoc.TemplateCode <> "S998" Then
                    'TABLE
                    Dim tableEL As New DataTable
                    ' The trailing hyphen keeps the pattern "PassElement-n-" consistent with
                    ' "Apertura-n-m", where a second number follows.
                    tableEL.TableName = "PassElement-" & indexPasselement & "-"
                    TheSet.Tables.Add(tableEL)

                    tableEL.Columns.Add("PelId")
                    tableEL.Columns.Add("OriginalTopSize")
                    tableEL.Columns.Add("OriginalBottomSize")
                    tableEL.Columns.Add("OriginalPosition")
                    tableEL.Columns.Add("TemplateCode")
                    tableEL.Columns.Add("Position")
                    tableEL.Columns.Add("Acceleration")
                    tableEL.Columns.Add("Speed")
                    tableEL.Columns.Add("LiftBlade")
                    tableEL.Columns.Add("MyType")
                    tableEL.Columns.Add("TopBoundsReal")
                    tableEL.Columns.Add("BottomBoundsReal")
                    tableEL.Columns.Add("Groups")
                    tableEL.Columns.Add("VMirrored")
                    tableEL.Columns.Add("OMirrored")
                    tableEL.Columns.Add("NumeroAperture")
                    tableEL.Columns.Add("RotationAngle")
                    tableEL.Columns.Add("CutIndex")
                    tableEL.Columns.Add("OvalOvercut")
                    tableEL.Columns.Add("InfoLabel")
                    tableEL.Rows.Add()
                    tableEL.Rows(0).Item("PelID") = indexPasselement
                    'Export Geometry 
                    tableEL.Rows(0).Item("OriginalTopSize") = System.Windows.Markup.XamlWriter.Save(ElementoLoc.OriginalTopSize)
                    ' Geometry, sizes and positions are stored as XAML text produced by
                    ' XamlWriter.Save.
                    tableEL.Rows(0).Item("OriginalBottomSize") = System.Windows.Markup.XamlWriter.Save(ElementoLoc.OriginalBottomSize)
                    tableEL.Rows(0).Item("OriginalPosition") = System.Windows.Markup.XamlWriter.Save(ElementoLoc.OriginalPosition)


                    tableEL.Rows(0).Item("TemplateCode") = ElementoLoc.TemplateCode

                    tableEL.Rows(0).Item("Position") = System.Windows.Markup.XamlWriter.Save(ElementoLoc.Position)

                    tableEL.Rows(0).Item("Acceleration") = ElementoLoc.Acceleration
                    tableEL.Rows(0).Item("Speed") = ElementoLoc.Speed
                    tableEL.Rows(0).Item("LiftBlade") = ElementoLoc.LiftBlade
                    tableEL.Rows(0).Item("MyType") = ElementoLoc.MyType
                    'Export Geometry
                    tableEL.Rows(0).Item("TopBoundsReal") = System.Windows.Markup.XamlWriter.Save(ElementoLoc.TopBoundsreal)

                    tableEL.Rows(0).Item("BottomBoundsReal") = System.Windows.Markup.XamlWriter.Save(ElementoLoc.bottomBoundsreal)

                    ' Group numbers are joined into one field separated by semicolons, for example
                    ' 1;4;7.
                    tableEL.Rows(0).Item("Groups") = String.Join(";", ElementoLoc.Groups.ConvertAll(Of String)(Function(i As Integer) i.ToString).ToArray())
                    tableEL.Rows(0).Item("VMirrored") = ElementoLoc.VMirrored
                    tableEL.Rows(0).Item("OMirrored") = ElementoLoc.OMirrored
                    ' Records how many Apertura tables follow for this element.
                    tableEL.Rows(0).Item("NumeroAperture") = ElementoLoc.Apertures.Count
                    tableEL.Rows(0).Item("RotationAngle") = Str(ElementoLoc.RotationAngle)

                    tableEL.Rows(0).Item("CutIndex") = ElementoLoc.CutIndex
                    tableEL.Rows(0).Item("OvalOvercut") = ElementoLoc.OvalOvercut
                    tableEL.Rows(0).Item("InfoLabel") = ""

                    Dim table0 As New DataTable
                    table0.TableName = "Template-" & indexPasselement & "-"
                    TheSet.Tables.Add(table0)
                    ' CaricaESalva.salvaCase fills the element's template table.
                    CaricaESalva.salvaCase(table0, ElementoLoc, indexPasselement)

                    Dim indexAperture As Integer = 0

                    ' Apertures are numbered from 0 within each element, and PelID links each one
                    ' back to its element.
                    For Each ApertureLoc In ElementoLoc.Apertures
                        Dim tableAP As New DataTable
                        tableAP.TableName = "Apertura-" & indexPasselement & "-" & indexAperture

                        TheSet.Tables.Add(tableAP)
                        tableAP.Columns.Add("PelID")
                        tableAP.Columns.Add("GeoDraw")
                        tableAP.Columns.Add("GeoDrawVideo")
                        tableAP.Columns.Add("Layer")
                        tableAP.Columns.Add("CutType")
                        tableAP.Columns.Add("UtensileCode")
                        tableAP.Columns.Add("Number")

                        tableAP.Rows.Add()
                        tableAP.Rows(0).Item("PelID") = indexPasselement
                        tableAP.Rows(0).Item("GeoDraw") = XamlWriter.Save(ApertureLoc.GeoDraw)
                        tableAP.Rows(0).Item("GeoDrawVideo") = XamlWriter.Save(ApertureLoc.GeoDrawVideo)
                        tableAP.Rows(0).Item("Layer") = ApertureLoc.Layer
                        tableAP.Rows(0).Item("CutType") = CInt(ApertureLoc.CutType)
                        tableAP.Rows(0).Item("UtensileCode") = ApertureLoc.UtensileCode
                        tableAP.Rows(0).Item("Number") = ApertureLoc.Number
                        indexAperture = indexAperture + 1

                    Next
                    indexPasselement = indexPasselement + 1
                End If
            End If


        Next

        ' Written in one step, so the .VDS file is replaced only once the whole DataSet has been
        ' built.
        TheSet.WriteXml(Path)

    End Sub

    ''' <summary>
    ''' Returns True when no PoolTable row has this job name, ignoring case, so False means the name
    ''' is already in the pool, including done and deleted rows.
    ''' </summary>
    Private Function JobNameValido(ByVal Name As String) As Boolean

        For Each LocalRow As DataRow In PoolTable.Rows
            If LocalRow.Item("Job").ToString.ToUpper = Name.ToUpper Then
                Return False
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Removes every pool row of the job, ignoring case, and deletes its .VDS files. File.Delete
    ''' does nothing when the file is already missing.
    ''' </summary>
    Private Sub RimuoviJobName(ByVal Name As String)

        Dim ElencoCancellazione As New List(Of DataRow)
        ' Rows are collected first and deleted afterwards, because deleting inside this For Each
        ' would change the collection being enumerated.
        For Each LocalRow As DataRow In PoolTable.Rows
            If LocalRow.Item("Job").ToString.ToUpper = Name.ToUpper Then
                System.IO.File.Delete(PathSettings & "\pool\" & LocalRow.Item("VDSName"))
                ElencoCancellazione.Add(LocalRow)
            End If
        Next

        For Each DeleteRow As DataRow In ElencoCancellazione
            DeleteRow.Delete()
        Next

        ' AcceptChanges removes the rows marked deleted from the table, so the next WriteXml
        ' leaves them out.
        PoolTable.AcceptChanges()

    End Sub
    ''' <summary>
    ''' Maps VSettings.ColorTheme, ignoring case, to the colour used for selected grid text.
    ''' </summary>
    Private Function ColoreTema() As System.Drawing.Color

        Dim myColor As System.Windows.Media.Color

        Select Case VSettings.ColorTheme.ToUpper
            Case "RED"
                myColor = Utility.Hex2RGB("#FFFF5E00")
            Case "GREEN"
                myColor = Utility.Hex2RGB("#FFB0C81D")
            Case "BLUE"
                myColor = Utility.Hex2RGB("#FF00ADFF")
            Case "YELLOW"
                myColor = Utility.Hex2RGB("#FFE0B509")
            Case "WHITE"
                myColor = Colors.White
        End Select

        Return System.Drawing.Color.FromArgb(myColor.A, myColor.R, myColor.G, myColor.B)

    End Function


    ''' <summary>
    ''' Checks the ticked rows before an optimization. A material or face-down mismatch can be
    ''' accepted by the user, while a face-down pool with chkFD unchecked or a unit other than
    ''' VSettings.UM stops the run.
    ''' </summary>
    Private Function ControllaCongruenzaJobSelezionati() As Boolean

        dgv.EndEdit()
        Dim FaceDownFace As Boolean = False
        Dim diffMaterial As Boolean = False

        ' "-VUOTO-" marks that no ticked row has been seen yet. The first ticked row then sets the
        ' material and face-down value the others are compared with.
        Dim MatSel As String = "-VUOTO-"

        Dim FaceDownSel As String = "-VUOTO-"
        For j As Integer = 0 To PoolTable.Rows.Count - 1

            If CBool(PoolTable.Rows(j).Item("Selected")) = True Then

                If MatSel = "-VUOTO-" Then
                    MatSel = PoolTable.Rows(j).Item("MatCode")
                End If

                If FaceDownSel = "-VUOTO-" Then

                    FaceDownSel = PoolTable.Rows(j).Item("FaceDown")
                End If


                ' Each kind of mismatch asks only once. After a Yes, the flag suppresses further
                ' prompts for the same kind.
                If CBool(PoolTable.Rows(j).Item("FaceDown")) <> CBool(FaceDownSel) Then
                    If FaceDownFace = False Then
                        If MsgBox(SharedLingua.MLingua(63, "Incogruenza face up face down. Continuare comunque ?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then
                            Return False
                        Else
                            FaceDownFace = True
                        End If

                    End If
                End If

                ' Compared with the material of the first ticked row.
                If PoolTable.Rows(j).Item("MatCode") <> MatSel Then
                    If diffMaterial = False Then
                        If MsgBox(SharedLingua.MLingua(64, "Incogruenza fra cartoni. Continuare comunque ?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No Then
                            Return False
                        Else
                            diffMaterial = True
                        End If
                    End If
                End If


            End If
        Next

        ' Only the face-down value of the first ticked row decides whether chkFD must be checked.
        If FaceDownSel <> "-VUOTO-" Then
            If CBool(FaceDownSel) = True And chkFD.IsChecked <> True Then
                MsgBox(SharedLingua.MLingua(65, "Questo pool deve essere lavorato face down"), MsgBoxStyle.Critical)
                Return False

            End If

        End If

        ' The unit of every ticked row must equal VSettings.UM, because the pool files were saved
        ' in that unit.
        For j As Integer = 0 To PoolTable.Rows.Count - 1

            If CBool(PoolTable.Rows(j).Item("Selected")) = True Then

                If PoolTable.Rows(j).Item("UM") <> VSettings.UM Then

                    MsgBox(SharedLingua.MLingua(70, "Unità di misura incongruenti"), MsgBoxStyle.Critical)
                    Return False

                End If

            End If
        Next

        'Nessuna incognruenza trovata)
        Return True

    End Function

    ''' <summary>
    ''' Saves the pool, then rebinds the grid with the filter chosen in cboFilter: 0 to do, 1 done,
    ''' 2 deleted, 3 all. Nothing happens during load or before the grid has ever been bound.
    ''' </summary>
    Private Sub cboFilter_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboFilter.SelectionChanged
        If atLoad Then Exit Sub
        If dgv.Columns.Count = 0 Then Exit Sub

        dgv.EndEdit()
        dgv.Refresh()
        PoolTable.WriteXml(PathSettings & "\POOL\Pool.xml")

        ' Unbinding and clearing the columns removes the button column too, so SetGrid can rebuild
        ' the layout once without duplicates.
        dgv.DataSource = Nothing
        dgv.Columns.Clear()
        dgv.Rows.Clear()

        cmdRestore.IsEnabled = True
        cmdDelete.IsEnabled = True
        cmdSelectAll.IsEnabled = True
        cmdDeselectAll.IsEnabled = True

        Select Case cboFilter.SelectedIndex
            Case 0
                bs.Filter = "Balance>0 AND Deleted=FALSE"
                bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
            ' Finished rows are view-only here, so the row action buttons are disabled.
            Case 1
                cmdRestore.IsEnabled = False
                cmdDelete.IsEnabled = False
                cmdSelectAll.IsEnabled = False
                cmdDeselectAll.IsEnabled = False
                bs.Filter = "Balance<=0 AND Deleted=FALSE"
                bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
            Case 2
                bs.Filter = "Deleted=TRUE"
                bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
            Case 3
                bs.Filter = ""
                bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
        End Select

        ' Rebinding regenerates the 13 table columns in PoolTable order, which SetGrid's
        ' index-based layout requires.
        dgv.DataSource = bs
        SetGrid()

        dgv.Refresh()
        dgv.ClearSelection()
        ' The first row is highlighted so cmdDelete and cmdRestore, which need at least one
        ' highlighted row, can be used at once.
        If dgv.Rows.Count > 0 Then dgv.Rows(0).Selected = True


    End Sub

    ''' <summary>
    ''' Unticks every row in the current filtered view of bs. Rows hidden by the filter keep their
    ''' state.
    ''' </summary>
    Private Sub DeselectAll()

        bs.MoveFirst()

        If bs.Count = 0 Then Exit Sub

        ' The loop stops before the last position, so the last row is set after it. Example: with
        ' 3 rows, positions 0 and 1 are set in the loop and position 2 afterwards. A single row
        ' skips the loop.
        While bs.Position < bs.Count - 1

            bs.Current(0) = False
            bs.MoveNext()
        End While
        bs.Current(0) = False

        bs.EndEdit()

        dgv.EndEdit()
        dgv.Refresh()
    End Sub

    ''' <summary>
    ''' Ticks every row in the current filtered view, walking the rows the same way as DeselectAll.
    ''' </summary>
    Private Sub SelectAll()

        bs.MoveFirst()

        If bs.Count = 0 Then Exit Sub

        While bs.Position < bs.Count - 1
            bs.Current(0) = True
            bs.MoveNext()
        End While
        bs.Current(0) = True

        bs.EndEdit()
        dgv.EndEdit()
        dgv.Refresh()

    End Sub

    ''' <summary>
    ''' Soft-deletes every ticked row in the whole table, not only the visible ones. Rows and files
    ''' stay; Deleted hides them from the default view. At least one highlighted grid row and a
    ''' confirmation are needed.
    ''' </summary>
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDelete.Click
        If dgv.SelectedRows.Count <= 0 OrElse MsgBox(SharedLingua.MLingua(71, "sicuro di vole elimiare tutte le righe selezionate ?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        bs.EndEdit()
        dgv.EndEdit()
        dgv.Refresh()

        ' Unticking the deleted rows keeps them out of later optimizations.
        For Each DtRow As DataRow In PoolTable.Rows
            If DtRow.Item("Selected") = True Then
                DtRow.Item("Selected") = False
                DtRow.Item("Deleted") = True
            End If
        Next


        bs.EndEdit()
        dgv.EndEdit()
        dgv.Refresh()

    End Sub

    ''' <summary>
    ''' Clears Deleted on rows that are both ticked and deleted.
    ''' </summary>
    Private Sub cmdRestore_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRestore.Click
        If dgv.SelectedRows.Count <= 0 OrElse MsgBox(SharedLingua.MLingua(72, "sicuro di vole ripristinare tutte le righe selezionate ?"), MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Sub

        bs.EndEdit()
        dgv.EndEdit()
        dgv.Refresh()

        ' Non-deleted rows are unticked first, so only ticked deleted rows reach the second test.
        ' Example: a ticked row with Deleted False is just unticked, while a ticked deleted row is
        ' restored and stays ticked.
        For Each DtRow As DataRow In PoolTable.Rows
            If DtRow.Item("Selected") = True And DtRow.Item("Deleted") = False Then
                DtRow.Item("Selected") = False

            End If
            If DtRow.Item("Selected") = True Then
                DtRow.Item("Deleted") = False
            End If
        Next


        bs.EndEdit()
        dgv.EndEdit()
        dgv.Refresh()

    End Sub

    Private Sub dgv_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgv.SelectionChanged
        If atLoad Then Exit Sub

        Dim selectedCount As Integer = dgv.SelectedRows.Count


    End Sub

    Private Sub cmdSelectAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSelectAll.Click
        SelectAll()
    End Sub

    Private Sub cmdDeselectAll_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDeselectAll.Click
        DeselectAll()

    End Sub

    ''' <summary>
    ''' F1 opens the help entry for this window through Lingua.OpenHelp.
    ''' </summary>
    Private Sub frmPool_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown

        If e.Key = Key.F1 Then
            Lingua.OpenHelp(11)
        End If


    End Sub

    ''' <summary>
    ''' Accepts mm, cm or inch in any letter case and returns "mm", "Cm" or "inch". Any other text
    ''' returns Nothing.
    ''' </summary>
    Private Function GetUM(ByVal um As String) As String

        Select Case um.ToLower

            Case "mm"
                Return "mm"
            Case "cm"
                Return "Cm"
            Case "inch"
                Return "inch"

        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Filters the grid by job name inside the current cboFilter choice. While text is present the
    ''' combo is disabled so the two filters cannot diverge. Each change saves the pool and rebuilds
    ''' the grid like cboFilter_SelectionChanged.
    ''' </summary>
    Private Sub txtJobFilter_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtJobFilter.TextChanged
        If dgv.Columns.Count = 0 Then Exit Sub

        ' An empty box brings back the plain combo filter and enables the combo again.
        If txtJobFilter.Text = "" Then

            cboFilter.IsEnabled = True

            dgv.EndEdit()
            dgv.Refresh()
            PoolTable.WriteXml(PathSettings & "\POOL\Pool.xml")

            dgv.DataSource = Nothing
            dgv.Columns.Clear()
            dgv.Rows.Clear()


            Select Case cboFilter.SelectedIndex
                Case 0
                    bs.Filter = "Balance>0 AND Deleted=FALSE"
                    bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
                Case 1
                    bs.Filter = "Balance<=0 AND Deleted=FALSE"
                    bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
                Case 2
                    bs.Filter = "Deleted=TRUE"
                    bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
                Case 3
                    bs.Filter = ""
                    bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
            End Select

            dgv.DataSource = bs
            SetGrid()

            dgv.Refresh()
            dgv.ClearSelection()
            If dgv.Rows.Count > 0 Then dgv.Rows(0).Selected = True

            Exit Sub

        Else
            'utilizzo delle  wild card
            cboFilter.IsEnabled = False


            dgv.EndEdit()
            dgv.Refresh()
            PoolTable.WriteXml(PathSettings & "\POOL\Pool.xml")

            dgv.DataSource = Nothing
            dgv.Columns.Clear()
            dgv.Rows.Clear()


            ' Single quotes are removed from the typed text so it cannot end the LIKE literal.
            Select Case cboFilter.SelectedIndex
                Case 0
                    ' Example: typing AB with "to do" selected gives Balance>0 AND Deleted=FALSE
                    ' AND Job LIKE'*AB*', which matches AB anywhere in the job name.
                    bs.Filter = "Balance>0 AND Deleted=FALSE AND Job LIKE'*" & txtJobFilter.Text.Replace("'", "") & "*'"
                    bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
                Case 1
                    bs.Filter = "Balance<=0 AND Deleted=FALSE AND Job LIKE'*" & txtJobFilter.Text.Replace("'", "") & "*'"
                    bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
                Case 2
                    bs.Filter = "Deleted=TRUE AND Job LIKE'*" & txtJobFilter.Text.Replace("'", "") & "*'"
                    bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
                Case 3
                    bs.Filter = "Job LIKE'*" & txtJobFilter.Text.Replace("'", "") & "*'"
                    bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
            End Select

            dgv.DataSource = bs
            SetGrid()

            dgv.Refresh()
            dgv.ClearSelection()
            If dgv.Rows.Count > 0 Then dgv.Rows(0).Selected = True

        End If

    End Sub

    ''' <summary>
    ''' Clearing the text raises txtJobFilter_TextChanged, which restores the combo filter.
    ''' </summary>
    Private Sub cmdClearFilter_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdClearFilter.Click
        txtJobFilter.Text = ""
    End Sub

    ''' <summary>
    ''' Imports a V2P list whose lines have the form path;quantity. Each valid line is passed to
    ''' XMLImport, then the pool is saved, reloaded and rebound like ImportCSV.
    ''' </summary>
    Private Sub cmdImportVxml_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdImportVXML.Click

        If Not IO.Directory.Exists(PathSettings & "\Pool") Then IO.Directory.CreateDirectory(PathSettings & "\Pool")
        Dim NoEsistingColumn As Boolean = False
        If dgv.Columns.Count = 0 Then NoEsistingColumn = True

        Dim OfDialg As New System.Windows.Forms.OpenFileDialog
        OfDialg.Filter = "V2P  (Vxml list to Pool file)|*.V2P"
        If IO.Directory.Exists(VSettings.VXMLDefaultPAth) Then
            OfDialg.InitialDirectory = VSettings.VXMLDefaultPAth
        Else
            OfDialg.InitialDirectory = "c:\"
        End If

        OfDialg.ShowDialog()

        If OfDialg.FileName <> "" Then


            Dim righe() As String = IO.File.ReadAllLines(OfDialg.FileName)
            For r As Integer = 0 To righe.Length - 1
                ' Blank lines, lines whose file does not exist and lines whose quantity is not
                ' numeric are skipped silently.
                If righe(r) <> "" Then
                    Dim Colonne() As String = Split(righe(r), ";")
                    If Colonne.Length > 1 AndAlso IO.File.Exists(Colonne(0)) AndAlso IsNumeric(Colonne(1)) Then
                        XMLImport(Colonne(0), CInt(Colonne(1)))
                    End If
                End If
            Next

            ' Saved and read back so all new rows are Unchanged, then shown with the default
            ' filter.
            PoolTable.WriteXml(PathSettings & "\POOL\Pool.xml")
            PoolTable.Clear()
            PoolTable.ReadXml(PathSettings & "\POOL\Pool.xml")
            bs.DataSource = PoolTable
            dgv.DataSource = bs
            bs.Filter = "Balance>0 AND Deleted=FALSE"
            bs.Sort = "UM ASC, MatCode ASC ,FaceDown ASC, Job ASC"
            If NoEsistingColumn Then
                SetGrid()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Loads one XML job. Table 0 holds header fields (OrderID, UM, Width, Height, IsBox, Notes,
    ''' MaterialCode), and each later table holds one opening with Layer, TypeOfCut, ToolCode,
    ''' Geometry and CutIndex. One pass per layer 1 to 9 is then built, converted to the configured
    ''' unit, saved with Salva and added to PoolTable.
    ''' </summary>
    Private Sub XMLImport(ByVal FileToLoad As String, ByVal Quantità As Long)

        Dim TheSet As New DataSet
        ' DTD processing is ignored and external resources are not resolved while the file is
        ' parsed.
        Dim XmlSafeSettings As New System.Xml.XmlReaderSettings
        XmlSafeSettings.DtdProcessing = System.Xml.DtdProcessing.Ignore
        XmlSafeSettings.XmlResolver = Nothing
        ' Two readers are opened because each reader is used up by a single pass. The first loads
        ' the schema and the second the data into it.
        Using SchemaReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(FileToLoad, XmlSafeSettings)
            TheSet.ReadXmlSchema(SchemaReader)
        End Using
        Using DataReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(FileToLoad, XmlSafeSettings)
            TheSet.ReadXml(DataReader)
        End Using

        'lettura del nome

        Dim JobName As String = TheSet.Tables(0).Rows(0).Item("OrderID")

        ' The OrderID becomes the job name. An existing name is replaced only if the user agrees;
        ' otherwise this file is skipped.
        If Not JobNameValido(JobName) Then
            If MsgBox("Job " & JobName & " " & SharedLingua.MLingua(58, "esiste già, si vuole sovracriverlo ?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                RimuoviJobName(JobName)
            Else
                Exit Sub
            End If
        End If


        'trovo  il numero dei pi cart

        For i As Integer = 1 To TheSet.Tables.Count - 1

            ' Every opening table is checked before any pass is built. The first invalid one stops
            ' this file with a message naming the job.
            If VStudioClass.Utility.LayerValido(TheSet.Tables(i).Rows(0).Item("Layer")) = False Then
                MsgBox("Job " & JobName & " : " & SharedLingua.MLingua(52, "Layer non valido"))
                Exit Sub
            End If
            If VStudioClass.Utility.LavorazioneValida(TheSet.Tables(i).Rows(0).Item("TypeOfCut")) = False Then
                MsgBox("Job " & JobName & " : " & SharedLingua.MLingua(53, "Tipo lavorazione non valido"))
                Exit Sub
            End If
            Dim ElencoTools As New List(Of Tools)
            ElencoTools = Tools.LoadToolsFromFile(PathSettings & "\settings\tools.xml", False)
            If VStudioClass.Utility.ToolValido(TheSet.Tables(i).Rows(0).Item("ToolCode"), ElencoTools) = False Then
                MsgBox("Job " & JobName & " : " & SharedLingua.MLingua(54, "Untesile non valido"))
                Exit Sub
            End If

            If VStudioClass.Utility.ToolELavCongrui(TheSet.Tables(i).Rows(0).Item("ToolCode"), TheSet.Tables(i).Rows(0).Item("TypeOfCut"), ElencoTools) = False Then
                MsgBox("Job " & JobName & " : " & SharedLingua.MLingua(55, "Tool e lavorazione non congrui"))
                Exit Sub
            End If

        Next


        ' Converts from the file's unit to VSettings.UM and stays 1 when either unit is not
        ' recognized. Example: a file in inch with settings in mm gives 25.4, so a width of 10
        ' becomes 254.
        Dim fattoreConversione As Double = 1

        If TheSet.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("MM") Then
            If VSettings.UM.ToUpper = "MM" Then
                fattoreConversione = 1
            End If
            If VSettings.UM.ToUpper = "INCH" Then
                fattoreConversione = 1 / 25.4
            End If
            If VSettings.UM.ToUpper = "CM" Then
                fattoreConversione = 1 / 10
            End If

        End If

        ' Checked with Contains after the MM test, so a later match overrides an earlier one.
        If TheSet.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("INCH") Then
            If VSettings.UM.ToUpper = "MM" Then
                fattoreConversione = 25.4
            End If
            If VSettings.UM.ToUpper = "INCH" Then
                fattoreConversione = 1
            End If
            If VSettings.UM.ToUpper = "CM" Then
                fattoreConversione = 2.54
            End If

        End If

        If TheSet.Tables(0).Rows(0).Item("UM").ToString.ToUpper.Contains("CM") Then
            If VSettings.UM.ToUpper = "MM" Then
                fattoreConversione = 10
            End If
            If VSettings.UM.ToUpper = "INCH" Then
                fattoreConversione = 1 / 2.54
            End If

            If VSettings.UM.ToUpper = "CM" Then
                fattoreConversione = 1
            End If

        End If


        'carico il numero dei pi cart
        For i As Integer = 1 To 9


            ' A fresh pass per layer number, sized from the header in the configured unit.
            Dim L00 As New Passepartout(0, 0)

            L00.Width = Val(TheSet.Tables(0).Rows(0).Item("Width")) * fattoreConversione
            L00.Height = Val(TheSet.Tables(0).Rows(0).Item("Height")) * fattoreConversione
            L00.isBox = TheSet.Tables(0).Rows(0).Item("IsBox")

            L00.Notes = TheSet.Tables(0).Rows(0).Item("Notes")
            Dim MatCode As String = TheSet.Tables(0).Rows(0).Item("MaterialCode")

            'conto il numero 

            DoEvents(Dispatcher)


            For t As Integer = 1 To TheSet.Tables.Count - 1

                ' Only openings on the current layer number are added to this layer's pass.
                If i = TheSet.Tables(t).Rows(0).Item("Layer") Then


                    Dim GeoLocal As New List(Of PathGeometry)
                    ' The geometry text is scaled by the same conversion factor as the outer size.
                    GeoLocal.Add(_0_WPFLibrary.TrasformGeo.FromStringToGeo(TheSet.Tables(t).Rows(0).Item("Geometry"), fattoreConversione))
                    Dim l000 As New V000(GeoLocal)

                    Dim layerLocal As Integer = TheSet.Tables(t).Rows(0).Item("Layer")
                    Dim MyLayer0 As New List(Of Short)
                    MyLayer0.Add(layerLocal)
                    Dim MyCutType0 As New List(Of EnumClass.TypeOfCut)
                    MyCutType0.Add(TheSet.Tables(t).Rows(0).Item("TypeOfCut"))
                    Dim MyTerm0 As New List(Of String)
                    ' The tool code from the file is converted with ConvertiToolCode before it is
                    ' stored.
                    MyTerm0.Add(VStudioClass.Utility.ConvertiToolCode(TheSet.Tables(t).Rows(0).Item("ToolCode")))
                    Dim CutIndexLoc As Object
                    Dim CutGrouploc As String = ""

                    ' CuttingGroup is optional. When the column is missing, the exception is
                    ' ignored and the group stays empty.
                    Try
                        CutGrouploc = TheSet.Tables(t).Rows(0).Item("CuttingGroup")
                    Catch ex As Exception

                    End Try

                    Dim L000B As New PassElement(l000, MyLayer0, MyCutType0, MyTerm0, False, Nothing)

                    CutIndexLoc = TheSet.Tables(t).Rows(0).Item("CutIndex")

                    ' A non-numeric or missing CutIndex becomes 0.
                    If IsNumeric(CutIndexLoc) Then
                        L000B.CutIndex = CInt(CutIndexLoc)
                    Else
                        L000B.CutIndex = 0
                    End If

                    ' Without an OvalOvercut value, the configured default length converted with
                    ' ConvertUM("mm", ...) is used.
                    Try
                        L000B.OvalOvercut = TheSet.Tables(t).Rows(0).Item("OvalOvercut")
                    Catch ex As Exception
                        L000B.OvalOvercut = Utility.ConvertUM("mm", VSettings.OvalOvercutLenght)
                    End Try

                    ' The group is set on the first aperture of the new element.
                    L000B.Apertures(0).CuttingGroup = CutGrouploc

                    L00.PassElements.Add(L000B)

                End If

            Next

            ' Reset for each layer, so it only tells whether this layer produced a row.
            Dim allEmpty As Boolean = True

            If L00.PassElements.Count > 0 Then

                ' Same file naming and row layout as ImportCSV, but the unit is always
                ' VSettings.UM because the geometry was converted, and Qty and Balance come from
                ' the V2P quantity.
                Salva(L00, PathSettings & "\POOL\" & VStudioClass.Utility.FileNameValido(JobName) & "-" & i.ToString & ".VDS")

                Dim NewRow As DataRow = PoolTable.NewRow
                NewRow.Item("Selected") = False
                NewRow.Item("Job") = JobName
                NewRow.Item("Layer") = i
                NewRow.Item("VDSName") = VStudioClass.Utility.FileNameValido(JobName) & "-" & i.ToString & ".VDS"
                NewRow.Item("Width") = L00.Width
                NewRow.Item("Height") = L00.Height
                NewRow.Item("UM") = VSettings.UM
                NewRow.Item("MatCode") = MatCode
                NewRow.Item("Qty") = Quantità
                NewRow.Item("Done") = 0
                NewRow.Item("Balance") = Quantità

                NewRow.Item("FaceDown") = LayerFaceDown(L00)
                NewRow.Item("Deleted") = False

                PoolTable.Rows.Add(NewRow)

                L00.PassElements.Clear()
                allEmpty = False

            End If
            ' If layer 1 has no openings, an empty layer-1 pass and row are still written, so a
            ' job in the list gets a layer-1 pool row even when all its openings are on higher
            ' layers.
            If allEmpty And i = 1 Then

                ' ser il primo  va caricato

                Salva(L00, PathSettings & "\POOL\" & VStudioClass.Utility.FileNameValido(JobName) & "-" & i.ToString & ".VDS")
                Dim NewRow As DataRow = PoolTable.NewRow
                NewRow.Item("Selected") = False
                NewRow.Item("Job") = JobName
                NewRow.Item("Layer") = i
                NewRow.Item("VDSName") = VStudioClass.Utility.FileNameValido(JobName) & "-" & i.ToString & ".VDS"
                NewRow.Item("Width") = L00.Width
                NewRow.Item("Height") = L00.Height
                NewRow.Item("UM") = VSettings.UM
                NewRow.Item("MatCode") = MatCode
                NewRow.Item("Qty") = Quantità
                NewRow.Item("Done") = 0
                NewRow.Item("Balance") = Quantità

                NewRow.Item("FaceDown") = LayerFaceDown(L00)
                NewRow.Item("Deleted") = False

                PoolTable.Rows.Add(NewRow)

                L00.PassElements.Clear()

                allEmpty = False

            End If

        Next


    End Sub

    ''' <summary>
    ''' Clears the box and focuses it for the next scan.
    ''' </summary>
    Private Sub cmdReader_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdReader.Click
        txtQR.Text = ""
        txtQR.Focus()
    End Sub

    ''' <summary>
    ''' The reader icon switches while the box has focus and switches back in LostFocus, showing
    ''' when scanned text will be captured.
    ''' </summary>
    Private Sub txtQR_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtQR.GotFocus
        imgReaderV.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/ReaderV.ico", UriKind.Relative))
    End Sub

    Private Sub txtQR_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles txtQR.LostFocus
        imgReaderV.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri("/immagini/ReaderR.ico", UriKind.Relative))
    End Sub

    ''' <summary>
    ''' Scanner text arrives one character at a time, so nothing happens until the text, with CR and
    ''' LF removed, ends with "/$". A valid code is turned into CSV lines in ImportTemp.csv, one per
    ''' layer, and imported with ImportCSV.
    ''' </summary>
    Private Sub txtQR_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtQR.TextChanged
        If txtQR.Text.Replace(vbLf, "").Replace(vbCr, "").EndsWith("/$") = False Then Exit Sub


        DoEvents(Me.Dispatcher)

        ' A string that fails Utility.IsValidQRcode is rejected and the box cleared for the next
        ' scan.
        If Not Utility.IsValidQRcode(txtQR.Text.Replace(vbLf, "").Replace(vbCr, "")) Then
            MsgBox("Invalid Format: " & txtQR.Text)
            txtQR.Text = ""
            Exit Sub
        End If
        'Campi presenti
        Dim Colonne() As String = txtQR.Text.Replace(vbLf, "").Replace(vbCr, "").Split("/")


        'Copie
        Dim copie As Integer
        Dim JObName As String
        ' With 15 slash fields, field 13 gives the copies and field 12 the job name. Any other
        ' field count gives 1 copy and the job name NONAME.
        If Colonne.Count = 15 Then
            copie = CInt(Val(Colonne(13)))
            JObName = Colonne(12)
        Else
            copie = 1
            JObName = "NONAME"
        End If
        'Pil cartone
        Dim pil As Integer = Colonne(8)
        ' Fields hold per-layer values separated by semicolons: 6 tools, 7 cut types, 9 increments
        ' between layers, 11 materials. Field 8 is the layer count pil.
        Dim MatPi() As String = Colonne(11).Split(";")
        Dim ListaMat As List(Of String)
        ListaMat = MatPi.ToList

        ' Lists shorter than pil are padded with their last value. Example: pil 3 and materials
        ' "M1" become M1, M1, M1.
        If ListaMat.Count < pil Then
            Dim MatFinale As String = ListaMat.Last
            Dim inix = ListaMat.Count
            For m As Integer = inix To pil - 1
                ListaMat.Add(MatFinale)
            Next
        End If

        Dim Eip() As String = Colonne(9).Split(";")
        Dim ListaEip As List(Of String)
        ListaEip = Eip.ToList

        ' The increments are needed only between layers, so this list is padded to pil - 1
        ' entries.
        If ListaEip.Count < (pil - 1) Then
            Dim EipFinale As String = ListaEip.Last
            Dim inix = ListaEip.Count
            For m As Integer = inix To pil - 2
                ListaEip.Add(EipFinale)
            Next
        End If

        Dim gap() As String = Colonne(7).Split(";")
        Dim ListGap As List(Of String)
        ListGap = gap.ToList

        If ListGap.Count < pil Then
            Dim GapFinale As String = ListGap.Last
            Dim inix = ListGap.Count
            For m As Integer = inix To pil - 1
                ListGap.Add(GapFinale)
            Next
        End If

        Dim Passepi() As String = Colonne(6).Split(";")
        Dim ListaPassepi As List(Of String)
        ListaPassepi = Passepi.ToList

        If ListaPassepi.Count < pil Then
            Dim passepinale As String = ListaPassepi.Last
            Dim inix = ListaPassepi.Count
            For m As Integer = inix To pil - 1
                ListaPassepi.Add(passepinale)
            Next
        End If


        ' Fields 0 to 5 are the opening width and height, then the two margins and two border
        ' values, read with Val.
        Dim wid As Double = Val(Colonne(0))
        Dim Hei As Double = Val(Colonne(1))
        Dim Pw As Double = Val(Colonne(2))
        Dim Ph As Double = Val(Colonne(3))
        Dim mBx As Double = Val(Colonne(4))
        Dim mBy As Double = Val(Colonne(5))

        If System.IO.Directory.Exists(PathSettings & "\Pool") = False Then System.IO.Directory.CreateDirectory(PathSettings & "\Pool")

        ' The temporary file is removed first because the lines below append to it.
        System.IO.File.Delete(PathSettings & "\Pool\ImportTemp.csv")

        Dim riga As String
        Dim curlayer As Integer
        Dim wdcor As Double
        ' Accumulated growth between layers. It is 0 for layer 1 and grows by each increment after
        ' a line is written.
        wdcor = 0
        For curlayer = 0 To pil - 1
            ' Layer n gets an opening widened by 2 × wdcor, and each margin is reduced by wdcor.
            ' Example: width 300, bottom margin 50 and increment 2 give layer 2 width 304 and
            ' bottom 48. curlayer + 1 is added before the & concatenation, giving layers 1 to pil.
            riga = JObName & ";" & ListaMat(curlayer) & ";" & curlayer + 1 & ";" & Str(wid + 2 * wdcor) & ";" &
                   Str(Hei + 2 * wdcor) & ";" & Str(Ph - wdcor) & ";" & Str(Pw - wdcor) & ";" & Str(mBy - wdcor) & ";" & Str(mBx - wdcor) & ";" & Colonne(10) & ";" & ListaPassepi(curlayer) & ";" &
                   ListGap(curlayer) & ";" & VSettings.UM & ";" & copie
            IO.File.AppendAllText(PathSettings & "\Pool\ImportTemp.csv", riga & Environment.NewLine)
            ' With only pil - 1 increments, reading the entry for the last layer is out of range.
            ' The exception is ignored because that value is never used.
            Try
                wdcor += Val(ListaEip(curlayer))
            Catch ex As Exception

            End Try
        Next

        ' ImportCSV validates the lines, asks about existing job names and builds the pool rows,
        ' exactly as for a file chosen by the user.
        ImportCSV(PathSettings & "\Pool\ImportTemp.csv")
        txtQR.Text = ""
    End Sub

End Class
