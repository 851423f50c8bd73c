Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Windows.Forms
Imports System.Printing
Imports System.Windows.Xps
Imports WPFLibrary

Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region "Variabili"

#Region "Variabili di Controllo"

#Region "Variabili di Form"

    ' Sfondo della Finestra della pagina in modifica
    ' Sfondo della Finestra della pagina in modifica

#End Region

#Region "Variabili dei righelli"
    ' Righello Orizzontale Superiore
    ' Righello Orizzontale Inferiore
    ' Righello Verticale Sinistro
    ' Righello Verticale Destro
#End Region

#Region " Variabile di updown "
    ' NumericUpDown per definire larghezza matrice
    ' NumericUpDown per definire altezza matrice
#End Region

#Region "Variabili per le guide"
#End Region


#End Region

#End Region


    Private Sub CalcolaCanvasSize()
        'Correzione rispetto alla seconda versione del programma: adesso per easy usability e per convenzioni ci siamo accordati
        'per fare in modo che nella tabella dei passepartout .. sia sempre Larghezza a precedere e Altezza succedere !
        Try
            'Rinverdicamento delle lineeguida quando l'iterazione cambia stati
            ListOfGuideLines.Clear()
            ' Guide tags are read before MyPassP gets its new size, because YReal and XReal
            ' convert the stored pixel position using the old width and height. Children is
            ' cleared later, so these strings are all that keeps the guides.
            For Each f As Object In CanvasPP.Children
                If TypeOf (f) Is Windows.Shapes.Line Then
                    If Not f.tag Is Nothing Then
                        If f.tag.ToString.Contains("T") Or f.tag.ToString.Contains("B") Then
                            ' lineeguida orizzontale
                            Dim lineaguidastring As String = f.tag.ToString.Substring(0, 13) & YReal(CDbl(f.tag.ToString.Substring(13)), CanvasPP, MyPassP.Height)
                            ListOfGuideLines.Add(lineaguidastring)

                        Else
                            ' lineaguida verticale
                            Dim lineaguidastring As String = f.tag.ToString.Substring(0, 13) & XReal(CDbl(f.tag.ToString.Substring(13)), CanvasPP, MyPassP.Width)
                            ListOfGuideLines.Add(lineaguidastring)
                        End If
                    End If
                End If
            Next
            ' If the text does not convert, MyPassP keeps its old size. CSng just below then
            ' throws and the outer Catch abandons the resize.
            Dim OldPassPWidth = MyPassP.Width
            Try
                MyPassP.Width = updMatW.Text()
                MyPassP.Height = updMatH.Text()
            Catch ex As Exception
                MyPassP.Width = OldPassPWidth
            End Try
            Dim WidthControl, HeightControl As Single
            WidthControl = CSng(updMatW.Text())
            HeightControl = CSng(updMatH.Text)
            ' Subtracting 60 leaves 30 px on each side for the 20 px rulers placed next to the
            ' canvas.
            Dim areaH As Double = DockPanelAreaLavoro.ActualHeight - 60
            Dim areaW As Double = DockPanelAreaLavoro.ActualWidth - 60
            ' area disponibile in pixel = areaW x areaH
            ' area richiesta in pixel = alfa * (WidthControl x HeightControl)
            ' dove alfa = moltiplicatore di zoom

            If WidthControl > HeightControl Then
                ' larghezza > altezza
                CanvasPP.Width = areaW
                CanvasPP.Height = areaW * HeightControl / WidthControl
                If CanvasPP.Height >= areaH Then
                    CanvasPP.Height = areaH
                    CanvasPP.Width = areaH * WidthControl / HeightControl
                End If
            End If

            If WidthControl < HeightControl Then
                ' larghezza < altezza
                CanvasPP.Height = areaH
                CanvasPP.Width = areaH * WidthControl / HeightControl
                If CanvasPP.Width >= areaW Then
                    CanvasPP.Width = areaW
                    CanvasPP.Height = areaW * HeightControl / WidthControl
                End If
            End If
            ' A square mat takes the smaller side of the area. When both sizes are zero, this
            ' branch also runs.
            If WidthControl = HeightControl Then
                ' larghezza = altezza
                CanvasPP.Height = Math.Min(areaW, areaH)
                CanvasPP.Width = CanvasPP.Height
            End If


            ' aggiornare i righelli ..
            ' RIGHELLI
            CanvasPP.InvalidateMeasure()
            CanvasPP.InvalidateArrange()
            CanvasPP.InvalidateVisual()
            ' sistemare i righelli in funzione della dimensione effettiva della canvaspp che 
            ' verrà mostrata nella finestra
            Dim righello_topright_left As Double = (DockPanelAreaLavoro.ActualWidth - CanvasPP.Width) / 2
            ' The canvas is centred in the panel and the top ruler sits 20 px above it. The bottom
            ' margin leaves the ruler box exactly 20 px tall.
            Dim righello_topright_top As Double = (DockPanelAreaLavoro.ActualHeight - CanvasPP.Height) / 2 - 20
            Dim righello_topleft_right As Double = righello_topright_left
            Dim righello_topleft_bottom As Double = DockPanelAreaLavoro.ActualHeight - (righello_topright_top + 20)

            TopRuler.Width = CanvasPP.Width
            TopRuler.RealWidth = CDbl(updMatW.Text())
            TopRuler.Position = "T"
            TopRuler.UM = VSettings.UM
            ' Impostazione dello spessore per disegnare il righello di sopra in margin = Sinistra, Alto, Destra, Basso;
            TopRuler.Margin = New Thickness(righello_topright_left, righello_topright_top, righello_topleft_right, righello_topleft_bottom)
            TopRuler.UpdateVisual()

            ' ruler bottom
            ' impostazione dello spessore per disegnare il righello di sotto in margin = Sinistra,Alto destra,basso
            Dim righello_bottomleft_left As Double = (DockPanelAreaLavoro.ActualWidth - CanvasPP.Width) / 2
            ' The bottom ruler starts at the canvas bottom edge, half the spare height plus the
            ' canvas height.
            Dim righello_bottomleft_top As Double = CanvasPP.Height + (DockPanelAreaLavoro.ActualHeight - CanvasPP.Height) / 2
            Dim righello_bottomleft_right As Double = righello_bottomleft_left
            Dim righello_bottomleft_bottom As Double = DockPanelAreaLavoro.ActualHeight - (righello_bottomleft_top + 20)

            BottomRuler.Width = CanvasPP.Width
            BottomRuler.RealWidth = CDbl(updMatW.Text)
            BottomRuler.Position = "B"
            BottomRuler.UM = VSettings.UM
            BottomRuler.Margin = New Thickness(righello_bottomleft_left, righello_bottomleft_top, _
                                               righello_bottomleft_right, righello_bottomleft_bottom)
            BottomRuler.UpdateVisual()
            ' sistemazione dei due righelli il leftruler lo prendiamo per definizione left e right lo prendiamo a destra
            ' (sempre a destra)
            Dim righello_leftrighttop_left As Double = (DockPanelAreaLavoro.ActualWidth - CanvasPP.Width) / 2 - 20
            Dim righello_leftrighttop_top As Double = (DockPanelAreaLavoro.ActualHeight - CanvasPP.Height) / 2
            Dim righello_leftrighttop_right As Double = righello_leftrighttop_left + CanvasPP.Width + 20
            Dim righello_rightlefttop_bottom As Double = DockPanelAreaLavoro.ActualHeight - righello_bottomleft_top

            leftRuler.Height = CanvasPP.Height
            leftRuler.RealHeight = CDbl(updMatH.Text)
            leftRuler.Position = "L"
            leftRuler.UM = VSettings.UM
            ' disegnare il righello sinistro
            leftRuler.Margin = New Thickness(righello_leftrighttop_left, righello_leftrighttop_top, _
                                             righello_leftrighttop_right, righello_rightlefttop_bottom)
            leftRuler.UpdateVisual()
            ' impostazione dello spessore di disegno per il right ruler 
            Dim righello_rightleftbottom_left As Double = righello_topright_left + CanvasPP.Width
            Dim righello_rightleftbottom_top As Double = (DockPanelAreaLavoro.ActualHeight - CanvasPP.Height) / 2
            Dim righello_rightleftbottom_right As Double = righello_topleft_right - 20
            ' quello qui a destra rispetto a rightruler
            Dim righello_leftrightbottom_bottom_corrected As Double = DockPanelAreaLavoro.ActualHeight - _
                                                                          righello_bottomleft_top


            RightRuler.Height = CanvasPP.Height
            RightRuler.RealHeight = CDbl(updMatH.Text)
            RightRuler.Position = "R"
            RightRuler.UM = VSettings.UM
            ' disegnare il righello destro
            RightRuler.Margin = New Thickness(righello_rightleftbottom_left, _
                                              righello_rightleftbottom_top, righello_rightleftbottom_right, _
                                              righello_leftrightbottom_bottom_corrected)
            RightRuler.UpdateVisual()



            SetBorder()
            ' rimuove tutti gli elementi rimasti .. tipicamente le lineeguida che potrebbero 
            ' rimanere
            CanvasPP.Children.Clear()
            ' Children were just cleared, which also removed the old guide lines. Each element is
            ' redrawn at the new scale.
            For Each pel As PassElement In MyPassP.PassElements
                pel.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VSettings.ShowPelLabel, False)
            Next
            FillGroupsToPaste(MyPassP.PassElements)
            ' una volta aver preso l'elenco dei gruppi che sono necessari per il paste 
            ' dei passelements che sono stati selezionati
            ' prepariamo ua matrice di gruppi
            Dim MyListOfImages As New List(Of Windows.Controls.Image)
            Try
                ' Min on an empty GroupsToPaste throws. The inner Catch then skips all regrouping,
                ' but the guides and the deselection below still run.
                For Nn As Integer = GroupsToPaste.Min To GroupsToPaste.Max
                    Dim MyListOfADrawingGroups As New List(Of DrawingGroup)
                    For Each pel As PassElement In MyPassP.PassElements
                        If pel.Groups.Contains(Nn) Then
                            For Each Stat As UIElement In CanvasPP.Children
                                If TypeOf Stat Is Image Then
                                    Dim d As DrawingGroup = CType(CType(CType(Stat, Image).Source, System.Windows.Media.DrawingImage).Drawing, DrawingGroup)
                                    If UiElementContainsPassElement(pel, d) Then
                                        ' An image already taken for this group is not added
                                        ' twice, even when several grouped elements match it.
                                        If Not MyListOfImages.Contains(CType(Stat, Image)) Then
                                            MyListOfADrawingGroups.Add(CType(CType(CType(Stat, Image).Source, System.Windows.Media.DrawingImage).Drawing, DrawingGroup))
                                            MyListOfImages.Add(CType(Stat, Image))
                                        End If

                                    End If
                                End If
                            Next
                        End If
                        ' aggreghiamo i drawinggroups che ci servono per creare il gruppo
                    Next
                    ' Member images are taken off the canvas only after CreateGroup has received
                    ' their drawings.
                    CreateGroup(MyListOfADrawingGroups)
                    MyListOfADrawingGroups.Clear()
                    ' mandiamo i pastings
                    For Each ItemOnCanvas As Image In MyListOfImages
                        If CanvasPP.Children.Contains(ItemOnCanvas) Then
                            CanvasPP.Children.Remove(ItemOnCanvas)
                        End If
                    Next

                    MyListOfImages.Clear()
                Next
            Catch ex As Exception

            End Try
            CanvasPP.InvalidateArrange()
            CanvasPP.InvalidateMeasure()
            CanvasPP.InvalidateVisual()
            ' Impostazione del bordo applicato alla canvasPP
            SetBorder()
            ' disegna le guide dopo il resize del passepartout
            DrawGuideLinesAfterPassepartoutResize()

            ' The selection is cleared last, because every element has been redrawn.
            DeselectAll()

        Catch ex As Exception

        End Try
    End Sub

#Region "Variabili e funzioni per il disegno"

    Private Sub RemoveEffect(dg As DrawingGroup)
        dg.BitmapEffect = Nothing
        ' Effects are cleared at every depth, whatever the opacity. Children that are not
        ' DrawingGroups are skipped rather than cast.
        For Each d As System.Windows.Media.Drawing In dg.Children
            If TypeOf d Is DrawingGroup Then
                RemoveEffect(CType(d, DrawingGroup))
            End If
        Next
    End Sub

    Private Sub ApplyEffect(dg As DrawingGroup)
        ' Opacity exactly 0.99 marks the group of one element. Its direct children get the bevel,
        ' and any other group is searched deeper. Every child must be a DrawingGroup, or the loop
        ' cast throws.
        If dg.Opacity = 0.99 Then
            For Each dg2 As DrawingGroup In dg.Children
                If dg2.BitmapEffect Is Nothing Then
                    ' Children that already have an effect are skipped, so repeated calls keep
                    ' their current effect.
                    dg2.BitmapEffect = Bevel(1.2, 250, 0.12, 0.5)
                End If
            Next
        Else
            For Each dg2 As DrawingGroup In dg.Children
                ApplyEffect(dg2)
            Next
        End If
    End Sub

#End Region

    Private Sub RiempiSelectedPassElemets(DG As DrawingGroup)
        ' Only in wireframe mode is the element also flagged with isSelected.
        If WireFrame Then
            Try
                If DG.Opacity = 0.99 Then
                    ' The last child of a 0.99 group identifies the PassElement. A failure here is
                    ' swallowed, and only this branch is skipped.
                    Dim NN As Integer = IndividuaPassElementInPassP(DG.Children(DG.Children.Count - 1))
                    MyPassP.PassElements(NN).isSelected = True
                    SelectedPassElements.Add(MyPassP.PassElements(NN))
                Else
                    For Each DG2 As DrawingGroup In DG.Children
                        RiempiSelectedPassElemets(DG2)
                    Next
                End If
            Catch ex As Exception

            End Try
        Else
            Try
                If DG.Opacity = 0.99 Then
                    Dim NN As Integer = IndividuaPassElementInPassP(DG.Children(DG.Children.Count - 1))
                    SelectedPassElements.Add(MyPassP.PassElements(NN))
                Else
                    For Each DG2 As DrawingGroup In DG.Children
                        RiempiSelectedPassElemets(DG2)
                    Next
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub
End Class
