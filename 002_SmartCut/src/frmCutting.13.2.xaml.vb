' Prepares the cutting window's passes for the nesting editor, opens it, and loads the nested
' result back onto a station. The button handler first picks one station with passes. It clears
' that station's work-piece sizes and offsets, keeping the old sheet size in DimNesting text
' files. It then writes the station's passes to the tempNesting folder through salvaAppNesting,
' which adds an Index.xml list that NestingWindow receives along with the station letter. When the
' user confirms a cut, the returned passes replace the left list, the right list or both. The
' layers, the trim checkbox and the material dimensions are then refreshed.
Imports System.IO
Imports System.Security.AccessControl
Imports System.Windows.Forms.DialogResult
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioWDLL.LavorazioneShared
Imports System.Windows
Imports System.Windows.Controls
Imports System.Drawing.Imaging
Imports WPFLibrary.WPFLibrary
Imports System.Data
Imports System.Data.SqlClient
Imports System

Partial Public Class frmCutting
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs in this order: marker files, station choice, reset and export, nesting dialog, import.
    ''' StazioneComando stays Nothing when no station has passes or the dialog returns neither "L"
    ''' nor "R". In that case no export runs, and NestingWindow still opens with that value.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As RoutedEventArgs) Handles Button7.Click
        Dim wX As Double
        Dim wY As Double
        Dim wms As Boolean
        Dim StazioneComando As String
        cbxOutsidecut.IsChecked = False
        cbxOutsideCut1.IsChecked = False
        ' salvaAppNesting deletes and recreates tempNesting anyway, so this creation only matters
        ' when no export runs.
        If Not Directory.Exists(PathSettings & "\tempNesting") Then
            Directory.CreateDirectory(PathSettings & "\tempNesting")
        End If
        If Not Directory.Exists(PathSettings & "\DimNesting") Then
            Directory.CreateDirectory(PathSettings & "\DimNesting")
        End If
        ' The face-down markers are written only when absent and LayerFaceDown reports true for
        ' the first layer. A marker already present is never rewritten or removed here.
        If Not File.Exists(PathSettings & "\DimNesting\LFaceDown.txt") Then
            If LayerFaceDown(1, EnumClass.Stazioni.Left) Then
                File.WriteAllText(PathSettings & "\DimNesting\LFaceDown.txt", "True")
            End If
        End If
        If Not File.Exists(PathSettings & "\DimNesting\RFaceDown.txt") Then
            If LayerFaceDown(1, EnumClass.Stazioni.Right) Then
                File.WriteAllText(PathSettings & "\DimNesting\RFaceDown.txt", "True")
            End If
        End If
        ' Both stations have passes, so exactly one must be chosen, either forced by
        ' UsaSoloStazione or picked in StationNestingWindow. The comparisons below use "=", so
        ' only a plain "L" or "R" result leads to an export.
        If ListaPassLeft.Count > 0 And ListaPassRight.Count > 0 Then
            Dim frmStation As New StationNestingWindow
            If VSettings.UsaSoloStazione = EnumClass.Stazioni.Left Then
                frmStation.stations = "L"
            Else
                If VSettings.UsaSoloStazione = EnumClass.Stazioni.Right Then
                    frmStation.stations = "R"
                Else
                    frmStation.ShowDialog()
                End If
            End If
            If frmStation.stations = "L" Then
                lstTagliSquadraSX.Clear()
                ' An ActualWPassL.vds file means the left station holds a sized work piece. Its
                ' sheet size is kept in wX and wY for LNest.txt before the fields are cleared and
                ' the file deleted.
                If File.Exists(PathSettings & "\ActualWPassL.vds") Then
                    wX = updMatSizeX1.Text
                    wY = updMatSizeY1.Text
                    wms = True
                    ' PreviousText is zeroed along with Text, so both the current and the previous
                    ' value of each field read 0 after the reset.
                    updMatSizeX1.Text = 0
                    updMatSizeY1.Text = 0
                    updDistMulti1.Text = 0
                    updDistMulti1.PreviousText = 0
                    updMatSizeX1.PreviousText = 0
                    updMatSizeY1.PreviousText = 0
                    File.Delete(PathSettings & "\ActualWPassL.vds")
                    Delay(0.3)
                End If
                ' Nonzero left offsets are zeroed, and the KeyDown handler is invoked directly
                ' with no event args to act on the new values.
                If updDistX.Text <> 0 Or updDistY.Text <> 0 Then
                    updDistX.Text = 0
                    updDistY.Text = 0
                    updDistY_KeyDown(Me, Nothing)
                End If
                ' Exports the left passes, which have already been reset above, to
                ' tempNesting\Index.xml for NestingWindow.
                salvaAppNesting(EnumClass.Stazioni.Left)
                StazioneComando = "L"
            End If
            If frmStation.stations = "R" Then
                lstTagliSquadraDX.Clear()
                ' Mirrors the left branch but uses the right-station fields, ActualWPassR.vds and
                ' the right cut list.
                If File.Exists(PathSettings & "\ActualWPassR.vds") Then
                    wX = updMatSizeX2.Text
                    wY = updMatSizeY2.Text
                    wms = True
                    updMatSizeX2.Text = 0
                    updMatSizeY2.Text = 0
                    updDistMulti2.Text = 0
                    updDistMulti2.PreviousText = 0
                    updMatSizeX2.PreviousText = 0
                    updMatSizeY2.PreviousText = 0
                    File.Delete(PathSettings & "\ActualWPassR.vds")
                    Delay(0.3)
                End If
                If updDistX1.Text <> 0 Or updDistY1.Text <> 0 Then
                    updDistX1.Text = 0
                    updDistY1.Text = 0
                    updDistY1_KeyDown(Me, Nothing)
                End If
                salvaAppNesting(EnumClass.Stazioni.Right)
                StazioneComando = "R"
            End If
        Else
            If ListaPassLeft.Count > 0 Then
                lstTagliSquadraSX.Clear()
                If File.Exists(PathSettings & "\ActualWPassL.vds") Then
                    wX = updMatSizeX1.Text
                    wY = updMatSizeY1.Text
                    wms = True
                    updMatSizeX1.Text = 0
                    updMatSizeY1.Text = 0
                    updDistMulti1.Text = 0
                    updDistMulti1.PreviousText = 0
                    updMatSizeX1.PreviousText = 0
                    updMatSizeY1.PreviousText = 0
                    File.Delete(PathSettings & "\ActualWPassL.vds")
                    Delay(0.3)
                End If
                If updDistX.Text <> 0 Or updDistY.Text <> 0 Then
                    updDistX.Text = 0
                    updDistY.Text = 0
                    updDistY_KeyDown(Me, Nothing)
                End If
                salvaAppNesting(EnumClass.Stazioni.Left)
                StazioneComando = "L"
            End If
            If ListaPassRight.Count > 0 Then
                lstTagliSquadraDX.Clear()
                If File.Exists(PathSettings & "\ActualWPassR.vds") Then
                    wX = updMatSizeX2.Text
                    wY = updMatSizeY2.Text
                    wms = True
                    updMatSizeX2.Text = 0
                    updMatSizeY2.Text = 0
                    updDistMulti2.Text = 0
                    updDistMulti2.PreviousText = 0
                    updMatSizeX2.PreviousText = 0
                    updMatSizeY2.PreviousText = 0
                    File.Delete(PathSettings & "\ActualWPassR.vds")
                    Delay(0.3)
                End If
                If updDistX1.Text <> 0 Or updDistY1.Text <> 0 Then
                    updDistX1.Text = 0
                    updDistY1.Text = 0
                    updDistY1_KeyDown(Me, Nothing)
                End If
                salvaAppNesting(EnumClass.Stazioni.Right)
                StazioneComando = "R"
            End If
        End If
        ' The sheet size is saved as "X-Y" only when a work file was found and both sizes are
        ' positive. For example, 3000 and 2000 give the text "3000-2000". Any older LNest.txt is
        ' deleted first.
        If StazioneComando = "L" Then
            If wms And wX > 0 And wY > 0 Then
                If Not Directory.Exists(PathSettings & "\DimNesting") Then
                    Directory.CreateDirectory(PathSettings & "\DimNesting")
                End If
                File.Delete(PathSettings & "\DimNesting\LNest.txt")
                File.WriteAllText(PathSettings & "\DimNesting\LNest.txt", wX & "-" & wY)
            End If
        End If
        If StazioneComando = "R" Then
            If wms And wX > 0 And wY > 0 Then
                If Not Directory.Exists(PathSettings & "\DimNesting") Then
                    Directory.CreateDirectory(PathSettings & "\DimNesting")
                End If
                File.Delete(PathSettings & "\DimNesting\RNest.txt")
                File.WriteAllText(PathSettings & "\DimNesting\RNest.txt", wX & "-" & wY)
            End If
        End If
        ' NestingWindow is opened modally with this window as owner and the chosen station letter.
        ' Its toCut, listaPasNesting and FullBounds are read after it closes.
        Dim frmStock As New NestingWindow
        frmStock.Owner = Me
        frmStock.Station = StazioneComando
        frmStock.ShowDialog()
        ' Nothing is imported if the user did not confirm a cut or the nesting returned no passes.
        ' The layer check and MatDimension still run at the end.
        If frmStock.toCut = True Then
            If frmStock.listaPasNesting.Count > 0 Then
                ' Two physical or virtual stations let the user send the nesting to either
                ' station. Otherwise the result always goes to the left station.
                If Machine.Stations = 2 Or VSettings.Virtual2Stations Then
                    Dim frmSt As New StationNestingWindow
                    If VSettings.UsaSoloStazione = EnumClass.Stazioni.Left Then
                        frmSt.stations = "L"
                    Else
                        If VSettings.UsaSoloStazione = EnumClass.Stazioni.Right Then
                            frmSt.stations = "R"
                        Else
                            ' With no forced station, the dialog opens in nesting mode with the
                            ' station used for the nesting already checked.
                            frmSt.fromNesting = True
                            frmSt.checked = frmStock.Station
                            frmSt.ShowDialog()
                        End If
                    End If

                    ' Contains is used here, so a result holding both letters loads the same
                    ' passes into both lists.
                    If frmSt.stations.Contains("L") Then
                        ListaPassLeft.Clear()
                        For Each p In frmStock.listaPasNesting
                            ListaPassLeft.Add(p)
                        Next
                        RedrawNesting(EnumClass.Stazioni.Left, frmStock.FullBounds)
                        ' The active layers are set from those present in the last pass of the new
                        ' list.
                        SetLayer(LayerPresentiPass(ListaPassLeft(ListaPassLeft.Count - 1)), EnumClass.Stazioni.Left)
                        ' The trim checkbox is shown only when the output mode index is neither 0
                        ' nor 4 and there is more than one pass. In every other case it is hidden.
                        If Not frmC.cboOutMode.SelectedIndex = 0 And
                            Not frmC.cboOutMode.SelectedIndex = 4 Then
                            If ListaPassLeft.Count > 1 Then
                                Me.cbxRifiloL.Visibility = Visibility.Visible
                            Else
                                Me.cbxRifiloL.Visibility = Visibility.Hidden
                            End If
                        Else
                            Me.cbxRifiloL.Visibility = Visibility.Hidden
                        End If

                    End If

                    If frmSt.stations.Contains("R") Then
                        ListaPassRight.Clear()
                        For Each p In frmStock.listaPasNesting
                            ListaPassRight.Add(p)
                        Next
                        ' Same import as the left station, using the right list, the right trim
                        ' checkbox and cboOutMode1.
                        RedrawNesting(EnumClass.Stazioni.Right, frmStock.FullBounds)
                        SetLayer(LayerPresentiPass(ListaPassRight(ListaPassRight.Count - 1)), EnumClass.Stazioni.Right)
                        If Not frmC.cboOutMode1.SelectedIndex = 0 And
                            Not frmC.cboOutMode1.SelectedIndex = 4 Then
                            If ListaPassRight.Count > 1 Then
                                Me.cbxRifiloR.Visibility = Visibility.Visible
                            Else
                                Me.cbxRifiloR.Visibility = Visibility.Hidden
                            End If
                        Else
                            Me.cbxRifiloR.Visibility = Visibility.Hidden
                        End If
                    End If
                Else
                    ' On a single station, any XNest.txt and XFaceDown.txt become the new left
                    ' size and face-down markers. The old left markers are deleted even when no X
                    ' file exists to replace them.
                    File.Delete(PathSettings & "\DimNesting\LNest.txt")
                    If File.Exists(PathSettings & "\DimNesting\XNest.txt") Then
                        File.Copy(PathSettings & "\DimNesting\XNest.txt",
                                  PathSettings & "\DimNesting\LNest.txt")
                    End If
                    File.Delete(PathSettings & "\DimNesting\XNest.txt")
                    File.Delete(PathSettings & "\DimNesting\LFaceDown.txt")
                    If File.Exists(PathSettings & "\DimNesting\XFaceDown.txt") Then
                        File.Copy(PathSettings & "\DimNesting\XFaceDown.txt",
                                  PathSettings & "\DimNesting\LFaceDown.txt")
                    End If
                    File.Delete(PathSettings & "\DimNesting\XFaceDown.txt")
                    ' The left work piece is cleared before the nested passes replace the left
                    ' list.
                    updMatSizeX1.Text = 0
                    updMatSizeY1.Text = 0
                    updDistMulti1.Text = 0
                    File.Delete(PathSettings & "\ActualWPassL.vds")
                    ListaPassLeft.Clear()
                    For Each p In frmStock.listaPasNesting
                        ListaPassLeft.Add(p)
                    Next
                    RedrawNesting(EnumClass.Stazioni.Left, frmStock.FullBounds)
                    SetLayer(LayerPresentiPass(ListaPassLeft(ListaPassLeft.Count - 1)), EnumClass.Stazioni.Left)
                    If Not frmC.cboOutMode.SelectedIndex = 0 And
                        Not frmC.cboOutMode.SelectedIndex = 4 Then
                        If ListaPassLeft.Count > 1 Then
                            Me.cbxRifiloL.Visibility = Visibility.Visible
                        Else
                            Me.cbxRifiloL.Visibility = Visibility.Hidden
                        End If
                    Else
                        Me.cbxRifiloL.Visibility = Visibility.Hidden
                    End If
                End If
            End If
        End If

        ' Runs on every path, including a cancelled nesting, so layers and material dimensions
        ' always match the current lists.
        VerificaCongruenzaLayer()
        MatDimension()
    End Sub
    ''' <summary>
    ''' Writes each pass of one station to its own file in a freshly emptied tempNesting folder and
    ''' records them in Index.xml. Each call wipes the folder, so it holds the passes of only the
    ''' last station exported.
    ''' </summary>
    Private Sub salvaAppNesting(ByVal Stazione As EnumClass.Stazioni)
        If Stazione = EnumClass.Stazioni.Left Then
            Dim dst As New DataTable
            dst.TableName = "Index"
            dst.Columns.Add("FullPath")
            dst.Columns.Add("FileName")
            dst.Columns.Add("offsetX")
            dst.Columns.Add("offsetY")
            dst.Columns.Add("Rotation")
            dst.Columns.Add("CodNesting")
            ' Deleting the whole folder removes files and index entries left by an earlier export.
            If Directory.Exists(PathSettings & "\tempNesting") Then
                Directory.Delete(PathSettings & "\tempNesting", True)
            End If
            Directory.CreateDirectory(PathSettings & "\tempNesting")
            Dim c As Integer = 1

            For Each p In ListaPassLeft

                ' File names come from the pass size and a counter starting at 1. For example, a
                ' first pass of 1200 by 800 is saved as "1200x800-@temp1.VDS". Two passes of the
                ' same size still differ by the counter.
                Salva(PathSettings & "\tempNesting\" & p.Width & "x" & p.Height & "-@temp" & c & ".VDS", p)
                dst.Rows.Add()
                dst.Rows(dst.Rows.Count - 1)("FullPath") = PathSettings & "\tempNesting\" & p.Width & "x" & p.Height & "-@temp" & c & ".VDS"
                dst.Rows(dst.Rows.Count - 1)("FileName") = p.Width & "x" & p.Height & "-@temp" & c & ".VDS"
                dst.Rows(dst.Rows.Count - 1)("offsetX") = p.Origin.X
                dst.Rows(dst.Rows.Count - 1)("offsetY") = p.Origin.Y
                dst.Rows(dst.Rows.Count - 1)("CodNesting") = p.CodNesting
                ' Rotation is always written as 0, and each row's offsets are the pass origin at
                ' save time.
                dst.Rows(dst.Rows.Count - 1)("Rotation") = 0
                c += 1
            Next
            ' The table is serialized under the name "Index", which WriteXml needs when writing a
            ' DataTable.
            dst.WriteXml(PathSettings & "\tempNesting\Index.xml")
        End If

        If Stazione = EnumClass.Stazioni.Right Then
            Dim dst As New DataTable
            dst.TableName = "Index"
            dst.Columns.Add("FullPath")
            dst.Columns.Add("FileName")
            dst.Columns.Add("offsetX")
            dst.Columns.Add("offsetY")
            dst.Columns.Add("Rotation")
            dst.Columns.Add("CodNesting")
            If Directory.Exists(PathSettings & "\tempNesting") Then
                Directory.Delete(PathSettings & "\tempNesting", True)
            End If
            Directory.CreateDirectory(PathSettings & "\tempNesting")
            Dim c As Integer = 1
            For Each p In ListaPassRight
                ' The on-screen origin is kept so it can be restored after the file is written
                ' with exported coordinates.
                Dim wP As New Point(p.Origin.X, p.Origin.Y)
                ' When OriginalOrigin.X differs from -1000, the stored original origin is exported
                ' unchanged.
                If p.OriginalOrigin.X <> -1000 Then
                    p.Origin = New Point(p.OriginalOrigin.X, p.OriginalOrigin.Y)
                Else
                    ' Otherwise X is mirrored against the right-station zero, converted by
                    ' ConvertUM with "mm". For example, a zero of 3000 with origin X 500 and width
                    ' 1200 gives 3000 - (500 + 1200) = 1300. Y is kept as it is.
                    p.Origin = New Point(Utility.ConvertUM("mm", Machine.X_ZeroPezzoDX) - (p.Origin.X + p.Width), p.Origin.Y)
                End If
                Salva(PathSettings & "\tempNesting\" & p.Width & "x" & p.Height & "-@temp" & c & ".VDS", p)
                dst.Rows.Add()
                dst.Rows(dst.Rows.Count - 1)("FullPath") = PathSettings & "\tempNesting\" & p.Width & "x" & p.Height & "-@temp" & c & ".VDS"
                dst.Rows(dst.Rows.Count - 1)("FileName") = p.Width & "x" & p.Height & "-@temp" & c & ".VDS"
                dst.Rows(dst.Rows.Count - 1)("offsetX") = p.Origin.X
                dst.Rows(dst.Rows.Count - 1)("offsetY") = p.Origin.Y
                dst.Rows(dst.Rows.Count - 1)("CodNesting") = p.CodNesting
                dst.Rows(dst.Rows.Count - 1)("Rotation") = 0
                c += 1
                ' Restoring the origin leaves ListaPassRight in its displayed coordinates, so only
                ' the saved file and the index carry the exported origin.
                p.Origin = wP
            Next
            dst.WriteXml(PathSettings & "\tempNesting\Index.xml")

        End If
    End Sub
End Class
