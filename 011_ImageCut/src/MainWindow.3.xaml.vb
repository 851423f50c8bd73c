' Restores the cutting layout from saved snapshots for undo and redo, applies the cut type chosen
' in the layer combo box to the selected elements, and delays canvas resizing until the window
' stops changing size. Undo and redo share ActualUndoStep, AfterUndo and AfterRedo, which together
' decide which entry of ListForUndoRedo is shown next. Both handlers rebuild every PassElement
' from the chosen snapshot and redraw it on CanvasPP. They then merge the images of grouped
' elements back into one bevelled image per group. Finally they refresh the interface and the
' cut-type combo box.
Imports System.Windows.Forms
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioPDF
Imports VStudioWDLL
Imports OpenCvSharp
Imports OpenCvSharp.CPlusPlus
Imports OpenCvSharp.Blob

Imports System.Windows.Threading
Imports Spire.Barcode

Imports QRCodeEncoderDecoderLibrary
Imports QRCodeEncoderDecoderLibrary.QRDecoder


Imports ZXing.OneD
Imports ZXing.IO


Imports TaglioXml.Function
Imports System.Deployment.Application

Imports TaglioXml
Imports Com.Sharpbits.Jdbf
Imports System.Data.SqlClient

Imports System.Windows.Xps.Packaging
Imports VStudio.Engine.Utilities
Imports VStudio.Engine.Interface
Imports VStudio.Engine.DBClass

Imports ImageCut.FunzioniGeneriche
Imports ImageCut.FunzioniGrafiche
Imports ImageCut.TrasformGeo

Imports Indice.Types
Imports System.Windows.Interop
Imports System.Windows.Xps.Serialization
Imports System.Printing
Imports System.Windows.Markup
Imports System.Data.SQLite
Imports System.Globalization.CultureInfo
Imports SharpVectors.Converters
Imports SharpVectors.Renderers.Wpf

Partial Class MainWindow
	Inherits System.Windows.Window

	Private Sub cmdUndo_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdUndo.Click
		' -1000 means no position has been set yet, so the first undo starts from the newest
		' snapshot, index Count - 1.
		If ActualUndoStep = -1000 Then
			'Lo uso come segnaposto
			ActualUndoStep = ListForUndoRedo.Count - 1
		End If
		' Keeps the index inside the list after a redo has pushed it to Count.
		If ActualUndoStep >= ListForUndoRedo.Count Then ActualUndoStep -= 1

		' After a redo the index points at the snapshot on screen, so one extra step back is
		' needed. Otherwise, on the first undo of a series, addStepToUndoRedoList(False) is called
		' before stepping back. For example, with three snapshots the first undo restores index 2
		' and leaves the index at 1.
		If AfterRedo Then
			ActualUndoStep -= 1
			AfterRedo = False
		Else
			If Not AfterUndo Then addStepToUndoRedoList(False)
		End If


		' Index 0 is the oldest snapshot, so a negative index means there is nothing left to
		' restore.
		If ActualUndoStep < 0 Then
			MsgBox(SharedLingua.MLingua(3, "No more undo step"), MsgBoxStyle.Information)
			Exit Sub
		End If

		' Clearing the canvas, both selections and the element list before rebuilding keeps stale
		' images and references out of the restored state.
		Me.CanvasPP.Children.Clear()
		selectedElements.Clear()
		SelectedPassElements.Clear()
		MyPassP.PassElements.Clear()

		' Each element is rebuilt from its template clone and its per-aperture layer, cut type and
		' tool code, so the canvas gets fresh objects instead of the snapshot's own elements.
		For Each item As PassElement In ListForUndoRedo(ActualUndoStep).PassElements
			Dim newLayer As New List(Of Short)
			Dim cutType As New List(Of EnumClass.TypeOfCut)
			Dim utensileCode As New List(Of String)
			With item

				For indexAperture As Integer = 0 To .Apertures.Count - 1
					newLayer.Add(.Apertures(indexAperture).Layer)
					cutType.Add(.Apertures(indexAperture).CutType)
					utensileCode.Add(.Apertures(indexAperture).UtensileCode)
				Next
				Dim newObjTemplate = .ObjTemplate.clone
				Dim newPassEl As New PassElement(newObjTemplate, newLayer, cutType, utensileCode, True, Nothing)
				newPassEl.CutIndex = item.CutIndex
				newPassEl.RotationAngle = item.RotationAngle
				For indexGroup As Integer = 0 To item.Groups.Count - 1
					newPassEl.Groups.Add(.Groups(indexGroup))
				Next
				Dim ListGeometries As New List(Of System.Windows.Media.PathGeometry)

				MyPassP.PassElements.Add(newPassEl)
				newPassEl.Draw(Me.CanvasPP, MyPassP.Width, MyPassP.Height, True)

				' Rotated elements are placed at their saved Position because the new image is the
				' last canvas child. UpdatePositionAndBounds then brings the element in line with
				' where it now sits.
				If newPassEl.RotationAngle <> 0 Then
					PosizionaUiEl(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), item.Position)
					newPassEl.UpdatePositionAndBounds()
				End If

			End With
		Next

		FillGroupsToPaste(MyPassP.PassElements)

		Dim UIElementDaRaggruppare As New List(Of System.Windows.Controls.Image)

		Try
			' Each group id from the smallest to the largest is visited. Ids with no member
			' elements give an empty DrawingGroup image.
			For actualGroup As Integer = GroupsToPaste.Min To GroupsToPaste.Max

				Dim ListOfDrawings As New List(Of System.Windows.Media.DrawingGroup)

				For Each el In MyPassP.PassElements
					If el.Groups.Contains(actualGroup) Then

						For Each uiel As System.Windows.UIElement In Me.CanvasPP.Children
							If TypeOf uiel Is System.Windows.Controls.Image Then
								Dim uiGroup As System.Windows.Media.DrawingGroup = CType(CType(CType(uiel, System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, System.Windows.Media.DrawingGroup)

								' An image already collected for this group is skipped, so an
								' image that holds several elements of the group is merged only
								' once.
								If UiElementContainsPassElement(el, uiGroup) Then
									If Not UIElementDaRaggruppare.Contains(uiel) Then
										ListOfDrawings.Add(CType(CType(CType(uiel, System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, System.Windows.Media.DrawingGroup))
										UIElementDaRaggruppare.Add(uiel)
									End If
								End If
							End If
						Next

					End If

				Next


				Dim Grp As New System.Windows.Media.DrawingGroup
				' Sorting by bounds area and then reversing puts the largest drawing first, so
				' smaller shapes are drawn on top. For example, areas 10, 200 and 50 become 200,
				' 50, 10.
				ListOfDrawings.Sort(Function(ui1 As System.Windows.Media.DrawingGroup, ui2 As System.Windows.Media.DrawingGroup) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height))
				ListOfDrawings.Reverse()
				For indexList As Long = 0 To ListOfDrawings.Count - 1
					Grp.Children.Add(ListOfDrawings(indexList))
				Next
				Grp.Opacity = 100
				Dim Img As New System.Windows.Controls.Image
				Dim ds As New System.Windows.Media.DrawingImage
				ds.Drawing = Grp
				Img.Source = ds
				Img.BitmapEffect = FunzioniGrafiche.Bevel(0, 250, 0, 0)

				Me.CanvasPP.Children.Add(Img)
				Dim myPoint = New System.Windows.Point
				' The merged image is moved to the smallest X and Y of its drawing, computed by
				' MinXYGroup with 10000, 10000 as the starting point, so it lands where its parts
				' were.
				myPoint = TrasformGeo.MinXYGroup(Grp, New System.Windows.Point(10000, 10000), True)

				System.Windows.Controls.Canvas.SetLeft(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), myPoint.X)
				System.Windows.Controls.Canvas.SetTop(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), myPoint.Y)

				ListOfDrawings.Clear()
				' The separate images are removed only after the merged image is added, so each
				' group ends up as a single canvas child.
				For Each uiel As System.Windows.Controls.Image In UIElementDaRaggruppare
					If Me.CanvasPP.Children.Contains(uiel) Then
						Me.CanvasPP.Children.Remove(uiel)
					End If

				Next
				UIElementDaRaggruppare.Clear()
			Next
		Catch ex As Exception

		End Try


		SetBorder()
		' The index is moved one step lower after restoring, and AfterUndo tells the next redo
		' that the shown snapshot is at index + 1.
		ActualUndoStep -= 1
		AfterUndo = True
		AutoSize(False)
		AggiornaInterfaccia()
		AggiornacboSelectCutType()

	End Sub

	Private Sub cmdRedo_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdRedo.Click
		' Redo needs at least one snapshot and a position already set by an undo.
		If ListForUndoRedo.Count = 0 OrElse ActualUndoStep = -1000 Then
			MsgBox(SharedLingua.MLingua(3, "No More ReDo Step"), MsgBoxStyle.Information)
			Exit Sub
		End If

		' After an undo the shown snapshot is at index + 1, so the next one is at + 2. For
		' example, if undo restored index 1 and left 0, redo restores index 2.
		If AfterUndo = False Then
			ActualUndoStep += 1
		Else
			ActualUndoStep += 2
			AfterUndo = False
		End If
		' Setting AfterRedo here, before the bounds check, makes the next undo step back past the
		' snapshot that redo shows.
		AfterRedo = True


		' Past the newest snapshot, the index is clamped to Count and nothing is redrawn. The next
		' undo then brings it back into range.
		If ActualUndoStep >= ListForUndoRedo.Count Then
			ActualUndoStep = ListForUndoRedo.Count
			MsgBox(SharedLingua.MLingua(3, "No More ReDo Step"), MsgBoxStyle.Information)

			Exit Sub
		End If


		Me.CanvasPP.Children.Clear()
		selectedElements.Clear()
		SelectedPassElements.Clear()
		MyPassP.PassElements.Clear()

		' The rebuild follows the same steps as in undo. Unlike undo, redo leaves the index on the
		' restored snapshot.
		For Each item As PassElement In ListForUndoRedo(ActualUndoStep).PassElements
			Dim newLayer As New List(Of Short)
			Dim cutType As New List(Of EnumClass.TypeOfCut)
			Dim utensileCode As New List(Of String)
			With item

				For indexAperture As Integer = 0 To .Apertures.Count - 1
					newLayer.Add(.Apertures(indexAperture).Layer)
					cutType.Add(.Apertures(indexAperture).CutType)
					utensileCode.Add(.Apertures(indexAperture).UtensileCode)
				Next
				Dim newObjTemplate = .ObjTemplate.clone
				Dim newPassEl As New PassElement(newObjTemplate, newLayer, cutType, utensileCode, True, Nothing)
				newPassEl.RotationAngle = item.RotationAngle
				newPassEl.CutIndex = item.CutIndex

				For indexGroup As Integer = 0 To item.Groups.Count - 1
					newPassEl.Groups.Add(.Groups(indexGroup))
				Next
				Dim ListGeometries As New List(Of System.Windows.Media.PathGeometry)

				MyPassP.PassElements.Add(newPassEl)
				newPassEl.Draw(Me.CanvasPP, MyPassP.Width, MyPassP.Height, True)
				If newPassEl.RotationAngle <> 0 Then
					PosizionaUiEl(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), item.Position)
					newPassEl.UpdatePositionAndBounds()
				End If

			End With
		Next

		FillGroupsToPaste(MyPassP.PassElements)

		Dim UIElementDaRaggruppare As New List(Of System.Windows.Controls.Image)
		Try
			For actualGroup As Integer = GroupsToPaste.Min To GroupsToPaste.Max

				Dim ListOfDrawings As New List(Of System.Windows.Media.DrawingGroup)
				For Each el In MyPassP.PassElements

					If el.Groups.Contains(actualGroup) Then

						For Each uiel As System.Windows.UIElement In Me.CanvasPP.Children
							If TypeOf uiel Is System.Windows.Controls.Image Then
								Dim uiGroup As System.Windows.Media.DrawingGroup = CType(CType(CType(uiel, System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, System.Windows.Media.DrawingGroup)

								If UiElementContainsPassElement(el, uiGroup) Then
									If Not UIElementDaRaggruppare.Contains(uiel) Then
										ListOfDrawings.Add(CType(CType(CType(uiel, System.Windows.Controls.Image).Source, System.Windows.Media.DrawingImage).Drawing, System.Windows.Media.DrawingGroup))
										UIElementDaRaggruppare.Add(uiel)
									End If
								End If
							End If
						Next

					End If

				Next


				ListOfDrawings.Sort(Function(ui1 As System.Windows.Media.DrawingGroup, ui2 As System.Windows.Media.DrawingGroup) (ui1.Bounds.Width * ui1.Bounds.Height).CompareTo(ui2.Bounds.Width * ui2.Bounds.Height))
				ListOfDrawings.Reverse()
				Dim Grp As New System.Windows.Media.DrawingGroup
				For indexList As Long = 0 To ListOfDrawings.Count - 1

					Grp.Children.Add(ListOfDrawings(indexList))

				Next

				Grp.Opacity = 100
				Dim Img As New System.Windows.Controls.Image
				Dim ds As New System.Windows.Media.DrawingImage
				ds.Drawing = Grp
				Img.Source = ds
				Img.BitmapEffect = FunzioniGrafiche.Bevel(0, 250, 0, 0)
				Me.CanvasPP.Children.Add(Img)

				Dim myPoint = New System.Windows.Point
				myPoint = TrasformGeo.MinXYGroup(Grp, New System.Windows.Point(10000, 10000), True)

				System.Windows.Controls.Canvas.SetLeft(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), myPoint.X)
				System.Windows.Controls.Canvas.SetTop(Me.CanvasPP.Children(Me.CanvasPP.Children.Count - 1), myPoint.Y)

				ListOfDrawings.Clear()
				For Each uiel As System.Windows.Controls.Image In UIElementDaRaggruppare
					If Me.CanvasPP.Children.Contains(uiel) Then
						Me.CanvasPP.Children.Remove(uiel)
					End If

				Next
				UIElementDaRaggruppare.Clear()

			Next
		Catch ex As Exception

		End Try


		SetBorder()
		AutoSize(False)
		AggiornaInterfaccia()
		AggiornacboSelectCutType()

	End Sub

	''' <summary>
	''' Maps a control prefix, compared without regard to case, and an index to a layer control.
	''' Only index 1 exists for each prefix, and any other input returns Nothing.
	''' </summary>
	Private Function LayerGetObject(ByVal Oggetto As String, ByVal Index As Integer) As Object
		LayerGetObject = Nothing
		Select Case Oggetto.ToUpper
			Case "CBOL"
				Select Case Index
					Case 1
						LayerGetObject = cboL1
				End Select
			Case "CMDL"
				Select Case Index
					Case 1
						LayerGetObject = cmdL1
				End Select
			Case "IMGL"
				Select Case Index
					Case 1
						LayerGetObject = imgL1
				End Select
		End Select

	End Function

	Private Sub cboL_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboL1.SelectionChanged
		Dim ApriMenuDitipoDiTaglio As Boolean = True

		' Acts only while ScatenaSelectionChangedComboBox allows it, so setting the combo from
		' code can avoid re-applying cut types. Only the first aperture of each element is
		' inspected, so each selected element needs at least one.
		If ScatenaSelectionChangedComboBox Then
			If SelectedPassElements.Count = 1 Then
				' Cut types of 1000 and above are treated as unmatched colours that may need the
				' association dialog. Lower values are normal cut types.
				If CType(CType(SelectedPassElements(0).Apertures(0).CutType, Integer), EnumClass.TypeOfCut) < 1000 Then ApriMenuDitipoDiTaglio = False
			Else
				' With several elements selected, the dialog is ruled out if any neighbouring pair
				' differs in cut type or a compared element is below 1000. With nothing selected
				' this loop does not run.
				For indexPassElements As Integer = 0 To SelectedPassElements.Count - 2
					If (Not SelectedPassElements(indexPassElements).Apertures(0).CutType = SelectedPassElements(indexPassElements + 1).Apertures(0).CutType) Or CType(CType(SelectedPassElements(indexPassElements).Apertures(0).CutType, Integer), EnumClass.TypeOfCut) < 1000 Then


						ApriMenuDitipoDiTaglio = False


						Exit For
					End If

				Next
			End If

			If ApriMenuDitipoDiTaglio AndAlso SelectedPassElements.Count > 0 Then
				If MyPassP IsNot Nothing Then
					' The dialog is also ruled out when an element outside the selection shares
					' the same cut type.
					For Each ElementForAssociation As PassElement In MyPassP.PassElements
						If ElementForAssociation.Apertures(0).CutType = SelectedPassElements(0).Apertures(0).CutType And (Not SelectedPassElements.Contains(ElementForAssociation)) Then
							ApriMenuDitipoDiTaglio = False
							Exit For
						End If
					Next
				End If

			End If

			If SelectedPassElements.Count > 0 AndAlso CType(CType(SelectedPassElements(0).Apertures(0).CutType, Integer), EnumClass.TypeOfCut) < 1000 Then ApriMenuDitipoDiTaglio = False
			' Cut type 1020 never opens the dialog.
			If SelectedPassElements.Count > 0 AndAlso CType(SelectedPassElements(0).Apertures(0).CutType, Integer) = 1020 Then ApriMenuDitipoDiTaglio = False


			If SelectedPassElements.Count >= 1 Then

				Dim shouldNormalAssociation As Boolean

				If ApriMenuDitipoDiTaglio Then

					Dim frmColorApplication = New frmAssociazioneColori
					' The colour is looked up at cut type minus 1001. For example, cut type 1003
					' reads ListaColoriSconosciuti(2).
					frmColorApplication.ColorCode = VariabiliGlobali.ListaColoriSconosciuti(CType(SelectedPassElements(0).Apertures(0).CutType, Integer) - 1000 - 1)
					frmColorApplication.CutType = SelectedPassElements(0).Apertures(0).CutType
					Dim Indice As Integer = cboL1.SelectedIndex
					' The combo index is cast straight to TypeOfCut, so the order of the combo
					' items must match the enum values.
					frmColorApplication.ChosenCutType = CType(Indice, EnumClass.TypeOfCut)
					frmColorApplication.ShowDialog()
					AggiornacboSelectCutType()

					Dim OkResp As Boolean = frmColorApplication.Response
					' When the dialog opens, its Response decides whether the selection is
					' changed. Otherwise the change always goes ahead.
					shouldNormalAssociation = OkResp
				Else
					shouldNormalAssociation = True
				End If

				If shouldNormalAssociation Then

					' Every aperture of every selected element gets the chosen cut type and the
					' default tool for that cut type.
					Dim ToolToApply As String = FunzioniGeneriche.GetToolDefaultPerTipoTaglio(CType(cboL1.SelectedIndex, VStudioClass.EnumClass.TypeOfCut))

					For Each passElementSelected As PassElement In SelectedPassElements
						For Each aperture As Apertura In passElementSelected.Apertures
							aperture.CutType = CType(cboL1.SelectedIndex, VStudioClass.EnumClass.TypeOfCut)
							aperture.UtensileCode = ToolToApply
						Next
					Next


					AggiornaInterfaccia()
					AggiornacboSelectCutType()
				End If


			End If
		End If
	End Sub

	''' <summary>
	''' Every size change clears the selection and restarts tmrResize. CalcolaCanvasSize therefore
	''' runs only once changes pause for the timer's interval.
	''' </summary>
	Private Sub Selnovel_Designer_Suite_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
		DeselectAll()

		tmrResize.Stop()
		tmrResize.Start()
	End Sub

	''' <summary>
	''' The timer is stopped after one recalculation so the tick fires once for each burst of
	''' resizing.
	''' </summary>
	Private Sub timerTick(ByVal sender As Object, ByVal e As EventArgs)
		CalcolaCanvasSize()
		tmrResize.Stop()
	End Sub
	Private Sub timerTick2(ByVal sender As Object, ByVal e As EventArgs)

	End Sub

	Private Sub SetBorder()

	End Sub

End Class
