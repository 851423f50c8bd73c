' Handles the New, Import, Undo, Redo and Select All menu commands, and holds helpers that look up
' a tool by cut type, snapshot the mat for undo, fit the canvas and rulers to the mat and walk
' drawing groups for effects and selection. The mat in MyPassP, the canvas CanvasPP and the size
' labels lblMatWValue and lblMatHValue are shared by all of them. The labels are the source of the
' mat size: New and Import write them first, and only then call CalcolaCanvasSize, which copies
' them into the mat and redraws every element. Snapshots go into ListForUndoRedo, with
' ActualUndoStep pointing into that list or holding -1000.
#Region "Imports"

Imports System.Windows.Forms

Imports System.IO
Imports VStudioWDLL.LavorazioneShared
Imports System.Security.Cryptography
Imports VStudioWDLL
Imports VStudioWDLL.FunzioniGeneriche
Imports VStudioWDLL.FunzioniGrafiche
Imports VStudioWDLL.TrasformGeo
Imports System.ComponentModel
Imports VStudioClass.Utility
Imports VStudioWDLL.FamigliaCollection
Imports VStudioWDLL.FamigliaProject
Imports VStudioClass.EnumClass
Imports VStudioWDLL.GestioneOutput_Partial
Imports System.Printing
Imports System.Windows.Markup
Imports System.Windows.Xps
Imports System.Windows.Xps.Packaging
Imports System.Windows.Xps.Serialization
Imports System.Drawing.Printing
Imports System.Threading.Thread
Imports SharpVectors.Converters
Imports SharpVectors.Renderers.Wpf
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

#End Region 'Imports

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Event Handler"
    Private Sub mnuItemNew_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemNew.Click
        Dim risp As Integer = 7
        ' When cmdReload raises this, no question is asked and risp keeps 7 (No), so the mat is
        ' reset without saving.
        If sender IsNot cmdReload Then
            risp = MsgBox(VStudioClass.SharedLingua.MLingua(5, "Save the current passepartout?"), MsgBoxStyle.YesNoCancel)
            If risp = MsgBoxResult.Cancel Then Return
        End If
        ' No branch: empty the canvas and element list, forget the file path and reload the
        ' default size.
        If risp = 7 Then
            CanvasPP.Children.Clear()
            DirectCast(MyPassP, Passepartout).PassElements.Clear()
            DirectCast(MyPassP, Passepartout).Path = ""

            Try
                Dim MatList As List(Of DefaultSizes) = New List(Of DefaultSizes)()
                ' Only MatSizes entries whose IsDefault reads as True are kept. Val turns a
                ' non-numeric size into 0, and only the first match is used. A missing file, or no
                ' default entry, ends in the empty Catch, so the labels keep their previous
                ' values.
                MatList = (From mats In XDocument.Load(PathSettings & "\DefaultMats.xml").Descendants("MatSizes")
                           Where CType(mats.Element("IsDefault"), Boolean?)
                           Select New DefaultSizes() With {.Description = mats.Element("Description").Value, .SizeX = Val(mats.Element("SizeX").Value), .SizeY = Val(mats.Element("SizeY").Value), .Um = mats.Element("Um").Value, .IsDefault = mats.Element("IsDefault").Value}).ToList
                For Each ElMat As DefaultSizes In MatList
                    ' Each size is passed to ConvertUM together with that entry's own Um before it
                    ' reaches the labels.
                    ElMat.SizeX = ConvertUM(ElMat.Um, ElMat.SizeX)
                    ElMat.SizeY = ConvertUM(ElMat.Um, ElMat.SizeY)
                Next
                lblMatWValue.Content = MatList(0).SizeX
                lblMatHValue.Content = MatList(0).SizeY
            Catch ex As Exception

            End Try
            ' This must follow the label updates, because CalcolaCanvasSize reads the mat width
            ' and height from the labels.
            CalcolaCanvasSize()
            dopNamePass.Content = ""
        End If
        ' Yes branch (6): save, then reset the mat; without a dongle or licence it is reset unsaved.
        ' A cancelled save dialog or a declined overwrite leaves the mat as it is.
        If risp = 6 Then
            ' A new Vkey is made on each save, so the dongle and licence check reflects the
            ' current state. The fourth Moduli entry being "0" blocks saving.
            Dongle = New Vkey
            If Dongle.NoKeyFound Then
                MsgBox(VStudioClass.SharedLingua.MLingua(6, "Dongle not found. DEMO LICENSE CAN'T SAVE"), MsgBoxStyle.Exclamation)
            ElseIf Dongle.Moduli.ElementAt(3) = "0" Then
                MsgBox(VStudioClass.SharedLingua.MLingua(13, "Licenza non valida per image cut"), MsgBoxStyle.Exclamation)
            ElseIf DirectCast(MyPassP, Passepartout).Path = "" Then
                Dim mysaveFile As New Microsoft.Win32.SaveFileDialog
                mysaveFile.InitialDirectory = VSettings.DefaultPasspartoutPath
                mysaveFile.Filter = "Passepartout files (.vds)|*.vds"
                If mysaveFile.ShowDialog.Value Then
                    ' The extension test ignores case, so "mat.vds" is kept as it is and "mat"
                    ' becomes "mat.VDS".
                    If Not mysaveFile.FileName.ToUpper.EndsWith(".VDS") Then mysaveFile.FileName &= ".VDS"
                    Call Salva(mysaveFile.FileName)
                Else
                    Exit Sub
                End If
            Else
                Dim vbyes As New MsgBoxResult
                ' Yes is the default button. Answering No leaves the sub before anything is reset.
                vbyes = MsgBox(VStudioClass.SharedLingua.MLingua(7, "Sure to save and overwrite the file?"), vbQuestion + vbYesNo + vbDefaultButton1)
                If vbyes = vbYes Then Call Salva(DirectCast(MyPassP, Passepartout).Path) Else Exit Sub
            End If

            ' Unlike the No branch, this also clears listaPosTeoricheCrocini before the mat is
            ' reset.
            listaPosTeoricheCrocini.Clear()
            CanvasPP.Children.Clear()
            DirectCast(MyPassP, Passepartout).PassElements.Clear()
            DirectCast(MyPassP, Passepartout).Path = ""
            Try
                Dim MatList As List(Of DefaultSizes) = New List(Of DefaultSizes)()
                MatList = (From mats In XDocument.Load(PathSettings & "\DefaultMats.xml").Descendants("MatSizes")
                           Where CType(mats.Element("IsDefault"), Boolean?)
                           Select New DefaultSizes() With {.Description = mats.Element("Description").Value, .SizeX = Val(mats.Element("SizeX").Value), .SizeY = Val(mats.Element("SizeY").Value), .Um = mats.Element("Um").Value, .IsDefault = mats.Element("IsDefault").Value}).ToList
                For Each ElMat As DefaultSizes In MatList
                    ElMat.SizeX = ConvertUM(ElMat.Um, ElMat.SizeX)
                    ElMat.SizeY = ConvertUM(ElMat.Um, ElMat.SizeY)
                Next
                lblMatWValue.Content = MatList(0).SizeX
                lblMatHValue.Content = MatList(0).SizeY
            Catch ex As Exception

            End Try
            CalcolaCanvasSize()
            dopNamePass.Content = ""

        End If
        ListForUndoRedo.Clear()
        ' Undo history is cleared only once the mat was reset, so it is kept on every cancel.
        ' The same -1000 value is set by addStepToUndoRedoList when it resets the step.
        ActualUndoStep = -1000
        ' Runs after both reset branches, so every new mat starts with FaceDownCut off.
        DirectCast(MyPassP, Passepartout).FaceDownCut = False
        AttivaLetturaBordi(True, False)
        AggiornaInterfaccia()
    End Sub
    ''' <summary>
    ''' An empty FileToLoad means the OpenPlt dialog was closed without a choice, and then nothing
    ''' changes. The canvas is resized to the imported mat before CaricaClipArt loads the file at
    ''' origin 0,0.
    ''' </summary>
    Private Sub MenuItem1_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemImport.Click
        Dim finext As New OpenPlt
        finext.ShowDialog()
        If finext.FileToLoad <> "" Then
            CanvasPP.Children.Clear()
            DirectCast(MyPassP, Passepartout).PassElements.Clear()
            DirectCast(MyPassP, Passepartout).Width = finext.matWi
            DirectCast(MyPassP, Passepartout).Height = finext.matHe
            lblMatWValue.Content = finext.matWi
            lblMatHValue.Content = finext.matHe
            CalcolaCanvasSize()
            CaricaClipArt(finext.FileToLoad, 0, 0)
            SetZindex()
            AggiornaInterfaccia()
            ' InStrRev gives a 1-based position, which used as a 0-based Substring start skips the
            ' backslash. For "C:\a\b.plt" it returns 5 and Substring(5) gives "b.plt". With no
            ' backslash it returns 0 and the whole name is kept.
            dopNamePass.Content = finext.FileToLoad.ToString.Substring(InStrRev(finext.FileToLoad.ToString, "\"))
        End If
    End Sub
    Private Sub MenuItem8_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemUndo.Click
        ' The button handler receives Me and Nothing, so it must not read its event args.
        Call cmdUndo_Click(Me, Nothing)
    End Sub
    Private Sub MenuItem9_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemRedo.Click
        Call cmdRedo_Click(Me, Nothing)
    End Sub
    Private Sub MenuItem10_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuItemSelAll.Click
        selectAll()

    End Sub
#End Region 'Event Handler
#Region "Methods"
    ''' <summary>
    ''' Returns the code of the first tool in ListaTool order that CanCut accepts for this cut, so
    ''' list order decides between tools that qualify. Returns "" when none does.
    ''' </summary>
    Public Function GetToolCodeFor(ByVal toc As TypeOfCut) As String
        For Each element As VStudioClass.Tools In ListaTool
            If VStudioClass.Utility.CanCut(element, toc) Then Return element.ToolCode
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Does nothing when UNDO is off or no mat exists. A new step clears the AfterUndo and
    ''' AfterRedo flags, so a later undo or redo starts from this snapshot.
    ''' </summary>
    Private Sub addStepToUndoRedoList(Optional ByVal UpdateActualStep As Boolean = True)
        If Not UNDO Then Exit Sub
        If MyPassP Is Nothing Then Exit Sub
        AfterUndo = False : AfterRedo = False
        If UpdateActualStep Then ActualUndoStep = -1000
        ' A full list drops its oldest snapshot by shifting every item left and removing the
        ' duplicated last slot. With MaxUndoRedo 3, [A,B,C] becomes [B,C], and an ActualUndoStep
        ' of 2 moves to 1 so it still points at C. A value of -1000 is left alone.
        If ListForUndoRedo.Count = MaxUndoRedo Then
            For intnum = 0 To MaxUndoRedo - 2
                ListForUndoRedo.Item(intnum) = ListForUndoRedo.Item(intnum + 1)
            Next
            ListForUndoRedo.RemoveAt(MaxUndoRedo - 1)
            If ActualUndoStep >= 0 Then ActualUndoStep -= 1
        End If
        ' The snapshot is a separate Passepartout with the same size. Each element gets a cloned
        ' ObjTemplate and new lists of aperture layers, cut types and tool codes, so later edits
        ' to the live apertures do not reach it.
        Dim UniqueStepInList As New Passepartout(DirectCast(MyPassP, Passepartout).Width,
                                                 DirectCast(MyPassP, Passepartout).Height)
        UniqueStepInList.isBox = True
        UniqueStepInList.MyCanvas = CanvasPP
        For Each element As PassElement In DirectCast(MyPassP, Passepartout).PassElements
            Dim NewPassElemId As List(Of Short) = New List(Of Short)
            Dim NewPassElemTC As List(Of TypeOfCut) = New List(Of TypeOfCut)
            Dim UtCode As List(Of String) = New List(Of String)
            With element
                For NN As Integer = 0 To .Apertures.Count - 1
                    NewPassElemId.Add(.Apertures(NN).Layer)
                    NewPassElemTC.Add(.Apertures(NN).CutType)
                    UtCode.Add(.Apertures(NN).UtensileCode)
                Next
                Dim newOBJ = .ObjTemplate.clone
                Dim newPElem As New PassElement(newOBJ, NewPassElemId, NewPassElemTC, UtCode, True, Nothing)
                newPElem.RotationAngle = element.RotationAngle
                newPElem.CutIndex = element.CutIndex
                ' Group ids are added one by one into the new element's own Groups.
                For neG As Integer = 0 To element.Groups.Count - 1
                    newPElem.Groups.Add(element.Groups(neG))
                Next
                Dim listA As New List(Of System.Windows.Media.PathGeometry)
                UniqueStepInList.PassElements.Add(newPElem)
            End With
        Next
        ListForUndoRedo.Add(UniqueStepInList)
    End Sub
    Private Sub CalcolaCanvasSize()
        Try
            ' Guide lines are read before the canvas is resized and cleared. Each tag keeps its
            ' first 13 characters, and the canvas coordinate after them is turned into a mat value
            ' with the current canvas size: YReal against the height for tags containing T or B,
            ' XReal against the width otherwise.
            ListOfGuideLines.Clear()
            For Each el In CanvasPP.Children
                If TypeOf (el) Is System.Windows.Shapes.Line AndAlso el.tag IsNot Nothing Then
                    Dim newtagpsel As String
                    If el.tag.ToString.Contains("T") Or el.tag.ToString.Contains("B") Then
                        newtagpsel = el.tag.ToString.Substring(0, 13) & YReal(el.tag.ToString.Substring(13), CanvasPP, DirectCast(MyPassP, Passepartout).Height)
                    Else
                        newtagpsel = el.tag.ToString.Substring(0, 13) & XReal(el.tag.ToString.Substring(13), CanvasPP, DirectCast(MyPassP, Passepartout).Width)
                    End If
                    ListOfGuideLines.Add(newtagpsel)
                End If
            Next
            Try
                ' A label content that will not convert is ignored here, and the mat keeps its
                ' previous size.
                DirectCast(MyPassP, Passepartout).Width = lblMatWValue.Content
                DirectCast(MyPassP, Passepartout).Height = lblMatHValue.Content
            Catch ex As Exception

            End Try

            ' The canvas keeps the mat proportions inside the work area less 60 on each axis. With
            ' a 1060x760 panel, maxW is 1000 and maxH is 700: an 800x400 mat gives 1000x500, a
            ' 400x800 mat gives 350x700 and a square mat gives 700x700. When the first fit
            ' overflows, the other axis is used to limit the size.
            Dim MATW, MATHEIGHT As Single
            MATW = lblMatWValue.Content
            MATHEIGHT = lblMatHValue.Content
            Dim maxH, maxW As Double
            maxH = Me.DockPanelAreaLavoro.ActualHeight - 60
            maxW = Me.DockPanelAreaLavoro.ActualWidth - 60
            If MATW > MATHEIGHT Then
                Me.CanvasPP.Width = maxW
                Me.CanvasPP.Height = (maxW * MATHEIGHT) / MATW
                If Me.CanvasPP.Height >= maxH Then
                    Me.CanvasPP.Height = maxH
                    Me.CanvasPP.Width = (maxH * MATW) / MATHEIGHT
                End If
            End If
            If MATW < MATHEIGHT Then
                Me.CanvasPP.Height = maxH
                Me.CanvasPP.Width = (maxH * MATW) / MATHEIGHT
                If Me.CanvasPP.Width >= maxW Then
                    Me.CanvasPP.Width = maxW
                    Me.CanvasPP.Height = (maxW * MATHEIGHT) / MATW
                End If
            End If
            If MATW = MATHEIGHT Then
                Me.CanvasPP.Height = Math.Min(maxW, maxH)
                Me.CanvasPP.Width = Me.CanvasPP.Height
            End If
            Me.CanvasPP.InvalidateMeasure()
            Me.CanvasPP.InvalidateArrange()
            Me.CanvasPP.InvalidateVisual()
            '///////////////////////////TOP RULER ///////////////////////////////////////
            Dim toptop, topbottom, topleft, topright As Double
            ' Thickness takes left, top, right, bottom, so toptop is the left offset that centres
            ' the canvas horizontally, and topbottom puts the top ruler 20 above the canvas top
            ' edge.
            toptop = (Me.DockPanelAreaLavoro.ActualWidth - Me.CanvasPP.Width) / 2
            topbottom = (Me.DockPanelAreaLavoro.ActualHeight - Me.CanvasPP.Height) / 2 - 20

            topleft = toptop
            topright = Me.DockPanelAreaLavoro.ActualHeight - (topbottom + 20)
            Me.TopRuler.Width = Me.CanvasPP.Width
            Me.TopRuler.RealWidth = lblMatWValue.Content
            TopRuler.Position = "T"
            TopRuler.UM = VSettings.UM
            Me.TopRuler.Margin = New Thickness(toptop, topbottom, topleft, topright)
            Me.TopRuler.UpdateVisual()
            '////////////////////////// BOTTOM RULER /////////////////////////////////////
            Dim BottomTop, BottomBottom, BottomLeft, BottomRight As Double
            BottomTop = (Me.DockPanelAreaLavoro.ActualWidth - Me.CanvasPP.Width) / 2
            ' BottomBottom is the canvas bottom edge in the centred layout. It is used as the
            ' bottom ruler's top offset and to size the left and right rulers.
            BottomBottom = Me.CanvasPP.Height + (Me.DockPanelAreaLavoro.ActualHeight - Me.CanvasPP.Height) / 2

            BottomLeft = BottomTop
            BottomRight = Me.DockPanelAreaLavoro.ActualHeight - (BottomBottom + 20)
            Me.BottomRuler.Width = Me.CanvasPP.Width
            Me.BottomRuler.RealWidth = lblMatWValue.Content
            BottomRuler.Position = "B"
            BottomRuler.UM = VSettings.UM
            Me.BottomRuler.Margin = New Thickness(BottomTop, BottomBottom, BottomLeft, BottomRight)
            Me.BottomRuler.UpdateVisual()
            '/////////////////////////// LEFT RULER ///////////////////////////////////////
            Dim LeftTop, LeftBottom, LeftLeft, LeftRight As Double
            ' The left ruler starts 20 to the left of the canvas, and the right ruler starts at
            ' the canvas right edge.
            LeftTop = (Me.DockPanelAreaLavoro.ActualWidth - Me.CanvasPP.Width) / 2 - 20
            LeftBottom = (Me.DockPanelAreaLavoro.ActualHeight - Me.CanvasPP.Height) / 2

            LeftLeft = LeftTop + Me.CanvasPP.Width + 20
            LeftRight = Me.DockPanelAreaLavoro.ActualHeight - BottomBottom
            Me.leftRuler.Height = Me.CanvasPP.Height
            Me.leftRuler.RealHeight = lblMatHValue.Content
            leftRuler.Position = "L"
            leftRuler.UM = VSettings.UM
            Me.leftRuler.Margin = New Thickness(LeftTop, LeftBottom, LeftLeft, LeftRight)
            Me.leftRuler.UpdateVisual()
            '/////////////////////////////RIGHT RULER//////////////////////////////////////
            Dim RightTop, RightBottom, RightLeft, RightRight As Double
            RightTop = toptop + Me.CanvasPP.Width
            RightBottom = (Me.DockPanelAreaLavoro.ActualHeight - Me.CanvasPP.Height) / 2
            RightLeft = toptop - 20
            RightRight = Me.DockPanelAreaLavoro.ActualHeight - BottomBottom
            Me.RightRuler.Height = Me.CanvasPP.Height
            Me.RightRuler.RealHeight = lblMatHValue.Content
            RightRuler.Position = "R"
            RightRuler.UM = VSettings.UM
            Me.RightRuler.Margin = New Thickness(RightTop, RightBottom, RightLeft, RightRight)
            Me.RightRuler.UpdateVisual()
            ' Clearing the canvas removes the guide lines and old drawings. Each element is then
            ' redrawn at the new canvas size, while ListOfGuideLines keeps the guide positions in
            ' mat units.
            SetBorder()
            CanvasPP.Children.Clear()

            For Each el As VStudioWDLL.PassElement In DirectCast(VariabiliGlobali.MyPassP, VStudioWDLL.Passepartout).PassElements
                el.Draw(CanvasPP, DirectCast(MyPassP, Passepartout).Width, DirectCast(MyPassP, Passepartout).Height, False)
            Next
            Call FillGroupsToPaste(DirectCast(MyPassP, Passepartout).PassElements)
            Dim PelRem As New List(Of Image)
            Try
                ' For each group id from GroupsToPaste.Min to GroupsToPaste.Max, the canvas images
                ' whose drawings belong to elements of that group are merged into one bevelled
                ' Image, and the original images are removed. PelRem stops one image from being
                ' taken twice. An exception stops the remaining groups, but the invalidation,
                ' border and deselect steps below still run.
                For intk = GroupsToPaste.Min To GroupsToPaste.Max
                    Dim locc As New List(Of DrawingGroup)
                    For Each elem As PassElement In DirectCast(MyPassP, Passepartout).PassElements

                        If elem.Groups.Contains(intk) Then

                            For Each uee As UIElement In CanvasPP.Children
                                If TypeOf uee Is Image Then
                                    Dim dgx As DrawingGroup = DirectCast(DirectCast(uee, Image).Source, DrawingImage).Drawing
                                    If UiElementContainsPassElement(elem, dgx) AndAlso Not PelRem.Contains(uee) Then
                                        locc.Add(DirectCast(DirectCast(uee, Image).Source, DrawingImage).Drawing)
                                        PelRem.Add(uee)
                                    End If
                                End If
                            Next
                        End If
                    Next
                    Dim dest As New DrawingGroup
                    For ilg As Long = 0 To locc.Count - 1
                        dest.Children.Add(locc(ilg))
                    Next
                    If locc.Count <> 0 Then
                        dest.Opacity = 100

                        Dim imm As New Image
                        Dim dgi_displaced As New DrawingImage
                        dgi_displaced.Drawing = dest
                        imm.Source = dgi_displaced
                        imm.BitmapEffect = FunzioniGrafiche.Bevel(0, 250, 0.0, 0)
                        CanvasPP.Children.Add(imm)
                        Dim MinimoXY As System.Windows.Point = Nothing
                        ' The merged image is placed at the point MinXYGroup returns for the
                        ' combined drawing, starting from a seed of 10000,10000.
                        MinimoXY = TrasformGeo.MinXYGroup(dest, New System.Windows.Point(10000, 10000), True)
                        Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), MinimoXY.X)
                        Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), MinimoXY.Y)
                    End If
                    locc.Clear()
                    ' The originals are removed only after the merged image has been added, so the
                    ' group's drawings stay on the canvas throughout.
                    For Each iI As Image In PelRem
                        If CanvasPP.Children.Contains(iI) Then CanvasPP.Children.Remove(iI)
                    Next
                    PelRem.Clear()
                Next

            Catch ex As Exception
            End Try
            CanvasPP.InvalidateArrange()
            CanvasPP.InvalidateMeasure()
            CanvasPP.InvalidateVisual()
            SetBorder()
            ' No selection survives a resize or redraw.
            Call DeselectAll()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Recursively clears BitmapEffect on this group and on every nested DrawingGroup. Other
    ''' drawing types are passed over.
    ''' </summary>
    Private Sub RemoveEffect(ByVal dg As Windows.Media.DrawingGroup)
        dg.BitmapEffect = Nothing
        For Each d As Object In dg.Children
            If TypeOf d Is System.Windows.Media.DrawingGroup Then Call RemoveEffect(d)
        Next
    End Sub
    ''' <summary>
    ''' An opacity of exactly 0.99 marks a group whose children get the bevel. An effect a child
    ''' already has is not replaced. Any other group is searched deeper. The loops expect every
    ''' child to be a DrawingGroup, and another drawing type raises an InvalidCastException.
    ''' </summary>
    Private Sub ApplyEffect(ByVal dg As Windows.Media.DrawingGroup)
        If dg.Opacity = 0.99 Then
            For Each d As DrawingGroup In dg.Children
                If d.BitmapEffect Is Nothing Then d.BitmapEffect = FunzioniGrafiche.Bevel(1.2, 250, 0.12, 0.5)
            Next
        Else
            For Each d As DrawingGroup In dg.Children
                Call ApplyEffect(d)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Uses the same 0.99 marker. The last child of a marked group is passed to
    ''' IndividuaPassElementInPassP to find the element index, and that element is flagged and
    ''' appended to SelectedPassElements without a duplicate check. An error, such as a bad index,
    ''' is swallowed and ends only that branch of the walk.
    ''' </summary>
    Private Sub RiempiSelectedPassElemets(ByVal DG As Windows.Media.DrawingGroup)
        Try
            If DG.Opacity = 0.99 Then
                Dim pElemIndex As Integer = FunzioniGrafiche.IndividuaPassElementInPassP(DG.Children(DG.Children.Count - 1))
                DirectCast(MyPassP, VStudioWDLL.Passepartout).PassElements(pElemIndex).isSelected = True
                SelectedPassElements.Add(DirectCast(MyPassP, VStudioWDLL.Passepartout).PassElements(pElemIndex))
            Else
                For Each d As System.Windows.Media.DrawingGroup In DG.Children
                    Call RiempiSelectedPassElemets(d)
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class 'MainWindow
