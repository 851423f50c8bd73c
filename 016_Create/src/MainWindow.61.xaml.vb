' Exports the current layout as up to nine XML files, one per layer from 1 to 9. Each file holds a
' DataSet with a sheet header table and, for every element that has apertures on that layer,
' tables for the element, its template and each of those apertures. SalvaLayerPerLayer first
' copies MyPassP.PassElements into the shared ListaPassPool and then calls EsplodiFigurePool. That
' call rewrites the pool in place, replacing any element whose template code is not recognised
' with one V000 element per path figure. MyPassP.Path points at each layer file while that layer
' is written and is restored afterwards.
Imports System.Windows.Controls.Primitives
Imports VStudioClass.EnumClass
Imports System.IO
Imports _0_WPFLibrary
Imports Microsoft.Win32
Imports System.Runtime.Serialization.Formatters.Binary
Imports Utility
Imports System.Windows.Markup
Imports System.Windows.Resources
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Writes files named path plus "-1.vds" through "-9.vds", so path "job" gives "job-3.vds" for
    ''' layer 3. Points and geometries are serialised with XamlWriter.Save. Numbers go through Str,
    ''' which always uses a period as the decimal separator and puts a leading space before positive
    ''' values, so the files come out the same under any culture.
    ''' </summary>
    Private Sub SalvaLayerPerLayer(path As String)
        Dim path2 As String = path
        ' The pool is cleared and refilled on every call so that elements replaced during an
        ' earlier save do not linger. EsplodiFigurePool must run after this copy because it edits
        ' the pool, not MyPassP.PassElements.
        ListaPassPool.Clear()
        For Each ele As PassElement In MyPassP.PassElements
            ListaPassPool.Add(ele)
        Next
        EsplodiFigurePool()
        ' Kept so the project gets its own path back once the loop has assigned the per-layer
        ' paths.
        Dim pathoriginale As String = MyPassP.Path
        ' Layers are fixed at 1 to 9, so apertures on any other layer number are never written.
        For ilayer As Integer = 1 To 9
            path = path2 & "-" & ilayer & ".vds"
            MyPassP.Notes = txtNotes.Text
            If Not path.EndsWith("AppPass.vds") Then
                MyPassP.Path = path
            End If

            ' A new DataSet is built for each layer, so each file carries only that layer's tables
            ' plus the header table.
            Dim ds As New DataSet
            Dim dtPassepartout As New DataTable
            dtPassepartout.TableName = "Passepartout"
            ds.Tables.Add(dtPassepartout)
            dtPassepartout.Columns.Add("width")
            dtPassepartout.Columns.Add("Height")
            dtPassepartout.Columns.Add("Notes")
            dtPassepartout.Columns.Add("Path")
            dtPassepartout.Columns.Add("UM")
            dtPassepartout.Columns.Add("IsBox")

            ' The header table always has exactly one row. The lookup "height" still finds the
            ' "Height" column because DataTable column lookup falls back to a case-insensitive
            ' match.
            dtPassepartout.Rows.Add()
            dtPassepartout.Rows(0).Item("width") = Str(MyPassP.Width)
            dtPassepartout.Rows(0).Item("height") = Str(MyPassP.Height)
            dtPassepartout.Rows(0).Item("Notes") = MyPassP.Notes
            ' Stores the layer file name itself, not the base path the method received.
            dtPassepartout.Rows(0).Item("Path") = path
            dtPassepartout.Rows(0).Item("UM") = VSettings.UM
            dtPassepartout.Rows(0).Item("IsBox") = MyPassP.isBox

            ' count numbers only the elements written into this layer file, starting at 0, and
            ' becomes the suffix of every table name for that element. found records whether at
            ' least one element was written.
            Dim count As Integer = 0
            Dim found As Boolean = False
            For Each ele2 As PassElement In ListaPassPool
                ' Bounds are refreshed before the size check. An element whose real bottom bounds
                ' are 0 by 0 is left out of every layer file.
                ele2.UpdatePositionAndBounds()
                If ele2.bottomBoundsreal.Width = 0 And ele2.bottomBoundsreal.Height = 0 Then
                    Continue For
                End If
                If ele2.TemplateCode = "S999" Or ele2.TemplateCode = "S998" Then
                    Continue For
                End If

                ' Counts this element's apertures on the current layer; with none, the element
                ' adds no tables here. For example, apertures on layers 1, 1 and 2 give count2 = 2
                ' for layer 1 and 1 for layer 2, and the element is skipped on layers 3 to 9.
                Dim count2 As Integer = 0
                For Each ap As Apertura In ele2.Apertures
                    If ap.Layer = ilayer Then
                        count2 = count2 + 1
                    End If
                Next

                If count2 = 0 Then
                    Continue For
                End If

                Dim Dtelemento As New DataTable
                ' Table names carry the element index, for example "PassElement-0-",
                ' "Template-0-", and "Apertura-0-1" for the first element's second aperture on
                ' this layer.
                Dtelemento.TableName = "PassElement-" & count & "-"
                ds.Tables.Add(Dtelemento)
                Dtelemento.Columns.Add("PelId")
                Dtelemento.Columns.Add("Name")
                Dtelemento.Columns.Add("OriginalTopSize")
                Dtelemento.Columns.Add("OriginalBottomSize")
                Dtelemento.Columns.Add("OriginalPosition")
                Dtelemento.Columns.Add("TemplateCode")
                Dtelemento.Columns.Add("Position")
                Dtelemento.Columns.Add("Acceleration")
                Dtelemento.Columns.Add("Speed")
                Dtelemento.Columns.Add("LiftBlade")
                Dtelemento.Columns.Add("MyType")
                Dtelemento.Columns.Add("TopBoundsReal")
                Dtelemento.Columns.Add("BottomBoundsReal")
                Dtelemento.Columns.Add("Groups")
                Dtelemento.Columns.Add("VMirrored")
                Dtelemento.Columns.Add("OMirrored")
                Dtelemento.Columns.Add("NumeroAperture")
                Dtelemento.Columns.Add("RotationAngle")
                Dtelemento.Columns.Add("CutIndex")
                Dtelemento.Columns.Add("InfoLabel")
                Dtelemento.Columns.Add("VCutAlignment")
                Dtelemento.Columns.Add("OvalOvercut")

                Dtelemento.Rows.Add()
                Dtelemento.Rows(0).Item("PelID") = count
                Dtelemento.Rows(0).Item("Name") = ele2.Name
                Dtelemento.Rows(0).Item("OriginalTopSize") = XamlWriter.Save(ele2.OriginalTopSize)
                Dtelemento.Rows(0).Item("OriginalBottomSize") = XamlWriter.Save(ele2.OriginalBottomSize)
                Dtelemento.Rows(0).Item("OriginalPosition") = XamlWriter.Save(ele2.OriginalPosition)

                Dtelemento.Rows(0).Item("TemplateCode") = ele2.TemplateCode
                ' When several apertures sit on this layer, the top-left corner of the last one's
                ' geometry bounds wins. Because count2 is greater than 0 here, at least one
                ' assignment happens.
                Dim Pointel As Point
                For Each ap As Apertura In ele2.Apertures
                    If ap.Layer = ilayer Then
                        Pointel = ap.GeoDraw.Geometry.Bounds.TopLeft
                    End If
                Next
                Dtelemento.Rows(0).Item("Position") = XamlWriter.Save(Pointel)
                Dtelemento.Rows(0).Item("Acceleration") = ele2.Acceleration
                Dtelemento.Rows(0).Item("Speed") = ele2.Speed
                Dtelemento.Rows(0).Item("LiftBlade") = ele2.LiftBlade
                Dtelemento.Rows(0).Item("MyType") = ele2.MyType
                Dtelemento.Rows(0).Item("TopBoundsReal") = XamlWriter.Save(ele2.TopBoundsreal)
                Dtelemento.Rows(0).Item("BottomBoundsReal") = XamlWriter.Save(ele2.bottomBoundsreal)
                ' Group ids are joined with semicolons, so groups 2 and 5 become "2;5". An empty
                ' list gives an empty string.
                Dtelemento.Rows(0).Item("Groups") = String.Join(";", ele2.Groups.ConvertAll(Of String)(Function(i As Integer) i.ToString()).ToArray())
                Dtelemento.Rows(0).Item("VMirrored") = ele2.VMirrored
                Dtelemento.Rows(0).Item("OMirrored") = ele2.OMirrored
                ' Holds only this layer's aperture count, not the element's total, so it matches
                ' the number of Apertura tables written below.
                Dtelemento.Rows(0).Item("NumeroAperture") = count2
                Dtelemento.Rows(0).Item("RotationAngle") = Str(ele2.RotationAngle)

                Dtelemento.Rows(0).Item("CutIndex") = ele2.CutIndex
                Dtelemento.Rows(0).Item("InfoLabel") = ele2.InfoLabel
                Dtelemento.Rows(0).Item("VCutAlignment") = ele2.VCutAlignment
                Dtelemento.Rows(0).Item("OvalOvercut") = ele2.OvalOvercut


                Dim dtTemplates As New DataTable

                dtTemplates.TableName = "Template-" & count & "-"
                ds.Tables.Add(dtTemplates)

                ' The column layout depends on the template code. An element with any other code
                ' still gets a Template table, but with no columns and no row.
                Select Case ele2.TemplateCode
                    Case "S001", "S002", "S003", "S004", "S005", "S006", "S007", "S008", _
                         "S009", "S010", "S999", "S998"
                        dtTemplates.Columns.Add("PelID")
                        dtTemplates.Columns.Add("width")
                        dtTemplates.Columns.Add("height")
                        dtTemplates.Columns.Add("Position")
                        dtTemplates.Columns.Add("Distances")
                        dtTemplates.Columns.Add("NumeroPathGeto")
                        dtTemplates.Columns.Add("largeVG")

                        dtTemplates.Rows.Add()
                        dtTemplates.Rows(0).Item("PelID") = count

                        ' Size and position come from the layer's aperture geometry bounds (the
                        ' last match wins), not from the template object.
                        Dim bitmapWidth, bitmapHeight As Double
                        Dim bitmapPosition As Point
                        For Each ap As Apertura In ele2.Apertures
                            If ap.Layer = ilayer Then
                                bitmapWidth = ap.GeoDraw.Geometry.Bounds.Width
                                bitmapHeight = ap.GeoDraw.Geometry.Bounds.Height
                                bitmapPosition = ap.GeoDraw.Geometry.Bounds.TopLeft
                            End If
                        Next
                        dtTemplates.Rows(0).Item("width") = Str(bitmapWidth)
                        dtTemplates.Rows(0).Item("height") = Str(bitmapHeight)
                        dtTemplates.Rows(0).Item("Position") = XamlWriter.Save(bitmapPosition)

                        ' These templates are stored with no distances and exactly one path.
                        dtTemplates.Rows(0).Item("Distances") = ""
                        dtTemplates.Rows(0).Item("NumeroPathGeto") = 1
                        dtTemplates.Rows(0).Item("largeVG") = ele2.ObjTemplate.largeVG
                    Case "Testo"
                        dtTemplates.Columns.Add("PelID")
                        dtTemplates.Columns.Add("width")
                        dtTemplates.Columns.Add("height")
                        dtTemplates.Columns.Add("Position")
                        dtTemplates.Columns.Add("Distances")
                        dtTemplates.Columns.Add("NumeroPathGeto")
                        dtTemplates.Columns.Add("DimensioneFont")
                        dtTemplates.Columns.Add("InitialHeight")
                        dtTemplates.Columns.Add("InitialWidth")
                        dtTemplates.Columns.Add("NomeFont")
                        dtTemplates.Columns.Add("Testo")
                        dtTemplates.Columns.Add("InternalMode")
                        dtTemplates.Columns.Add("FontFamily")

                        dtTemplates.Rows.Add()
                        dtTemplates.Rows(0).Item("PelID") = count
                        dtTemplates.Rows(0).Item("width") = Str(ele2.ObjTemplate.width)
                        dtTemplates.Rows(0).Item("height") = Str(ele2.ObjTemplate.height)
                        dtTemplates.Rows(0).Item("Position") = XamlWriter.Save(ele2.ObjTemplate.Position)

                        ' The CType requires distances to be a List(Of Double). Commas are
                        ' replaced with periods before joining, so under a comma-decimal culture
                        ' the values 2.5 and 10 are stored as "2.5;10".
                        dtTemplates.Rows(0).Item("Distances") = String.Join(";", CType(ele2.ObjTemplate.distances, List(Of Double)).ConvertAll(Of String)(Function(i As Double) i.ToString.Replace(",", ".")).ToArray())
                        dtTemplates.Rows(0).Item("NumeroPathGeto") = ele2.ObjTemplate.pathgeo.count
                        dtTemplates.Rows(0).Item("DimensioneFont") = ele2.ObjTemplate.DimensioneFont
                        dtTemplates.Rows(0).Item("InitialHeight") = Str(ele2.ObjTemplate.InitialHeight)
                        dtTemplates.Rows(0).Item("InitialWidth") = Str(ele2.ObjTemplate.InitialWidth)
                        dtTemplates.Rows(0).Item("NomeFont") = ele2.ObjTemplate.NomeFont
                        dtTemplates.Rows(0).Item("Testo") = ele2.ObjTemplate.Testo
                        dtTemplates.Rows(0).Item("InternalMode") = ele2.ObjTemplate.InternalMode
                        dtTemplates.Rows(0).Item("FontFamily") = ele2.ObjTemplate.FontFamily
                    Case "V000"
                        dtTemplates.Columns.Add("PelID")
                        dtTemplates.Columns.Add("width")
                        dtTemplates.Columns.Add("height")
                        dtTemplates.Columns.Add("Position")
                        dtTemplates.Columns.Add("Distances")
                        dtTemplates.Columns.Add("NumeroPathGeto")
                        dtTemplates.Columns.Add("InitialHeight")
                        dtTemplates.Columns.Add("InitialWidth")
                        dtTemplates.Rows.Add()
                        dtTemplates.Rows(0).Item("PelID") = count
                        dtTemplates.Rows(0).Item("width") = Str(ele2.ObjTemplate.width)
                        dtTemplates.Rows(0).Item("height") = Str(ele2.ObjTemplate.height)
                        dtTemplates.Rows(0).Item("Position") = XamlWriter.Save(ele2.ObjTemplate.Position)

                        dtTemplates.Rows(0).Item("Distances") = String.Join(";", CType(ele2.ObjTemplate.distances, List(Of Double)).ConvertAll(Of String)(Function(i As Double) i.ToString.Replace(",", ".")).ToArray())
                        dtTemplates.Rows(0).Item("NumeroPathGeto") = ele2.ObjTemplate.pathgeo.count
                        dtTemplates.Rows(0).Item("InitialHeight") = Str(ele2.ObjTemplate.InitialHeight)
                        dtTemplates.Rows(0).Item("InitialWidth") = Str(ele2.ObjTemplate.InitialWidth)
                End Select
                ' countapp numbers this element's apertures on the current layer from 0 for table
                ' names, while the Number column stores the same position counted from 1.
                Dim countapp As Integer = 0
                For Each ap As Apertura In ele2.Apertures

                    If ap.Layer = ilayer Then

                        Dim DTApert As New DataTable
                        DTApert.TableName = "Apertura-" & count & "-" & countapp
                        ds.Tables.Add(DTApert)
                        DTApert.Columns.Add("PelID")
                        DTApert.Columns.Add("GeoDraw")
                        DTApert.Columns.Add("GeoDrawVideo")
                        DTApert.Columns.Add("Layer")
                        DTApert.Columns.Add("CutType")
                        DTApert.Columns.Add("UtensileCode")
                        DTApert.Columns.Add("Number")
                        DTApert.Rows.Add()
                        DTApert.Rows(0).Item("PelID") = count
                        DTApert.Rows(0).Item("GeoDraw") = XamlWriter.Save(ap.GeoDraw)
                        DTApert.Rows(0).Item("GeoDrawVideo") = XamlWriter.Save(ap.GeoDrawVideo)
                        DTApert.Rows(0).Item("Layer") = ap.Layer
                        ' The cut type is stored as its integer enum value.
                        DTApert.Rows(0).Item("CutType") = CInt(ap.CutType)
                        DTApert.Rows(0).Item("UtensileCode") = ap.UtensileCode
                        DTApert.Rows(0).Item("Number") = countapp + 1
                        countapp = countapp + 1

                    End If

                Next
                count = count + 1
                found = True
            Next
            ' And binds tighter than Or here. A file is written when at least one element was
            ' saved, or when the project has no elements at all; in that case only layer 1 gets a
            ' file, holding just the header table. A layer with nothing to save produces no file.
            If found Or MyPassP.PassElements.Count = 0 And ilayer = 1 Then
                ds.WriteXml(path)
            End If
        Next
        ' Undoes the per-layer path assignments made inside the loop.
        MyPassP.Path = pathoriginale

    End Sub

    ''' <summary>
    ''' Replaces, inside ListaPassPool, every element whose template code is not in the recognised
    ''' list with one new V000 element per path figure of each of its apertures. For example, an
    ''' element with two apertures of three figures each becomes six elements, each carrying the
    ''' layer, cut type and tool code of its source aperture. Recognised elements keep their place,
    ''' and the new elements are appended at the end.
    ''' </summary>
    Private Sub EsplodiFigurePool()
        Dim pelrem As New List(Of PassElement)
        Dim peladd As New List(Of PassElement)
        ' Removals and additions are collected in pelrem and peladd and applied after the loop,
        ' because changing a List during a For Each over it throws InvalidOperationException.
        For Each pel As PassElement In ListaPassPool
            Select Case pel.TemplateCode
                Case "S001", "S002", "S003", "S004", "S005", "S006", "S007", "S008", _
                 "S009", "S010", "S999", "S998", "Testo", "V000"
                    Continue For
            End Select
            pelrem.Add(pel)
            pel.UpdatePositionAndBounds()
            pel.UpdateTemplateGeometry()
            For Each ap As Apertura In pel.Apertures
                ' Each aperture geometry must be a PathGeometry and every segment a LineSegment;
                ' any other type makes CType throw InvalidCastException.
                Dim pathgeo As PathGeometry = CType(ap.GeoDraw.Geometry, PathGeometry)
                For Each pf As PathFigure In pathgeo.Figures
                    ' Each figure is copied into its own single-figure PathGeometry: start point,
                    ' closed flag, and every segment as a stroked LineSegment ending at the same
                    ' point.
                    Dim npf As New PathGeometry
                    Dim NewPathFigure As New PathFigure
                    NewPathFigure.StartPoint = pf.StartPoint
                    NewPathFigure.IsClosed = pf.IsClosed
                    For i1 As Integer = 0 To pf.Segments.Count - 1
                        NewPathFigure.Segments.Add(New LineSegment(CType(pf.Segments(i1), LineSegment).Point, True))
                    Next
                    npf.Figures.Add(NewPathFigure)
                    Dim nTemp As Object = New V000(New List(Of PathGeometry) From {npf})
                    Dim nLayer As Integer = ap.Layer
                    ' The new element receives one-entry lists for layer, cut type and tool code,
                    ' all taken from the source aperture.
                    Dim layerl2 As New List(Of Short)
                    layerl2.Add(CShort(nLayer))
                    Dim ctl As New List(Of TypeOfCut)
                    Dim ctu As New List(Of String)
                    ctu.Add(ap.UtensileCode)
                    ctl.Add(ap.CutType)
                    Dim NewPassElement As New PassElement(nTemp, layerl2, ctl, ctu)
                    peladd.Add(NewPassElement)
                Next
            Next
        Next
        ' Each marked element is found by reference identity and removed. Exit For leaves the
        ' inner loop at once, so the For Each never continues over the list it has just modified.
        For Each ril As PassElement In pelrem
            For Each plp As PassElement In ListaPassPool
                If CObj(ril) Is plp Then
                    ListaPassPool.Remove(plp)
                    Exit For
                End If
            Next
        Next

        For Each ril As PassElement In peladd
            ListaPassPool.Add(ril)
        Next

    End Sub

    Private Sub cmdWire_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmdWire.Checked
        ' When the wire toggle becomes checked, its image switches to real.ico, loaded through a
        ' relative URI into the immagini folder.
        Dim up1 As New Uri("immagini\real.ico", UriKind.Relative)
        WireImage.Source = New BitmapImage(up1)

    End Sub
End Class
