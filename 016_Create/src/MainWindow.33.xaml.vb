' Inserts templates onto the drawing canvas, builds the lists of snap axes, shows alignment guides
' around a dragged element, and manages a row of favourite template slots stored in
' PreferitesTemplates.xml under PathSettings. The full picker and every favourite slot pass the
' chosen template code to DrawChosenTemplate with -1, -1 and five Nothing arguments. Each
' favourite slot n reads or writes column 0 of row n-1 of the file's first table, with "0000" as
' the value written for an emptied slot. Every write is followed by UpdatePreferiteTemplates.
' AggiornaListeAssiORG refills the shared lists AssiX, AssiY, AssiXC and AssiYC from the canvas,
' and SnapAdorner draws guides from the Snap flags.
Imports System.Xml
Imports PenTool
Imports System.Printing
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Calls addStepToUndoRedoList(True) before the dialog opens, so a step is recorded even when
    ''' the user closes the picker without choosing. UNDO stays False while the dialog runs and the
    ''' template is drawn, and it is set back to True on both paths.
    ''' </summary>
    Private Sub cmdAllTemplate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAllTemplate.Click
        addStepToUndoRedoList(True)
        UNDO = False
        Dim newSceltaTemplate As New SceltaTemplate
        newSceltaTemplate.ShowDialog()
        ' An empty TemplateScelto means no template was picked, so nothing is drawn.
        If newSceltaTemplate.TemplateScelto <> "" Then
            DrawChosenTemplate(newSceltaTemplate.TemplateScelto, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
        End If
        UNDO = True
    End Sub
    ''' <summary>
    ''' Removes only the AlignAdorner instances attached to Uie and leaves any other adorners alone.
    ''' It then adds one AlignAdorner for each Snap flag that is set, so several guides can be shown
    ''' together. The removal uses the alayer field as it was left by the previous call, because
    ''' alayer is reassigned only inside the flag branches below.
    ''' </summary>
    Private Sub SnapAdorner(ByVal Uie As UIElement)
        Dim existingAdorners As Adorner() = alayer.GetAdorners(Uie)
        ' Se sono presenti adorner allora vengono eliminati
        Dim existingAdorner As Adorner
        If existingAdorners IsNot Nothing Then
            For Each existingAdorner In existingAdorners
                If TypeOf existingAdorner Is adorners.AlignAdorner Then
                    alayer.Remove(existingAdorner)
                End If
            Next
        End If
        ' The last child of Uie's drawing group identifies its PassElement. A negative index means
        ' no match, and the AndAlso below keeps PassElements from being indexed with it.
        Dim numerodellelement As Integer = IndividuaPassElementInPassP(DrGr(Uie).Children(DrGr(Uie).Children.Count - 1))
        Dim collaudada As Boolean = False
        ' The template code is compared without regard to case, so "testo" or "Testo" also sets
        ' the text flag passed to each guide.
        If numerodellelement >= 0 AndAlso MyPassP.PassElements(numerodellelement).TemplateCode.ToUpper = "TESTO" Then
            collaudada = True
        End If
        If SnapTop Then
            alayer = AdornerLayer.GetAdornerLayer(Uie)
            ' Top, bottom and centre-Y guides get the canvas width as their length, and left,
            ' right and centre-X guides get the height. The transform passed is always
            ' movingElement's, not Uie's own.
            Dim adorner2 As New adorners.AlignAdorner(Uie, "T", CanvasPP.Width, movingElement.RenderTransform, collaudada)
            alayer.Add(adorner2)
        End If

        If SnapBottom Then
            alayer = AdornerLayer.GetAdornerLayer(Uie)
            Dim adorner3 As New adorners.AlignAdorner(Uie, "B", CanvasPP.Width, movingElement.RenderTransform, collaudada)
            alayer.Add(adorner3)
        End If

        If SnapLeft Then
            alayer = AdornerLayer.GetAdornerLayer(Uie)
            Dim adorner4 As New adorners.AlignAdorner(Uie, "L", CanvasPP.Height, movingElement.RenderTransform, collaudada)
            alayer.Add(adorner4)
        End If

        If SnapRight Then
            alayer = AdornerLayer.GetAdornerLayer(Uie)
            Dim adorner5 As New adorners.AlignAdorner(Uie, "R", CanvasPP.Height, movingElement.RenderTransform, collaudada)
            alayer.Add(adorner5)
        End If
        If SnapCenterX Then
            alayer = AdornerLayer.GetAdornerLayer(Uie)
            Dim adorner6 As New adorners.AlignAdorner(Uie, "X", CanvasPP.Height, movingElement.RenderTransform, collaudada)
            alayer.Add(adorner6)
        End If
        If SnapCenterY Then
            alayer = AdornerLayer.GetAdornerLayer(Uie)
            Dim adorner7 As New adorners.AlignAdorner(Uie, "Y", CanvasPP.Width, movingElement.RenderTransform, collaudada)
            alayer.Add(adorner7)
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds every snap target list from scratch. AssiX and AssiY hold edge coordinates, and
    ''' AssiXC and AssiYC hold centre coordinates. Each PassElement refreshes its position and
    ''' bounds first, so the bounds read further down are current.
    ''' </summary>
    Private Sub AggiornaListeAssiORG()
        For Each el As PassElement In MyPassP.PassElements
            el.UpdatePositionAndBounds()
        Next
        AssiX.Clear()
        AssiY.Clear()
        AssiXC.Clear()
        AssiYC.Clear()
        ' When snap to border is off, no margins and no images are added, and only tagged Line
        ' endpoints reach the lists.
        If cmdSnapToBorder.IsChecked Then
            ' A margin is added only if its text is numeric and greater than zero. The left margin
            ' is measured from the left, and the right margin is taken as the width minus its
            ' value before XVideo converts it to canvas units.
            If IsNumeric(updLeftB.Text) AndAlso updLeftB.Text > 0 Then
                AssiX.Add(XVideo(updLeftB.Text, Me.CanvasPP, MyPassP.Width))
            End If
            If IsNumeric(updRightB.Text) AndAlso updRightB.Text > 0 Then
                AssiX.Add(XVideo(MyPassP.Width - updRightB.Text, Me.CanvasPP, MyPassP.Width))
            End If
            ' The vertical pair is reversed compared with the horizontal one: the top margin is
            ' passed as Height minus its value, and the bottom margin is passed as it is.
            If IsNumeric(updTopB.Text) AndAlso updTopB.Text > 0 Then
                AssiY.Add(YVideo(MyPassP.Height - updTopB.Text, Me.CanvasPP, MyPassP.Height))
            End If
            If IsNumeric(updBottomB.Text) AndAlso updBottomB.Text > 0 Then
                AssiY.Add(YVideo(updBottomB.Text, Me.CanvasPP, MyPassP.Height))
            End If
            ' The centre between the margins is (left + (width - right)) / 2. For example, left
            ' 10, right 20 and width 200 give (10 + 180) / 2 = 95. These lines take the width and
            ' height from updMatW and updMatH rather than from MyPassP, and they are not guarded
            ' by IsNumeric. The centre goes into both the edge and centre lists.
            AssiX.Add(XVideo((updLeftB.Text + (updMatW.Text - updRightB.Text)) / 2, Me.CanvasPP, updMatW.Text))
            AssiY.Add(YVideoTop((updTopB.Text + (updMatH.Text - updBottomB.Text)) / 2, Me.CanvasPP, updMatH.Text))
            AssiXC.Add(XVideo((updLeftB.Text + (updMatW.Text - updRightB.Text)) / 2, Me.CanvasPP, updMatW.Text))
            AssiYC.Add(YVideoTop((updTopB.Text + (updMatH.Text - updBottomB.Text)) / 2, Me.CanvasPP, updMatH.Text))
        End If
        ' Only images not tagged "R" count, and only while snapping to border. The selected and
        ' moving elements are skipped, so an element never snaps to itself.
        For Each uie As UIElement In Me.CanvasPP.Children
            If TypeOf uie Is System.Windows.Controls.Image Then
                If CType(uie, System.Windows.Controls.Image).Tag <> "R" Then
                    If cmdSnapToBorder.IsChecked Then
                        If uie IsNot selectedElement And uie IsNot movingElement Then
                            ' Images whose drawing group has an opacity of exactly 0.99 take their
                            ' bounds from the matching PassElement. All other images use the
                            ' drawing group's own Bounds.
                            If DrGr(uie).Opacity = 0.99 Then
                                Dim iElem As Integer = IndividuaPassElementInPassP(DrGr(uie).Children(DrGr(uie).Children.Count - 1))
                                ' The bottom bounds are used only when the referenced layer is
                                ' "BOTTOM" and the element is not a "TESTO" template. Text
                                ' elements and every other layer setting use TopBounds.
                                If VSettings.ReferencedLayer.ToUpper = "BOTTOM" And MyPassP.PassElements(iElem).TemplateCode.ToUpper <> "TESTO" Then
                                    ' Edges are moved inward by half of PEN_SIZE. For example,
                                    ' with Left 100, Right 300 and PEN_SIZE 4, the lists get 102
                                    ' and 298. The centre uses the raw bounds: (300 + 100) / 2 =
                                    ' 200.
                                    AssiX.Add(MyPassP.PassElements(iElem).bottomBounds.Left + PEN_SIZE / 2)
                                    AssiX.Add(MyPassP.PassElements(iElem).bottomBounds.Right - PEN_SIZE / 2)
                                    AssiXC.Add((MyPassP.PassElements(iElem).bottomBounds.Right + MyPassP.PassElements(iElem).bottomBounds.Left) / 2)
                                    AssiY.Add(MyPassP.PassElements(iElem).bottomBounds.Top + PEN_SIZE / 2)
                                    AssiY.Add(MyPassP.PassElements(iElem).bottomBounds.Bottom - PEN_SIZE / 2)
                                    AssiYC.Add((MyPassP.PassElements(iElem).bottomBounds.Top + MyPassP.PassElements(iElem).bottomBounds.Bottom) / 2)
                                Else
                                    AssiX.Add(MyPassP.PassElements(iElem).TopBounds.Left + PEN_SIZE / 2)
                                    AssiX.Add(MyPassP.PassElements(iElem).TopBounds.Right - PEN_SIZE / 2)
                                    AssiXC.Add((MyPassP.PassElements(iElem).TopBounds.Right + MyPassP.PassElements(iElem).TopBounds.Left) / 2)
                                    AssiY.Add(MyPassP.PassElements(iElem).TopBounds.Top + PEN_SIZE / 2)
                                    AssiY.Add(MyPassP.PassElements(iElem).TopBounds.Bottom - PEN_SIZE / 2)
                                    AssiYC.Add((MyPassP.PassElements(iElem).TopBounds.Top + MyPassP.PassElements(iElem).TopBounds.Bottom) / 2)
                                End If

                            Else
                                ' Uses the same half-pen inset as above, but applied to the
                                ' drawing group's Bounds.
                                AssiX.Add(DrGr(uie).Bounds.Left + PEN_SIZE / 2)
                                AssiX.Add(DrGr(uie).Bounds.Right - PEN_SIZE / 2)
                                AssiXC.Add((DrGr(uie).Bounds.Right + DrGr(uie).Bounds.Left) / 2)
                                AssiY.Add(DrGr(uie).Bounds.Top + PEN_SIZE / 2)
                                AssiY.Add(DrGr(uie).Bounds.Bottom - PEN_SIZE / 2)
                                AssiYC.Add((DrGr(uie).Bounds.Top + DrGr(uie).Bounds.Bottom) / 2)
                            End If

                        End If
                    End If
                End If
            ElseIf TypeOf uie Is Line Then
                ' Any Line with a non-Nothing Tag adds both endpoints to the edge and centre
                ' lists, whatever the snap-to-border setting and the current selection.
                If CType(uie, Line).Tag IsNot Nothing Then
                    AssiX.Add(CType(uie, Line).X1)
                    AssiX.Add(CType(uie, Line).X2)
                    AssiXC.Add(CType(uie, Line).X1)
                    AssiXC.Add(CType(uie, Line).X2)
                    AssiY.Add(CType(uie, Line).Y1)
                    AssiY.Add(CType(uie, Line).Y2)
                    AssiYC.Add(CType(uie, Line).Y1)
                    AssiYC.Add(CType(uie, Line).Y2)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Favourite slot 1 reads row 0. Despite its name, it handles MouseLeftButtonDown. The file is
    ''' reread on every click, so changes written by the menu handlers take effect at once. The
    ''' table must have at least one row for Rows(0) to exist. A stored "0000" is passed to
    ''' DrawChosenTemplate unchanged. Unlike the full picker, this handler neither records an undo
    ''' step nor clears UNDO.
    ''' </summary>
    Private Sub canP1_MouseLeftButtonUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canP1.MouseLeftButtonDown
        Dim Ds As New DataSet
        ' The same file supplies both the schema and the data, and the schema is read first.
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Dim TemplateDisegnato As String
        TemplateDisegnato = Ds.Tables(0).Rows(0).Item(0)
        DrawChosenTemplate(TemplateDisegnato, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Favourite slot 2 works the same way on row 1, so the table needs at least two rows.
    ''' </summary>
    Private Sub canP2_MouseLeftButtonUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canP2.MouseLeftButtonDown
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Dim TemplateDisegnato As String
        TemplateDisegnato = Ds.Tables(0).Rows(1).Item(0)
        DrawChosenTemplate(TemplateDisegnato, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Favourite slot 3 uses row 2.
    ''' </summary>
    Private Sub canP3_MouseLeftButtonUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canP3.MouseLeftButtonDown
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Dim TemplateDisegnato As String
        TemplateDisegnato = Ds.Tables(0).Rows(2).Item(0)
        DrawChosenTemplate(TemplateDisegnato, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Favourite slot 4 uses row 3.
    ''' </summary>
    Private Sub canP4_MouseLeftButtonUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canP4.MouseLeftButtonDown
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Dim TemplateDisegnato As String
        TemplateDisegnato = Ds.Tables(0).Rows(3).Item(0)
        DrawChosenTemplate(TemplateDisegnato, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
        ' Of the ten slot handlers, only this one sets UNDO to True after drawing.
        UNDO = True
    End Sub

    ''' <summary>
    ''' Favourite slot 5 uses row 4.
    ''' </summary>
    Private Sub canP5_MouseLeftButtonUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canP5.MouseLeftButtonDown
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Dim TemplateDisegnato As String
        TemplateDisegnato = Ds.Tables(0).Rows(4).Item(0)
        DrawChosenTemplate(TemplateDisegnato, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Favourite slot 6 uses row 5.
    ''' </summary>
    Private Sub canP6_MouseLeftButtonUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canP6.MouseLeftButtonDown
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Dim TemplateDisegnato As String
        TemplateDisegnato = Ds.Tables(0).Rows(5).Item(0)
        DrawChosenTemplate(TemplateDisegnato, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Favourite slot 7 uses row 6. In this file, only slots 1 to 6 have menu handlers that change
    ''' their row.
    ''' </summary>
    Private Sub canP7_MouseLeftButtonUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canP7.MouseLeftButtonDown
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Dim TemplateDisegnato As String
        TemplateDisegnato = Ds.Tables(0).Rows(6).Item(0)
        DrawChosenTemplate(TemplateDisegnato, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Favourite slot 8 uses row 7.
    ''' </summary>
    Private Sub canP8_MouseLeftButtonUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canP8.MouseLeftButtonDown
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Dim TemplateDisegnato As String
        TemplateDisegnato = Ds.Tables(0).Rows(7).Item(0)
        DrawChosenTemplate(TemplateDisegnato, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Favourite slot 9 uses row 8.
    ''' </summary>
    Private Sub canP9_MouseLeftButtonUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canP9.MouseLeftButtonDown
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Dim TemplateDisegnato As String
        TemplateDisegnato = Ds.Tables(0).Rows(8).Item(0)
        DrawChosenTemplate(TemplateDisegnato, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Favourite slot 10 uses row 9, so the table needs at least ten rows for this click to
    ''' succeed.
    ''' </summary>
    Private Sub canP10_MouseLeftButtonUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles canP10.MouseLeftButtonDown
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Dim TemplateDisegnato As String
        TemplateDisegnato = Ds.Tables(0).Rows(9).Item(0)
        DrawChosenTemplate(TemplateDisegnato, -1, -1, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Lets the user assign slot 1. The picker opens with NoPatterns set to True. The file is read
    ''' only after the dialog closes, then row 0 is rewritten and the favourites display is
    ''' refreshed.
    ''' </summary>
    Private Sub mnuCanP1item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP1item1.Click
        Dim PrefdTemplates As New SceltaTemplate
        PrefdTemplates.NoPatterns = True
        PrefdTemplates.ShowDialog()
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        ' VB compares strings as text, and Nothing compares equal to "". So any non-empty code is
        ' stored, while an empty or Nothing result resets the slot to "0000". Cancelling the
        ' picker therefore clears the slot.
        If PrefdTemplates.TemplateScelto > "" Then
            Ds.Tables(0).Rows(0).Item(0) = PrefdTemplates.TemplateScelto
        Else
            Ds.Tables(0).Rows(0).Item(0) = "0000"
        End If

        ' WriteXml rewrites the whole file with every row, so the other slots keep the values just
        ' read.
        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Clears slot 1 by writing "0000" to row 0 without opening the picker, then refreshes the
    ''' display.
    ''' </summary>
    Private Sub mnuCanP1item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP1item2.Click
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Ds.Tables(0).Rows(0).Item(0) = "0000"
        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Assigns slot 2 through the picker and writes to row 1; an empty choice stores "0000".
    ''' </summary>
    Private Sub mnuCanP2item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP2item1.Click
        Dim PrefdTemplates As New SceltaTemplate
        PrefdTemplates.NoPatterns = True
        PrefdTemplates.ShowDialog()
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        If PrefdTemplates.TemplateScelto > "" Then
            Ds.Tables(0).Rows(1).Item(0) = PrefdTemplates.TemplateScelto
        Else
            Ds.Tables(0).Rows(1).Item(0) = "0000"
        End If

        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Clears slot 2 by setting row 1 to "0000".
    ''' </summary>
    Private Sub mnuCanP2item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP2item2.Click
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Ds.Tables(0).Rows(1).Item(0) = "0000"
        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Assigns slot 3 through the picker and writes to row 2; an empty choice stores "0000".
    ''' </summary>
    Private Sub mnuCanP3item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP3item1.Click
        Dim PrefdTemplates As New SceltaTemplate
        PrefdTemplates.NoPatterns = True
        PrefdTemplates.ShowDialog()
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        If PrefdTemplates.TemplateScelto > "" Then
            Ds.Tables(0).Rows(2).Item(0) = PrefdTemplates.TemplateScelto
        Else
            Ds.Tables(0).Rows(2).Item(0) = "0000"
        End If

        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Clears slot 3 by setting row 2 to "0000".
    ''' </summary>
    Private Sub mnuCanP3item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP3item2.Click
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Ds.Tables(0).Rows(2).Item(0) = "0000"
        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Assigns slot 4 through the picker and writes to row 3; an empty choice stores "0000".
    ''' </summary>
    Private Sub mnuCanP4item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP4item1.Click
        Dim PrefdTemplates As New SceltaTemplate
        PrefdTemplates.NoPatterns = True
        PrefdTemplates.ShowDialog()
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        If PrefdTemplates.TemplateScelto > "" Then
            Ds.Tables(0).Rows(3).Item(0) = PrefdTemplates.TemplateScelto
        Else
            Ds.Tables(0).Rows(3).Item(0) = "0000"
        End If

        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Clears slot 4 by setting row 3 to "0000".
    ''' </summary>
    Private Sub mnuCanP4item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP4item2.Click
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Ds.Tables(0).Rows(3).Item(0) = "0000"
        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Assigns slot 5 through the picker and writes to row 4; an empty choice stores "0000".
    ''' </summary>
    Private Sub mnuCanP5item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP5item1.Click
        Dim PrefdTemplates As New SceltaTemplate
        PrefdTemplates.NoPatterns = True
        PrefdTemplates.ShowDialog()
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        If PrefdTemplates.TemplateScelto > "" Then
            Ds.Tables(0).Rows(4).Item(0) = PrefdTemplates.TemplateScelto
        Else
            Ds.Tables(0).Rows(4).Item(0) = "0000"
        End If

        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Clears slot 5 by setting row 4 to "0000".
    ''' </summary>
    Private Sub mnuCanP5item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP5item2.Click
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Ds.Tables(0).Rows(4).Item(0) = "0000"
        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Assigns slot 6 through the picker and writes to row 5; an empty choice stores "0000".
    ''' </summary>
    Private Sub mnuCanP6item1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP6item1.Click
        Dim PrefdTemplates As New SceltaTemplate
        PrefdTemplates.NoPatterns = True
        PrefdTemplates.ShowDialog()
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        If PrefdTemplates.TemplateScelto > "" Then
            Ds.Tables(0).Rows(5).Item(0) = PrefdTemplates.TemplateScelto
        Else
            Ds.Tables(0).Rows(5).Item(0) = "0000"
        End If

        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

    ''' <summary>
    ''' Clears slot 6 by setting row 5 to "0000", then refreshes the favourites display.
    ''' </summary>
    Private Sub mnuCanP6item2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles mnuCanP6item2.Click
        Dim Ds As New DataSet
        Ds.ReadXmlSchema(PathSettings & "\PreferitesTemplates.xml")
        Ds.ReadXml(PathSettings & "\PreferitesTemplates.xml")
        Ds.Tables(0).Rows(5).Item(0) = "0000"
        Ds.WriteXml(PathSettings & "\PreferitesTemplates.xml")
        UpdatePreferiteTemplates()
    End Sub

End Class
