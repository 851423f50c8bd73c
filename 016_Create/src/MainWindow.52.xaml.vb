' Imports a fixed-format FU2 text file as passepartout elements, prints and saves print copies of
' the current passepartout, and redraws selected measure elements. The FU2 import reads a header,
' then the panel size, then one block of values per aperture. Each block becomes a PassElement
' appended to MyPassP, and the result is saved to the VDS path. Printing serialises MyPassP
' through SalvaPerPrint into a DataSet XML file before the print dialog opens. The two measure
' handlers share one sequence: remember the old size and rotation, delete the selected element,
' redraw it, then restore the cut index and rotation. UNDO stays false while they rebuild and is
' set back to true at the end.
Imports VStudioClass
Imports Microsoft.Win32
Imports System.IO
Imports System.Printing
Imports System.Windows
Imports System.Windows.Media
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "GESTIONE MENU FILE"



    ''' <summary>
    ''' Elements are appended to whatever MyPassP already holds; nothing here clears its
    ''' PassElements first. Every length read from the file goes through ConvertUM with the unit
    ''' from the header. The unit is "mm" only when that line is exactly MILLIMETRI, and any other
    ''' text is treated as inches.
    ''' </summary>
    Private Sub VDSFromFU2(ByVal PathFU2 As String, ByVal PathVDS As String)
        ' SCARICA IL FILE FU$ 
        Dim Filenum As Integer
        Dim InputString, Notes As String
        ' PARAMETRI 
        Dim num_colonne As Integer
        Dim num_tracciati As Integer
        Dim tracciato_attivo As Integer
        ' VARIABLI Da ASSEGNARE NELLO STEP 
        Dim Posxsh As Double
        Dim Posysh As Double
        Dim tipologiaT As Integer
        Dim dβ As Integer
        Dim dγ As Integer
        Dim mk As Integer
        Dim toolcode As Integer
        Dim Valore As Double
        Dim Posx, Posy As Double
        Dim Geom As PathGeometry
        Dim Fig As PathFigure
        Dim PosxS As Double
        Dim PosyS As Double
        Dim PosX1 As Double
        Dim PosY1 As Double
        Dim ValoreCoord As Double

        ' If the file has no RIGHE_INDICI line, 26 is used as the highest value index, so each
        ' record reads 27 values (indices 0 to 26).
        Notes = ""
        num_colonne = 26
        Try

            Filenum = FreeFile()
            ' APRE IL FILE PER LETTURA 
            FileOpen(Filenum, PathFU2, OpenMode.Input)
            'legge l'intestazione 
            InputString = LineInput(Filenum).Replace("""", "")  ' legge gli indici 
            If InputString.StartsWith(";") Then
                Notes = Microsoft.VisualBasic.Right(InputString, Len(InputString) - 1) ' salva le note 
                InputString = LineInput(Filenum).Replace("""", "")  ' legge gli indici 
            End If
            If (InputString.StartsWith("*")) Then InputString = LineInput(Filenum).Replace("""", "")  ' legge gli indici 
            If InputString.StartsWith("RIGHE_INDICI=") Then
                ' The last two characters become the count through an implicit conversion, so
                ' "RIGHE_INDICI=30" gives 30. A one-digit count would bring the '=' into the
                ' string and make the conversion fail.
                num_colonne = Microsoft.VisualBasic.Right(InputString, 2)
                InputString = LineInput(Filenum).Replace("""", "")  ' legge l'unità di misura 
            End If

            ' These are the first two values after the unit line: panel width, then height. Both
            ' are converted before they are stored on MyPassP.
            FileSystem.Input(Filenum, Posxsh)  ' dimensioni del pannllo o del box 
            Posxsh = ConvertUM(IIf(InputString = "MILLIMETRI", "mm", "inch"), Posxsh)
            FileSystem.Input(Filenum, Posysh)
            Posysh = ConvertUM(IIf(InputString = "MILLIMETRI", "mm", "inch"), Posysh)
            MyPassP.Width = Posxsh
            MyPassP.Height = Posysh
            MyPassP.Notes = Notes
            MyPassP.Path = PathVDS
            MyPassP.UM = VSettings.UM

            ' legge il numero di tracciati 
            num_tracciati = LineInput(Filenum)
            ' Each record is a fixed run of num_colonne+1 values followed by its points. Only the
            ' listed indices are kept and the others are read and thrown away, so the column count
            ' must match the file or every later value shifts.
            For tracciato_attivo = 1 To num_tracciati
                For contatore = 0 To num_colonne
                    FileSystem.Input(Filenum, Valore)
                    Select Case contatore

                        Case 2  ' inserisce la posizione x relativa 
                            PosxS = ConvertUM(IIf(InputString = "MILLIMETRI", "mm", "inch"), Valore)
                        Case 6  ' inserisce la posizione y relativa 
                            PosyS = ConvertUM(IIf(InputString = "MILLIMETRI", "mm", "inch"), Valore)
                        Case 8  '  posizione  dell'apertura 
                            tipologiaT = Valore
                        Case 10  ' numero punti che compongono l'apertura 
                            dβ = Valore
                        Case 17  ' layer 
                            dγ = Valore
                        Case 18  ' tipo di offsett  
                            mk = Valore
                        ' Index 29 is reached only when the header declares at least 29. Otherwise
                        ' toolcode keeps its earlier value, which is 0 for the first record and
                        ' maps to the default tool below.
                        Case 29  ' tool 
                            toolcode = Valore
                    End Select
                Next
                Geom = New Windows.Media.PathGeometry
                Fig = New Windows.Media.PathFigure
                ' Each point takes exactly 8 values. Indices 0 and 1 are a start point and indices
                ' 5 and 6 an end point, and the rest are skipped. With dβ = 0 nothing is read and
                ' the figure stays empty.
                For contatore = 1 To dβ
                    ' Legge le coordinate di una apertura 
                    For contatore2 = 0 To 7
                        FileSystem.Input(Filenum, ValoreCoord)
                        Select Case contatore2
                            Case 0  '  inserisce la posizione x relativa 
                                PosX = ConvertUM(IIf(InputString = "MILLIMETRI", "mm", "inch"), ValoreCoord)

                            Case 1  ' inserisce la posizione y relativa 
                                PosY = ConvertUM(IIf(InputString = "MILLIMETRI", "mm", "inch"), ValoreCoord)
                            Case 5
                                Posx1 = ConvertUM(IIf(InputString = "MILLIMETRI", "mm", "inch"), ValoreCoord)
                            Case 6
                                Posy1 = ConvertUM(IIf(InputString = "MILLIMETRI", "mm", "inch"), ValoreCoord)

                        End Select
                    Next
                    ' Only the first point's start coordinates are used, as the figure start.
                    ' Every point then adds a straight segment to its own end coordinates, so a
                    ' record with three points gives a start plus three lines.
                    If contatore = 1 Then
                        Fig.StartPoint = New Windows.Point(PosX, PosY)
                    End If
                    Fig.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Posx1, Posy1), True))
                Next
                Geom.Figures.Add(Fig)

                Dim geos As New List(Of System.Windows.Media.PathGeometry)

                geos.Add(Geom)

                Dim MyVec As New _0_WPFLibrary.V000(geos)
                ' The record's offsets at indices 2 and 6 place the whole geometry, so the point
                ' coordinates are relative to this position.
                MyVec.Position = New Windows.Point(PosxS, PosyS)

                Dim MyLayers As New List(Of Short)
                ' The file layer is stored plus one, so file layer 0 becomes layer 1.
                MyLayers.Add(dγ + 1)

                Dim MyTypeOfCut As New List(Of VStudioClass.EnumClass.TypeOfCut)
                ' Code 0 gives Pencil, 2 gives Mill and any other value gives Normal. A second
                ' Normal entry is always appended after it, so each imported element carries two
                ' cut types.
                If tipologiaT = 0 Then
                    MyTypeOfCut.Add(VStudioClass.EnumClass.TypeOfCut.Pencil)
                Else
                    If tipologiaT = 2 Then
                        MyTypeOfCut.Add(VStudioClass.EnumClass.TypeOfCut.Mill)
                    Else
                        MyTypeOfCut.Add(VStudioClass.EnumClass.TypeOfCut.Normal)
                    End If
                End If
                MyTypeOfCut.Add(VStudioClass.EnumClass.TypeOfCut.Normal)

                Dim MyTool As String
                ' Codes 1 to 9 map to fixed tool code strings. Any other value, including 0, falls
                ' back to FunzioniGeneriche.GetDefautlToolCode.
                Select Case toolcode
                    Case 1
                        MyTool = "T90WHITE"
                    Case 2
                        MyTool = "T40GREEN"
                    Case 3
                        MyTool = "T45RED"
                    Case 4
                        MyTool = "T45BLUE"
                    Case 5
                        MyTool = "TEMBVIOLET"
                    Case 6
                        MyTool = "T90YELLOW"
                    Case 7
                        MyTool = "TPENGOLD"
                    Case 8
                        MyTool = "T90GREY"
                    Case 9
                        MyTool = "TFOLDBROWN"
                    Case Else
                        MyTool = FunzioniGeneriche.GetDefautlToolCode
                End Select

                Dim MyToolCodes As New List(Of String)
                MyToolCodes.Add(MyTool)

                Dim Mype As New PassElement(MyVec, MyLayers, MyTypeOfCut, MyToolCodes)
                ' The offset type read at index 18 is kept as the element's cut index.
                Mype.CutIndex = mk
                MyPassP.PassElements.Add(Mype)
            Next
            FileClose(Filenum)
            ' The save runs only after the whole file has been read. On an error the file is
            ' closed and a message is shown, but elements already added stay in MyPassP and
            ' nothing is saved.
            Salva(MyPassP.Path)
        Catch ex As Exception
            FileClose(Filenum)
            MsgBox("FU2 import:" & ex.Message)
        End Try

    End Sub

#End Region


#Region "STAMPE"
    Private Sub mnuItemPrint_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemPrint.Click
        ' stampa del passepartout 

        Dim MyFrmPrint As New frmPrint()

        ' The margins given to the print form are the distances from the selection bounds to the
        ' panel edges. For example, width 500 with a bound right edge of 450 gives r = 50.
        Dim Area As Rect = MultiSelectBoundReal(True)

        MyFrmPrint.l = Area.Left
        MyFrmPrint.b = Area.Top
        MyFrmPrint.r = MyPassP.Width - Area.Right
        MyFrmPrint.t = MyPassP.Height - Area.Bottom

        Dim title As String = "..."
        If MyPassP.Path <> "" Then
            title = MyPassP.Path
            ' Keeps only the file name after the last backslash, upper-cased and without .VDS, so
            ' "...\frame.vds" gives "FRAME". An empty path leaves the title as "...".
            title = title.Substring(title.LastIndexOf("\") + 1, title.Length - title.LastIndexOf("\") - 1).ToUpper.Replace(".VDS", "")
        End If
        MyFrmPrint.title = title
        ' The print copy goes to PrintPass.vds under PathSettings. SalvaPerPrint leaves
        ' MyPassP.Path unchanged for that name, so the document keeps its own path.
        SalvaPerPrint(PathSettings & "\PrintPass.vds")

        ' The main window is collapsed while the modal print form is open and shown again once it
        ' closes.
        Me.Visibility = Windows.Visibility.Collapsed
        MyFrmPrint.ShowDialog()
        Me.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Runs only when the first selected element has template code S998. The element is deleted and
    ''' redrawn as an "R" measure at its old size, position, cut index and rotation.
    ''' </summary>
    Private Sub rdbMisureR_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdbMisureR.Click
        ' disegna la misura  al rifile  
        If SelectedPassElements(0).TemplateCode <> "S998" Then Exit Sub

        ' DynamicOutside is turned off during the rebuild and restored from OldDyn at the end.
        Dim OldDyn As Boolean = VSettings.DynamicOutside
        VSettings.DynamicOutside = False

        ' One undo step is recorded before any change, and UNDO is then held false so the delete
        ' and redraw below do not record steps of their own.
        addStepToUndoRedoList(True)

        UNDO = False

        Dim oldW, oldH As Double
        ' The template size is read before UpdateTemplateGeometry runs, so the redraw uses these
        ' earlier values.
        oldW = SelectedPassElements(0).ObjTemplate.width
        oldH = SelectedPassElements(0).ObjTemplate.height

        SelectedPassElements(0).UpdateTemplateGeometry()
        SelectedPassElements(0).UpdatePositionAndBounds()

        Dim AddPoint As Windows.Point = New Windows.Point

        Dim NumTool As Integer = SelectedPassElements(0).CutIndex

        ' The top-left corner of the first aperture's bounds is the anchor for the redrawn
        ' measure. This needs at least one aperture.
        Dim Rct As Rect = _0_WPFLibrary.TrasformGeo.FiguresBound(CType(SelectedPassElements(0).Apertures(0).GeoDraw.Geometry, Windows.Media.PathGeometry), 0)

        AddPoint = New Windows.Point(Rct.Left, Rct.Top)

        Dim MyLayers As New List(Of Short)
        Dim MyTypeOfCut As New List(Of VStudioClass.EnumClass.TypeOfCut)
        Dim MyToolCodes As New List(Of String)
        Dim MyDistances As New List(Of Double)

        For Each o As Apertura In SelectedPassElements(0).Apertures
            MyLayers.Add(o.Layer)
            MyToolCodes.Add(o.UtensileCode)
            MyTypeOfCut.Add(o.CutType)
        Next

        For Each d As Double In SelectedPassElements(0).ObjTemplate.distances
            MyDistances.Add(d)
        Next

        Dim Ror As Double = SelectedPassElements(0).RotationAngle

        cmdElimina_Click(Me, Nothing)
        ' UNDO is forced false again after the delete, before DrawMisurino adds the replacement.
        UNDO = False
        DrawMisurino("R", oldW, oldH, AddPoint.X, AddPoint.Y)
        ' The new measure is taken to be the last element in PassElements, so DrawMisurino must
        ' append it there.
        MyPassP.PassElements(MyPassP.PassElements.Count - 1).CutIndex = NumTool

        ' ripristina la rotazione 
        If Ror <> 0 Then
            MyPassP.PassElements(MyPassP.PassElements.Count - 1).RotationAngle = Ror
            MyPassP.PassElements(MyPassP.PassElements.Count - 1).Rotate(Ror)
            ' The rotated element's UI element, taken as the last child of CanvasPP, is moved back
            ' to the anchor point.
            PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), AddPoint)
        End If

        AggiornaInterfaccia()

        VSettings.DynamicOutside = OldDyn
        UNDO = True
    End Sub

    ''' <summary>
    ''' Same sequence as rdbMisureR_Click, but for template S999, redrawn as an "L" measure.
    ''' </summary>
    Private Sub rdbMisureL_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles rdbMisureL.Click
        ' disegna la misura  al rifile  
        If SelectedPassElements(0).TemplateCode <> "S999" Then Exit Sub

        Dim OldDyn As Boolean = VSettings.DynamicOutside
        VSettings.DynamicOutside = False

        addStepToUndoRedoList(True)

        UNDO = False

        Dim oldW, oldH As Double
        oldW = SelectedPassElements(0).ObjTemplate.width
        oldH = SelectedPassElements(0).ObjTemplate.height

        SelectedPassElements(0).UpdateTemplateGeometry()
        SelectedPassElements(0).UpdatePositionAndBounds()

        Dim AddPoint As Windows.Point = New Windows.Point

        Dim NumTool As Integer = SelectedPassElements(0).CutIndex

        Dim Rct As Rect = _0_WPFLibrary.TrasformGeo.FiguresBound(CType(SelectedPassElements(0).Apertures(0).GeoDraw.Geometry, Windows.Media.PathGeometry), 0)

        AddPoint = New Windows.Point(Rct.Left, Rct.Top)

        Dim MyLayers As New List(Of Short)
        Dim MyTypeOfCut As New List(Of VStudioClass.EnumClass.TypeOfCut)
        Dim MyToolCodes As New List(Of String)
        Dim MyDistances As New List(Of Double)

        For Each o As Apertura In SelectedPassElements(0).Apertures
            MyLayers.Add(o.Layer)
            MyToolCodes.Add(o.UtensileCode)
            MyTypeOfCut.Add(o.CutType)
        Next

        For Each d As Double In SelectedPassElements(0).ObjTemplate.distances
            MyDistances.Add(d)
        Next

        Dim Ror As Double = SelectedPassElements(0).RotationAngle

        cmdElimina_Click(Me, Nothing)
        UNDO = False
        DrawMisurino("L", oldW, oldH, AddPoint.X, AddPoint.Y)
        MyPassP.PassElements(MyPassP.PassElements.Count - 1).CutIndex = NumTool

        ' ripristina la rotazione 
        If Ror <> 0 Then
            MyPassP.PassElements(MyPassP.PassElements.Count - 1).RotationAngle = Ror
            MyPassP.PassElements(MyPassP.PassElements.Count - 1).Rotate(Ror)
            PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), AddPoint)
        End If

        AggiornaInterfaccia()

        VSettings.DynamicOutside = OldDyn
        UNDO = True
    End Sub

    ''' <summary>
    ''' Writes MyPassP as DataSet XML with one "Passepartout" table and, for each element id, a
    ''' "PassElement-id-" table and a "Template-id-" table. Each aperture also gets an
    ''' "Apertura-id-n" table, where n counts from 0 within its element. Every table has a single
    ''' row.
    ''' </summary>
    Private Sub SalvaPerPrint(ByVal path As String)


        MyPassP.Notes = txtNotes.Text
        ' MyPassP.Path is left unchanged when saving to AppPass.vds (case-sensitive check) or
        ' printpass.vds (any case). The Path column below still records the target path.
        If (Not (path.EndsWith("AppPass.vds")) And Not (path.ToLower.EndsWith("printpass.vds"))) Then
            MyPassP.Path = path
        End If
        Dim ris As New DataSet
        Dim Tabella As New DataTable
        Tabella.TableName = "Passepartout"
        ris.Tables.Add(Tabella)
        Tabella.Columns.Add("width")
        Tabella.Columns.Add("Height")
        Tabella.Columns.Add("Notes")
        Tabella.Columns.Add("Path")
        Tabella.Columns.Add("UM")
        Tabella.Columns.Add("IsBox")
        Tabella.Rows.Add()
        ' Str writes numbers with a period as the decimal separator whatever the system culture.
        Tabella.Rows(0).Item("width") = Str(MyPassP.Width)
        Tabella.Rows(0).Item("height") = Str(MyPassP.Height)
        Tabella.Rows(0).Item("Notes") = MyPassP.Notes
        Tabella.Rows(0).Item("Path") = path
        Tabella.Rows(0).Item("UM") = VSettings.UM
        Tabella.Rows(0).Item("IsBox") = MyPassP.isBox

        Dim id As Integer = 0
        For Each Mype As PassElement In MyPassP.PassElements
            Dim Tabella2 As New DataTable
            Tabella2.TableName = ("PassElement-" + CStr(id) + "-")
            ris.Tables.Add(Tabella2)
            Tabella2.Columns.Add("PelId")
            Tabella2.Columns.Add("Name")
            Tabella2.Columns.Add("OriginalTopSize")
            Tabella2.Columns.Add("OriginalBottomSize")
            Tabella2.Columns.Add("OriginalPosition")
            Tabella2.Columns.Add("TemplateCode")
            Tabella2.Columns.Add("Position")
            Tabella2.Columns.Add("Acceleration")
            Tabella2.Columns.Add("Speed")
            Tabella2.Columns.Add("LiftBlade")
            Tabella2.Columns.Add("MyType")
            Tabella2.Columns.Add("TopBoundsReal")
            Tabella2.Columns.Add("BottomBoundsReal")
            Tabella2.Columns.Add("Groups")
            Tabella2.Columns.Add("VMirrored")
            Tabella2.Columns.Add("OMirrored")
            Tabella2.Columns.Add("NumeroAperture")
            Tabella2.Columns.Add("RotationAngle")
            Tabella2.Columns.Add("CutIndex")
            Tabella2.Columns.Add("InfoLabel")
            Tabella2.Columns.Add("VCutAlignment")
            Tabella2.Columns.Add("OvalOvercut") ' 28 03 2023 oval overcut 

            Tabella2.Rows.Add()

            Tabella2.Rows(0).Item("PelID") = id
            Tabella2.Rows(0).Item("Name") = Mype.Name
            ' Points, sizes and bounds are stored as XAML strings from XamlWriter.Save, one per
            ' cell.
            Tabella2.Rows(0).Item("OriginalTopSize") = System.Windows.Markup.XamlWriter.Save(Mype.OriginalTopSize)
            Tabella2.Rows(0).Item("OriginalBottomSize") = System.Windows.Markup.XamlWriter.Save(Mype.OriginalBottomSize)
            Tabella2.Rows(0).Item("OriginalPosition") = System.Windows.Markup.XamlWriter.Save(Mype.OriginalPosition)
            Tabella2.Rows(0).Item("TemplateCode") = Mype.TemplateCode
            Tabella2.Rows(0).Item("Position") = System.Windows.Markup.XamlWriter.Save(Mype.Position)
            Tabella2.Rows(0).Item("Acceleration") = Mype.Acceleration
            Tabella2.Rows(0).Item("Speed") = Mype.Speed
            Tabella2.Rows(0).Item("LiftBlade") = Mype.LiftBlade
            Tabella2.Rows(0).Item("MyType") = Mype.MyType
            Tabella2.Rows(0).Item("TopBoundsReal") = System.Windows.Markup.XamlWriter.Save(Mype.TopBoundsReal)
            Tabella2.Rows(0).Item("BottomBoundsReal") = System.Windows.Markup.XamlWriter.Save(Mype.bottomBoundsreal)
            ' Group ids are joined with ';', so groups 2 and 5 are stored as "2;5" and no groups
            ' as an empty string.
            Tabella2.Rows(0).Item("Groups") = String.Join(";", Mype.Groups.ConvertAll(Function(i) i.ToString()).ToArray())
            Tabella2.Rows(0).Item("VMirrored") = Mype.VMirrored
            Tabella2.Rows(0).Item("OMirrored") = Mype.OMirrored
            Tabella2.Rows(0).Item("NumeroAperture") = Mype.Apertures.Count
            Tabella2.Rows(0).Item("RotationAngle") = Str(Mype.RotationAngle)
            Tabella2.Rows(0).Item("CutIndex") = Mype.CutIndex
            Tabella2.Rows(0).Item("InfoLabel") = Mype.InfoLabel
            Tabella2.Rows(0).Item("VCutAlignment") = Mype.VCutAlignment
            Tabella2.Rows(0).Item("OvalOvercut") = Mype.OvalOvercut

            Dim Tabella3 As New DataTable
            Tabella3.TableName = ("Template-" + CStr(id) + "-")
            ris.Tables.Add(Tabella3)
            ' The template's columns and values are filled by salvaCase from the element and its
            ' id.
            _0_WPFLibrary.CaricaESalva.salvaCase(Tabella3, Mype, id)

            Dim ApId As Integer = 0

            For Each Ap As Apertura In Mype.Apertures
                Dim Tabella4 As New DataTable
                Tabella4.TableName = "Apertura-" + CStr(id) + "-" + CStr(ApId)
                ris.Tables.Add(Tabella4)
                Tabella4.Columns.Add("PelID")
                Tabella4.Columns.Add("GeoDraw")
                Tabella4.Columns.Add("GeoDrawVideo")
                Tabella4.Columns.Add("Layer")
                Tabella4.Columns.Add("CutType")
                Tabella4.Columns.Add("UtensileCode")
                Tabella4.Columns.Add("Number")
                Tabella4.Rows.Add()

                Tabella4.Rows(0).Item("PelID") = id
                Tabella4.Rows(0).Item("GeoDraw") = System.Windows.Markup.XamlWriter.Save(Ap.GeoDraw)
                Tabella4.Rows(0).Item("GeoDrawVideo") = System.Windows.Markup.XamlWriter.Save(Ap.GeoDrawVideo)
                Tabella4.Rows(0).Item("Layer") = Ap.Layer
                ' The cut type is stored as its integer value, not its name.
                Tabella4.Rows(0).Item("CutType") = CInt(Ap.CutType)
                Tabella4.Rows(0).Item("UtensileCode") = Ap.UtensileCode
                Tabella4.Rows(0).Item("Number") = Ap.Number
                ApId = ApId + 1

            Next
            id = id + 1
        Next
        ris.WriteXml(path)


    End Sub
#End Region

#Region "DISEGNO MISURINI"

    Private Sub mnuItemRuler_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemRuler.Click
        ' The measure is drawn at the left and bottom borders. Its size is half of what the
        ' borders leave. For example, width 500 with left and right borders of 50 gives (500 -
        ' 100) / 2 = 200. CDbl throws if a border box does not hold a number.
        DrawMisurino("R", (MyPassP.Width - (CDbl(updLeftB.Text) + CDbl(updRightB.Text))) / 2, (MyPassP.Height - (CDbl(updTopB.Text) + CDbl(updBottomB.Text))) / 2, CDbl(updLeftB.Text), CDbl(updBottomB.Text))
    End Sub
#End Region

#Region "EXPORT PLT"

    Private Sub mnuItemExportPLT_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles mnuItemExportPLT.Click
        ' The main window is hidden while the modal export form is open and shown again once it
        ' closes.
        Me.Visibility = Windows.Visibility.Hidden
        Dim frm As New frmExportPlt
        frm.ShowDialog()
        Me.Visibility = Windows.Visibility.Visible
    End Sub

#End Region

End Class
