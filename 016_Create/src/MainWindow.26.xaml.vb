' Holds MainWindow helpers for editing a passepartout layout and one routine that saves it.
' PosizionaUiEl moves an Image-based element on the canvas, then recomputes the real-coordinate
' aperture geometry of each pass element whose drawing it contains. MergePathGeo folds a list of
' path geometries into one with a single combine mode. CanMerge decides whether the selected pass
' elements are compatible for merging. Salva writes the passepartout, each saved pass element, its
' template and its apertures into one DataSet, one table each, then writes that DataSet to XML.
Imports Microsoft.Win32
Imports Create.clsSerial
Imports VStudioClass
Imports System.Threading
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Animation
Imports System.Windows.Interop
Imports System.IO
Imports System.IO.Ports
Imports System.Xml.XPath
Imports System.Windows.Controls
Imports MyTextBox
Imports pco
Imports _0_WPFLibrary
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Ink
Imports System.Windows.Shapes
Imports System.Media
Imports SharpVectors.Converters
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Controls.Primitives

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Uiel must be an Image whose Source is a DrawingImage wrapping a DrawingGroup; anything else
    ''' makes the DirectCast calls throw InvalidCastException.
    ''' </summary>
    Private Sub PosizionaUiEl(ByRef Uiel As UIElement, ByVal pos As Point)
        Dim radix As New Point
        Dim minXY As Point
        Dim dimx1, dimy1 As Double
        Dim MaterialGr As DrawingGroup = DirectCast(DirectCast(DirectCast(Uiel, Image).Source, DrawingImage).Drawing, DrawingGroup)
        ' The minimum corner returned here becomes radix, the reference point that moveToXYGroup
        ' moves from.
        minXY = TrasformGeo.MinXYGroup(MaterialGr, New Point(100000, 100000), False)
        DirectCast(DirectCast(Uiel, Image).Source, DrawingImage).Drawing = MaterialGr
        radix = minXY

        ' pos is converted through XVideo and YVideo against CanvasPP and the passepartout width
        ' and height before it is applied to the drawing and the canvas offsets.
        dimx1 = FunzioniGrafiche.XVideo(pos.X, CanvasPP, MyPassP.Width)
        dimy1 = FunzioniGrafiche.YVideo(pos.Y, CanvasPP, MyPassP.Height)
        MaterialGr = FunzioniGrafiche.DrGr(Uiel)
        ' Subtracting the displayed height from the Y value makes the element's bottom edge land
        ' on dimy1. The drawing group and the Canvas Left and Top get the same offsets so they
        ' stay in step.
        FunzioniGrafiche.moveToXYGroup(MaterialGr, dimx1, dimy1 - BoundVideo(DirectCast(Uiel, Image)).Height, radix)
        Canvas.SetLeft(Uiel, dimx1)
        Canvas.SetTop(Uiel, dimy1 - BoundVideo(DirectCast(Uiel, Image)).Height)

        ' Every pass element gets its position, bounds and template geometry refreshed. Only those
        ' contained in the moved drawing have each aperture's GeoDraw rebuilt from its
        ' GeoDrawVideo geometry.
        For Each Pa In MyPassP.PassElements
            ' The drawing group is read again on each pass so the containment test sees the group
            ' as it stands after the move.
            MaterialGr = FunzioniGrafiche.DrGr(Uiel)
            If UiElementContainsPassElement(Pa, MaterialGr) Then
                For Each Ap In Pa.Apertures
                    Ap.GeoDraw.Geometry = FunzioniGrafiche.PathGeometryToRealCoord(Ap.GeoDrawVideo.Geometry, CanvasPP, MyPassP.Width, MyPassP.Height)
                Next
            End If
            Pa.UpdatePositionAndBounds()
            Pa.UpdateTemplateGeometry()
        Next
    End Sub
    ''' <summary>
    ''' "U" maps to Union, "I" to Intersect and "T" to Exclude; any other string leaves
    ''' CombinedGeometry at its default Union mode. An empty list throws on index 0, and a one-item
    ''' list is returned as is, without flattening.
    ''' </summary>
    Private Function MergePathGeo(ByVal GeoToMerge As List(Of PathGeometry), ByVal TipoMerge As String) As PathGeometry
        Dim RitornoGeo As New PathGeometry
        Dim ComGe As New CombinedGeometry
        Select Case TipoMerge
            Case "U"
                ComGe.GeometryCombineMode = GeometryCombineMode.Union
            Case "I"
                ComGe.GeometryCombineMode = GeometryCombineMode.Intersect
            Case "T"
                ComGe.GeometryCombineMode = GeometryCombineMode.Exclude
        End Select
        ComGe.Geometry1 = GeoToMerge(0)
        If GeoToMerge.Count > 1 Then ComGe.Geometry2 = GeoToMerge(1) Else Return GeoToMerge(0)
        ' Each intermediate result is flattened and turned into line segments before it is
        ' combined again, so curves never reach later steps.
        RitornoGeo = ComGe.GetFlattenedPathGeometry
        RitornoGeo = TrasformGeo.ToLineSegment(RitornoGeo)
        ' Every later geometry is combined with the running result using the same requested mode.
        ' For {A, B, C} with "T" the result is (A − B) − C.
        Dim ModoMerge As GeometryCombineMode = ComGe.GeometryCombineMode
        For i = 2 To GeoToMerge.Count - 1
            ComGe.GeometryCombineMode = ModoMerge
            ComGe.Geometry1 = RitornoGeo
            ' A Nothing entry from index 2 onward stops the fold and returns the result built so
            ' far.
            If GeoToMerge(i) IsNot Nothing Then ComGe.Geometry2 = GeoToMerge(i) Else Return RitornoGeo
            RitornoGeo = ComGe.GetFlattenedPathGeometry
            RitornoGeo = TrasformGeo.ToLineSegment(RitornoGeo)
        Next
        Return RitornoGeo
    End Function
    ''' <summary>
    ''' Merging needs at least two selected elements with the same aperture count. The apertures at
    ''' each index must also share CutType and Layer. For example, two elements with two apertures
    ''' each return False if their second apertures sit on different layers.
    ''' </summary>
    Private Function CanMerge() As Boolean
        If SelectedPassElements.Count <= 1 Then Return False
        Dim apercount As Integer = 0
        apercount = SelectedPassElements(0).Apertures.Count
        For Each Pel As PassElement In SelectedPassElements
            If apercount <> Pel.Apertures.Count Then Return False
        Next
        For i = 0 To apercount - 1
            Dim Mycut = SelectedPassElements(0).Apertures(i).CutType
            For Each Pel As PassElement In SelectedPassElements
                If Pel.Apertures(i).CutType <> Mycut Then Return False
            Next
        Next
        For i = 0 To apercount - 1
            Dim Mylayer = SelectedPassElements(0).Apertures(i).Layer
            For Each Pel As PassElement In SelectedPassElements
                If Pel.Apertures(i).Layer <> Mylayer Then Return False
            Next
        Next
        Return True
    End Function

    Private Sub Salva(ByVal path As String)
        ' Transparency is ignored and everything is redrawn for the duration of the save, then
        ' restored at the end.
        IgnoraTrasparenza = True
        RedrawAllforWireFrame()
        ' In wireframe mode any selection is cleared and the interface refreshed before the data
        ' is gathered.
        If WireFrame Then
            If selectedElements.Count > 0 Then
                DeselectAll()
                AggiornaInterfaccia()
            End If
        End If
        MyPassP.Notes = txtNotes.Text
        ' Path and Info change only for files not ending in apppass.vds or autosaved.vds, compared
        ' case-insensitively, so those saves leave the recorded document path unchanged.
        If Not path.ToLower.EndsWith("apppass.vds") And Not path.ToLower.EndsWith("autosaved.vds") Then MyPassP.Path = path
        If Not path.ToLower.EndsWith("apppass.vds") And Not path.ToLower.EndsWith("autosaved.vds") Then MyPassP.Info = path
        Dim wsave As New DataSet
        Dim t1 As New DataTable
        t1.TableName = "Passepartout"
        wsave.Tables.Add(t1)
        ' Columns added by name alone are String columns, so every numeric and boolean value below
        ' is stored as text.
        t1.Columns.Add("width")
        t1.Columns.Add("Height")
        t1.Columns.Add("Notes")
        t1.Columns.Add("Path")
        t1.Columns.Add("UM")
        t1.Columns.Add("IsBox")
        t1.Columns.Add("IsFloat")
        t1.Columns.Add("Floats")
        t1.Columns.Add("FaceDownCut")
        t1.Columns.Add("Info")
        t1.Rows.Add()
        ' Str always uses a period as the decimal separator and adds a leading space to
        ' non-negative numbers.
        t1.Rows(0).Item("width") = Str(MyPassP.Width)
        ' "height" finds the "Height" column because a DataColumnCollection name lookup falls back
        ' to a case-insensitive match.
        t1.Rows(0).Item("height") = Str(MyPassP.Height)
        t1.Rows(0).Item("Notes") = MyPassP.Notes
        t1.Rows(0).Item("Path") = MyPassP.Path
        t1.Rows(0).Item("UM") = VSettings.UM
        t1.Rows(0).Item("IsBox") = MyPassP.isBox
        t1.Rows(0).Item("IsFloat") = MyPassP.isFloat
        Dim FloatsStr As String = ""
        ' Each float is followed by '#', so two floats give "a#b#" with a trailing separator, and
        ' none give an empty string.
        For i = 0 To MyPassP.Floats.Count - 1
            FloatsStr = FloatsStr + MyPassP.Floats(i).ToStringFormat + "#"
        Next
        t1.Rows(0).Item("Floats") = FloatsStr
        t1.Rows(0).Item("FaceDownCut") = MyPassP.FaceDownCut
        t1.Rows(0).Item("Info") = MyPassP.Info
        ' Reindicizza gli elementi in base all'ordine vettoriale
        Dim PassIdx As Integer = 0
        ' PassIdx counts only the elements actually written, so table numbers stay consecutive
        ' even when elements are skipped. Elements whose bottom bounds have zero width and zero
        ' height are skipped.
        For Each Pel In MyPassP.PassElements
            Pel.UpdatePositionAndBounds()
            If Pel.bottomBoundsreal.Width = 0 And Pel.bottomBoundsreal.Height = 0 Then Continue For
            If Pel.TemplateCode <> "S999" And Pel.TemplateCode <> "S998" Then 'S998 usato da lock bar con tool a segmenti e non funzionante
                Dim t10 As New DataTable
                ' Table names carry the saved index, as in PassElement-3- and Template-3-, and
                ' aperture tables add their own index, as in Apertura-3-0.
                t10.TableName = "PassElement-" & CStr(PassIdx) & "-"
                wsave.Tables.Add(t10)
                t10.Columns.Add("PelId")
                t10.Columns.Add("Name")
                t10.Columns.Add("OriginalTopSize")
                t10.Columns.Add("OriginalBottomSize")
                t10.Columns.Add("OriginalPosition")
                t10.Columns.Add("TemplateCode")
                t10.Columns.Add("Position")
                t10.Columns.Add("Acceleration")
                t10.Columns.Add("Speed")
                t10.Columns.Add("LiftBlade")
                t10.Columns.Add("MyType")
                t10.Columns.Add("TopBoundsReal")
                t10.Columns.Add("BottomBoundsReal")
                t10.Columns.Add("Groups")
                t10.Columns.Add("VMirrored")
                t10.Columns.Add("OMirrored")
                t10.Columns.Add("NumeroAperture")
                t10.Columns.Add("RotationAngle")
                t10.Columns.Add("CutIndex")
                t10.Columns.Add("InfoLabel")
                t10.Columns.Add("VCutAlignment")
                t10.Columns.Add("OvalOvercut")
                t10.Rows.Add()
                t10.Rows(0).Item("PelID") = PassIdx
                t10.Rows(0).Item("Name") = Pel.Name
                ' Sizes, positions and bounds are stored as XAML strings produced by
                ' XamlWriter.Save.
                t10.Rows(0).Item("OriginalTopSize") = XamlWriter.Save(Pel.OriginalTopSize)
                t10.Rows(0).Item("OriginalBottomSize") = XamlWriter.Save(Pel.OriginalBottomSize)
                t10.Rows(0).Item("OriginalPosition") = XamlWriter.Save(Pel.OriginalPosition)
                t10.Rows(0).Item("TemplateCode") = Pel.TemplateCode
                t10.Rows(0).Item("Position") = XamlWriter.Save(Pel.Position)
                t10.Rows(0).Item("Acceleration") = Pel.Acceleration
                t10.Rows(0).Item("Speed") = Pel.Speed
                t10.Rows(0).Item("LiftBlade") = Pel.LiftBlade
                t10.Rows(0).Item("MyType") = Pel.MyType
                t10.Rows(0).Item("TopBoundsReal") = XamlWriter.Save(Pel.TopBoundsreal)
                t10.Rows(0).Item("BottomBoundsReal") = XamlWriter.Save(Pel.bottomBoundsreal)
                ' Group numbers are joined with ';', so groups {1, 4} become "1;4" and an empty
                ' list becomes an empty string.
                t10.Rows(0).Item("Groups") = String.Join(";", Pel.Groups.ConvertAll(Of String)(Function(i As Integer) i.ToString()).ToArray())
                t10.Rows(0).Item("VMirrored") = Pel.VMirrored
                t10.Rows(0).Item("OMirrored") = Pel.OMirrored
                ' NumeroAperture equals the number of Apertura tables written below for this
                ' element.
                t10.Rows(0).Item("NumeroAperture") = Pel.Apertures.Count
                t10.Rows(0).Item("RotationAngle") = Str(Pel.RotationAngle)
                t10.Rows(0).Item("CutIndex") = Pel.CutIndex
                t10.Rows(0).Item("InfoLabel") = Pel.InfoLabel
                t10.Rows(0).Item("VCutAlignment") = Pel.VCutAlignment
                t10.Rows(0).Item("OvalOvercut") = Pel.OvalOvercut

                Dim t100 As New DataTable
                t100.TableName = "Template-" & CStr(PassIdx) & "-"
                wsave.Tables.Add(t100)
                _0_WPFLibrary.CaricaESalva.salvaCase(t100, Pel, PassIdx)
                Dim PellIdx As Integer = 0
                For Each ap In Pel.Apertures
                    Dim ta1 As New DataTable
                    ta1.TableName = "Apertura-" & CStr(PassIdx) & "-" & CStr(PellIdx)
                    wsave.Tables.Add(ta1)
                    ta1.Columns.Add("PelID")
                    ta1.Columns.Add("GeoDraw")
                    ta1.Columns.Add("GeoDrawVideo")
                    ta1.Columns.Add("Layer")
                    ta1.Columns.Add("CutType")
                    ta1.Columns.Add("UtensileCode")
                    ta1.Columns.Add("Number")
                    ta1.Rows.Add()
                    ta1.Rows(0).Item("PelID") = PassIdx
                    ta1.Rows(0).Item("GeoDraw") = XamlWriter.Save(ap.GeoDraw)
                    ta1.Rows(0).Item("GeoDrawVideo") = XamlWriter.Save(ap.GeoDrawVideo)
                    ta1.Rows(0).Item("Layer") = ap.Layer
                    ' CutType is stored as its integer value.
                    ta1.Rows(0).Item("CutType") = CInt(ap.CutType)
                    ta1.Rows(0).Item("UtensileCode") = ap.UtensileCode
                    ta1.Rows(0).Item("Number") = ap.Number
                    PellIdx += 1
                Next
                PassIdx = PassIdx + 1
            End If
        Next

        ' DataSet.WriteXml with only a path writes the data without an inline schema, with one
        ' element group per table.
        wsave.WriteXml(path)

        IgnoraTrasparenza = False
        RedrawAllforWireFrame()
    End Sub


End Class
