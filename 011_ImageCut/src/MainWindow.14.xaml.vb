Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes
Imports System.IO
Imports System.Linq
Imports VStudioWDLL.LavorazioneShared
Imports System.Xml
Imports System.Printing
Imports VStudioClass.EnumClass
Imports VStudioWDLL

Partial Public Class MainWindow
    Inherits System.Windows.Window


    Private Sub RuotaPass()
        'Rootala esternal di 90°

        'Salva lo step Prima di iniziare la rotazione
        addStepToUndoRedoList(True)
        ' The undo step is saved just above, before anything moves. UNDO then stays False until
        ' the rotation, swap and redraw are all complete.
        UNDO = False

        'Toglie le eventuali selezioni
        DeselectAll()

        'svuota lista elementi selezionati
        SelectedPassElements.Clear()
        selectedElements.Clear()

        'Cancella tutto dal canvas
        CanvasPP.Children.Clear()


        'Giro gli elementi PassElements
        Dim Pel As PassElement
        Dim width As Double
        Dim height As Double

        For Each Pel In MyPassP.PassElements
            ' CutIndex is saved before the rotation and written back after it, so each element
            ' keeps its cut order whatever RotatePassepartout does to it.
            Dim dummy As Integer = Pel.CutIndex
            Pel.RotatePassepartout(-90, MyPassP)
            Pel.CutIndex = dummy
        Next

        'Giro La Passepartout
        width = MyPassP.Width
        ' The mat is turned by 90°, so width and height swap, using width as the temporary.
        MyPassP.Width = MyPassP.Height
        MyPassP.Height = width

        lblMatWValue.Content = MyPassP.Width
        lblMatHValue.Content = MyPassP.Height

        'Ricalcola Canvas e Scalatura
        CalcolaCanvasSize()

        'Aggiorna Grafica
        AggiornaInterfaccia()

        'Aggiorna Status Bar
        AggiornaStatusBar()

        UNDO = True
    End Sub

    Private Sub mnuItemRestoreCropColor_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemRestoreCropColor.Click
        'ripristina la coppia colore crop mark-tool

        Dim frmColori As New frmColoriAssociati
        ' Crop-mark mode. Without this flag the same dialog restores the pen-tool colour pairs.
        frmColori.ModeCropMark = True
        frmColori.ShowDialog()
    End Sub

    Private Sub mnuItemRestorePenColor_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemRestorePenColor.Click
        'ripristina la coppia colore penna-tool

        Dim frmColori As New frmColoriAssociati
        frmColori.ShowDialog()
    End Sub

    Private Sub cmdLine_Click(sender As Object, e As RoutedEventArgs) Handles cmdLine.Click
        'setta il flag per ottenere il posizionamento della linea al click

        'setta il cursore
        CanvasPP.Cursor = Cursors.Cross
        ' The line is placed at the next click on the canvas, where this flag is read.
        PosizionaLinea = True
    End Sub

    Private Sub addTo10Recent(ByVal pathPassP As String)
        Dim i As Integer
        Dim pathRecentSettingFile As String = PathSettings & "\" & "RecentsImg.dat"
        'Se non esiste lo crea
        If Not File.Exists(pathRecentSettingFile) Then
            ' An empty file is created on first use, so the read below always finds a file.
            File.AppendAllText(pathRecentSettingFile, "")
        End If

        'legge il file
        Dim a(File.ReadAllLines(pathRecentSettingFile).Count) As String
        a = File.ReadAllLines(pathRecentSettingFile)

        'aggiunge la voce se non esiste
        If a.Count <= 0 OrElse pathPassP <> a(0) Then
            ' The file is rewritten from scratch with the newest path first and the older entries
            ' after it.
            File.Delete(pathRecentSettingFile)
            a = a.Where(Function(s) s <> pathPassP).ToArray()

            'aggiungo in cima la pass attuale
            File.AppendAllText(pathRecentSettingFile, pathPassP)

            'riaggiungo le altre considerando di spostarne una in basso verso i più vecchi
            Dim contForIndexSup As Integer = 8
            ' The new path plus old entries 0 to 8 caps the file at ten lines. With 12 old lines
            ' it writes the new one plus a(0)..a(8). With 3 old lines the loop runs 0 to 2, and
            ' with an empty file it runs 0 to -1 and adds nothing.
            If a.Count < 9 Then
                contForIndexSup = a.Count - 1
            End If
            For i = 0 To contForIndexSup
                File.AppendAllText(pathRecentSettingFile, vbNewLine & a(i))
            Next
        End If
    End Sub

    Private Sub mnuItemRecent_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemRecent.Click
        'Apre il form di carimento del file recente

        'Apre il Form e ottiene come variabile public il nome del file recente scelto nella modale ------------------
        Dim frmRecenti As New frmRecents
        frmRecenti.ShowDialog()

        ' Recent entries may end with a "/r" or "/n" marker that picks how the file opens. The
        ' marker is stripped for the existence check but kept when the entry is passed on and
        ' stored again, so the next reload opens it the same way.
        If Not frmRecenti.chosenFile Is Nothing AndAlso frmRecenti.chosenFile <> "" AndAlso File.Exists(frmRecenti.chosenFile.Replace("/r", "").Replace("/n", "")) Then

            'Carico l'immagine
            If frmRecenti.chosenFile.ToUpper.EndsWith("VXML") Then
                'Se la passepartout è già errata allora non chiedo di salvare
                If MyPassP.PassElements.Count > 0 Then
                    ' The current design is cleared through the New handler only when it has
                    ' elements, so an empty design is loaded over directly. If New was cancelled,
                    ' nothing is loaded.
                    mnuItemNew_Click(Me, Nothing)
                    If MyPassP.PassElements.Count > 0 Then Exit Sub
                End If

                XMLImport(frmRecenti.chosenFile) ' apre il file XML e lo importa nella passepartout
            Else
                If frmRecenti.chosenFile.EndsWith("/r") Then
                    OpenSVG(True, frmRecenti.chosenFile.Replace("/r", "")) 'voc normale con coppie colori invertite
                Else
                    OpenSVG(False, frmRecenti.chosenFile.Replace("/n", "")) 'open vec normale
                End If


            End If

            'aggiunge alla lista dei recenti il file appena caricato
            addTo10Recent(frmRecenti.chosenFile)
            ' InStrRev is 1-based, so its result equals the 0-based index just after the last "\"
            ' and Substring keeps only the file name: for "C:\a\b.vxml" it returns 5, giving
            ' "b.vxml". It runs on the unstripped path, but the "/r" or "/n" marker sits at the
            ' end, so the position is the same. With no "\" it returns 0 and the whole path is
            ' shown.
            dopNamePass.Content = frmRecenti.chosenFile.Replace("/r", "").Replace("/n", "").Substring(InStrRev(frmRecenti.chosenFile, "\"))
        End If
    End Sub

    Private Sub cmdReload_Click(sender As Object, e As RoutedEventArgs) Handles cmdReload.Click
        ' Esegue nuovamente lautima lavorazione eseguita
        'se è in corso un caricamento non fare nulla
        If letturaInCorso Or LetturaQRinCorso Then
            ' A reload is ignored while any load is still in progress.
            Exit Sub
        End If


        StopTempoPompaOFF()
        Try
            ' A file type of "S" reloads the top entry of the recent list. Any other content
            ' rebuilds from the template through OpenSVG_DIMA.
            If File.ReadAllText(PathSettings & "\" & "LastFileType.dat") = "S" Then
                'Ricarica l'ultimo file utilizzato nella macchina DS11
                Dim recentFileList As String() = File.ReadAllLines(PathSettings & "\" & "RecentsImg.dat")

                If recentFileList.Count > 0 Then
                    'verifica esistenza del path
                    If File.Exists(recentFileList(0).Replace("/r", "").Replace("/n", "")) Then
                        'Carico l'ultimo file della lista recenti
                        If recentFileList(0).ToUpper.EndsWith("VXML") Then
                            'Se la passepartout è già errata allora non chiedo di salvare
                            If MyPassP.PassElements.Count > 0 Then
                                mnuItemNew_Click(cmdReload, Nothing)
                            End If

                            XMLImport(recentFileList(0)) ' apre il file XML e lo importa nella passepartout
                        Else
                            If recentFileList(0).EndsWith("/r") Then
                                OpenSVG(True, recentFileList(0).Replace("/r", "")) 'voc normale con coppie colori invertite 
                            Else
                                OpenSVG(False, recentFileList(0).Replace("/n", "")) 'open vec normale
                            End If

                        End If
                    Else
                        ' A top entry that no longer exists on disk ends the reload with nothing
                        ' loaded. An empty recents file also loads nothing.
                        Exit Sub
                    End If
                End If
            Else 'recupera lo svg da dima.svg o da input.vec con lavoro professionale
                OpenSVG_DIMA(False)
            End If
        Catch ex As Exception
            ' Any exception in the block above lands here, including one from a loader and not
            ' only a missing or unreadable LastFileType.dat. The top recent entry is then loaded
            ' regardless of file type, and a second failure is reported to the user.
            Try
                'Ricarica l'ultimo file utilizzato nella macchina DS11
                Dim recentFileList As String() = File.ReadAllLines(PathSettings & "\" & "RecentsImg.dat")

                If recentFileList.Count > 0 Then
                    'verifica esistenza del path
                    If File.Exists(recentFileList(0).Replace("/r", "").Replace("/n", "")) Then
                        'Carico l'ultimo file della lista recenti
                        If recentFileList(0).ToUpper.EndsWith("VXML") Then
                            'Se la passepartout è già errata allora non chiedo di salvare
                            If MyPassP.PassElements.Count > 0 Then
                                mnuItemNew_Click(Me, Nothing)
                                If MyPassP.PassElements.Count > 0 Then Exit Sub
                            End If

                            XMLImport(recentFileList(0)) ' apre il file XML e lo importa nella passepartout
                        Else
                            If recentFileList(0).EndsWith("/r") Then
                                OpenSVG(True, recentFileList(0).Replace("/r", "")) 'voc normale con coppie colori invertite 
                            Else
                                OpenSVG(False, recentFileList(0).Replace("/n", "")) 'open vec normale
                            End If

                        End If
                    Else
                        Exit Sub
                    End If
                End If
            Catch ex2 As Exception
                MessageBox.Show(ex2.Message)
            End Try
        End Try
    End Sub

    Private Sub cmdFrDx_Click(sender As Object, e As RoutedEventArgs) Handles cmdFrDx.Click
        'Permette di ciclare nei vari elementi / frame
        Dim index As Integer

        'Scorre gli elementi
        Dim frameList As New List(Of UIElement) 'uso una lista dinamica appoggio perchè il numero di immagini effettivo nel canvas
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                frameList.Add(el)
            End If
        Next
        If frameList.Count = 0 Then
            Exit Sub
        End If

        ' With no selection, several selections, or a selected element that is not an Image in
        ' this list, index keeps its default of 0 and cycling starts at the first frame.
        If selectedElements.Count <> 1 Then
            'Se non ho selezionato un oggetto parto dal primo
            index = 0
        Else
            'se ho selezionato un oggetto carico quello successivo
            For i = 0 To frameList.Count - 1
                If frameList(i) Is selectedElement Then
                    'Prelevo l'elemento successivo (se disponibile)
                    index = i + 1
                    ' Stepping past the last frame wraps to the first.
                    If index = frameList.Count Then
                        index = 0
                    End If
                    Exit For
                End If
            Next
        End If

        'seleziono il pas elemente
        SelectUIElement(frameList(index), True, True)


        'Evidenzio frame associato
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                For Each pel As PassElement In MyPassP.PassElements
                    If UiElementContainsPassElement(pel, DrGr(el)) Then
                        pel.redraw(CanvasPP, MyPassP.Width, MyPassP.Height, False)
                        ' This relies on the last child of each image's DrawingGroup being a
                        ' DrawingGroup and on the element having at least one aperture. Its first
                        ' drawing is replaced by the redrawn aperture geometry.
                        CType(DrGr(el).Children(DrGr(el).Children.Count - 1), DrawingGroup).Children(0) = pel.Apertures(0).GeoDrawVideo
                    End If
                Next
            End If
        Next

        'rimetto in seconda posizione il gruppo sagoma
        AggiornaInterfaccia()
        ' Pending dispatcher work runs before and after focusing the canvas, so selection, redraw
        ' and focus have taken effect before the starting-point adorner is placed.
        DoEvents(Me.Dispatcher)
        CanvasPP.Focus()
        Keyboard.Focus(CanvasPP)
        DoEvents(Me.Dispatcher)

        ' The starting point is shown only while the menu option is checked. The corner-cycling
        ' handlers never show it.
        If mnuItemStartingPoint.IsChecked Then
            AdornSelectePel()
        End If
    End Sub

    Private Sub cmdFrSx_Click(sender As Object, e As RoutedEventArgs) Handles cmdFrSx.Click
        'Permette di ciclare all'indietro nei vari elementi / frame
        Dim index As Integer

        'Scorre gli elementi
        Dim frameList As New List(Of UIElement) 'uso una lista dinamica appoggio perchè il numero di immagini effettivo nel canvas
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                frameList.Add(el)
            End If
        Next
        If frameList.Count = 0 Then
            Exit Sub
        End If

        If selectedElements.Count <> 1 Then
            'Se non ho selezionato un oggetto parto dal primo
            index = 0
        Else
            'se ho selezionato un oggetto carico quello successivo
            For i = 0 To frameList.Count - 1
                If frameList(i) Is selectedElement Then
                    'Prelevo l'elemento successivo (se disponibile)
                    index = i - 1
                    ' Stepping before the first frame wraps to the last.
                    If index < 0 Then
                        index = frameList.Count - 1
                    End If
                    Exit For
                End If
            Next
        End If

        'seleziono il pas elemente
        SelectUIElement(frameList(index), True, True)


        'Evidenzio frame associato
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                For Each pel As PassElement In MyPassP.PassElements
                    If UiElementContainsPassElement(pel, DrGr(el)) Then
                        pel.redraw(CanvasPP, MyPassP.Width, MyPassP.Height, False)
                        CType(DrGr(el).Children(DrGr(el).Children.Count - 1), DrawingGroup).Children(0) = pel.Apertures(0).GeoDrawVideo
                    End If
                Next
            End If
        Next

        'rimetto in seconda posizione il gruppo sagoma
        AggiornaInterfaccia()
        DoEvents(Me.Dispatcher)
        CanvasPP.Focus()
        Keyboard.Focus(CanvasPP)
        DoEvents(Me.Dispatcher)

        If mnuItemStartingPoint.IsChecked Then
            AdornSelectePel()
        End If

    End Sub

    Private Sub cmdFrDx2_Click(sender As Object, e As RoutedEventArgs) Handles cmdFrDx2.Click
        'Permette di ciclare all'avanti negli augnelli di frame
        Dim index As Integer

        'Scorre gli obj di frame
        Dim frameList As New List(Of UIElement) 'uso una lista dinamica appoggio perchè il numero di immagini effettivo nel canvas
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                ' Only Images whose element has a first aperture of type Angolo_Frame are cycled.
                ' A -1 from IndividuaPassElementInPassP means no matching element, and that image
                ' is skipped.
                Dim ipe As Integer = IndividuaPassElementInPassP(DrGr(el).Children(0))
                If ipe <> -1 AndAlso MyPassP.PassElements(ipe).Apertures.Item(0).CutType = TypeOfCut.Angolo_Frame Then
                    frameList.Add(el)
                End If
            End If
        Next
        If frameList.Count = 0 Then
            Exit Sub
        End If

        If selectedElements.Count <> 1 Then
            'Se non ho selezionato un oggetto parto dal primo
            index = 0
        Else
            'se ho selezionato un oggetto carico quello successivo
            For i = 0 To frameList.Count - 1
                If frameList(i) Is selectedElement Then
                    'Prelevo l'elemento successivo (se disponibile)
                    index = i + 1
                    If index = frameList.Count Then
                        index = 0
                    End If
                    Exit For
                End If
            Next
        End If

        'seleziono il pas elemente
        SelectUIElement(frameList(index), True, True)


        'Evidenzio frame associato
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                For Each pel As PassElement In MyPassP.PassElements
                    If UiElementContainsPassElement(pel, DrGr(el)) Then
                        pel.redraw(CanvasPP, MyPassP.Width, MyPassP.Height, False)
                        CType(DrGr(el).Children(DrGr(el).Children.Count - 1), DrawingGroup).Children(0) = pel.Apertures(0).GeoDrawVideo
                    End If
                Next
            End If
        Next

        'rimetto in seconda posizione il gruppo sagoma
        AggiornaInterfaccia()
        DoEvents(Me.Dispatcher)
        CanvasPP.Focus()
        Keyboard.Focus(CanvasPP)
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub cmdFrSx2_Click(sender As Object, e As RoutedEventArgs) Handles cmdFrSx2.Click
        'Permette di ciclare all'indietro negli angolini di frame
        Dim index As Integer

        'Scorre gli obj di frame
        Dim frameList As New List(Of UIElement) 'uso una lista dinamica appoggio perchè il numero di immagini effettivo nel canvas
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                Dim ipe As Integer = IndividuaPassElementInPassP(DrGr(el).Children(0))
                If ipe <> -1 AndAlso MyPassP.PassElements(ipe).Apertures.Item(0).CutType = TypeOfCut.Angolo_Frame Then
                    frameList.Add(el)
                End If
            End If
        Next
        If frameList.Count = 0 Then
            Exit Sub
        End If

        If selectedElements.Count <> 1 Then
            'Se non ho selezionato un oggetto parto dal primo
            index = 0
        Else
            'se ho selezionato un oggetto carico quello successivo
            For i = 0 To frameList.Count - 1
                If frameList(i) Is selectedElement Then
                    'Prelevo l'elemento successivo (se disponibile)
                    index = i - 1
                    If index < 0 Then
                        index = frameList.Count - 1
                    End If
                    Exit For
                End If
            Next
        End If

        'seleziono il pas elemente
        SelectUIElement(frameList(index), True, True)


        'Evidenzio frame associato
        For Each el As UIElement In CanvasPP.Children
            If TypeOf el Is Image Then
                For Each pel As PassElement In MyPassP.PassElements
                    If UiElementContainsPassElement(pel, DrGr(el)) Then
                        pel.redraw(CanvasPP, MyPassP.Width, MyPassP.Height, False)
                        CType(DrGr(el).Children(DrGr(el).Children.Count - 1), DrawingGroup).Children(0) = pel.Apertures(0).GeoDrawVideo
                    End If
                Next
            End If
        Next

        'rimetto in seconda posizione il gruppo sagoma
        AggiornaInterfaccia()
        DoEvents(Me.Dispatcher)
        CanvasPP.Focus()
        Keyboard.Focus(CanvasPP)
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub mnuItemCover_Click(sender As Object, e As RoutedEventArgs) Handles mnuItemCover.Click
        'crea una nuova passepartout vuota e crea un template laser a dima da 3 scatti

        'Apri modale x acquisire A Larghezza busta
        '            B altezza busta
        Dim frmTempCopertina As New frmTemplateCopertina
        frmTempCopertina.ShowDialog()

        ' All three dimensions must be positive. Cancelling the dialog or entering zero leaves the
        ' current design untouched.
        If frmTempCopertina.A > 0 And frmTempCopertina.B > 0 And frmTempCopertina.C > 0 Then
            ' t, u and w are used as entered, in the same units that ConvertUM returns for the
            ' margins.
            Dim t As Double = frmTempCopertina.A
            Dim u As Double = frmTempCopertina.B
            Dim w As Double = frmTempCopertina.C

            'Inizializza una nuova passepartout
            ListForUndoRedo.Clear()
            ActualUndoStep = -1000
            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            MyPassP.Path = ""
            dopNamePass.Content = ""
            ' Starting a new design clears the undo list, the elements, the path and name, and the
            ' stored mark positions before the template is built.
            listaPosTeoricheCrocini.Clear()

            CanvasPP.Children.Clear()
            MyPassP.PassElements.Clear()
            ' The layout is a 20 mm margin on every side with 10 mm gaps between the three panels,
            ' so the width is 2A + C + 60 mm and the height is B + 40 mm. With A=100, B=150, C=30
            ' mm: the mat is 290 x 190, the panels span x 20-120, 130-160 and 170-270, and all run
            ' y 20-170.
            MyPassP.Width = 2 * frmTempCopertina.A + frmTempCopertina.C + ConvertUM("mm", 60)
            MyPassP.Height = frmTempCopertina.B + ConvertUM("mm", 40)

            lblMatWValue.Content = MyPassP.Width
            lblMatHValue.Content = MyPassP.Height


            CalcolaCanvasSize()

            'inserisce 3 elementi della passepartout

            Dim aFigure As New PathFigure
            Dim MyTool As VStudioClass.Tools = GetToolByCode(ICSetting.CutTool)

            Dim aSegment As LineSegment
            Dim aPathGeometry As PathGeometry
            Dim MyPathGeometryList As New List(Of PathGeometry)
            Dim pGeom As _0_WPFLibrary.V000
            Dim MyCutIndexList As New List(Of Short)
            Dim MyTypeOfCutList As New List(Of TypeOfCut)
            Dim MyListaCodici As New List(Of String)
            Dim aPassElem As PassElement

            Dim LayerMax As Integer = GetMaxLayer()

            Dim OffSetMargine As Double = ConvertUM("mm", 20)
            Dim OffSetCovCut As Double = ConvertUM("mm", 10)

            ''''''''''''''''''''''''''''''''''''''
            'Disegna l'angolino per finestra RH
            ''''''''''''''''''''''''''''''''''''''
            aFigure = New PathFigure
            aFigure.IsClosed = False
            ' Each panel is drawn from its bottom-right corner up, left, down and back to the
            ' start. The outline ends where it began even though IsClosed is False.
            aFigure.StartPoint = New Point(t + OffSetMargine, u + OffSetMargine)
            aSegment = New LineSegment(New Point(t + OffSetMargine, OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aSegment = New LineSegment(New Point(OffSetMargine, OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aSegment = New LineSegment(New Point(OffSetMargine, u + OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aSegment = New LineSegment(New Point(t + OffSetMargine, u + OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aPathGeometry = New PathGeometry
            aPathGeometry.Figures.Add(aFigure)
            'OPTION, creo pathgeometryMultiple
            MyPathGeometryList.Add(aPathGeometry)

            pGeom = New _0_WPFLibrary.V000(MyPathGeometryList)
            ' The cut index, cut type and tool code lists are filled once here and passed to all
            ' three PassElements. Every panel gets the same single entry: layer LayerMax, the cut
            ' tool and normalCut.
            MyCutIndexList.Add(LayerMax)
            MyListaCodici.Add(MyTool.ToolCode)
            MyTypeOfCutList.Add(TypeOfCut.normalCut) 'Cut type
            aPassElem = New PassElement(pGeom, MyCutIndexList, MyTypeOfCutList, MyListaCodici, True, Nothing)

            aPassElem.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            MyPassP.PassElements.Add(aPassElem)
            ' Only the geometry list is emptied between panels. The other three lists stay as they
            ' are for the next element.
            MyPathGeometryList.Clear()

            ''''''''''''''''''''''''''''''''''''''
            'Disegna l'angolino per Log In GH
            ''''''''''''''''''''''''''''''''''''''
            aFigure = New PathFigure
            aFigure.IsClosed = False
            aFigure.StartPoint = New Point(t + OffSetMargine + OffSetCovCut + w, u + OffSetMargine)
            aSegment = New LineSegment(New Point(t + OffSetMargine + OffSetCovCut + w, OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aSegment = New LineSegment(New Point(t + OffSetMargine + OffSetCovCut, OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aSegment = New LineSegment(New Point(t + OffSetMargine + OffSetCovCut, u + OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aSegment = New LineSegment(New Point(t + OffSetMargine + OffSetCovCut + w, u + OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aPathGeometry = New PathGeometry
            aPathGeometry.Figures.Add(aFigure)
            'OPTION, creo pathgeometryMultiple
            MyPathGeometryList.Add(aPathGeometry)

            pGeom = New _0_WPFLibrary.V000(MyPathGeometryList)
            aPassElem = New PassElement(pGeom, MyCutIndexList, MyTypeOfCutList, MyListaCodici, True, Nothing)

            aPassElem.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            MyPassP.PassElements.Add(aPassElem)
            MyPathGeometryList.Clear()

            ''''''''''''''''''''''''''''''''''''''
            'Disegna l'angolino per Log In LH
            ''''''''''''''''''''''''''''''''''''''
            aFigure = New PathFigure
            aFigure.IsClosed = False
            aFigure.StartPoint = New Point(2 * t + OffSetMargine + 2 * OffSetCovCut + w, u + OffSetMargine)
            aSegment = New LineSegment(New Point(2 * t + OffSetMargine + 2 * OffSetCovCut + w, OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aSegment = New LineSegment(New Point(t + OffSetMargine + 2 * OffSetCovCut + w, OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aSegment = New LineSegment(New Point(t + OffSetMargine + 2 * OffSetCovCut + w, u + OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aSegment = New LineSegment(New Point(2 * t + OffSetMargine + 2 * OffSetCovCut + w, u + OffSetMargine), True)
            aFigure.Segments.Add(aSegment)
            aPathGeometry = New PathGeometry
            aPathGeometry.Figures.Add(aFigure)
            'OPTION, creo pathgeometryMultiple
            MyPathGeometryList.Add(aPathGeometry)

            pGeom = New _0_WPFLibrary.V000(MyPathGeometryList)
            aPassElem = New PassElement(pGeom, MyCutIndexList, MyTypeOfCutList, MyListaCodici, True, Nothing)

            aPassElem.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, True)
            MyPassP.PassElements.Add(aPassElem)

            'imposta variabli di descrizione
            MyPassP.Info = "Cover Template"

            Dima = False

            'Chiudi e al termine aggiorna gettando avanti la prossima immagine
            AggiornaInterfaccia()
        End If
    End Sub
End Class
