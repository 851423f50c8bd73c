Imports _0_WPFLibrary
Imports VStudioClass
Imports VStudioClass.EnumClass

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "DrawChosenTemplate"

    ''' <summary>
    ''' Draws the template chosen in SceltaTemplate, in the favourite slots or by the command line
    ''' as a new element of the mat, selects it and refreshes the panels. W and H of -1 take the
    ''' opening size of the panel; Nothing for the position centres the opening on the mat, and
    ''' Nothing for the lists takes the active layers, cut types, tools and distances of the layer
    ''' panel. P codes open their wizard, "F000&amp;&amp;file" draws a corner file. The new element is the last
    ''' of PassElements and of CanvasPP.Children.
    ''' </summary>
    Private Sub DrawChosenTemplate(ByVal Code As String, ByVal W As Double, ByVal H As Double, ByVal TopLeft As Point?,
                                   ByVal Layers As List(Of Short), ByVal Types As List(Of TypeOfCut), ByVal Tools As List(Of String), ByVal Distances As List(Of Double))
        ' An empty or blank code returns before anything else runs, so no undo step is recorded
        ' and nothing is refreshed. The code is trimmed once here, so surrounding spaces in a
        ' favourite slot or command line still match the cases below, which also compare in upper
        ' case.
        If Code Is Nothing OrElse Code.Trim = "" Then Exit Sub
        Code = Code.Trim
        ' Both sizes must be -1 to take the panel's opening size. A single -1 is kept as it is.
        ' The text boxes are converted to Double implicitly, so for example W = 300 and H = 400
        ' come from the texts "300" and "400".
        If W = -1 And H = -1 Then
            W = updOpeningW.Text
            H = updOpeningH.Text
        End If

        ' The wizards build their own elements.
        Select Case Code.ToUpper
            ' Every wizard case shows its dialog modally, builds only when the dialog reports OK,
            ' refreshes the interface even on cancel, and then leaves. No undo step is added here,
            ' and the position and list arguments are ignored for these codes.
            Case "P001"
                Dim frm As New frmCoveBox
                frm.ShowDialog()
                If frm.OK Then BuildCoveWizard(frm.DimensionX, frm.DimensionY, frm.BSize, frm.DSize, frm.InToolCode, frm.OutToolCode, frm.JoinToolCode, frm.Thickness)
                AggiornaInterfaccia()
                Exit Sub
            Case "P002"
                Dim frm As New frmStrips
                frm.ShowDialog()
                ' This wizard also receives the mat height and the top and bottom borders from the
                ' settings, besides the dialog values.
                If frm.OK Then BuildStripsWizard(frm.StripsWidth, frm.StripsHeight, frm.NumStrips, frm.ToolCode, frm.ToolCode2, frm.AlternateTool, frm.Tickness, frm.Rovescio, MyPassP.Height, VSettings.TopBorder, VSettings.BottomBorder)
                AggiornaInterfaccia()
                Exit Sub
            Case "P003"
                Dim frm As New frmChevron
                frm.ShowDialog()
                If frm.OK Then BuildCornerWizard(frm.Dimension, frm.Depth, frm.Terminal, frm.InToolCode, frm.OutToolCode)
                AggiornaInterfaccia()
                Exit Sub
            Case "P004"
                Dim frm As New frmMaxiMat
                frm.ShowDialog()
                If frm.Ok Then DisegnaCartoneMaxi()
                AggiornaInterfaccia()
                Exit Sub
            Case "P007"
                Dim frm As New frmDocumentFrame
                frm.ShowDialog()
                If frm.OK Then BuildDocumentFrame(frm.DocWidth, frm.DocHeight, frm.Revil, frm.BackTCode, frm.FrontTCode, frm.BackVG)
                AggiornaInterfaccia()
                Exit Sub
            Case "P008"
                Dim frm As New frmDFTemplate
                frm.ShowDialog()
                If frm.OK Then BuildDFWizard(frm.ExtW, frm.ExtH, frm.OpenW, frm.OpenH, frm.Thickness, frm.OToolCode, frm.EToolCode, frm.CToolCode, frm.OvalOpening)
                AggiornaInterfaccia()
                Exit Sub
            Case "P009"
                Dim frm As New frmSFTemplate
                frm.ShowDialog()
                If frm.OK Then BuildSFWizard(frm.ExtW, frm.ExtH, frm.OpenW, frm.OpenH, frm.Angle, frm.Thickness, frm.OToolCode, frm.EToolCode, frm.CToolCode, frm.OvalOpening)
                AggiornaInterfaccia()
                Exit Sub
            Case "P010"
                Dim frm As New frmProtectionCorner
                frm.ShowDialog()
                If frm.OK Then BuildProtectionCorner(frm.A, frm.B, frm.G, frm.sp, frm.C, frm.L, frm.x1, frm.Thickness, frm.CutTCode, frm.CreaseTCode, frm.CreasingCut)
                AggiornaInterfaccia()
                Exit Sub
            Case "P011"
                Dim frm As New frmPettine
                frm.ShowDialog()
                If frm.OK Then BuildPettine(frm.PA, frm.PB, frm.PC, frm.PD, frm.PE, frm.PF, frm.ToolCode)
                AggiornaInterfaccia()
                Exit Sub
            Case "P012"
                Dim frm As New frmLVGTemplate
                frm.ShowDialog()
                If frm.OK Then BuildLVGsWizard(frm.W, frm.H, frm.NumLVG, frm.Toolcode, frm.LVGWidth, frm.MatCode, frm.LVGDistU, frm.LVGDistR, frm.LVGDistB, frm.LVGDistL)
                AggiornaInterfaccia()
                Exit Sub
            Case "P013"
                Dim frm As New frmWindowOpening
                frm.ShowDialog()
                If frm.OK Then BuildWOWizard(frm.W, frm.H, frm.ToolCodeO, frm.ToolCodeP, frm.LGap)
                AggiornaInterfaccia()
                Exit Sub
        End Select

        ' The undo step is recorded before the new element exists, so undoing returns to the mat
        ' as it was before this template. It is reached by every code that is not a wizard, before
        ' the code is matched against the drawing cases.
        If UNDO Then addStepToUndoRedoList(True)

        ' Layers, cut types, tools and distances of the layer panel when the caller gives none.
        If Layers Is Nothing Then Layers = RiempiListaLayer()
        If Types Is Nothing Then Types = riempiListaTypeOfCut()
        If Tools Is Nothing Then
            Tools = New List(Of String)
            ' Only the nine layer rows of the panel are read, and a tool is added only for a
            ' ticked row. A checkbox whose IsChecked is Nothing counts as unticked. The tool list
            ' therefore has one entry per ticked row, in row order.
            For i As Integer = 1 To 9
                If CType(LayerGetObject("CHKL", i), CheckBox).IsChecked Then
                    ' The tooltip reads "code - description" (tool chosen) or "code description"
                    ' (selection shown): the code is its first word.
                    Dim tip As String = ("" & LayerGetObject("IMGL", i).ToolTip).Trim.Split(" "c)(0)
                    ' An empty first word falls back to the default tool code. IIf evaluates both
                    ' branches, so GetDefautlToolCode is called on every pass, even when the
                    ' tooltip supplies a code.
                    Tools.Add(IIf(tip = "", GetDefautlToolCode(), tip))
                End If
            Next
        End If
        Dim n As Integer
        Dim e As List(Of Double)
        ' With explicit distances, the count passed to the templates is one more than the number
        ' of distances, so two distances give n = 3. Otherwise both the distance list and the
        ' count come from the layer panel.
        If Distances Is Nothing Then
            e = RiempiListaDistanze()
            n = NumeroLayerAttivi()
        Else
            e = Distances
            n = Distances.Count + 1
        End If
        ' The position is the corner of the opening (the first aperture), as the callers read it
        ' from Apertures(0).
        Dim Ox, Oy As Double
        If TopLeft.HasValue Then
            Ox = TopLeft.Value.X
            Oy = TopLeft.Value.Y
        Else
            ' Centring puts the opening in the middle of the mat. For example, a mat 500 wide with
            ' W = 300 gives Ox = (500 - 300) / 2 = 100. Mat height and H give Oy the same way.
            Ox = (MyPassP.Width - W) / 2
            Oy = (MyPassP.Height - H) / 2
        End If

        Dim obj As Object = Nothing
        Select Case Code.ToUpper
            Case "P005"
                ' Horizontal line across the opening width, in the middle of the mat.
                obj = NewLine(New Point(Ox, Oy + H / 2), New Point(Ox + W, Oy + H / 2))
            Case "P006"
                ' Vertical line across the opening height, in the middle of the mat.
                obj = NewLine(New Point(Ox + W / 2, Oy), New Point(Ox + W / 2, Oy + H))
            Case "P014"
                obj = New P014(W, H, n, e, Ox, Oy, Nothing)
            Case "P015"
                obj = New P015(W, H, n, e, Ox, Oy, Nothing)
            Case "S001"
                obj = New S001(W, H, n, e, Ox, Oy)
            Case "S002"
                obj = New S002(W, H, n, e, Ox, Oy)
            Case "S003"
                obj = New S003(W, H, n, e, Ox, Oy)
            Case "S004"
                obj = New S004(W, H, n, e, Ox, Oy)
            Case "S005"
                obj = New S005(W, H, n, e, Ox, Oy)
            Case "S006"
                obj = New S006(W, H, n, e, Ox, Oy)
            Case "S007"
                obj = New S007(W, H, n, e, Ox, Oy)
            Case "S008"
                obj = New S008(W, H, n, e, Ox, Oy)
            Case "S009"
                obj = New S009(W, H, n, e, Ox, Oy)
            Case "S010"
                obj = New S010(W, H, n, e, Ox, Oy)
            Case "S011"
                obj = New S011(W, H, n, e, Ox, Oy)
            Case "X001"
                ' The fixed template parameters are written in millimetres and passed through mm,
                ' so they keep the same physical size whatever unit the settings use. W and H are
                ' already in that unit.
                obj = New X001(W, H, n, e, mm(5), mm(5), mm(8), Ox, Oy)
            Case "X002"
                obj = New X002(W, H, n, e, mm(5), mm(5), mm(8), Ox, Oy)
            Case "X003"
                obj = New X003(W, H, n, e, mm(5), mm(5), mm(8), mm(8), Ox, Oy)
            Case "X004"
                obj = New X004(W, H, n, e, mm(10), Ox, Oy)
            Case "X005"
                obj = New X005(W, H, n, e, mm(10), Ox, Oy)
            Case "X006"
                ' ((W + 20) - 40) / 2 equals (W - 20) / 2 and is not passed through mm, so it
                ' stays in the unit of W. With W = 300 it gives 140. The same expression is used
                ' for X007, X008, X023 and X024.
                obj = New X006(W, H, n, e, mm(20), mm(5), ((W + 20) - 40) / 2, Ox, Oy)
            Case "X007"
                obj = New X007(W, H, n, e, mm(20), mm(5), ((W + 20) - 40) / 2, Ox, Oy)
            Case "X008"
                obj = New X008(W, H, n, e, mm(20), mm(5), ((W + 20) - 40) / 2, Ox, Oy)
            Case "X009"
                obj = New X009(W, H, n, e, mm(10), Ox, Oy)
            Case "X010"
                obj = New X010(W, H, n, e, mm(10), mm(2), mm(15), Ox, Oy)
            Case "X011"
                obj = New X011(W, H, n, e, mm(4), mm(6), mm(6), Ox, Oy)
            Case "X012"
                obj = New X012(W, H, n, e, mm(8), Ox, Oy)
            Case "X013"
                obj = New X013(W, H, n, e, mm(5), mm(50), Ox, Oy)
            Case "X014"
                ' This works out to (W - 20) / 2, the same value as in X006, written with two
                ' subtractions.
                obj = New X014(W, H, n, e, mm(20), ((W + 20) - 20 - 20) / 2, Ox, Oy)
            Case "X015"
                obj = New X015(W, H, n, e, mm(10), 0, Ox, Oy)
            Case "X016"
                obj = New X016(W, H, n, e, mm(14), mm(3), Ox, Oy)
            Case "X017"
                obj = New X017(W, H, n, e, mm(14), mm(3), Ox, Oy)
            Case "X018"
                obj = New X018(W, H, n, e, mm(14), mm(3), Ox, Oy)
            Case "X019"
                obj = New X019(W, H, n, e, mm(14), mm(2), Ox, Oy)
            Case "X020"
                obj = New X020(W, H, n, e, mm(14), mm(2), Ox, Oy)
            Case "X021"
                obj = New X021(W, H, n, e, mm(14), mm(2), Ox, Oy)
            Case "X022"
                ' X022 is drawn around its centre.
                obj = New X022(W, H, n, e, mm(5), mm(6), Ox + W / 2, Oy + H / 2)
            Case "X023"
                obj = New X023(W, H, n, e, mm(20), mm(5), ((W + 20) - 40) / 2, Ox, Oy)
            Case "X024"
                obj = New X024(W, H, n, e, mm(20), mm(5), ((W + 20) - 40) / 2, mm(2), 1, Ox, Oy)
            Case "X025"
                ' (W + 30) - 30 is simply W, so this parameter is the full opening width, in the
                ' unit of W.
                obj = New X025(W, H, n, e, (W + 30) - 30, 0, mm(40), mm(12), mm(10), mm(15), mm(10), 0, 0, Ox, Oy)
            Case "X026"
                obj = New X026(W, H, n, e, mm(4), mm(4), Ox, Oy)
            Case "X027"
                obj = New X027(W, H, n, e, mm(8), Ox, Oy)
            Case "M001"
                obj = New M001(W, H, n, e, mm(30), mm(10), mm(5), Ox, Oy)
            Case "M002"
                obj = New M002(W, H, n, e, mm(30), mm(10), mm(5), Ox, Oy)
            Case "M003"
                obj = New M003(W, H, n, e, mm(30), mm(10), mm(5), Ox, Oy)
            Case "M004"
                obj = New M004(W, H, n, e, mm(30), mm(10), mm(5), mm(3), Ox, Oy)
            Case "M005"
                obj = New M005(W, H, n, e, mm(30), mm(10), mm(5), mm(3), 1, Ox, Oy)
            Case "M006"
                obj = New M006(W, H, n, e, mm(15), mm(5), mm(3), mm(3), mm(3), mm(3), mm(11), Ox, Oy)
            Case "M007"
                obj = New M007(W, H, n, e, mm(15), mm(5), mm(3), mm(3), mm(3), mm(3), mm(11), Ox, Oy)
            Case "M008"
                obj = New M008(W, H, n, e, mm(18), mm(5), Ox, Oy)
            Case "M009"
                obj = New M009(W, H, n, e, mm(12), mm(5), Ox, Oy)
            Case "M010"
                obj = New M010(W, H, n, e, mm(10), mm(6), mm(5), mm(7), mm(5), mm(5), mm(6), Ox, Oy)
            Case "M011"
                obj = New M011(W, H, n, e, mm(10), mm(6), mm(5), mm(7), mm(5), mm(5), mm(6), Ox, Oy)
            Case "M012"
                obj = New M012(W, H, n, e, mm(15), mm(6), mm(3), mm(3), mm(11), Ox, Oy)
            Case "M013"
                obj = New M013(W, H, n, e, mm(20), mm(20), mm(6), mm(2), Ox, Oy)
            Case "M014"
                obj = New M014(W, H, n, e, mm(20), mm(20), mm(6), mm(2), Ox, Oy)
            Case "M015"
                obj = New M015(W, H, n, e, mm(10), mm(5), 1, mm(2), 0, mm(2), Ox, Oy)
            Case "M016"
                obj = New M016(W, H, n, e, mm(10), mm(5), 1, mm(2), 0, mm(2), Ox, Oy)
            Case "M017"
                obj = New M017(W, H, n, e, mm(10), mm(5), 1, mm(2), 0, mm(2), Ox, Oy)
            Case "M018"
                obj = New M018(W, H, n, e, mm(15), mm(10), mm(3), mm(3), mm(10), mm(25), mm(10), mm(25), Ox, Oy)
            Case "M019"
                obj = New M019(W, H, n, e, mm(3), mm(3), mm(10), mm(5), mm(10), mm(15), Ox, Oy)
            Case "M020"
                ' ((W + 20) - 20) / 2 is half the opening width. With W = 300 it gives 150.
                obj = New M020(W, H, n, e, ((W + 20) - 20) / 2, mm(8), mm(4), Ox, Oy)
            Case "M021"
                obj = New M021(W, H, n, e, mm(20), mm(4), mm(4), mm(4), mm(4), mm(12), mm(8), 0, mm(20), Ox, Oy)
            Case "C001"
                ' The C codes pass two to four corner parameters, and any parameter not given
                ' reaches NewC000 as 0. The code string itself is forwarded as the corner code.
                obj = NewC000(W, H, n, e, Ox, Oy, "C001", mm(2), mm(4))
            Case "C002"
                obj = NewC000(W, H, n, e, Ox, Oy, "C002", mm(6), 0)
            Case "C003"
                obj = NewC000(W, H, n, e, Ox, Oy, "C003", mm(4), mm(5))
            Case "C004"
                obj = NewC000(W, H, n, e, Ox, Oy, "C004", mm(6), 0)
            Case "C005"
                obj = NewC000(W, H, n, e, Ox, Oy, "C005", mm(8), mm(6))
            Case "C006"
                obj = NewC000(W, H, n, e, Ox, Oy, "C006", mm(7), 0)
            Case "C007"
                obj = NewC000(W, H, n, e, Ox, Oy, "C007", mm(7), 0)
            Case "C008"
                obj = NewC000(W, H, n, e, Ox, Oy, "C008", mm(6), mm(4))
            Case "C009"
                obj = NewC000(W, H, n, e, Ox, Oy, "C009", mm(4), mm(4))
            Case "C010"
                obj = NewC000(W, H, n, e, Ox, Oy, "C010", mm(5), mm(5))
            Case "C011"
                obj = NewC000(W, H, n, e, Ox, Oy, "C011", mm(10), mm(3), mm(5))
            Case "C012"
                obj = NewC000(W, H, n, e, Ox, Oy, "C012", mm(10), 0, mm(4), mm(6))
            Case "C013"
                obj = NewC000(W, H, n, e, Ox, Oy, "C013", mm(5), mm(5))
            Case "C014"
                obj = NewC000(W, H, n, e, Ox, Oy, "C014", mm(8), mm(4))
            Case "C015"
                obj = NewC000(W, H, n, e, Ox, Oy, "C015", mm(8), mm(4))
            Case "C016"
                obj = NewC000(W, H, n, e, Ox, Oy, "C016", mm(6), mm(9))
            Case "C017"
                obj = NewC000(W, H, n, e, Ox, Oy, "C017", mm(10), mm(4), mm(8))
            Case "C018"
                obj = NewC000(W, H, n, e, Ox, Oy, "C018", mm(10), mm(4), mm(8))
            Case "C019"
                obj = NewC000(W, H, n, e, Ox, Oy, "C019", mm(2), mm(3), mm(5))
            Case "C020"
                obj = NewC000(W, H, n, e, Ox, Oy, "C020", mm(6), mm(3))
            Case "C021"
                obj = NewC000(W, H, n, e, Ox, Oy, "C021", mm(4), mm(5), mm(3))
            Case "C022"
                obj = NewC000(W, H, n, e, Ox, Oy, "C022", mm(6), mm(4))
            Case "C023"
                obj = NewC000(W, H, n, e, Ox, Oy, "C023", mm(8), mm(5))
            Case "C024"
                obj = NewC000(W, H, n, e, Ox, Oy, "C024", mm(6), mm(4), mm(3))
            Case "C025"
                obj = NewC000(W, H, n, e, Ox, Oy, "C025", mm(12), mm(4))
            Case Else
                ' The prefix is tested in upper case, but Substring(6) cuts the untouched Code
                ' after the six characters of "F000&&". "f000&&Corner1" therefore yields the file
                ' name "Corner1" with its case kept. Any other code matches no case and leaves obj
                ' as Nothing.
                If Code.ToUpper.StartsWith("F000&&") Then
                    obj = New F000(W, H, mm(30), mm(30), n, Code.Substring(6), e, Ox, Oy)
                End If
        End Select
        ' A code that matched nothing returns here without drawing or refreshing the interface,
        ' after the undo step was already recorded.
        If obj Is Nothing Then Exit Sub

        ' A line has one geometry: it takes the first layer, cut type and tool only.
        If TypeOf obj Is V000 Then
            ' Take(1) on an empty list returns an empty list, so a line drawn with no active layer
            ' carries no layer, cut type or tool.
            Layers = Layers.Take(1).ToList
            Types = Types.Take(1).ToList
            Tools = Tools.Take(1).ToList
        End If

        ' Draw is called before the element is added to PassElements. The selection then takes the
        ' last child of CanvasPP, so this relies on Draw appending the element's shape to
        ' CanvasPP.Children and on nothing else being added between the two calls.
        Dim NewEl As New PassElement(obj, Layers, Types, Tools)
        NewEl.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, True)
        MyPassP.PassElements.Add(NewEl)
        SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' A template parameter in millimetres, in the unit of the settings.
    ''' </summary>
    Private Function mm(ByVal Value As Double) As Double
        Return FunzioniGeneriche.ConvertUM("mm", Value)
    End Function

    ''' <summary>
    ''' A C000 opening with the same corner code at the four corners.
    ''' </summary>
    Private Function NewC000(ByVal W As Double, ByVal H As Double, ByVal n As Integer, ByVal e As List(Of Double), ByVal Ox As Double, ByVal Oy As Double,
                             ByVal CornerCode As String, ByVal pp1 As Double, ByVal pp2 As Double, Optional ByVal pp3 As Double = 0, Optional ByVal pp4 As Double = 0) As C000
        ' Four separate corner objects are built with identical arguments, so no two corners of
        ' the opening share one instance.
        Dim c1 As New C999(CornerCode, n, e, pp1, pp2, pp3, pp4)
        Dim c2 As New C999(CornerCode, n, e, pp1, pp2, pp3, pp4)
        Dim c3 As New C999(CornerCode, n, e, pp1, pp2, pp3, pp4)
        Dim c4 As New C999(CornerCode, n, e, pp1, pp2, pp3, pp4)
        Return New C000(W, H, n, e, Ox, Oy, c1, c2, c3, c4)
    End Function

    ''' <summary>
    ''' A free-drawn (V000) straight line from p1 to p2.
    ''' </summary>
    Private Function NewLine(ByVal p1 As Point, ByVal p2 As Point) As V000
        ' V000 takes a list of point lists. The result holds one list with exactly the two end
        ' points, p1 first.
        Dim pts As New List(Of Point)
        pts.Add(p1)
        pts.Add(p2)
        Dim lst As New List(Of List(Of Point))
        lst.Add(pts)
        Return New V000(lst)
    End Function

#End Region

End Class
