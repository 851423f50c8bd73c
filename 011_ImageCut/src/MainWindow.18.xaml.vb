' Saves the current passepartout layout to an XML DataSet file and loads it back. XMLExport writes
' one GLOBAL table holding the sheet size, unit, order data, notes and relative mark positions. It
' then writes one ELEMENT table per path figure of each aperture, each tagged with the reading
' group that holds its element. XMLImport checks every element table before changing the sheet
' size, converts all lengths from the file's unit to the configured one, and rebuilds, draws and
' regroups each element by that tag. Both methods end by adding the path to the recent list and
' storing it in the passepartout's Info.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Markup
Imports _0_WPFLibrary

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Set False at the start of XMLImport and True only once the import reaches its end, so a
    ''' validation exit or an exception leaves it False.
    ''' </summary>
    Private UltimoImportOk As Boolean

    ''' <summary>
    ''' Writes the header table first, then the element tables. Only the first row of dtInfo is
    ''' read, and dtInfo may be Nothing.
    ''' </summary>
    Sub XMLExport(ByVal path As String, ByVal dtInfo As DataTable)
        ' When this list is empty, the CMRelPos column is left out entirely, and XMLImport then
        ' leaves its own list empty.
        Dim CrociniPosAng As List(Of Point) = CrociniPosizioneRelativaAdAngoli
        Dim DATASET As New DataSet
        DATASET.DataSetName = "SELNOVEL-EXPORT-FILE"
        Dim myTable As New DataTable
        myTable.TableName = "GLOBAL"
        DATASET.Tables.Add(myTable)
        myTable.Columns.Add("IsBox")
        myTable.Columns.Add("Width")
        myTable.Columns.Add("Height")
        myTable.Columns.Add("UM")
        myTable.Columns.Add("MaterialCode")
        myTable.Columns.Add("CustomerID")
        myTable.Columns.Add("CustomerName")
        myTable.Columns.Add("Address")
        myTable.Columns.Add("OrderID")
        myTable.Columns.Add("OrderDate")
        myTable.Columns.Add("DueDate")
        myTable.Columns.Add("Notes")
        If CrociniPosAng.Count > 0 Then
            myTable.Columns.Add("CMRelPos")
        End If

        ' Str writes numbers with a period and a leading space for non-negative values, so 300.5
        ' becomes " 300.5"; XMLImport reads it back with Val, which skips the space.
        myTable.Rows.Add()
        myTable.Rows(0)("IsBox") = True
        myTable.Rows(0)("Width") = Str(DirectCast(MyPassP, VStudioWDLL.Passepartout).Width)
        myTable.Rows(0)("Height") = Str(DirectCast(MyPassP, VStudioWDLL.Passepartout).Height)
        myTable.Rows(0)("UM") = VStudioWDLL.LavorazioneShared.VSettings.UM
        ' These "-" placeholders remain in the file whenever no dtInfo is passed.
        myTable.Rows(0)("MaterialCode") = "-"
        myTable.Rows(0)("CustomerID") = "-"
        myTable.Rows(0)("CustomerName") = "-"
        myTable.Rows(0)("Address") = "-"
        myTable.Rows(0)("OrderID") = "-"
        myTable.Rows(0)("OrderDate") = Now.Date
        myTable.Rows(0)("DueDate") = Now.Date
        myTable.Rows(0)("Notes") = txtNotes.Text

        ' The customer and order fields come from dtInfo; the notes become the window notes, a
        ' line break, then the dtInfo notes.
        If Not dtInfo Is Nothing Then
            myTable.Rows(0)("CustomerID") = dtInfo.Rows(0)("CustomerID")
            myTable.Rows(0)("CustomerName") = dtInfo.Rows(0)("CustomerName")
            myTable.Rows(0)("Address") = dtInfo.Rows(0)("Address")
            myTable.Rows(0)("OrderID") = dtInfo.Rows(0)("OrderID")
            myTable.Rows(0)("OrderDate") = dtInfo.Rows(0)("OrderDate")
            myTable.Rows(0)("DueDate") = dtInfo.Rows(0)("DueDate")
            myTable.Rows(0)("Notes") = txtNotes.Text & vbCrLf & dtInfo.Rows(0)("Notes")

        End If

        ' Stored as X;Y pairs, each value followed by ";" and rounded to 5 decimals: (12.3456789,
        ' 4) and (200, 4) give " 12.34568; 4; 200; 4;". XMLImport's loop relies on this trailing
        ' separator.
        If CrociniPosAng.Count > 0 Then
            Dim tempCPA As String
            For i As Integer = 0 To CrociniPosAng.Count - 1
                tempCPA &= Str(Math.Round(CrociniPosAng(i).X, 5)) & ";" & Str(Math.Round(CrociniPosAng(i).Y, 5)) & ";"
            Next
            myTable.Rows(0)("CMRelPos") = tempCPA
        End If


        ' Numbers element tables across all elements, giving ELEMENT-0000, ELEMENT-0001 and so on;
        ' Right keeps the last four digits.
        Dim cont = 0
        For Each pel As VStudioWDLL.PassElement In DirectCast(MyPassP, VStudioWDLL.Passepartout).PassElements
            ' Receives the position t of the first reading group that owns this element, not its
            ' IdLettura. XMLImport uses the value only as a grouping key, so groups survive the
            ' round trip but get new numbers.
            Dim idlet = ""
            If listaLetture.Count > 0 Then
                For t As Integer = 0 To listaLetture.Count - 1
                    ' Mark elements (CutIndex -100) are matched by their top-left corner against
                    ' CMList, either exactly or rounded to two decimals, which is the form
                    ' XMLImport stores. Other elements are matched by reference in PassList. With
                    ' no match, idlet stays empty.
                    If pel.CutIndex = -100 Then
                        If Not listaLetture(t).CMList.Find(Function(temp) temp = pel.bottomBoundsreal.TopLeft OrElse temp = New Point(CDbl(Format(pel.bottomBoundsreal.Left, "0.00")), CDbl(Format(pel.bottomBoundsreal.Top, "0.00")))) = Nothing Then
                            idlet = t
                            Exit For
                        End If
                    Else
                        If Not listaLetture(t).PassList.Find(Function(temp) temp Is pel) Is Nothing Then
                            idlet = t
                            Exit For
                        End If
                    End If
                Next
            End If

            ' Each figure of each aperture becomes its own table. XMLImport therefore turns an
            ' element with several apertures or figures into several single-figure elements that
            ' share the CutIndex and reading tag.
            For Each ape As VStudioWDLL.Apertura In pel.Apertures
                For Each fig As PathFigure In DirectCast(ape.GeoDraw.Geometry, PathGeometry).Figures
                    Dim myTableT As New DataTable
                    myTableT.TableName = "ELEMENT-" & Right("0000" & cont, 4)
                    DATASET.Tables.Add(myTableT)

                    myTableT.Columns.Add("Geometry")
                    myTableT.Columns.Add("ToolCode")
                    myTableT.Columns.Add("TypeOfCut")
                    myTableT.Columns.Add("Layer")
                    myTableT.Columns.Add("Text")
                    myTableT.Columns.Add("CutIndex")
                    myTableT.Columns.Add("CuttingGroup")
                    myTableT.Columns.Add("IdLettura")

                    myTableT.Rows.Add()
                    myTableT.Rows(0)("Geometry") = TrasformGeo.BuildGeometryString(fig, "0.0000000")
                    myTableT.Rows(0)("ToolCode") = ape.UtensileCode
                    ' The cut type is stored as an integer; XMLImport checks it with
                    ' LavorazioneValida before converting it back.
                    myTableT.Rows(0)("TypeOfCut") = CInt(ape.CutType)
                    myTableT.Rows(0)("Layer") = ape.Layer
                    myTableT.Rows(0)("CutIndex") = pel.CutIndex
                    myTableT.Rows(0)("CuttingGroup") = ape.CuttingGroup
                    myTableT.Rows(0)("IdLettura") = idlet
                    cont += 1
                Next
            Next
        Next

        ' The UI updates after writing sit in a Try that swallows errors, so a failure there still
        ' leaves the file written and the recent list updated.
        DATASET.WriteXml(path)
        addTo10Recent(path)
        Try
            frmI.dopNamePass.Content = path.Substring(path.LastIndexOf("\") + 1)
            CType(MyPassP, VStudioWDLL.Passepartout).Info = path
            Dima = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Order of work: reset state, read, check all element tables, pick the unit factor, size the
    ''' sheet, rebuild elements, build reading groups and theoretical marks, then refresh the
    ''' interface.
    ''' </summary>
    Private Sub XMLImport(ByVal FileToLoad As String)
        UltimoImportOk = False
        RegistraLastLoaded(FileToLoad)
        ' The lists are cleared and an undo step is recorded before the file is read, so a file
        ' that fails the checks still leaves them empty.
        listaLetture.Clear()
        listaPosTeoricheCrocini.Clear()
        UNDO = False
        addStepToUndoRedoList(True)
        CType(MyPassP, VStudioWDLL.Passepartout).FaceDownCut = False

        ' Table 0 is read as the GLOBAL header; every later table is one element, with its data in
        ' row 0.
        Dim myDataSet As New DataSet()
        myDataSet.ReadXmlSchema(FileToLoad)
        myDataSet.ReadXml(FileToLoad)

        ' All element tables are checked before any element is built. A bad layer, cut type or
        ' tool, or a tool that does not suit the cut, aborts with a message before the canvas gets
        ' anything; UNDO is set back to True on each exit.
        For i As Integer = 1 To myDataSet.Tables.Count - 1
            If Not VStudioClass.Utility.LayerValido(myDataSet.Tables(i).Rows(0)("Layer")) Then
                MsgBox(VStudioClass.SharedLingua.MLingua(36, "Layer non valido"))
                UNDO = True
                Exit Sub
            End If
            If Not VStudioClass.Utility.LavorazioneValida(myDataSet.Tables(i).Rows(0)("TypeOfCut")) Then
                MsgBox(VStudioClass.SharedLingua.MLingua(37, "Tipo lavorazione non valido"))
                UNDO = True
                Exit Sub
            End If
            If Not VStudioClass.Utility.ToolValido(myDataSet.Tables(i).Rows(0)("ToolCode"), ListaTool) Then
                MsgBox(VStudioClass.SharedLingua.MLingua(38, "Untesile non valido"))
                UNDO = True
                Exit Sub
            End If

            If Not VStudioClass.Utility.ToolELavCongrui(myDataSet.Tables(i).Rows(0)("ToolCode"), myDataSet.Tables(i).Rows(0)("TypeOfCut"), ListaTool) Then
                MsgBox(VStudioClass.SharedLingua.MLingua(39, "Tool e lavorazione non congrui"))
                UNDO = True
                Exit Sub
            End If

        Next

        ' Converts file lengths to the configured unit. The file unit is matched by substring in
        ' the order MM, INCH, CM, and a later match overrides an earlier one; an unlisted
        ' configured unit leaves 1. Example: file INCH, settings MM gives 25.4, so a width of 12
        ' becomes 304.8.
        Dim FATTORECONV As Double = 1
        If myDataSet.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("MM") Then
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then FATTORECONV = 1
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then FATTORECONV = 1 / 25.4
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then FATTORECONV = 0.1
        End If

        If myDataSet.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("INCH") Then
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then FATTORECONV = 25.4
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then FATTORECONV = 1
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then FATTORECONV = 2.54
        End If
        If myDataSet.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("CM") Then
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then FATTORECONV = 10
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then FATTORECONV = 1 / 2.54
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then FATTORECONV = 1
        End If

        ' Val reads the leading-space numbers that Str wrote; text that is not numeric gives 0.
        DirectCast(MyPassP, VStudioWDLL.Passepartout).Width = Val((myDataSet.Tables(0).Rows(0)("Width"))) * FATTORECONV
        DirectCast(MyPassP, VStudioWDLL.Passepartout).Height = Val(myDataSet.Tables(0).Rows(0)("Height")) * FATTORECONV
        DirectCast(MyPassP, VStudioWDLL.Passepartout).isBox = myDataSet.Tables(0).Rows(0)("IsBox")
        DirectCast(MyPassP, VStudioWDLL.Passepartout).Notes = myDataSet.Tables(0).Rows(0)("Notes")
        txtNotes.Text = DirectCast(MyPassP, VStudioWDLL.Passepartout).Notes

        lblMatHValue.Content = DirectCast(MyPassP, VStudioWDLL.Passepartout).Height
        lblMatWValue.Content = DirectCast(MyPassP, VStudioWDLL.Passepartout).Width
        ' A missing CMRelPos column throws and the error is swallowed, leaving the list empty
        ' because it was cleared first. " 1.5; 2;" splits into three parts, the last one empty, so
        ' the loop runs only for i = 0 and reads one pair; an unpaired trailing value is ignored.
        Try
            CrociniPosizioneRelativaAdAngoli.Clear()
            Dim temp As String() = myDataSet.Tables(0).Rows(0)("CMRelPos").ToString.Split(";"c)
            For i As Integer = 0 To temp.Length - 2 Step 2
                CrociniPosizioneRelativaAdAngoli.Add(New Point(Val(temp(i)) * FATTORECONV, Val(temp(i + 1)) * FATTORECONV))
            Next
        Catch ex As Exception

        End Try



        ' The canvas is sized and pending dispatcher work is run before any element is drawn
        ' against the new sheet size.
        CalcolaCanvasSize()
        DoEvents(Me.Dispatcher)

        For i As Integer = 1 To myDataSet.Tables.Count - 1
            UNDO = False
            Dim listTempG As New List(Of PathGeometry)
            ' The geometry is scaled by the factor while it is parsed; each table gives one
            ' geometry and single-entry layer, cut and tool lists.
            listTempG.Add(TrasformGeo.FromStringToGeo((myDataSet.Tables(i).Rows(0)("Geometry")), FATTORECONV))
            Dim ApperturaE As New V000(listTempG)
            Dim Layer As Integer = myDataSet.Tables(i).Rows(0)("Layer")
            Dim listaLayer As New List(Of Int16)
            listaLayer.Add(Layer)
            Dim TypeOfCut As New List(Of VStudioClass.EnumClass.TypeOfCut)
            TypeOfCut.Add(myDataSet.Tables(i).Rows(0)("TypeOfCut"))
            Dim UtensileCodeL As New List(Of String)
            UtensileCodeL.Add(myDataSet.Tables(i).Rows(0)("ToolCode"))

            ' These columns are optional: when a column is missing, the read throws and the value
            ' stays "".
            Dim CuttingGroup As String = ""
            Try
                CuttingGroup = myDataSet.Tables(i).Rows(0)("CuttingGroup")
            Catch ex As Exception

            End Try

            Dim idlet As String = ""
            Try
                idlet = myDataSet.Tables(i).Rows(0)("IdLettura")
            Catch ex As Exception

            End Try

            Dim NuovoElementcomp As New VStudioWDLL.PassElement(ApperturaE, listaLayer, TypeOfCut, UtensileCodeL, True, Nothing)
            Dim CutIndex As String = ""
            Try
                CutIndex = myDataSet.Tables(i).Rows(0)("CutIndex").ToString
            Catch ex As Exception

            End Try
            ' A numeric CutIndex other than -100 is copied; -100 or a non-numeric value becomes
            ' Nothing. A -100 is restored below only if the shape qualifies as a mark.
            If IsNumeric(CutIndex) AndAlso CutIndex <> -100 Then
                NuovoElementcomp.CutIndex = CutIndex
            Else
                NuovoElementcomp.CutIndex = Nothing
            End If
            NuovoElementcomp.Apertures(0).CuttingGroup = CuttingGroup

            If IsNumeric(CutIndex) AndAlso CutIndex = -100 Then

                ' Type "S" needs a rectangle and type "C" an ellipse or circle. Both sides are
                ' compared in millimetres with dimCrocino, rounded to 3 decimals, within 0.03:
                ' 5.02 against 5.00 is accepted, 5.04 is rejected. A rejected shape keeps CutIndex
                ' Nothing and its position is not recorded.
                If TipoCrocino = "S" Then
                    If IsRettangolo(DirectCast(NuovoElementcomp.Apertures(0).GeoDraw.Geometry, PathGeometry).Figures(0)) Then
                        If Math.Abs(Math.Round(FunzioniGeneriche.Millimetri(NuovoElementcomp.bottomBounds.Width), 3) - Math.Round(FunzioniGeneriche.Millimetri(dimCrocino), 3)) <= 0.03 Then
                            If Math.Abs(Math.Round(FunzioniGeneriche.Millimetri(NuovoElementcomp.bottomBounds.Height), 3) - Math.Round(FunzioniGeneriche.Millimetri(dimCrocino), 3)) <= 0.03 Then
                                NuovoElementcomp.CutIndex = -100
                                listaPosTeoricheCrocini.Add(New Point(NuovoElementcomp.Position.X, NuovoElementcomp.Position.Y))
                            End If
                        End If
                    End If
                ElseIf TipoCrocino = "C" Then
                    If IsEllisseOCerchio(DirectCast(NuovoElementcomp.Apertures(0).GeoDraw.Geometry, PathGeometry).Figures(0)) Then
                        If Math.Abs(Math.Round(FunzioniGeneriche.Millimetri(NuovoElementcomp.bottomBounds.Width), 3) - Math.Round(FunzioniGeneriche.Millimetri(dimCrocino), 3)) <= 0.03 Then
                            If Math.Abs(Math.Round(FunzioniGeneriche.Millimetri(NuovoElementcomp.bottomBounds.Height), 3) - Math.Round(FunzioniGeneriche.Millimetri(dimCrocino), 3)) <= 0.03 Then
                                NuovoElementcomp.CutIndex = -100
                                listaPosTeoricheCrocini.Add(New Point(NuovoElementcomp.Position.X, NuovoElementcomp.Position.Y))
                            End If
                        End If
                    End If
                End If

            End If
            ' Drawn and then added to the passepartout; the selection targets the newest canvas
            ' child, the one just drawn.
            NuovoElementcomp.Draw(CanvasPP, DirectCast(MyPassP, VStudioWDLL.Passepartout).Width, DirectCast(MyPassP, VStudioWDLL.Passepartout).Height, True)
            DirectCast(MyPassP, VStudioWDLL.Passepartout).PassElements.Add(NuovoElementcomp)
            SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), False, False)
            ' The first element with a given tag creates its Lettura. A mark is stored as its
            ' top-left corner, rounded to two decimals through Format, which matches the rounded
            ' lookup in XMLExport; any other element is stored by reference.
            If idlet <> "" Then
                Dim itemIdLet As Lettura = listaLetture.Find(Function(temp) temp.IdLettura = idlet)
                If itemIdLet Is Nothing Then
                    itemIdLet = New Lettura
                    itemIdLet.IdLettura = idlet
                    If NuovoElementcomp.CutIndex = -100 Then
                        itemIdLet.CMList.Add(New Point(Format(NuovoElementcomp.bottomBoundsreal.Left, "0.00"), Format(NuovoElementcomp.bottomBoundsreal.Top, "0.00")))
                    Else
                        itemIdLet.PassList.Add(NuovoElementcomp)
                    End If
                    listaLetture.Add(itemIdLet)
                Else
                    If NuovoElementcomp.CutIndex = -100 Then

                        itemIdLet.CMList.Add(New Point(Format(NuovoElementcomp.bottomBoundsreal.Left, "0.00"), Format(NuovoElementcomp.bottomBoundsreal.Top, "0.00")))
                    Else
                        itemIdLet.PassList.Add(NuovoElementcomp)
                    End If
                End If

            End If

        Next

        ' Each group's marks become their bounding corners, with the smaller Y named bottom. Marks
        ' at (10,10), (90,12), (88,50) and (11,48) give BL (10,10), BR (90,10), TR (90,50) and TL
        ' (10,50). A group with no marks keeps the starting values, giving BL (100000,100000).
        If listaLetture.Count > 0 Then
            For Each itemLett As Lettura In listaLetture
                itemLett.CMList.Sort(Function(p1, p2) Math.Sqrt(p1.X ^ 2 + p1.Y ^ 2).CompareTo(Math.Sqrt(p2.X ^ 2 + p2.Y ^ 2)))
                Dim leftC As Double = 100000
                Dim rightC As Double = -100000
                Dim topC As Double = 100000
                Dim bottomC As Double = -100000
                For Each itemCM As Point In itemLett.CMList
                    If itemCM.X < leftC Then
                        leftC = itemCM.X
                    End If
                    If itemCM.Y < topC Then
                        topC = itemCM.Y
                    End If
                    If itemCM.X > rightC Then
                        rightC = itemCM.X
                    End If
                    If itemCM.Y > bottomC Then
                        bottomC = itemCM.Y
                    End If
                Next

                Dim TL As New Point(leftC, bottomC)
                Dim BL As New Point(leftC, topC)
                Dim TR As New Point(rightC, bottomC)
                Dim BR As New Point(rightC, topC)

                itemLett.CMList.Clear()
                itemLett.CMList.Add(BL)
                itemLett.CMList.Add(BR)
                itemLett.CMList.Add(TR)
                itemLett.CMList.Add(TL)

                ' BL serves as the sort key: groups are ordered by the distance of BL from the
                ' origin, so a group with no marks sorts last.
                itemLett.PosizionePrimoCrocinoPersort = BL
            Next

            listaLetture.Sort(Function(p1, p2) Math.Sqrt(p1.PosizionePrimoCrocinoPersort.X ^ 2 + p1.PosizionePrimoCrocinoPersort.Y ^ 2).CompareTo(Math.Sqrt(p2.PosizionePrimoCrocinoPersort.X ^ 2 + p2.PosizionePrimoCrocinoPersort.Y ^ 2)))

        End If
        AggiornaStatusBar()
        DeselectAll()

        ' The theoretical marks are sorted by distance from the origin. With four or more, they
        ' are replaced by their four bounding corners in the same BL, BR, TR, TL order; three or
        ' fewer stay as sorted positions.
        listaPosTeoricheCrocini.Sort(Function(p1, p2) Math.Sqrt(p1.X ^ 2 + p1.Y ^ 2).CompareTo(Math.Sqrt(p2.X ^ 2 + p2.Y ^ 2)))

        If listaPosTeoricheCrocini.Count > 3 Then
            Dim leftC As Double = 100000
            Dim rightC As Double = -100000
            Dim topC As Double = 100000
            Dim bottomC As Double = -100000

            For Each pel In listaPosTeoricheCrocini
                If pel.X < leftC Then
                    leftC = pel.X
                End If
                If pel.Y < topC Then
                    topC = pel.Y
                End If
                If pel.X > rightC Then
                    rightC = pel.X
                End If
                If pel.Y > bottomC Then
                    bottomC = pel.Y
                End If
            Next
            Dim TL As New Point(leftC, bottomC)
            Dim BL As New Point(leftC, topC)
            Dim TR As New Point(rightC, bottomC)
            Dim BR As New Point(rightC, topC)

            listaPosTeoricheCrocini.Clear()
            listaPosTeoricheCrocini.Add(BL)
            listaPosTeoricheCrocini.Add(BR)
            listaPosTeoricheCrocini.Add(TR)
            listaPosTeoricheCrocini.Add(TL)

        End If
        DirectCast(MyPassP, VStudioWDLL.Passepartout).Info = FileToLoad
        Dima = False
        AggiornaInterfaccia()
        AggiornacboSelectCutType()
        ' UNDO is set back to True only after every element has been added.
        UNDO = True
        SetZindex()
        addTo10Recent(FileToLoad)
        UltimoImportOk = True
        ' Same UI update as in XMLExport; errors here are swallowed after UltimoImportOk is
        ' already True.
        Try
            dopNamePass.Content = FileToLoad.Substring(FileToLoad.LastIndexOf("\") + 1)
            CType(MyPassP, VStudioWDLL.Passepartout).Info = FileToLoad
            Dima = False
        Catch ex As Exception

        End Try
        ' When the panel is enabled, border reading is switched on only if there are no reading
        ' groups and there are relative mark positions, or no elements, or no accepted marks;
        ' otherwise it is switched off.
        If StackPanelModo.IsEnabled = True Then
            If listaLetture.Count = 0 And (CrociniPosizioneRelativaAdAngoli.Count <> 0 Or DirectCast(MyPassP, VStudioWDLL.Passepartout).PassElements.Count = 0 Or listaPosTeoricheCrocini.Count = 0) Then
                AttivaLetturaBordi(True, True)
            Else
                AttivaLetturaBordi(False, False)
            End If
        End If

    End Sub


End Class
