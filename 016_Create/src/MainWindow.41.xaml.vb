Imports System
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Ink
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports VB = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Windows.Interop
Imports System.Printing
Imports Microsoft.Win32
Imports WPFLibrary
Imports System.Math
Imports VStudioClass

Partial Public Class MainWindow
    Inherits Window

#Region "Parameter"

#Region "VariazioneParametri"

    ''' <summary>
    ''' Applies the values typed in the parameter panel to the selected cut shape and redraws it in
    ''' place. The template code of the first selected element chooses the branch, but every branch
    ''' edits, rebuilds and redraws the last selected element; with a single selection these are the
    ''' same element. At least one element must be selected, because index 0 is read before anything
    ''' else. A code not listed in the Select Case changes nothing and goes straight to restoring
    ''' UNDO and AutoSize. UNDO is set back to True only after the Select Case, so an exception
    ''' inside any branch leaves it False.
    ''' </summary>
    Private Sub GestioneVariazioneParametri()

#Region "Cornice"
        ' Each branch follows the same order: record the undo step, set UNDO to False, copy panel
        ' fields into ObjTemplate, rebuild the template, save the position, collect lists,
        ' ReBuild, Draw, restore the position if needed, swap the visuals, reselect and refresh.
        ' The branches differ mainly in how many panel fields they copy, so a change to the shared
        ' steps has to be repeated in every branch.
        Select Case SelectedPassElements(0).TemplateCode
            ' C000, P014 and P015 take no values from the UpdP fields. Their change is applied
            ' through RebuildCorners before the template is rebuilt.
            Case "C000", "P014", "P015"
                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False
                ' This runs after the undo step is saved, so undo returns to the corners as they
                ' were. It works on the first selected element with index 0, while everything
                ' below works on the last selected element.
                RebuildCorners(SelectedPassElements(0), 0)

                '***************MECCANICA PER ELEMENTI DI TIPO CORNICE Aka Composti**************
                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                Dim listaLayer As New List(Of Short)
                Dim listaTypeOfCut As New List(Of EnumClass.TypeOfCut)
                Dim listaUtensili As New List(Of String)
                'salva posizione Elemento Composito
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ' Every branch calls ReBuildObjectTemplate with the same arguments: -1 for the
                    ' four numeric ones, and False and Nothing for the rest. Keep them identical
                    ' so that all shapes are rebuilt the same way.
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                ' The position is read after ReBuildObjectTemplate, so it is whatever that call
                ' leaves in ObjTemplate.position. It is used below only for rotated shapes and
                ' V000.
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)
                ' The layer and cut-type lists are filled before ReBuild, which consumes them.
                ' RiempiListaLayer and riempiListaTypeOfCut take no argument from the element
                ' being rebuilt.
                listaLayer = RiempiListaLayer()
                listaTypeOfCut = riempiListaTypeOfCut()

                ' This collects one tool code per aperture in aperture order, so listaUtensili(i)
                ' belongs to Apertures(i). An element with no apertures gives an empty list, and
                ' ReBuild still runs.
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ' ReBuild receives the element's own ObjTemplate, which already carries the
                    ' new panel values and the result of ReBuildObjectTemplate.
                    .ReBuild(.ObjTemplate, listaLayer, listaTypeOfCut, listaUtensili)
                End With


                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ' Draw receives the mat width and height as the raw text of updMatW and
                    ' updMatH. Everything below assumes that Draw appends the redrawn shape as the
                    ' last child of CanvasPP. The old visual, selectedElement, is still on the
                    ' canvas at this point and is removed only afterwards.
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                ' Only a rotated shape, or one whose template code is V000, is moved back to the
                ' coordinates saved before ReBuild. Any other shape stays where Draw placed it. Or
                ' evaluates both sides, so TemplateCode is read even when the angle alone would
                ' decide, and it must not be Nothing.
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    ' This is called after the visual has been moved, so the element's stored
                    ' position and bounds match where it now sits.
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                ' This runs after Draw, so the new visual is already on the canvas. The old visual
                ' was there before Draw added the new one, so removing it still leaves the new one
                ' as the last child.
                CanvasPP.Children.Remove(selectedElement)
                ' The new visual is found as the last child of CanvasPP, so no child may be added
                ' between Draw and this line. Otherwise a different element would be selected.
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                ' This refreshes the parameter panel from the first selected element after
                ' SelectUIElement has run, so it sees the selection as that call left it.
                Parameters(SelectedPassElements(0))

            ' For these templates three panel fields map straight onto p1 to p3. Template values
            ' beyond p3 are not touched and keep what they held before.
            Case "X001", "X002", "X006", "X007", "X008", "X010", "X011", "X023"

                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                ' The undo step was recorded above, before these assignments, so undoing returns
                ' to the values the template held before this edit.
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p3 = UpdP3.Text

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                ' This is read after ReBuildObjectTemplate, as in the C000 branch, so it reflects
                ' the template as rebuilt from the new values.
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                ' One tool code per aperture, keeping the aperture order, so the list lines up
                ' index by index with Apertures.
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                ' As above, only rotated shapes or V000 return to the saved coordinates.
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                ' The old visual is removed only after the new one has been drawn, so the new one
                ' remains the last child and is selected below.
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                Parameters(SelectedPassElements(0))

            ' This is the one branch whose panel fields do not map in order: four values, with the
            ' middle pair crossed.
            Case "X003"
                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text
                ' For X003 the third and fourth values are taken crosswise: p3 gets UpdP4 and p4
                ' gets UpdP3. Changing this to the straight mapping used by the other branches
                ' would put each of the two values into the other template field.
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p3 = UpdP4.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p4 = UpdP3.Text

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                Parameters(SelectedPassElements(0))

            ' Only p1 is taken from the panel. Every other value in ObjTemplate stays as it was.
            Case "X009", "X004", "X005", "X012", "X027"

                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                Parameters(SelectedPassElements(0))

            ' Three values, p1 to p3, are taken in order from UpdP1 to UpdP3.
            Case "M001", "M002", "M003", "M020"

                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p3 = UpdP3.Text

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                Parameters(SelectedPassElements(0))

#End Region

#Region "Spesso Ovale"
            ' Two values, p1 and p2, are taken from the panel. This branch also differs from the
            ' others in its refresh step.
            Case "M008", "M009", "X013", "X014", "X015", "F000", "X016", "X017", "X018" _
            , "X019", "X020", "X021", "X022", "X026"

                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                ' Unlike the other branches, this one goes straight from reselecting to
                ' UpdateRuler and does not call AggiornaInterfaccia.
                UpdateRuler()
                Parameters(SelectedPassElements(0))

            ' Four values, p1 to p4, are taken in order from UpdP1 to UpdP4.
            Case "M004", "M013", "M014"

                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p3 = UpdP3.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p4 = UpdP4.Text

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                Parameters(SelectedPassElements(0))

            ' Five values, p1 to p5, are taken in order from UpdP1 to UpdP5.
            Case "M005", "M012", "X024"
                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p3 = UpdP3.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p4 = UpdP4.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p5 = UpdP5.Text

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                Parameters(SelectedPassElements(0))

            ' Six values, p1 to p6, are taken in order from UpdP1 to UpdP6.
            Case "M015", "M016", "M017", "M019"
                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p3 = UpdP3.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p4 = UpdP4.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p5 = UpdP5.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p6 = UpdP6.Text

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                Parameters(SelectedPassElements(0))

            ' Seven values, p1 to p7, are taken in order from UpdP1 to UpdP7.
            Case "M006", "M007", "M010", "M011"
                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p3 = UpdP3.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p4 = UpdP4.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p5 = UpdP5.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p6 = UpdP6.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p7 = UpdP7.Text

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                Parameters(SelectedPassElements(0))

            ' Eight values, p1 to p8, are taken in order from UpdP1 to UpdP8.
            Case "M018"

                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p3 = UpdP3.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p4 = UpdP4.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p5 = UpdP5.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p6 = UpdP6.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p7 = UpdP7.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p8 = UpdP8.Text

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                Parameters(SelectedPassElements(0))

            ' Nine values, p1 to p9, are taken in order from UpdP1 to UpdP9.
            Case "M021"

                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p3 = UpdP3.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p4 = UpdP4.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p5 = UpdP5.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p6 = UpdP6.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p7 = UpdP7.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p8 = UpdP8.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p9 = UpdP9.Text


                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                ' aggiorna interfaccia (aggiornamento cornice)
                AggiornaInterfaccia()
                ' aggiorna righello
                UpdateRuler()
                Parameters(SelectedPassElements(0))

#End Region

#Region "ASOLA"
            ' X025 takes nine values like M021. It also updates the panel itself, enabling or
            ' disabling UpdP3 from the value in UpdP9, before the shape is rebuilt.
            Case "X025"
                ' Empty or non-numeric text in UpdP9 changes nothing: the branch is left before the
                ' undo step, and UNDO is restored after the Select Case.
                If Not IsNumeric(UpdP9.Text) Then Exit Select
                'PRIMA VIENE SALVATO LO STATO CORRENTE NELLA LISTA DI UNDO
                addStepToUndoRedoList(True)
                'Mi assicuro che l'animazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
                VariabiliGlobali.UNDO = False

                ' All nine fields are written before UpdP9 is converted with CDbl below.
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p1 = UpdP1.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p2 = UpdP2.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p3 = UpdP3.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p4 = UpdP4.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p5 = UpdP5.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p6 = UpdP6.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p7 = UpdP7.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p8 = UpdP8.Text
                SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.p9 = UpdP9.Text

                ' UpdP3 is switched on or off only after all nine values have been written, so
                ' ObjTemplate.p3 already holds UpdP3's value even when the field is about to be
                ' disabled. CDbl converts using the current culture; UpdP9 was checked to be numeric
                ' at the top of this branch. For example, "1" disables UpdP3, while "0" or "2.5"
                ' enable it.
                If CDbl(UpdP9.Text) = 1 Then
                    UpdP3.IsEnabled = False
                Else
                    UpdP3.IsEnabled = True
                End If

                ' This rebuild runs after the UpdP3 state change. The value already written to p3
                ' is used whether or not the field is now disabled.
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    ReBuildObjectTemplate(.ObjTemplate, False, -1, -1, -1, -1, False, Nothing)
                End With

                'Variabili necessarie al salvataggio delle posizioni degli elementi
                'Istanzio la coppia e valorizzo (i tre punti sono tutti uguali
                Dim coppiaCoord As New System.Windows.Point
                coppiaCoord = New Point(SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.x, SelectedPassElements(SelectedPassElements.Count - 1).ObjTemplate.position.y)

                Dim listaLayer As New List(Of Short)
                listaLayer = RiempiListaLayer()
                Dim listaTypoOfCut As New List(Of EnumClass.TypeOfCut)
                listaTypoOfCut = riempiListaTypeOfCut()
                Dim listaUtensili As New List(Of String)
                For i = 0 To SelectedPassElements(SelectedPassElements.Count - 1).Apertures.Count - 1
                    'recupero i nomi degli utensili delle aperture
                    listaUtensili.Add(SelectedPassElements(SelectedPassElements.Count - 1).Apertures(i).UtensileCode)
                Next
                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .ReBuild(.ObjTemplate, listaLayer, listaTypoOfCut, listaUtensili)
                End With

                With SelectedPassElements(SelectedPassElements.Count - 1)
                    .Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)
                End With
                ' The restore rule is the same as in every other branch: only a rotated shape, or
                ' a V000 template, returns to the saved coordinates.
                If SelectedPassElements(SelectedPassElements.Count - 1).RotationAngle <> 0 Or SelectedPassElements(SelectedPassElements.Count - 1).TemplateCode.ToUpper = "V000" Then
                    'RITORNO VECCHIE COORDINATE 
                    PosizionaUiEl(CanvasPP.Children(CanvasPP.Children.Count - 1), coppiaCoord)
                    SelectedPassElements(SelectedPassElements.Count - 1).UpdatePositionAndBounds()
                End If
                ' The removal comes after Draw for the same reason as in the other branches: the
                ' newly drawn visual must stay the last child of the canvas.
                CanvasPP.Children.Remove(selectedElement)
                SelectUIElement(CanvasPP.Children(CanvasPP.Children.Count - 1), True)
                AggiornaInterfaccia()
                UpdateRuler()
                Parameters(SelectedPassElements(0))

#End Region

        End Select

        'Mi assicuro che l'aimazione canvasloaded sia disattivata (altrimenti su windows 7 si blocca)
        VariabiliGlobali.UNDO = True

        'ridimensionamento automatico 
        AutoSize(False)

    End Sub

#End Region

#End Region

End Class
