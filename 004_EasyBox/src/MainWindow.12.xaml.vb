' Classifies a pen colour as a type of cut, maps that cut type to its default tool, and handles
' the click events of the canvas selection and cut-index panels. A colour is matched against a
' series of .ini files beside the executable, tested in a fixed order; if none matches, either
' UnknownCut is returned or the frmPenColor form supplies the answer. The navigation buttons step
' the selection through the Image children of CanvasPP, either all of them or only those whose
' pass element is a bevel cut, and then redraw every pass element they contain. The cut-index
' handlers edit the lstCutIndex list while the shared flag BloccaEventoSelChange is raised, so
' that lstCutIndex_SelectionChanged does not move the canvas selection during these edits.
' cmdOKCutIdx_Click finally writes the list order into each PassElement.CutIndex and restores the
' normal tabs and menus.
Imports System.Printing
Imports System.IO
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports System.Xml.Schema
Imports System.Drawing
Imports SharpVectors.Converters
Imports System.Windows.Markup
Imports VariabiliGlobali
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True when the colour string occurs anywhere in PenGreen.ini; the match is a
    ''' case-sensitive substring test, not a comparison by line or key. The file is read again on
    ''' every call, so edits to it take effect on the next classification without a restart. The
    ''' nine other Is… functions below follow the same pattern, each with its own file.
    ''' </summary>
    Private Function IsInnerCut(ByVal Colore As String) As Boolean
        ' A missing file is not an error: it only means this cut type can never be chosen.
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenGreen.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same test against PenBlue.ini; a True result here yields TypeOfCut.Decor.
    ''' </summary>
    Private Function IsDecor(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBlue.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Same test against PenYellow.ini, used for TypeOfCut.HalfCut.
    ''' </summary>
    Private Function IsHalfCut(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenYellow.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same test against PenBrown.ini, used for TypeOfCut.ReverseCut.
    ''' </summary>
    Private Function IsReverseCut(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenBrown.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same test against PenCyan.ini, used for TypeOfCut.VCut.
    ''' </summary>
    Private Function IsVCut(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenCyan.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same test against PenMagenta.ini, used for TypeOfCut.Debossing.
    ''' </summary>
    Private Function IsDebossing(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenMagenta.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same test against PenOrange.ini, used for TypeOfCut.VGrooveCut.
    ''' </summary>
    Private Function IsVGroove(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenOrange.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same test against PenPink.ini, used for TypeOfCut.OscillatingCut.
    ''' </summary>
    Private Function IsOscillatingCut(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenPink.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenPink.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Same test against PenIndigo.ini, used for TypeOfCut.PerforatingCut.
    ''' </summary>
    Private Function IsPerforatingCut(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenIndigo.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same test against PenViolet.ini, used for TypeOfCut.BevelCut.
    ''' </summary>
    Private Function IsBevelCut(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenViolet.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same test against PenGray.ini, used for TypeOfCut.KissCut.
    ''' </summary>
    Private Function IsKissCut(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenGray.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenGray.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Same test against PenRed2.ini, used for TypeOfCut.Drop.
    ''' </summary>
    Private Function IsDrop(ByVal Colore As String) As Boolean
        If (Not (IO.File.Exists(My.Application.Info.DirectoryPath & "\PenRed2.ini"))) Then
            Return False
        End If
        Dim tx As String
        tx = File.ReadAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini")
        If (tx.Contains(Colore)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Classifies the colour from its ToString text, which for a WPF Color is the "#AARRGGBB" form.
    ''' The first test that matches wins, so when a colour is listed in several files the earlier
    ''' branch decides. For example, a colour found in both PenGreen.ini and PenBlue.ini becomes
    ''' InnerCut. A single call can read up to twelve files, plus whatever IsNormalCut and
    ''' IsCreasing consult.
    ''' </summary>
    Public Function ConvertColorCodeInTypeOfCut(ByVal Colore As System.Windows.Media.Color) As EnumClass.TypeOfCut
        If (IsNormalCut(Colore.ToString)) Then
            Return TypeOfCut.NormalCut
        ElseIf (IsCreasing(Colore.ToString)) Then
            Return TypeOfCut.CreasingCut
        ElseIf (IsInnerCut(Colore.ToString)) Then
            Return TypeOfCut.InnerCut
        ElseIf (IsDecor(Colore.ToString)) Then
            Return TypeOfCut.Decor
        ElseIf (IsHalfCut(Colore.ToString)) Then
            Return TypeOfCut.HalfCut
        ElseIf (IsReverseCut(Colore.ToString)) Then
            Return TypeOfCut.ReverseCut
        ElseIf (IsVCut(Colore.ToString)) Then
            Return TypeOfCut.VCut
        ElseIf (IsDebossing(Colore.ToString)) Then
            Return TypeOfCut.Debossing
        ElseIf (IsVGroove(Colore.ToString)) Then
            Return TypeOfCut.VGrooveCut
        ElseIf (IsOscillatingCut(Colore.ToString)) Then
            Return TypeOfCut.OscillatingCut
        ElseIf (IsPerforatingCut(Colore.ToString)) Then
            Return TypeOfCut.PerforatingCut
        ElseIf (IsBevelCut(Colore.ToString)) Then
            Return TypeOfCut.BevelCut
        ElseIf (IsKissCut(Colore.ToString)) Then
            Return TypeOfCut.KissCut
        ElseIf (IsDrop(Colore.ToString)) Then
            Return TypeOfCut.Drop
        Else
            ' This branch runs only when no file lists the colour. If the setting is enabled, the
            ' colour is tagged UnknownCut without asking the user.
            If (EBSetting.EnableUnknownCutType) Then
                Return TypeOfCut.UnknownCut
            Else
                ' Otherwise frmPenColor is opened with the colour string, and the result is
                ' whatever its TipoLavorazione holds once open returns.
                Dim frmP As New frmPenColor
                frmP.open(Colore.ToString)
                Return frmP.TipoLavorazione
            End If
        End If
    End Function

    ''' <summary>
    ''' Every named cut type maps to its own tool setting in EBSetting. UnknownCut, and any other
    ''' value not listed, falls through to GetDefautlToolCode.
    ''' </summary>
    Public Function GetToolDefaultPerTipoTaglio(ByVal tipoTaglio As TypeOfCut) As String
        Select Case tipoTaglio
            Case TypeOfCut.NormalCut
                Return EBSetting.CutTool
            Case TypeOfCut.InnerCut
                Return EBSetting.InnerCutTool
            Case TypeOfCut.CreasingCut
                Return EBSetting.CreasingTool
            Case TypeOfCut.Decor
                Return EBSetting.DecorTool
            Case TypeOfCut.OscillatingCut
                Return EBSetting.OscillatingCutTool
            Case TypeOfCut.VCut
                Return EBSetting.VCutTool
            Case TypeOfCut.PerforatingCut
                Return EBSetting.PerforatingCutTool
            Case TypeOfCut.HalfCut
                Return EBSetting.HalfCutTool
            Case TypeOfCut.Debossing
                Return EBSetting.DebossingTool
            Case TypeOfCut.ReverseCut
                Return EBSetting.ReverseCutTool
            Case TypeOfCut.BevelCut
                Return EBSetting.BevelCutTool
            Case TypeOfCut.KissCut
                Return EBSetting.KissCutTool
            Case TypeOfCut.Drop
                Return EBSetting.DropTool
            Case Else
                Return GetDefautlToolCode()
        End Select
    End Function
#Region "Click"

    ''' <summary>
    ''' The toolbar button and the menu item both start an SVG import with the same arguments.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
        OpenSVG(False, "")
    End Sub

    Private Sub mnuItemImportSvg_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemImportSvg.Click
        OpenSVG(False, "")
    End Sub

    ''' <summary>
    ''' Opens the colour-association dialog; ShowDialog blocks until the user closes it.
    ''' </summary>
    Private Sub mnuItemRestorePenColor_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemRestorePenColor.Click
        Dim fro As New frmColoriAssociati
        fro.ShowDialog()
    End Sub

    ''' <summary>
    ''' Moves the selection forward to the next Image on the canvas, in CanvasPP.Children order,
    ''' wrapping from the last image to the first.
    ''' </summary>
    Private Sub cmdFrDx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFrDx.Click
        'seleziona il prossimo elemento
        Dim CurIdx As Int32
        ' Only Image children take part, so other canvas children are skipped while stepping and
        ' never become the current element.
        Dim l As New List(Of UIElement)
        For Each ele As UIElement In CanvasPP.Children
            If TypeOf ele Is System.Windows.Controls.Image Then
                l.Add(ele)
            End If
        Next
        If l.Count = 0 Then
            Return
        End If
        ' With no selection or a multiple selection, the step starts from the first image. If the
        ' single selected element is not one of the images, CurIdx keeps its default of 0 as well.
        If selectedElements.Count <> 1 Then
            CurIdx = 0
        Else
            For i As Int32 = 0 To l.Count - 1 Step 1
                If l.Item(i) Is selectedElement Then
                    ' Example: with 3 images and the selection on index 2, CurIdx becomes 3, which
                    ' equals Count and so wraps to 0.
                    CurIdx = i + 1
                    If CurIdx = l.Count Then
                        CurIdx = 0
                    End If
                    Exit For
                End If
            Next
        End If
        SelectUIElement(l.Item(CurIdx), True, True)
        ' After the selection changes, every pass element contained in each image is redrawn. The
        ' fresh GeoDrawVideo of its first aperture then replaces the first child of the image's
        ' last DrawingGroup, so the visible drawing follows the new selection state.
        For Each ele As UIElement In CanvasPP.Children
            If TypeOf ele Is System.Windows.Controls.Image Then
                For Each pss In MyPassP.PassElements
                    If UiElementContainsPassElement(pss, DrGr(ele)) Then
                        pss.redraw(CanvasPP, MyPassP.Width, MyPassP.Height)
                        DirectCast(DrGr(ele).Children(DrGr(ele).Children.Count - 1), Windows.Media.DrawingGroup).Children(0) = pss.Apertures(0).GeoDrawVideo
                    End If
                Next
            End If
        Next
        ' Focus is moved to CanvasPP between two DoEvents calls, giving the pending dispatcher
        ' work a chance to run before and after, so that keyboard input goes to the canvas instead
        ' of the button just clicked.
        AggiornaInterfaccia()
        DoEvents(Me.Dispatcher)
        CanvasPP.Focus()
        Keyboard.Focus(CanvasPP)
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Same forward stepping as cmdFrDx_Click, but limited to images whose pass element is a bevel
    ''' cut.
    ''' </summary>
    Private Sub cmdFrDx2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFrDx2.Click
        'seleziona il prossimo elemento
        Dim CurIdx As Int32
        Dim l As New List(Of UIElement)
        Dim tmp As Int32

        For Each ele As UIElement In CanvasPP.Children
            If TypeOf ele Is System.Windows.Controls.Image Then
                ' The image's first DrawingGroup is looked up among the pass elements. A result of
                ' -1 means no match, and that image is left out of the list.
                tmp = IndividuaPassElementInPassP(DirectCast(DrGr(ele).Children(0), Windows.Media.DrawingGroup))
                If tmp <> -1 Then
                    ' The cut type is read only from the first aperture of the pass element.
                    If MyPassP.PassElements(tmp).Apertures(0).CutType = EnumClass.TypeOfCut.BevelCut Then
                        l.Add(ele)
                    End If
                End If
            End If
        Next

        If l.Count = 0 Then
            Return
        End If
        If selectedElements.Count <> 1 Then
            CurIdx = 0
        Else
            For i As Int32 = 0 To l.Count - 1 Step 1
                If l.Item(i) Is selectedElement Then
                    CurIdx = i + 1
                    If CurIdx = l.Count Then
                        CurIdx = 0
                    End If
                    Exit For
                End If
            Next
        End If
        SelectUIElement(l.Item(CurIdx), True, True)
        For Each ele As UIElement In CanvasPP.Children
            If TypeOf ele Is System.Windows.Controls.Image Then
                For Each pss In MyPassP.PassElements
                    If UiElementContainsPassElement(pss, DrGr(ele)) Then
                        pss.redraw(CanvasPP, MyPassP.Width, MyPassP.Height)
                        DirectCast(DrGr(ele).Children(DrGr(ele).Children.Count - 1), Windows.Media.DrawingGroup).Children(0) = pss.Apertures(0).GeoDrawVideo
                    End If
                Next
            End If
        Next
        AggiornaInterfaccia()
        DoEvents(Me.Dispatcher)
        CanvasPP.Focus()
        Keyboard.Focus(CanvasPP)
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Backward counterpart of cmdFrDx2_Click: it steps through the bevel-cut images only and wraps
    ''' from the first to the last.
    ''' </summary>
    Private Sub cmdFrSx2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFrSx2.Click
        'seleziona l'elemento precedente
        Dim CurIdx As Int32
        Dim l As New List(Of UIElement)
        Dim tmp As Int32

        For Each ele As UIElement In CanvasPP.Children
            If TypeOf ele Is System.Windows.Controls.Image Then
                tmp = IndividuaPassElementInPassP(DirectCast(DrGr(ele).Children(0), Windows.Media.DrawingGroup))
                If tmp <> -1 Then
                    If MyPassP.PassElements(tmp).Apertures(0).CutType = EnumClass.TypeOfCut.BevelCut Then
                        l.Add(ele)
                    End If
                End If
            End If
        Next

        If l.Count = 0 Then
            Return
        End If
        If selectedElements.Count <> 1 Then
            CurIdx = 0
        Else
            For i As Int32 = 0 To l.Count - 1 Step 1
                If l.Item(i) Is selectedElement Then
                    ' Example: with the selection on index 0, CurIdx becomes -1 and wraps to Count
                    ' - 1, the last bevel-cut image.
                    CurIdx = i - 1
                    If CurIdx < 0 Then
                        CurIdx = l.Count - 1
                    End If
                    Exit For
                End If
            Next
        End If
        SelectUIElement(l.Item(CurIdx), True, True)
        For Each ele As UIElement In CanvasPP.Children
            If TypeOf ele Is System.Windows.Controls.Image Then
                For Each pss In MyPassP.PassElements
                    If UiElementContainsPassElement(pss, DrGr(ele)) Then
                        pss.redraw(CanvasPP, MyPassP.Width, MyPassP.Height)
                        DirectCast(DrGr(ele).Children(DrGr(ele).Children.Count - 1), Windows.Media.DrawingGroup).Children(0) = pss.Apertures(0).GeoDrawVideo
                    End If
                Next
            End If
        Next
        AggiornaInterfaccia()
        DoEvents(Me.Dispatcher)
        CanvasPP.Focus()
        Keyboard.Focus(CanvasPP)
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' Backward counterpart of cmdFrDx_Click over all canvas images. With 4 images and the
    ''' selection on index 0, the new selection is index 3.
    ''' </summary>
    Private Sub cmdFrSx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdFrSx.Click
        'seleziona l'elemento precedente
        Dim CurIdx As Int32
        Dim l As New List(Of UIElement)
        For Each ele As UIElement In CanvasPP.Children
            If TypeOf ele Is System.Windows.Controls.Image Then
                l.Add(ele)
            End If
        Next
        If l.Count = 0 Then
            Return
        End If
        If selectedElements.Count <> 1 Then
            CurIdx = 0
        Else
            For i As Int32 = 0 To l.Count - 1 Step 1
                If l.Item(i) Is selectedElement Then
                    CurIdx = i - 1
                    If CurIdx < 0 Then
                        CurIdx = l.Count - 1
                    End If
                    Exit For
                End If
            Next
        End If
        SelectUIElement(l.Item(CurIdx), True, True)
        For Each ele As UIElement In CanvasPP.Children
            If TypeOf ele Is System.Windows.Controls.Image Then
                For Each pss In MyPassP.PassElements
                    If UiElementContainsPassElement(pss, DrGr(ele)) Then
                        pss.redraw(CanvasPP, MyPassP.Width, MyPassP.Height)
                        DirectCast(DrGr(ele).Children(DrGr(ele).Children.Count - 1), Windows.Media.DrawingGroup).Children(0) = pss.Apertures(0).GeoDrawVideo
                    End If
                Next
            End If
        Next
        AggiornaInterfaccia()
        DoEvents(Me.Dispatcher)
        CanvasPP.Focus()
        Keyboard.Focus(CanvasPP)
        DoEvents(Me.Dispatcher)
    End Sub

    ''' <summary>
    ''' The list is rebuilt with the flag raised, so the selection changes that occur during the
    ''' rebuild do not trigger canvas selection in lstCutIndex_SelectionChanged.
    ''' </summary>
    Private Sub cmdMagnet_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdMagnet.Click
        BloccaEventoSelChange = True
        AggiornaListaCutIndex()
        BloccaEventoSelChange = False
    End Sub

    ''' <summary>
    ''' Empties the cut-index list without touching the canvas. Pass elements get their CutIndex
    ''' values only when cmdOKCutIdx_Click runs.
    ''' </summary>
    Private Sub cmdDelCutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDelCutIdx.Click
        BloccaEventoSelChange = True
        lstCutIndex.Items.Clear()
        BloccaEventoSelChange = False
    End Sub


    ''' <summary>
    ''' Removes the selected entry. Any exception is ignored and leaves the list as it was.
    ''' </summary>
    Private Sub cmdDel1CutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdDel1CutIdx.Click
        BloccaEventoSelChange = True
        Try
            lstCutIndex.Items.Remove(lstCutIndex.SelectedItem)
        Catch ex As Exception
        End Try
        BloccaEventoSelChange = False
    End Sub

    ''' <summary>
    ''' Moves the selected entry one place up. SelectedIndex &gt; 0 excludes both the top entry and
    ''' the no-selection value -1.
    ''' </summary>
    Private Sub cmdSu_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSu.Click
        BloccaEventoSelChange = True
        If lstCutIndex.SelectedIndex > 0 Then
            Dim val As Int32 = lstCutIndex.SelectedIndex
            ' The selection is cleared and pending events are processed before the swap; the items
            ' are read as String, so every entry must be a string.
            lstCutIndex.UnselectAll()
            DoEvents(Me.Dispatcher)
            Dim tmp As String
            tmp = lstCutIndex.Items(val)
            ' Example: with val = 2, the entries at 2 and 1 trade places and the selection follows
            ' the moved entry to index 1. The flag is still raised, so this reselection does not
            ' change the canvas.
            lstCutIndex.Items(val) = lstCutIndex.Items(val - 1)
            lstCutIndex.Items(val - 1) = tmp
            lstCutIndex.SelectedIndex = val - 1
        End If
        BloccaEventoSelChange = False
    End Sub

    ''' <summary>
    ''' Moves the selected entry one place down. The two conditions exclude the last entry and the
    ''' no-selection case, and both are always evaluated because And does not short-circuit.
    ''' </summary>
    Private Sub cmdGiu_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdGiu.Click
        BloccaEventoSelChange = True
        If lstCutIndex.SelectedIndex < lstCutIndex.Items.Count - 1 And lstCutIndex.SelectedIndex >= 0 Then
            Dim val As Int32 = lstCutIndex.SelectedIndex
            lstCutIndex.UnselectAll()
            DoEvents(Me.Dispatcher)
            Dim tmp As String
            tmp = lstCutIndex.Items(val)
            ' Example: with val = 0 in a three-entry list, entries 0 and 1 are swapped and the
            ' selection moves to 1.
            lstCutIndex.Items(val) = lstCutIndex.Items(val + 1)
            lstCutIndex.Items(val + 1) = tmp
            lstCutIndex.SelectedIndex = val + 1
        End If
        BloccaEventoSelChange = False
    End Sub

    Private Sub lstCutIndex_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstCutIndex.SelectionChanged
        ' Selection changes caused by the handlers above are ignored while BloccaEventoSelChange
        ' is True.
        If BloccaEventoSelChange Then
            Return
        End If
        'individua l'elemento da selezionare
        Dim SelIdx As Int32
        ' The number between the first character and the first ":" of the entry text is taken as a
        ' 1-based position in CanvasPP.Children. For example, an entry with one leading character,
        ' then "12", then ":" gives Substring(1, 2) = "12" and index 11. The index counts all
        ' canvas children, not only images, so entry numbers must follow that order.
        SelIdx = lstCutIndex.SelectedItem.ToString.Substring(1, lstCutIndex.SelectedItem.ToString.IndexOf(":") - 1) - 1
        SelectUIElement(CanvasPP.Children(SelIdx), True, True)
        ' The same redraw pass as the navigation buttons, so the drawings reflect the newly
        ' selected element.
        For Each ele As UIElement In CanvasPP.Children
            If TypeOf ele Is System.Windows.Controls.Image Then
                For Each pss In MyPassP.PassElements
                    If UiElementContainsPassElement(pss, DrGr(ele)) Then
                        pss.redraw(CanvasPP, MyPassP.Width, MyPassP.Height)
                        DirectCast(DrGr(ele).Children(DrGr(ele).Children.Count - 1), Windows.Media.DrawingGroup).Children(0) = pss.Apertures(0).GeoDrawVideo
                    End If
                Next
            End If
        Next
        AggiornaInterfaccia()
    End Sub

    ''' <summary>
    ''' Commits the list order as cut indices and returns the window from cut-index editing to
    ''' normal selection mode.
    ''' </summary>
    Private Sub cmdOKCutIdx_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOKCutIdx.Click
        'porta tutti cutindex a 0 
        For Each p As PassElement In MyPassP.PassElements
            ' Resetting every CutIndex first means that any pass element with no entry in the list
            ' ends up with 0.
            p.CutIndex = 0
        Next
        'itera sulle voci nella lista e aggiorna i cutindex
        Dim SelIdx As Int32
        For i As Int32 = 0 To lstCutIndex.Items.Count - 1 Step 1
            ' Each entry is parsed the same way as in lstCutIndex_SelectionChanged to find its
            ' canvas child.
            SelIdx = lstCutIndex.Items(i).ToString.Substring(1, lstCutIndex.Items(i).ToString.IndexOf(":") - 1) - 1
            For Each p As PassElement In MyPassP.PassElements
                If UiElementContainsPassElement(p, DrGr(CanvasPP.Children(SelIdx))) Then
                    ' Cut indices are 1-based list positions. For example, the pass elements in
                    ' the canvas child named by the third entry get CutIndex 3, and an element
                    ' that appears in several entries keeps the value from the last one.
                    p.CutIndex = i + 1
                End If
            Next
        Next
        ' The tool panel, the box management tabs and the File and Edit menus are enabled again,
        ' the cut-index and bevel-cut tabs are hidden, and the selection tab is shown and made
        ' current.
        DockPanelTool.IsEnabled = True
        tabControlBoxManagement.IsEnabled = True
        mnuFile.IsEnabled = True
        mnuEdit.IsEnabled = True
        TabItemSelection.Visibility = Windows.Visibility.Visible
        TabItemCutIndex.Visibility = Windows.Visibility.Collapsed
        TabItemBevelCut.Visibility = Windows.Visibility.Collapsed
        TabSelection.SelectedItem = TabItemSelection
    End Sub
#End Region

End Class
