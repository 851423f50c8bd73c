' Edits the float mats of a passepartout through a tree with one node per cutting layer, each
' holding float items and an "Add..." entry. On load the tree is built from the openings and
' Floats of ActPassp. Edits then act only on tree items, through frmEditFloat. OK or Cut parses
' the tree back into FloatMat objects by reading their header text and copies that list into
' ActPassp.Floats. Cut also turns each float into inset cutting geometry with ClipperLib (union,
' then negative offset) inside a new passepartout, writes it as DataSet XML, and brings forward or
' starts an external cutting executable. Callers read OK to learn whether the dialog ended through
' OK or Cut.
Imports System.Windows
Imports VStudioClass
Imports System.Windows.Controls
Imports System.Windows.Media
Imports ClipperLib
Imports System
Imports System.Windows.Threading

''' <summary>
''' Logica di interazione per frmFloatMats.xaml
''' </summary>
Partial Public Class frmFloatMats
    Inherits Window

    ''' <summary>
    ''' After load this is the same List instance as ActPassp.Floats, because AggiornaTreeView
    ''' assigns the reference, so sorting or clearing it also changes the passepartout's own list.
    ''' </summary>
    Public lstFM As New List(Of FloatMat)
    ''' <summary>
    ''' Must be set by the caller before the window loads, because the tree is built from it in
    ''' Window_Loaded.
    ''' </summary>
    Public ActPassp As Passepartout
    ''' <summary>
    ''' Set to True by OK and Cut and to False by Cancel. Closing the window any other way leaves it
    ''' at its default of False.
    ''' </summary>
    Public OK As Boolean
    ''' <summary>
    ''' Filled by GeneraPassFloatMat and saved by cmdCut_Click. It holds only the generated float
    ''' cut elements, not the openings of ActPassp.
    ''' </summary>
    Private NewPassp As Passepartout



    ''' <summary>
    ''' The tree is built from ActPassp here, so that field must already be assigned when the window
    ''' is shown.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'traduco
        Lingua.ImpostaLingua(Me, Me.Title)

        AggiornaTreeView()
    End Sub

    ''' <summary>
    ''' Builds one top node per layer plus a node for layer 0. For example, openings on layers 1 and
    ''' 2 give layers [0,1,2]. In normal order UNCUTTABLE holds floats of layer 0 and LAYER 1 holds
    ''' floats of layer 1, each followed by Add. LAYER 2, the last node, gets no children.
    ''' </summary>
    Private Sub AggiornaTreeView()
        ' Sorting lstFM below therefore reorders ActPassp.Floats in place, even if the dialog is
        ' later cancelled.
        lstFM = ActPassp.Floats

        Dim listalayer As New List(Of Integer)

        ' The list comes back in first-seen order, so it is sorted here before use.
        listalayer = LayerPresentiPass(ActPassp)
        ' Layer 0 gets the UNCUTTABLE node, so floats can sit below the first real layer.
        listalayer.Add(0) ' roba fixa
        'lo ordino
        listalayer.Sort(Function(ui1, ui2) ui1.CompareTo(ui2))

        'aggiungo i numeri delle selezioni
        If VariabiliGlobali.VSettings.ReversedLayer Then
            ' Reversed mode shows the highest layer first. Floats are sorted by layer and then
            ' ProgLayer, both descending, so the child order matches the top-down display.
            listalayer.Reverse()
            lstFM.Sort(Function(f1, f2) CompareFloatMatDESC(f1, f2))
        Else
            lstFM.Sort(Function(f1, f2) CompareFloatMatASC(f1, f2))
        End If

        Dim NewTreeItem As TreeViewItem
        For ii = 0 To listalayer.Count - 1
            NewTreeItem = New TreeViewItem
            If listalayer(ii) = 0 Then
                NewTreeItem.Header = "UNCUTTABLE"
            Else
                NewTreeItem.Header = "LAYER " & listalayer(ii)

            End If
            ' Layer nodes are forced open and cannot be selected (see AnnullaCollapsed and
            ' AnnullaSelected), so a selected item is always a child of a layer node.
            NewTreeItem.IsExpanded = True
            NewTreeItem.Style = Nothing
            NewTreeItem.FontWeight = FontWeights.Bold
            NewTreeItem.FontSize = 14
            NewTreeItem.Foreground = New SolidColorBrush(Colors.White)

            AddHandler NewTreeItem.Collapsed, AddressOf AnnullaCollapsed
            AddHandler NewTreeItem.Selected, AddressOf AnnullaSelected

            ''eventuali float matrix
            If ii <> listalayer.Count - 1 Then
                If VariabiliGlobali.VSettings.ReversedLayer Then
                    If ii <> listalayer.Count - 1 Then
                        ' In reversed mode the Add entry is placed before the floats, matching
                        ' AddFloat, which inserts new Add entries at index 0 in this mode.
                        Dim NewTreeItemADD As New TreeViewItem
                        NewTreeItemADD.Header = "Add..."
                        NewTreeItemADD.Name = "LAY" & listalayer(ii) & "Add"
                        NewTreeItemADD.FontSize = 12
                        NewTreeItemADD.Style = Nothing
                        NewTreeItemADD.Foreground = New SolidColorBrush(Colors.LimeGreen)

                        AddHandler NewTreeItemADD.PreviewMouseDown, AddressOf AddFloat
                        AddHandler NewTreeItemADD.Selected, AddressOf VoidSel
                        NewTreeItem.Items.Add(NewTreeItemADD)
                    End If
                End If

                Dim numFm = 0
                For iu = 0 To lstFM.Count - 1
                    ' In reversed mode the floats shown under a node are those of the next entry,
                    ' the layer just below it. With [2,1,0], LAYER 2 lists floats of layer 1, and
                    ' LAYER 1 lists floats of layer 0.
                    If (Not VariabiliGlobali.VSettings.ReversedLayer And lstFM(iu).Layer = listalayer(ii)) Or _
                       (VariabiliGlobali.VSettings.ReversedLayer And lstFM(iu).Layer = listalayer(ii + 1)) Then
                        numFm += 1

                        Dim NewTreeItemFM As New TreeViewItem
                        ' Header format "FloatMat, R <Revil>, <cut name>, <tool>, <mode>".
                        ' AggiornaListaFM splits it on commas into fields 1–4, so the tool code
                        ' and the cut name must not contain commas.
                        NewTreeItemFM.Header = "FloatMat, R " & Str(lstFM(iu).Revil) & ", " & GetCutTypeName(lstFM(iu).CutType) & ", " & lstFM(iu).ToolCode & ", " & IIf(lstFM(iu).ModeGlobalBounds, "Global Bounds", "Single Opening")
                        ' Names count floats per node from 1. In reversed mode they carry the
                        ' node's layer number, not the float's own layer.
                        NewTreeItemFM.Name = "LAY" & listalayer(ii) & "FM" & numFm
                        NewTreeItemFM.FontSize = 12
                        NewTreeItemFM.Style = Nothing
                        NewTreeItemFM.Foreground = New SolidColorBrush(Colors.White)

                        ' Double-clicking an existing float opens the editor on that tree item.
                        AddHandler NewTreeItemFM.MouseDoubleClick, AddressOf EditFloat

                        NewTreeItem.Items.Add(NewTreeItemFM)
                    End If
                Next

                ' In normal mode the Add entry is appended after the floats of the layer.
                If Not VariabiliGlobali.VSettings.ReversedLayer And ii <> listalayer.Count - 1 Then
                    Dim NewTreeItemADD As New TreeViewItem
                    NewTreeItemADD.Header = "Add..."
                    NewTreeItemADD.Name = "LAY" & listalayer(ii) & "Add"
                    NewTreeItemADD.FontSize = 12
                    NewTreeItemADD.Style = Nothing
                    NewTreeItemADD.Foreground = New SolidColorBrush(Colors.LimeGreen)

                    AddHandler NewTreeItemADD.PreviewMouseDown, AddressOf AddFloat
                    AddHandler NewTreeItemADD.Selected, AddressOf VoidSel
                    NewTreeItem.Items.Add(NewTreeItemADD)
                End If
            End If
            TV.Items.Add(NewTreeItem)
        Next

        ' Raises the Delete and Edit buttons above the other DockPanel children, so they draw on
        ' top.
        System.Windows.Controls.DockPanel.SetZIndex(cmdDelete, 1000)
        System.Windows.Controls.DockPanel.SetZIndex(cmdedit, 1000)
    End Sub

    ''' <summary>
    ''' Collects the distinct Layer values of all openings in first-seen order, without sorting.
    ''' When there are no openings it returns [1], so the tree and GeneraPassFloatMat always have at
    ''' least one real layer.
    ''' </summary>
    Public Function LayerPresentiPass(ByVal p As Passepartout) As List(Of Integer)
        Dim ris As New List(Of Integer)
        Dim act As Integer
        'scorro tutti gli elementi

        For Each Pel As PassElement In p.PassElements
            'scorro tutte le aperture
            For Each a As Apertura In Pel.Apertures
                act = a.Layer
                If Not ris.Contains(act) Then ris.Add(act)
            Next
        Next
        If ris.Count = 0 Then
            ris.Add(1)
        End If
        Return ris
    End Function

    ''' <summary>
    ''' Orders floats by Layer and then by ProgLayer, both ascending. For example, (1,2) comes
    ''' before (2,1), and (1,1) comes before (1,2).
    ''' </summary>
    Public Function CompareFloatMatASC(ByVal x As FloatMat, ByVal y As FloatMat) As Integer
        CompareFloatMatASC = x.Layer.CompareTo(y.Layer)
        If CompareFloatMatASC = 0 Then
            CompareFloatMatASC = x.ProgLayer.CompareTo(y.ProgLayer)
        End If
    End Function

    ''' <summary>
    ''' The operands are swapped relative to CompareFloatMatASC, which gives the exact descending
    ''' order: (2,1) comes before (1,2).
    ''' </summary>
    Public Function CompareFloatMatDESC(ByVal x As FloatMat, ByVal y As FloatMat) As Integer
        CompareFloatMatDESC = y.Layer.CompareTo(x.Layer)
        If CompareFloatMatDESC = 0 Then
            CompareFloatMatDESC = y.ProgLayer.CompareTo(x.ProgLayer)
        End If
    End Function

    ''restituisce il nome della lavorazione
    Private Function GetCutTypeName(ByVal ToC As EnumClass.TypeOfCut) As String
        ' The returned label goes into the tree header and is turned back into the enum by
        ' FunzioniGeneriche.GeEnumtCode in AggiornaListaFM. A value not listed here returns
        ' Nothing, which is the default for a String function.
        Select Case ToC
            Case EnumClass.TypeOfCut.NormalCut : Return "Normal Cut"
            Case EnumClass.TypeOfCut.ReverseCut : Return "Reverse Cut"
            Case EnumClass.TypeOfCut.VGroove : Return "V-Groove"
            Case EnumClass.TypeOfCut.Decor : Return "Decor"
            Case EnumClass.TypeOfCut.Creasing : Return "Creasing"
            Case EnumClass.TypeOfCut.Debossing : Return "Debossing"
            Case EnumClass.TypeOfCut.InnerCut : Return "InnerCut"
            Case EnumClass.TypeOfCut.HalfCut : Return "HalfCut"
            Case EnumClass.TypeOfCut.PerforatingCut : Return "PerforatingCut"
            Case EnumClass.TypeOfCut.VCut : Return "VCut"
            Case EnumClass.TypeOfCut.OscillatingCut : Return "OscillatingCut"
            Case EnumClass.TypeOfCut.BevelCut : Return "BevelCut"
            Case EnumClass.TypeOfCut.kissCut : Return "KissCut"
            Case EnumClass.TypeOfCut.Drop : Return "Drop"
        End Select
    End Function


    ''' <summary>
    ''' Empty handler attached to the Selected event of Add entries.
    ''' </summary>
    Private Sub VoidSel(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' The editor receives the tree item itself. Selecting the item and invalidating the tree
    ''' afterwards makes the edited row show up. Any exception, including a missing selection when
    ''' called from cmdEdit_Click, is swallowed.
    ''' </summary>
    Private Sub EditFloat(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            Dim FrmEF As New frmEditFloat
            FrmEF.OpenEdit(CType(sender, TreeViewItem))
            CType(sender, TreeViewItem).IsSelected = True
            TV.InvalidateVisual()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds lstFM only from the tree headers. The traversal order and the parent node give
    ''' Layer and ProgLayer. Only Revil, CutType, ToolCode and ModeGlobalBounds are read back from
    ''' each header.
    ''' </summary>
    Public Sub AggiornaListaFM()
        'scorro tutti i token e aggiungo i FLOAT!!!
        Dim idxL As Integer
        ' Because lstFM is the same list as ActPassp.Floats, this also empties the passepartout's
        ' floats until the tree is read again.
        lstFM.Clear()
        If VariabiliGlobali.VSettings.ReversedLayer Then
            ' Reversed mode walks both the nodes and their children backwards, so ProgLayer values
            ' come out ascending from the bottom of the display, which is the inverse of the
            ' descending sort used when the tree was built.
            For i = TV.Items.Count - 1 To 0 Step -1
                idxL = 0
                For j = TV.Items(i).items.count - 1 To 0 Step -1
                    ' Add entries are recognised only by a name containing "ADD" and are skipped.
                    If Not TV.Items(i).items(j).name.toupper.contains("ADD") Then
                        Dim myFRM As New FloatMat
                        ' Fields after splitting: 1 = "R value", 2 = cut name, 3 = tool code, 4 =
                        ' mode.
                        Dim listaval() As String = Split(TV.Items(i).items(j).Header, ",")
                        'riempio tipo
                        myFRM.Revil = Val(listaval(1).Replace("R", "").Trim)
                        myFRM.CutType = FunzioniGeneriche.GeEnumtCode((listaval(2).Trim))
                        myFRM.ToolCode = listaval(3).Trim
                        myFRM.ModeGlobalBounds = IIf(listaval(4).Trim.ToString.ToUpper.Contains("GLOBAL"), True, False)

                        ''cerco il padre
                        Try
                            ' Floats under node i belong to the layer of node i+1. Under the last
                            ' node, i+1 is out of range. If node i+1 is UNCUTTABLE, its text does
                            ' not convert to a number. Both cases land in the Catch and give layer
                            ' 0. Example with [2,1,0]: children of LAYER 1 get layer 0.
                            myFRM.Layer = TV.Items(i + 1).header.ToString.Replace("LAYER", "") ' qua dobbiamo prendere il padre " i+1" (i) è na sega
                        Catch ex As Exception
                            myFRM.Layer = 0
                        End Try

                        'non riempio tutto perchè mi interessano solo i dati principali
                        idxL += 1
                        ' ProgLayer restarts at 1 for each layer node and counts only float
                        ' children, not Add entries.
                        myFRM.ProgLayer = idxL
                        lstFM.Add(myFRM)
                    End If
                Next
            Next
            ' Reversed mode is finished here, so the forward pass below runs only in normal mode.
            Return
        End If

        'scendente
        For i = 0 To TV.Items.Count - 1
            idxL = 0
            For j = 0 To TV.Items(i).items.count - 1
                If Not TV.Items(i).items(j).name.toupper.contains("ADD") Then
                    Dim myFRM As New FloatMat
                    Dim listaval() As String = Split(TV.Items(i).items(j).Header, ",")
                    'riempio tipo
                    myFRM.Revil = Val(listaval(1).Replace("R", "").Trim)
                    myFRM.CutType = FunzioniGeneriche.GeEnumtCode((listaval(2).Trim))
                    myFRM.ToolCode = listaval(3).Trim
                    myFRM.ModeGlobalBounds = IIf(listaval(4).Trim.ToString.ToUpper.Contains("GLOBAL"), True, False)

                    ''cerco il padre
                    Try
                        ' In normal mode the parent is the node itself. "LAYER 3" becomes " 3",
                        ' which converts to 3. "UNCUTTABLE" does not convert, so the Catch sets 0.
                        myFRM.Layer = TV.Items(i).header.ToString.Replace("LAYER", "")
                    Catch ex As Exception
                        myFRM.Layer = 0
                    End Try

                    'non riempio tutto perchè mi interessano solo i dati principali
                    idxL += 1
                    myFRM.ProgLayer = idxL
                    lstFM.Add(myFRM)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds NewPassp with one PassElement per generated cut outline, shrunk inward from the
    ''' openings of the layer just above each float. The caller reads the result through NewPassp.
    ''' </summary>
    Private Function GeneraPassFloatMat(ByVal listaFM As List(Of FloatMat)) As Passepartout
        Dim ris As Passepartout
        Dim PosP As Integer
        Dim NewFM As FloatMat

        ' Indexed by position in the sorted layer list. Each entry holds the geometries of that
        ' layer's openings.
        Dim PathsUtensili As New List(Of List(Of System.Windows.Media.PathGeometry))

        ' The sheet size is taken from the global MyPassP, not from ActPassp.
        NewPassp = New Passepartout(MyPassP.Width, MyPassP.Height)
        ' Marks the passepartout as a float one. Salva writes this flag to the IsFloat column.
        NewPassp.isFloat = True


        Dim lstlayer As New List(Of Integer)
        lstlayer = LayerPresentiPass(ActPassp)
        lstlayer.Sort(Function(ui1, ui2) ui1.CompareTo(ui2))

        For iu = 0 To lstlayer.Count - 1
            'devo raggruppare il path del taglio per layer
            Dim Newlst As New List(Of PathGeometry)

            For Each Pel As PassElement In ActPassp.PassElements
                For Each ap As Apertura In Pel.Apertures
                    ' Only Normal and Reverse cut openings define float shapes. Other cut types on
                    ' the same layer are ignored.
                    If ap.Layer = lstlayer(iu) And (ap.CutType = EnumClass.TypeOfCut.NormalCut Or ap.CutType = EnumClass.TypeOfCut.ReverseCut) Then
                        'aggiungo
                        Newlst.Add(ap.GeoDraw.Geometry)
                    End If
                Next
            Next

            PathsUtensili.Add(Newlst)
        Next

        For iu = 0 To listaFM.Count - 1
            NewFM = listaFM(iu)
            ' Global Bounds mode makes one element: the bounding rectangle of all openings of the
            ' target layer, inset by Revil. Single Opening mode (the Else branch) makes one inset
            ' element per opening geometry.
            If NewFM.ModeGlobalBounds Then
                'prendo il floatmat piu vicino in layer e genero tutto il rettangolo
                'trovo il layer
                For kk = 0 To lstlayer.Count - 1
                    ' Picks the first sorted layer greater than the float's layer. With layers
                    ' [1,3], a float on layer 0 uses layer 1 and a float on layer 1 uses layer 3.
                    If lstlayer(kk) > NewFM.Layer Then
                        PosP = lstlayer(kk)
                        Exit For
                    End If
                Next

                'genero il rettangolo che incapsula il giro
                Dim NewGeometr As New System.Windows.Media.PathGeometry

                '''''''''''''''''''''CREO UN RETTANGOLO CHE INCAPSULI OGNI FIGURA PRIMA '''''''''''''''''''
                '''''''''''''''''''''CREO UN RETTANGOLO CHE INCAPSULI OGNI FIGURA PRIMA '''''''''''''''''''
                '''''''''''''''''''CREO UN RETTANGOLO CHE INCAPSULI OGNI FIGURA PRIMA '''''''''''''''''''
                '''''''''''''''''''CREO UN RETTANGOLO CHE INCAPSULI OGNI FIGURA PRIMA '''''''''''''''''''
                Dim INTBList As New List(Of List(Of IntPoint))
                Dim CurrPolyg As New List(Of IntPoint)
                ' PathsUtensili is indexed by position in the sorted layer list, so the
                ' position of layer PosP in that list is looked up.
                For Each Ugg As PathGeometry In PathsUtensili(lstlayer.IndexOf(PosP))
                    ' All figures are merged into one geometry so that its Bounds cover every
                    ' opening of the layer.
                    For uh = 0 To Ugg.Figures.Count - 1
                        NewGeometr.Figures.Add(Ugg.Figures(uh))
                    Next
                Next
                ' Coordinates are multiplied by 10000 into Clipper's integer points and divided by
                ' 10000 when converted back, which keeps four decimals.
                CurrPolyg.Add(New IntPoint(NewGeometr.Bounds.TopRight.X * 10000, NewGeometr.Bounds.TopRight.Y * 10000))
                CurrPolyg.Add(New IntPoint(NewGeometr.Bounds.BottomRight.X * 10000, NewGeometr.Bounds.BottomRight.Y * 10000))
                CurrPolyg.Add(New IntPoint(NewGeometr.Bounds.BottomLeft.X * 10000, NewGeometr.Bounds.BottomLeft.Y * 10000))
                CurrPolyg.Add(New IntPoint(NewGeometr.Bounds.TopLeft.X * 10000, NewGeometr.Bounds.TopLeft.Y * 10000))
                INTBList.Add(CurrPolyg)
                CurrPolyg = New List(Of IntPoint)
                CurrPolyg.Clear()

                ' A union of the single rectangle gives it a consistent orientation before
                ' offsetting.
                Dim CL As New Clipper(0)
                CL.AddPaths(INTBList, PolyType.ptSubject, True)
                INTBList.Clear()
                CL.Execute(ClipType.ctUnion, INTBList, PolyFillType.pftNonZero, PolyFillType.pftNonZero)

                '''''''''''''''FINE CREAZIONE FIGURA '''''''''''''''

                Dim NewPaths As New List(Of List(Of IntPoint))
                ' ClipperOffset takes a miter limit of 100 and an arc tolerance derived from the
                ' ConvertFactor setting. Miter joins keep the rectangle's corners sharp.
                Dim co As New ClipperOffset(100, 300 / VariabiliGlobali.VSettings.ConvertFactor)

                co.AddPaths(INTBList, JoinType.jtMiter, EndType.etClosedPolygon)
                ' A negative delta shrinks the shape inward. Bounds (10,20)-(110,70) with Revil 5
                ' give delta -50000 in scaled units, and the result is (15,25)-(105,65). If the
                ' inset is larger than half the shape, the result can be empty.
                co.Execute(NewPaths, -(NewFM.Revil * 10000))


                ''''''''''''''''''''''''''''''''''''''
                'RECUPERO PASSELEMENT
                ''''''''''''''''''''''''''''''''''''''
                Dim ListaPunti As New List(Of Point)
                Dim GeoCreate As New List(Of System.Windows.Media.PathGeometry)
                Dim lruor As New List(Of Short)
                ' Each element is numbered by its 1-based position in listaFM.
                lruor.Add(iu + 1)
                Dim lcut As New List(Of EnumClass.TypeOfCut)
                lcut.Add(NewFM.CutType)
                Dim lrefRut As New List(Of String)
                lrefRut.Add(NewFM.ToolCode)

                Dim GeoOffset As New System.Windows.Media.PathGeometry
                ' Each offset polygon becomes a closed PathFigure. The extra segment back to the
                ' first point closes it explicitly.
                For mmm = 0 To NewPaths.Count - 1
                    ListaPunti.Clear()
                    For Each pp As ClipperLib.IntPoint In NewPaths(mmm)
                        ListaPunti.Add(New Point(pp.X / 10000, pp.Y / 10000))
                    Next
                    Dim myPth As New PathFigure
                    myPth.StartPoint = ListaPunti(0)

                    For bu = 1 To ListaPunti.Count - 1
                        myPth.Segments.Add(New LineSegment(ListaPunti(bu), True))
                    Next

                    myPth.Segments.Add(New LineSegment(ListaPunti(0), True))
                    GeoOffset.Figures.Add(myPth)
                Next

                GeoCreate.Clear()
                GeoCreate.Add(GeoOffset)
                ' The geometry is wrapped in a V000 container and paired with single-entry lists
                ' of number, cut type and tool code to form the PassElement.
                Dim WpfContainer As New _0_WPFLibrary.V000(GeoCreate)
                Dim newPasEl As New PassElement(WpfContainer, lruor, lcut, lrefRut)
                NewPassp.PassElements.Add(newPasEl)
            Else
                'prendo il floatmat piu vicino in layer e genero tutto il rettangolo
                'trovo il layer
                For kk = 0 To lstlayer.Count - 1
                    If lstlayer(kk) > NewFM.Layer Then
                        PosP = lstlayer(kk)
                        Exit For
                    End If
                Next

                '''''''''''''''''''''CREO UN RETTANGOLO CHE INCAPSULI OGNI FIGURA PRIMA '''''''''''''''''''
                '''''''''''''''''''''CREO UN RETTANGOLO CHE INCAPSULI OGNI FIGURA PRIMA '''''''''''''''''''
                '''''''''''''''''''CREO UN RETTANGOLO CHE INCAPSULI OGNI FIGURA PRIMA '''''''''''''''''''
                '''''''''''''''''''CREO UN RETTANGOLO CHE INCAPSULI OGNI FIGURA PRIMA '''''''''''''''''''
                Dim INTBList As New List(Of List(Of IntPoint))
                Dim CurrPolyg As New List(Of IntPoint)
                ' Every segment of each figure is read as a LineSegment, so the opening geometry
                ' must consist of straight segments only. Arcs or curves would fail the For Each
                ' cast.
                For Each Ugg As PathGeometry In PathsUtensili(lstlayer.IndexOf(PosP))
                    For uh = 0 To Ugg.Figures.Count - 1
                        CurrPolyg.Add(New IntPoint(Ugg.Figures(uh).StartPoint.X * 10000, Ugg.Figures(uh).StartPoint.Y * 10000))

                        For Each INZp As LineSegment In Ugg.Figures(uh).Segments
                            CurrPolyg.Add(New IntPoint(INZp.Point.X * 10000, INZp.Point.Y * 10000))
                        Next

                        INTBList.Add(CurrPolyg)
                        CurrPolyg = New List(Of IntPoint)
                        CurrPolyg.Clear()
                    Next


                    ' This union and offset run inside the loop over geometries, so each opening
                    ' geometry of the target layer gets its own inset element.
                    Dim CL As New Clipper(0)
                    CL.AddPaths(INTBList, PolyType.ptSubject, True)
                    INTBList.Clear()
                    CL.Execute(ClipType.ctUnion, INTBList, PolyFillType.pftNonZero, PolyFillType.pftNonZero)


                    Dim NewPaths As New List(Of List(Of IntPoint))
                    Dim co As New ClipperOffset(100, 300 / VariabiliGlobali.VSettings.ConvertFactor)
                    co.AddPaths(INTBList, JoinType.jtMiter, EndType.etClosedPolygon)
                    ' Cleared so that the next geometry starts from an empty polygon list.
                    INTBList.Clear()

                    co.Execute(NewPaths, -(NewFM.Revil * 10000))


                    ''''''''''''''''''''''''''''''''''''''
                    'RECUPERO PASSELEMENT
                    ''''''''''''''''''''''''''''''''''''''
                    Dim ListaPunti As New List(Of Point)
                    Dim GeoCreate As New List(Of System.Windows.Media.PathGeometry)
                    Dim lruor As New List(Of Short)
                    lruor.Add(iu + 1)
                    Dim lcut As New List(Of EnumClass.TypeOfCut)
                    lcut.Add(NewFM.CutType)
                    Dim lrefRut As New List(Of String)
                    lrefRut.Add(NewFM.ToolCode)

                    Dim GeoOffset As New System.Windows.Media.PathGeometry
                    For mmm = 0 To NewPaths.Count - 1
                        ListaPunti.Clear()
                        For Each pp As ClipperLib.IntPoint In NewPaths(mmm)
                            ListaPunti.Add(New Point(pp.X / 10000, pp.Y / 10000))
                        Next
                        Dim myPth As New PathFigure
                        myPth.StartPoint = ListaPunti(0)

                        For bu = 1 To ListaPunti.Count - 1
                            myPth.Segments.Add(New LineSegment(ListaPunti(bu), True))
                        Next

                        myPth.Segments.Add(New LineSegment(ListaPunti(0), True))
                        GeoOffset.Figures.Add(myPth)
                    Next

                    GeoCreate.Clear()
                    GeoCreate.Add(GeoOffset)
                    Dim WpfContainer As New _0_WPFLibrary.V000(GeoCreate)
                    Dim newPasEl As New PassElement(WpfContainer, lruor, lcut, lrefRut)
                    NewPassp.PassElements.Add(newPasEl)
                Next

            End If
        Next


        Return ris
    End Function

    ''' <summary>
    ''' Parses the tree and stores the result as the passepartout's floats. No geometry is generated
    ''' on this path.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        'aggiorno la lista
        AggiornaListaFM()
        'copio i dati in passepartout
        ActPassp.Floats = lstFM
        OK = True
        Me.Close()
    End Sub


    ''' <summary>
    ''' Same update as OK, then generates the float geometry, saves it to the settings folder, and
    ''' hands over to the external cutter.
    ''' </summary>
    Private Sub cmdCut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCut.Click
        Dim para As String

        'aggiorno la lista
        AggiornaListaFM()

        'copio i dati in passepartout
        ActPassp.Floats = lstFM

        GeneraPassFloatMat(lstFM)

        ' With a debugger attached a fixed development path is used. Otherwise the executable is
        ' looked up in the application's own folder.
        If Debugger.IsAttached Then
            para = "C:\Progetti\Selnovel Deisgner Suite\CutInterface\bin\Debug\smartcut.exe"
        Else
            para = My.Application.Info.DirectoryPath & "\smartcut.exe"
        End If
        ' The file is named AppPass.vds, so Salva leaves NewPassp.Path unchanged.
        Salva(NewPassp, PathSettings & "\AppPass.vds")

        Dim NewProc As Process
        Try
            ''provo ad attivarlo
            For Each pri As Process In Process.GetProcesses
                If pri.ProcessName.ToString.ToUpper.Contains("SMARTCUT") Then
                    NewProc = pri
                End If
            Next

            AppActivate(NewProc.Id)
        Catch ex As Exception
            Process.Start(para)
        End Try

        'aspetto un po
        DoEvents(Me.Dispatcher)
        ' Pumps the dispatcher, waits 2.5 seconds for the cutter to come up, then pumps again
        ' before closing, so the UI is not frozen while it waits.
        System.Threading.Thread.Sleep(2500)

        'aspetto un po
        DoEvents(Me.Dispatcher)
        OK = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes a passepartout as a DataSet XML file. It has one "Passepartout" table with one row,
    ''' plus three kinds of tables per saved element: "PassElement-n-", "Template-n-" and
    ''' "Apertura-n-k".
    ''' </summary>
    Private Sub Salva(ByVal MyPassLoc As Passepartout, ByVal path As String)

        Dim DSpass As New System.Data.DataSet
        Dim DTpass As New System.Data.DataTable
        Dim PosP As Integer

        MyPassLoc.Notes = ""
        ' The temporary AppPass.vds export does not overwrite the passepartout's stored path. Any
        ' other target becomes its new Path.
        If Not path.ToLower.EndsWith("apppass.vds") Then
            MyPassLoc.Path = path
        End If


        '###############################
        ' Salvo Passepartout
        DTpass.TableName = "Passepartout"
        ' The IsBox column is created but not filled, so it stays empty in the output.
        DSpass.Tables.Add(DTpass)

        '
        DTpass.Columns.Add("width")
        DTpass.Columns.Add("Height")
        DTpass.Columns.Add("Notes")
        DTpass.Columns.Add("Path")
        DTpass.Columns.Add("UM")
        DTpass.Columns.Add("IsBox")
        DTpass.Columns.Add("IsFloat")
        DTpass.Columns.Add("Floats")
        DTpass.Columns.Add("FaceDownCut")
        DTpass.Columns.Add("Info")


        'creo record vuoto
        DTpass.Rows.Add()

        ' riempio la tabellina del passe
        DTpass.Rows(0)("width") = Str(MyPassLoc.Width)
        DTpass.Rows(0)("height") = Str(MyPassLoc.Height)
        DTpass.Rows(0)("Notes") = MyPassLoc.Notes
        DTpass.Rows(0)("Path") = MyPassLoc.Path
        DTpass.Rows(0)("UM") = VSettings.UM
        DTpass.Rows(0)("IsFloat") = MyPassLoc.isFloat
        Dim Strfloats As String = ""
        ' Each float is written in its ToStringFormat and followed by "#". Two floats give "a#b#",
        ' with a trailing separator, and no floats give an empty string.
        For fl = 0 To MyPassLoc.Floats.Count - 1
            Strfloats &= MyPassLoc.Floats(fl).ToStringFormat & "#"
        Next
        DTpass.Rows(0)("Floats") = Strfloats
        ' FaceDownCut and Info are taken from the global MyPassP, not from MyPassLoc.
        DTpass.Rows(0)("FaceDownCut") = VariabiliGlobali.MyPassP.FaceDownCut
        DTpass.Rows(0)("Info") = VariabiliGlobali.MyPassP.Info

        'scrivo le cutlist
        PosP = 0

        For Each Pel As PassElement In MyPassLoc.PassElements
            ' Bounds are refreshed first, because the skip test below reads bottomBoundsreal.
            Pel.UpdatePositionAndBounds()
            ' Elements whose bottom bounds are zero in both width and height are skipped, as are
            ' template codes S999 and S998.
            If Pel.bottomBoundsreal.Width <> 0 Or Pel.bottomBoundsreal.Height <> 0 Then
                If Pel.TemplateCode <> "S999" And Pel.TemplateCode <> "S998" Then

                    'Salvo Elemento
                    Dim DT4 As New System.Data.DataTable
                    ' PosP counts only elements that are written, so table indexes stay contiguous
                    ' (0, 1, 2…) even when elements are skipped.
                    DT4.TableName = "PassElement-" & PosP & "-"
                    DSpass.Tables.Add(DT4)

                    DT4.Columns.Add("PelId")
                    DT4.Columns.Add("OriginalTopSize")
                    DT4.Columns.Add("OriginalBottomSize")
                    DT4.Columns.Add("OriginalPosition")
                    DT4.Columns.Add("TemplateCode")
                    DT4.Columns.Add("Position")
                    DT4.Columns.Add("Acceleration")
                    DT4.Columns.Add("Speed")
                    DT4.Columns.Add("LiftBlade")
                    DT4.Columns.Add("MyType")
                    DT4.Columns.Add("TopBoundsReal")
                    DT4.Columns.Add("BottomBoundsReal")
                    DT4.Columns.Add("Groups")
                    DT4.Columns.Add("VMirrored")
                    DT4.Columns.Add("OMirrored")
                    DT4.Columns.Add("NumeroAperture")
                    DT4.Columns.Add("RotationAngle")
                    DT4.Columns.Add("CutIndex")
                    DT4.Columns.Add("InfoLabel")


                    'creo record vuoto
                    DT4.Rows.Add()

                    ' riempio la tabellina del passe
                    DT4.Rows(0)("PelID") = PosP

                    ' Sizes, points and geometries are stored as XAML strings through
                    ' XamlWriter.Save.
                    DT4.Rows(0)("OriginalTopSize") = Windows.Markup.XamlWriter.Save(Pel.OriginalTopSize)
                    DT4.Rows(0)("OriginalBottomSize") = Windows.Markup.XamlWriter.Save(Pel.OriginalBottomSize)
                    DT4.Rows(0)("OriginalPosition") = Windows.Markup.XamlWriter.Save(Pel.OriginalPosition)
                    DT4.Rows(0)("TemplateCode") = Pel.TemplateCode
                    DT4.Rows(0)("Position") = Windows.Markup.XamlWriter.Save(Pel.Position)
                    DT4.Rows(0)("Acceleration") = Pel.Acceleration
                    DT4.Rows(0)("Speed") = Pel.Speed
                    DT4.Rows(0)("LiftBlade") = Pel.LiftBlade
                    DT4.Rows(0)("MyType") = Pel.MyType
                    DT4.Rows(0)("TopBoundsReal") = Windows.Markup.XamlWriter.Save(Pel.TopBoundsreal)
                    DT4.Rows(0)("BottomBoundsReal") = Windows.Markup.XamlWriter.Save(Pel.bottomBoundsreal)
                    ' Group numbers are joined with ";", so [1,3] becomes "1;3".
                    DT4.Rows(0)("Groups") = String.Join(";", Pel.Groups.ConvertAll(Of String)(Function(ByVal i As Integer) i.ToString()).ToArray())
                    DT4.Rows(0)("VMirrored") = Pel.VMirrored
                    DT4.Rows(0)("OMirrored") = Pel.OMirrored
                    DT4.Rows(0)("NumeroAperture") = Pel.Apertures.Count
                    DT4.Rows(0)("RotationAngle") = Str(Pel.RotationAngle)
                    DT4.Rows(0)("CutIndex") = Pel.CutIndex
                    DT4.Rows(0)("InfoLabel") = Pel.InfoLabel

                    'salvo template
                    Dim DT2 As New System.Data.DataTable
                    DT2.TableName = "Template-" & PosP & "-"
                    DSpass.Tables.Add(DT2)
                    ' The template table is filled by CaricaESalva.salvaCase with the element and
                    ' its index.
                    _0_WPFLibrary.CaricaESalva.salvaCase(DT2, Pel, PosP)

                    'SALVO APERTURE
                    Dim NApert As Integer = 0
                    For Each Ap As Apertura In Pel.Apertures
                        Dim DT3 As New System.Data.DataTable
                        ' Opening tables are named with the element index and a per-element
                        ' opening counter, for example "Apertura-0-1".
                        DT3.TableName = "Apertura-" & PosP & "-" & NApert
                        DSpass.Tables.Add(DT3)

                        DT3.Columns.Add("PelID")
                        DT3.Columns.Add("GeoDraw")
                        DT3.Columns.Add("GeoDrawVideo")
                        DT3.Columns.Add("Layer")
                        DT3.Columns.Add("CutType")
                        DT3.Columns.Add("UtensileCode")
                        DT3.Columns.Add("Number")


                        'creo record vuoto
                        DT3.Rows.Add()

                        ' riempio la tabellina del passe
                        DT3.Rows(0)("PelID") = PosP
                        DT3.Rows(0)("GeoDraw") = Windows.Markup.XamlWriter.Save(Ap.GeoDraw)
                        DT3.Rows(0)("GeoDrawVideo") = Windows.Markup.XamlWriter.Save(Ap.GeoDrawVideo)
                        DT3.Rows(0)("Layer") = Ap.Layer
                        DT3.Rows(0)("CutType") = CType(Ap.CutType, Integer)
                        DT3.Rows(0)("UtensileCode") = Ap.UtensileCode
                        DT3.Rows(0)("Number") = Ap.Number

                        NApert += 1
                    Next
                    PosP += 1
                End If
            End If
        Next

        ' The XML is written only after all tables are built. The target file is replaced.
        DSpass.WriteXml(path)
    End Sub

    ''' <summary>
    ''' Leaves ActPassp.Floats unchanged here, although the tree build has already sorted that list
    ''' in place.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        OK = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancels collapsing, so layer nodes stay expanded.
    ''' </summary>
    Private Sub AnnullaCollapsed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, TreeViewItem).IsExpanded = True
    End Sub
    ''' <summary>
    ''' Cancels selection of layer nodes, so Delete and Edit only act on child items.
    ''' </summary>
    Private Sub AnnullaSelected(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        CType(sender, TreeViewItem).IsSelected = False
    End Sub
    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDelete.Click
        Try
            ' Removes the selected child from its layer node. With no selection, or a selection
            ' whose parent is not a TreeViewItem, the exception is swallowed and nothing changes.
            ' The change reaches ActPassp only when the tree is parsed on OK or Cut.
            CType(TV.SelectedItem.Parent, TreeViewItem).Items.Remove(TV.SelectedItem)
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Reuses the double-click path with the current selection. The event arguments are not used by
    ''' EditFloat.
    ''' </summary>
    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdedit.Click
        EditFloat(TV.SelectedItem, Nothing)
    End Sub

    ''' <summary>
    ''' Runs on mouse-down of an Add entry. If the editor confirms, the entry itself turns into the
    ''' new float row, and a fresh Add entry with the same name is added to the same layer node.
    ''' </summary>
    Private Sub AddFloat(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim nomenodo As String = CType(sender, TreeViewItem).Name
        CType(sender, TreeViewItem).IsSelected = False
        ' Items whose name contains "FM" are float rows, so they never start an add even though
        ' this handler stays attached to them.
        If Not nomenodo.ToUpper.Contains("FM") Then
            Dim FrmEF As New frmEditFloat
            FrmEF.OpenEdit(CType(sender, TreeViewItem))
            If FrmEF.OK Then
                CType(sender, TreeViewItem).Foreground = New SolidColorBrush(Colors.White)
                AddHandler CType(sender, TreeViewItem).PreviewMouseDown, AddressOf AddFloat
                AddHandler CType(sender, TreeViewItem).Selected, AddressOf VoidSel
                AddHandler CType(sender, TreeViewItem).MouseDoubleClick, AddressOf EditFloat

                CType(sender, TreeViewItem).IsSelected = True

                Dim NewTreeItemADD As New TreeViewItem
                NewTreeItemADD.Header = "Add..."
                NewTreeItemADD.Name = nomenodo
                AddHandler NewTreeItemADD.PreviewMouseDown, AddressOf AddFloat
                AddHandler NewTreeItemADD.Selected, AddressOf VoidSel


                ' The new Add entry goes first in reversed mode and last in normal mode, matching
                ' the layout built by AggiornaTreeView.
                Dim ppr As TreeViewItem = CType(sender, TreeViewItem).Parent

                If VariabiliGlobali.VSettings.ReversedLayer Then
                    ppr.Items.Insert(0, NewTreeItemADD)
                Else
                    ppr.Items.Add(NewTreeItemADD)
                End If


                NewTreeItemADD.Style = Nothing
                NewTreeItemADD.FontSize = 12
                NewTreeItemADD.Foreground = New SolidColorBrush(Colors.LimeGreen)

            End If

            TV.InvalidateVisual()

        End If
    End Sub

    ''' <summary>
    ''' A synchronous Invoke at Background priority returns only after the dispatcher has processed
    ''' all queued work of higher priority, such as input and rendering. This lets the UI update
    ''' during the wait in cmdCut_Click.
    ''' </summary>
    Public Shared Sub DoEvents(ByVal dispatch As Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Intentionally empty. Only the queued call through the dispatcher matters, not anything it
    ''' does.
    ''' </summary>
    Private Shared Sub DoEventsHandler()
    End Sub

End Class
