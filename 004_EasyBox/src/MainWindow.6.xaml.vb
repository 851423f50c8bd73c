' Groups canvas drawings, measures the bounds of selected or all canvas images, places a drawing
' at a real-unit position, and saves the passepartout layout as XML. Every image on CanvasPP is
' read as an Image whose Source is a DrawingImage wrapping a DrawingGroup. The bound functions
' reduce those groups to extreme corners through TrasformGeo: MultiSelectBound converts the result
' to real units, while the Video variants stay in canvas units. PosizionaUiEl uses BoundVideo and
' UiElementContainsPassElement to move a drawing, then rebuilds the real geometry of the apertures
' it holds. Salva turns VariabiliGlobali.MyPassP into one DataSet table per passepartout, element,
' template and aperture.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Xps.Packaging
Imports System.Windows.Annotations
Imports System.Printing
Imports System.Windows.Xps
Imports wpf = System.Windows.Media
Imports System.Windows.Ink
Imports System.Windows.Markup
Imports System.Data
Partial Public Class MainWindow
    Inherits Window

#Region "Variables"
#End Region

    ''' <summary>
    ''' Searches a drawing tree for the group that carries the element's first aperture. A group
    ''' whose Opacity is exactly 0.99 is treated as a leaf: the match is a reference comparison
    ''' between the aperture's GeoDrawVideo and the first child of the group's last child, and the
    ''' search does not descend further. Any other group is searched recursively, so every child
    ''' must be a DrawingGroup or the For Each cast throws. The result is False when nothing
    ''' matches.
    ''' </summary>
    Private Function UiElementContainsPassElement(ByRef Pelem As PassElement, ByRef Uielem As DrawingGroup) As Boolean

        If Uielem.Opacity = 0.99 Then
            'Lavorazione sola inversione

            If Pelem.Apertures(0).GeoDrawVideo Is CType(Uielem.Children(Uielem.Children.Count - 1), DrawingGroup).Children(0) Then
                Return True
            Else
                Return False
            End If
        End If
        For Each Chil As DrawingGroup In Uielem.Children
            If UiElementContainsPassElement(Pelem, Chil) Then
                Return True
            End If
        Next
        Return False
    End Function

#Region " Group "

    ''' <summary>
    ''' Wraps the given drawings in one new DrawingGroup shown through an Image added to CanvasPP.
    ''' The image is placed at the group's upper-left extreme as returned by TrasformGeo.MinXYGroup.
    ''' </summary>
    Private Sub CreateGroup(ByVal lista As List(Of DrawingGroup))
        'Prima creo il drawingGroup
        Dim gruppo As DrawingGroup = New DrawingGroup
        For i As Int64 = 0 To lista.Count - 1
            gruppo.Children.Add(lista(CInt(i)))
        Next

        ' This value differs from 0.99, so UiElementContainsPassElement treats the new group as a
        ' container and recurses into it.
        gruppo.Opacity = 100

        'poi converto questo drawing group in un oggetto uielement 
        Dim imeg As New Image
        Dim imeg_source As New DrawingImage
        imeg_source.Drawing = gruppo
        imeg.Source = imeg_source

        imeg.BitmapEffect = FunzioniGrafiche.Bevel(0, 250, 0, 0)
        CanvasPP.Children.Add(imeg)

        'Variabile per memorizzare il limite superiore-sinistro del gruppo
        Dim pos As New Point
        ' The seed point (10000, 10000) is the starting minimum that MinXYGroup compares against.
        pos = TrasformGeo.MinXYGroup(gruppo, New Point(10000, 10000), True)

        ' The image was just added, so the last child of CanvasPP is the one being positioned.
        Canvas.SetLeft(CanvasPP.Children(CanvasPP.Children.Count - 1), pos.X)
        Canvas.SetTop(CanvasPP.Children(CanvasPP.Children.Count - 1), pos.Y)
    End Sub

    ''' <summary>
    ''' Rebuilds GroupsToPaste as the sorted set of group codes used by the given elements. For
    ''' example, Groups {3,1} and {1,2} are added as 3, 1, 2 and sorted to 1, 2, 3.
    ''' </summary>
    Private Sub FillGroupsToPaste(ByVal ListaPel As List(Of PassElement))
        GroupsToPaste.Clear()

        For Each pel In ListaPel
            For Each group In pel.Groups
                If Not GroupsToPaste.Contains(group) Then
                    GroupsToPaste.Add(group)
                End If
            Next
        Next

        GroupsToPaste.Sort()
    End Sub

    ''' <summary>
    ''' Returns the highest group code, either over every element of MyPassP or over the given list.
    ''' Only the last entry of each Groups list is read, so the result relies on each list being
    ''' kept in ascending order. For example, Groups {1,4} and {2} give 4. Elements without groups
    ''' are skipped, and 0 is returned when no element has any.
    ''' </summary>
    Private Function MaxCodeGroup(Optional ByVal ListaPel As List(Of PassElement) = Nothing) As Integer
        Dim max As Integer = 0
        If ListaPel Is Nothing Then
            For Each pele In VariabiliGlobali.MyPassP.PassElements
                If pele.Groups.Count = 0 Then
                Else
                    If pele.Groups(pele.Groups.Count - 1) > max Then
                        max = pele.Groups(pele.Groups.Count - 1)
                    End If
                End If
            Next
        Else
            For Each pele In ListaPel
                If pele.Groups.Count = 0 Then
                Else
                    If pele.Groups(pele.Groups.Count - 1) > max Then
                        max = pele.Groups(pele.Groups.Count - 1)
                    End If
                End If
            Next
        End If
        Return max
    End Function

#End Region

#Region " Geometry Functions "

    ''' <summary>
    ''' Calcola il rettangolo (in coordinate reali) che contiene tutti gli oggetti selezionati
    ''' </summary>
    ''' <param name="AllChildren">Se true, considera anche gli oggetti non selezionati</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MultiSelectBound(Optional ByVal AllChildren As Boolean = False) As Rect
        'tott = rettangolo che contiene tutti gli oggetti
        'tempA = punto che definisce il vertice ad alto sx dell'oggetto in analisi

        Dim totA As New Point(1000000, 0)
        Dim tempA As New Point
        Dim totB As New Point(-1000000, 1000000)

        If AllChildren = False Then
            For Each objrr As Image In VariabiliGlobali.selectedElements
                tempA = TrasformGeo.MinXYGroup(CType(CType(objrr.Source, DrawingImage).Drawing, DrawingGroup), New Point(1000000, 1000000), True)
                If tempA.X < totA.X Then
                    totA.X = tempA.X

                End If

                ' Uses the group's minimum Y plus its height, less the pen size, as the candidate
                ' for this corner.
                If tempA.Y - CostantiGlobali.PEN_SIZE + CType(CType(objrr.Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height > totA.Y Then
                    totA.Y = tempA.Y - CostantiGlobali.PEN_SIZE + CType(CType(objrr.Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height
                End If
            Next

            tempA = New Point

            For Each objrr As Image In VariabiliGlobali.selectedElements
                tempA = TrasformGeo.MaxXYGroup(CType(CType(objrr.Source, DrawingImage).Drawing, DrawingGroup), New Point(-1000000, -1000000), True)
                If tempA.X > totB.X Then
                    totB.X = tempA.X
                End If

                ' Uses the group's maximum Y minus its height, plus the pen size, as the candidate
                ' for the opposite corner.
                If tempA.Y - CType(CType(objrr.Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height + CostantiGlobali.PEN_SIZE < totB.Y Then
                    totB.Y = tempA.Y - CType(CType(objrr.Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height + CostantiGlobali.PEN_SIZE
                End If
            Next
        Else
            ' With AllChildren set, every Image child of the canvas is measured. Other kinds of
            ' UIElement are ignored.
            For Each objrr As UIElement In CanvasPP.Children

                If TypeOf objrr Is System.Windows.Controls.Image Then
                    tempA = TrasformGeo.MinXYGroup(CType(CType(CType(objrr, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup), New Point(1000000, 1000000), True)
                    If tempA.X < totA.X Then
                        totA.X = tempA.X

                    End If

                    If tempA.Y - CostantiGlobali.PEN_SIZE + CType(CType(CType(objrr, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height > totA.Y Then
                        totA.Y = tempA.Y - CostantiGlobali.PEN_SIZE + CType(CType(CType(objrr, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height
                    End If
                End If

            Next
            tempA = New Point
            For Each objrr As UIElement In CanvasPP.Children

                If TypeOf objrr Is System.Windows.Controls.Image Then
                    tempA = TrasformGeo.MaxXYGroup(CType(CType(CType(objrr, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup), New Point(-1000000, -1000000), True)
                    If tempA.X > totB.X Then
                        totB.X = tempA.X
                    End If

                    If tempA.Y - CType(CType(CType(objrr, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height + CostantiGlobali.PEN_SIZE < totB.Y Then
                        totB.Y = tempA.Y - CType(CType(CType(objrr, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup).Bounds.Height + CostantiGlobali.PEN_SIZE
                    End If
                End If

            Next
        End If

        'aggiorno i valori ai nuovi in mm
        totA.X = CDbl(Format(FunzioniGrafiche.XReal(totA.X, CanvasPP, VariabiliGlobali.MyPassP.Width), VariabiliGlobali.VSettings.FormatString))
        ' Each coordinate is converted to real units, formatted with the user's FormatString and
        ' parsed back, so the returned values carry only the configured precision.
        totA.Y = CDbl(Format(FunzioniGrafiche.YReal(totA.Y, CanvasPP, VariabiliGlobali.MyPassP.Height), VariabiliGlobali.VSettings.FormatString))
        totB.X = CDbl(Format(FunzioniGrafiche.XReal(totB.X, CanvasPP, VariabiliGlobali.MyPassP.Width), VariabiliGlobali.VSettings.FormatString))
        totB.Y = CDbl(Format(FunzioniGrafiche.YReal(totB.Y, CanvasPP, VariabiliGlobali.MyPassP.Height), VariabiliGlobali.VSettings.FormatString))

        ' The Rect constructor orders the two corners itself, so the swapped Y roles still yield a
        ' positive width and height.
        Return New Rect(totA, totB)
    End Function

    ''' <summary>
    ''' Same bounding as MultiSelectBound, but in canvas units with no pen-size or height
    ''' adjustment: the plain minimum and maximum corners over the selection or over all Image
    ''' children. With nothing to measure, the seeds survive, and the result spans from -1000000 to
    ''' 1000000 on both axes.
    ''' </summary>
    Private Function MultiSelectBoundVideo(Optional ByVal AllChildren As Boolean = False) As Rect
        Dim totA As New Point(1000000, 1000000)
        Dim tempA As New Point
        Dim totB As New Point(-1000000, -1000000)

        If AllChildren = False Then
            For Each objrr As Image In VariabiliGlobali.selectedElements
                tempA = TrasformGeo.MinXYGroup(CType(CType(objrr.Source, DrawingImage).Drawing, DrawingGroup), New Point(1000000, 1000000), False)
                If tempA.X < totA.X Then
                    totA.X = tempA.X

                End If

                If tempA.Y < totA.Y Then
                    totA.Y = tempA.Y

                End If

            Next

            tempA = New Point

            For Each objrr As Image In VariabiliGlobali.selectedElements
                tempA = TrasformGeo.MaxXYGroup(CType(CType(objrr.Source, DrawingImage).Drawing, DrawingGroup), New Point(-1000000, -1000000), False)
                If tempA.X > totB.X Then
                    totB.X = tempA.X

                End If

                If tempA.Y > totB.Y Then
                    totB.Y = tempA.Y

                End If

            Next
        Else
            For Each objrr As UIElement In CanvasPP.Children

                If TypeOf objrr Is System.Windows.Controls.Image Then
                    tempA = TrasformGeo.MinXYGroup(CType(CType(CType(objrr, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup), New Point(1000000, 1000000), False)
                    If tempA.X < totA.X Then
                        totA.X = tempA.X

                    End If

                    If tempA.Y < totA.Y Then
                        totA.Y = tempA.Y

                    End If
                End If
            Next

            tempA = New Point

            For Each objrr As UIElement In CanvasPP.Children

                If TypeOf objrr Is System.Windows.Controls.Image Then
                    tempA = TrasformGeo.MaxXYGroup(CType(CType(CType(objrr, System.Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup), New Point(-1000000, -1000000), False)
                    If tempA.X > totB.X Then
                        totB.X = tempA.X

                    End If

                    If tempA.Y > totB.Y Then
                        totB.Y = tempA.Y

                    End If
                End If
            Next
        End If
        Return New Rect(totA, totB)
    End Function

    ''' <summary>
    ''' Canvas-unit bounds of a single image's DrawingGroup. The comparisons against the ±1000000
    ''' seeds just adopt the group's own extremes whenever those lie within that range.
    ''' </summary>
    Private Function BoundVideo(ByVal uiel As Image) As Rect
        Dim totA As New Point(1000000, 1000000)
        Dim tempA As New Point
        Dim totB As New Point(-1000000, -1000000)

        tempA = TrasformGeo.MinXYGroup(CType(CType(uiel.Source, DrawingImage).Drawing, DrawingGroup), New Point(1000000, 1000000), False)
        If tempA.X < totA.X Then
            totA.X = tempA.X
        End If

        If tempA.Y < totA.Y Then
            totA.Y = tempA.Y
        End If

        tempA = New Point

        tempA = TrasformGeo.MaxXYGroup(CType(CType(uiel.Source, DrawingImage).Drawing, DrawingGroup), New Point(-1000000, -1000000), False)
        If tempA.X > totB.X Then
            totB.X = tempA.X
        End If

        If tempA.Y > totB.Y Then
            totB.Y = tempA.Y
        End If

        Return New Rect(totA, totB)
    End Function

#End Region

#Region "Piazzamento da DXF"


    ''' <summary>
    ''' Moves a drawing so that its lower-left corner lands on pos, given in real units.
    ''' </summary>
    Private Sub PosizionaUiEl(ByRef Uiel As UIElement, ByVal pos As Point)

        'Ordine dei metodi dei geometryGroup:
        'C'è un problema anche perchéè se sposto il di un elemento e cerco di tualizzare la sua pos e non ho fatto prima il riposizionamento di Trasf ottengo sempre il valore vecchio. è necessario quindi
        'invocare assolutamente prima Trasf e alla fine il posizionamento del Ui

        Dim tempPos As New Point
        ' The current upper-left of the group is read before the move, so that moveToXYGroup can
        ' shift the geometry by the difference.
        tempPos = TrasformGeo.MinXYGroup(CType(CType(Uiel, Image).Source, DrawingImage).Drawing, New Point(100000, 100000), False)
        Dim left = FunzioniGrafiche.XVideo(pos.X, CanvasPP, VariabiliGlobali.MyPassP.Width)
        Dim top = FunzioniGrafiche.YVideo(pos.Y, CanvasPP, VariabiliGlobali.MyPassP.Height)
        ' pos gives the bottom edge, so the group's video height is subtracted from the converted
        ' top to get the upper edge.
        FunzioniGrafiche.moveToXYGroup(FunzioniGrafiche.DrGr(Uiel), left, top - (BoundVideo(CType(Uiel, Image)).Height), tempPos)


        'Setto le nuove coordinate nella canvas
        Canvas.SetLeft(Uiel, left)
        ' BoundVideo is measured again here, after the geometry has been moved.
        Canvas.SetTop(Uiel, top - (BoundVideo(CType(Uiel, Image)).Height))


        ' Only the elements drawn inside the moved group get their real-unit GeoDraw rebuilt from
        ' the moved GeoDrawVideo. UpdatePositionAndBounds is still called on every element.
        For Each Pelem As PassElement In VariabiliGlobali.MyPassP.PassElements
            If UiElementContainsPassElement(Pelem, FunzioniGrafiche.DrGr(Uiel)) Then
                For Each Apert As Apertura In Pelem.Apertures
                    Apert.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(CType(Apert.GeoDrawVideo.Geometry, PathGeometry), CanvasPP, VariabiliGlobali.MyPassP.Width, VariabiliGlobali.MyPassP.Height)
                Next
            End If
            Pelem.UpdatePositionAndBounds()
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Writes the current passepartout to path as DataSet XML. Each table holds a single row, and
    ''' every value is stored as a string column. Elements and apertures are told apart by indexes
    ''' in the table names: PassElement-e-, Template-e- and Apertura-e-k.
    ''' </summary>
    Private Sub Salva(ByVal path As String)

        'Salva su file XML
        Dim ds As New DataSet


        VariabiliGlobali.MyPassP.isBox = True
        VariabiliGlobali.MyPassP.Notes = txtNotes.Text
        ' A target ending in apppass.vds does not become the project's Path, although the path is
        ' still written into the table row below.
        If Not path.ToLower.EndsWith("apppass.vds") Then VariabiliGlobali.MyPassP.Path = path

        'Salvataggio del Passepartout
        Dim tableP As New DataTable 'creo un nuovo DataTable

        tableP.TableName = "Passepartout"
        ds.Tables.Add(tableP)

        'Aggiungo alle tabella nella dataset le colonne specifiche
        tableP.Columns.Add("width")
        tableP.Columns.Add("Height")
        tableP.Columns.Add("Notes")
        tableP.Columns.Add("Path")
        tableP.Columns.Add("UM")
        tableP.Columns.Add("IsBox")
        tableP.Columns.Add("IsFloat")
        tableP.Columns.Add("Floats")
        tableP.Columns.Add("FaceDownCut")
        tableP.Columns.Add("Info")

        tableP.Rows.Add()
        ' Str always uses a period as the decimal separator, whatever the culture, and adds a
        ' leading space for non-negative numbers.
        tableP.Rows(0)("width") = Str(VariabiliGlobali.MyPassP.Width)
        ' Column lookup by name falls back to a case-insensitive match, so "height" reaches the
        ' "Height" column.
        tableP.Rows(0)("height") = Str(VariabiliGlobali.MyPassP.Height)
        tableP.Rows(0)("Notes") = VariabiliGlobali.MyPassP.Notes
        tableP.Rows(0)("Path") = path
        tableP.Rows(0)("UM") = VariabiliGlobali.VSettings.UM
        tableP.Rows(0)("IsBox") = VariabiliGlobali.MyPassP.isBox
        tableP.Rows(0)("IsFloat") = VariabiliGlobali.MyPassP.isFloat
        Dim fl = ""
        For i As Integer = 0 To VariabiliGlobali.MyPassP.Floats.Count - 1
            ' Each float is followed by "#", so the stored text ends with a separator. For
            ' example, two floats give "a#b#", and none gives an empty string.
            fl = fl & VariabiliGlobali.MyPassP.Floats(i).ToStringFormat & "#"
        Next
        tableP.Rows(0)("Floats") = fl
        tableP.Rows(0)("FaceDownCut") = VariabiliGlobali.MyPassP.FaceDownCut
        tableP.Rows(0)("Info") = VariabiliGlobali.MyPassP.Info


        'Salvataggio degli elementi passeggiati
        Dim e As Integer = 0
        ' e numbers the elements in list order and is written as PelID, so a loader can pair each
        ' element with its template and aperture tables.
        For Each Pel As PassElement In VariabiliGlobali.MyPassP.PassElements
            Dim tableE As New DataTable
            tableE.TableName = "PassElement-" & e & "-"
            ds.Tables.Add(tableE)

            tableE.Columns.Add("PelId")
            tableE.Columns.Add("Name")
            tableE.Columns.Add("OriginalTopSize")
            tableE.Columns.Add("OriginalBottomSize")
            tableE.Columns.Add("OriginalPosition")
            tableE.Columns.Add("TemplateCode")
            tableE.Columns.Add("Position")
            tableE.Columns.Add("Acceleration")
            tableE.Columns.Add("Speed")
            tableE.Columns.Add("LiftBlade")
            tableE.Columns.Add("MyType")
            tableE.Columns.Add("TopBoundsReal")
            tableE.Columns.Add("BottomBoundsReal")
            tableE.Columns.Add("Groups")
            tableE.Columns.Add("VMirrored")
            tableE.Columns.Add("OMirrored")
            tableE.Columns.Add("NumeroAperture")
            tableE.Columns.Add("RotationAngle")
            tableE.Columns.Add("CutIndex")
            tableE.Columns.Add("VCutAlignment")
            tableE.Columns.Add("OvalOvercut")
            tableE.Rows.Add()
            ' "PelID" resolves to the "PelId" column through the case-insensitive lookup.
            tableE.Rows(0)("PelID") = e
            tableE.Rows(0)("Name") = Pel.Name
            ' Sizes, positions and bounds are stored as XAML text produced by XamlWriter.
            tableE.Rows(0)("OriginalTopSize") = XamlWriter.Save(Pel.OriginalTopSize)
            tableE.Rows(0)("OriginalBottomSize") = XamlWriter.Save(Pel.OriginalBottomSize)
            tableE.Rows(0)("OriginalPosition") = XamlWriter.Save(Pel.OriginalPosition)
            tableE.Rows(0)("TemplateCode") = Pel.TemplateCode
            tableE.Rows(0)("Position") = XamlWriter.Save(Pel.Position)
            tableE.Rows(0)("Acceleration") = Pel.Acceleration
            tableE.Rows(0)("Speed") = Pel.Speed
            tableE.Rows(0)("LiftBlade") = Pel.LiftBlade
            tableE.Rows(0)("MyType") = Pel.MyType
            tableE.Rows(0)("TopBoundsReal") = XamlWriter.Save(Pel.TopBoundsreal)
            tableE.Rows(0)("BottomBoundsReal") = XamlWriter.Save(Pel.bottomBoundsreal)
            ' Group codes are joined with ";". For example, {1,4} becomes "1;4", and an empty list
            ' becomes an empty string.
            tableE.Rows(0)("Groups") = String.Join(";", (Pel.Groups.ConvertAll(Function(i As Integer) i.ToString).ToArray))
            tableE.Rows(0)("VMirrored") = Pel.VMirrored
            tableE.Rows(0)("OMirrored") = Pel.OMirrored
            ' The aperture count is stored alongside the Apertura-e-k tables, one table per
            ' aperture, with k running from 0 to this count minus 1.
            tableE.Rows(0)("NumeroAperture") = Pel.Apertures.Count
            tableE.Rows(0)("RotationAngle") = Str(Pel.RotationAngle)
            tableE.Rows(0)("CutIndex") = Pel.CutIndex
            tableE.Rows(0)("VCutAlignment") = Pel.VCutAlignment
            tableE.Rows(0)("OvalOvercut") = Pel.OvalOvercut

            Dim tableT As New DataTable
            tableT.TableName = "Template-" & e & "-"
            ds.Tables.Add(tableT)
            ' The template table is filled by _0_WPFLibrary.CaricaESalva.salvaCase, using the same
            ' element index e.
            _0_WPFLibrary.CaricaESalva.salvaCase(tableT, Pel, e)

            Dim k As Integer = 0
            For Each Ap As Apertura In Pel.Apertures
                Dim tableA As New DataTable
                tableA.TableName = "Apertura-" & e & "-" & k
                ds.Tables.Add(tableA)
                tableA.Columns.Add("PelID")
                tableA.Columns.Add("GeoDraw")
                tableA.Columns.Add("GeoDrawVideo")
                tableA.Columns.Add("Layer")
                tableA.Columns.Add("CutType")
                tableA.Columns.Add("UtensileCode")
                tableA.Columns.Add("Number")
                tableA.Columns.Add("CuttingGroup")

                tableA.Rows.Add()
                tableA.Rows(0)("PelID") = e
                ' Both the real-unit geometry and the on-screen geometry are saved, so neither has
                ' to be recomputed from the other on load.
                tableA.Rows(0)("GeoDraw") = XamlWriter.Save(Ap.GeoDraw)
                tableA.Rows(0)("GeoDrawVideo") = XamlWriter.Save(Ap.GeoDrawVideo)
                tableA.Rows(0)("Layer") = Ap.Layer
                ' The CutType enum is stored as its integer value.
                tableA.Rows(0)("CutType") = CInt(Ap.CutType)
                tableA.Rows(0)("UtensileCode") = Ap.UtensileCode
                tableA.Rows(0)("Number") = Ap.Number
                tableA.Rows(0)("CuttingGroup") = Ap.CuttingGroup


                k += 1
            Next

            e += 1
        Next

        ' WriteXml writes the data without an inline schema, and it overwrites any existing file
        ' at path.
        ds.WriteXml(path)

    End Sub

End Class
