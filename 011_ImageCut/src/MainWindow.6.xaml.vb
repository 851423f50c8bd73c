' Places a drawing-backed image on the passepartout canvas and saves the whole passepartout to an
' XML file. PosizionaUiEl moves the image and its drawing together, then rebuilds the real-unit
' geometry of the apertures of every pass element the moved drawing contains. Salva turns MyPassP
' into a DataSet and writes it with DataSet.WriteXml. The DataSet holds one header table, then for
' each pass element a "PassElement-n-" table and a "Template-n-" table, plus one "Apertura-n-m"
' table per aperture, all tied together by the element index n.
Imports System.IO
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports VStudioWDLL
Imports System.Data
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports _0_WPFLibrary


Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Treats pos as the element's bottom-left corner: the top edge is placed one on-screen
    ''' bounding height above the converted Y.
    ''' </summary>
    Private Sub PosizionaUiEl(ByRef Uiel As UIElement, ByVal pos As Point)

        Dim mpt As New Point

        Dim spostX, spostY As Double
        Dim ZeroPos As Point
        ' Both casts throw unless Uiel is an Image whose Source is a DrawingImage; ZeroPos is the
        ' drawing's minimum X/Y corner, used as the reference for the move.
        ZeroPos = TrasformGeo.MinXYGroup(CType(CType(Uiel, Image).Source, DrawingImage).Drawing, New Point(100000, 100000), False)
        mpt = ZeroPos

        spostX = FunzioniGrafiche.XVideo(pos.X, Me.CanvasPP, MyPassP.Width)
        spostY = FunzioniGrafiche.YVideo(pos.Y, Me.CanvasPP, MyPassP.Height)

        Dim myG As DrawingGroup = DrGr(Uiel)
        ' The drawing and the canvas position get the same offsets, so they stay aligned; e.g.
        ' spostY 500 and a bound height of 120 put the top at 380.
        FunzioniGrafiche.moveToXYGroup(myG, spostX, spostY - BoundVideo(Uiel).Height, mpt)
        Canvas.SetLeft(Uiel, spostX)
        Canvas.SetTop(Uiel, spostY - BoundVideo(Uiel).Height)

        For Each myel As PassElement In MyPassP.PassElements
            myG = DrGr(Uiel)
            If UiElementContainsPassElement(myel, myG) Then
                For Each ap As Apertura In myel.Apertures
                    ' Only apertures of elements inside the moved drawing are rebuilt, converting
                    ' their screen geometry back to real coordinates after the move.
                    ap.GeoDraw.Geometry = PathGeometryToRealCoord(ap.GeoDrawVideo.Geometry, Me.CanvasPP, MyPassP.Width, MyPassP.Height)
                Next
            End If
            ' Runs for every element, contained or not.
            myel.UpdatePositionAndBounds()
        Next



    End Sub

    Private Sub Salva(ByVal path As String)

        ' Every saved passepartout is flagged as a box, whatever its earlier value.
        MyPassP.isBox = True
        MyPassP.Notes = Me.txtNotes.Text
        ' The model keeps the save path unless the file name ends with apppass.vds (any case), yet
        ' the Path column below always receives the given path.
        If path.ToLower.EndsWith("apppass.vds") = False Then MyPassP.Path = path

        Dim ds As New DataSet
        Dim dt As New DataTable
        dt.TableName = "Passepartout"
        ds.Tables.Add(dt)

        ' Columns added by name alone are String columns, so every value is stored as text.
        dt.Columns.Add("width")
        dt.Columns.Add("Height")
        dt.Columns.Add("Notes")
        dt.Columns.Add("Path")
        dt.Columns.Add("UM")
        dt.Columns.Add("IsBox")
        dt.Columns.Add("IsFloat")
        dt.Columns.Add("Floats")
        dt.Columns.Add("FaceDownCut")
        dt.Columns.Add("Info")


        dt.Rows.Add()
        ' Str always uses a period as the decimal separator and adds a leading space for
        ' non-negative values. Name lookup on DataRow ignores case, so "height" reaches the
        ' "Height" column.
        dt.Rows(0)("width") = Str(MyPassP.Width)
        dt.Rows(0)("height") = Str(MyPassP.Height)
        dt.Rows(0)("Notes") = MyPassP.Notes
        dt.Rows(0)("Path") = path
        dt.Rows(0)("UM") = VSettings.UM
        dt.Rows(0)("IsBox") = MyPassP.isBox
        dt.Rows(0)("IsFloat") = MyPassP.isFloat
        Dim float_string As String = ""
        ' Each float is followed by "#", so two floats give "a#b#" and an empty list gives an
        ' empty string.
        For i As Integer = 0 To MyPassP.Floats.Count - 1
            float_string &= MyPassP.Floats(i).ToStringFormat & "#"
        Next
        dt.Rows(0)("Floats") = float_string

        dt.Rows(0)("FaceDownCut") = MyPassP.FaceDownCut
        dt.Rows(0)("Info") = MyPassP.Info

        ' i2 numbers the elements in save order and appears in every related table name and PelID
        ' column.
        Dim i2 As Integer = 0
        For Each el As PassElement In MyPassP.PassElements
            Dim dt2 As New DataTable
            dt2.TableName = "PassElement-" & i2 & "-"
            ds.Tables.Add(dt2)

            dt2.Columns.Add("PelId")
            dt2.Columns.Add("Name")
            dt2.Columns.Add("OriginalTopSize")
            dt2.Columns.Add("OriginalBottomSize")
            dt2.Columns.Add("OriginalPosition")
            dt2.Columns.Add("TemplateCode")
            dt2.Columns.Add("Position")
            dt2.Columns.Add("Acceleration")
            dt2.Columns.Add("Speed")
            dt2.Columns.Add("LiftBlade")
            dt2.Columns.Add("MyType")
            dt2.Columns.Add("TopBoundsReal")
            dt2.Columns.Add("BottomBoundsReal")
            dt2.Columns.Add("Groups")
            dt2.Columns.Add("VMirrored")
            dt2.Columns.Add("OMirrored")
            dt2.Columns.Add("NumeroAperture")
            dt2.Columns.Add("RotationAngle")
            dt2.Columns.Add("CutIndex")
            dt2.Columns.Add("VCutAlignment")
            dt2.Columns.Add("OvalOvercut")

            dt2.Rows.Add()
            dt2.Rows(0)("PelID") = i2
            dt2.Rows(0)("Name") = el.Name
            dt2.Rows(0)("OriginalTopSize") = XamlWriter.Save(el.OriginalTopSize)
            dt2.Rows(0)("OriginalBottomSize") = XamlWriter.Save(el.OriginalBottomSize)
            dt2.Rows(0)("OriginalPosition") = XamlWriter.Save(el.OriginalPosition)
            dt2.Rows(0)("TemplateCode") = el.TemplateCode
            dt2.Rows(0)("Position") = XamlWriter.Save(el.Position)
            dt2.Rows(0)("Acceleration") = el.Acceleration
            dt2.Rows(0)("Speed") = el.Speed
            dt2.Rows(0)("LiftBlade") = el.LiftBlade
            dt2.Rows(0)("MyType") = el.MyType
            dt2.Rows(0)("TopBoundsReal") = XamlWriter.Save(el.TopBoundsreal)
            dt2.Rows(0)("BottomBoundsReal") = XamlWriter.Save(el.bottomBoundsreal)
            ' Group ids are joined with ";" and no trailing separator, e.g. 1 and 3 become "1;3".
            dt2.Rows(0)("Groups") = String.Join(";", el.Groups.ConvertAll(Function(i) i.ToString).ToArray)
            dt2.Rows(0)("VMirrored") = el.VMirrored
            dt2.Rows(0)("OMirrored") = el.OMirrored
            ' This count equals the number of Apertura tables written for this element below.
            dt2.Rows(0)("NumeroAperture") = el.Apertures.Count
            dt2.Rows(0)("RotationAngle") = Str(el.RotationAngle)
            dt2.Rows(0)("CutIndex") = el.CutIndex
            dt2.Rows(0)("VCutAlignment") = el.VCutAlignment
            dt2.Rows(0)("OvalOvercut") = el.OvalOvercut


            Dim dt3 As New DataTable
            dt3.TableName = "Template-" & i2 & "-"
            ds.Tables.Add(dt3)

            ' CaricaESalva.salvaCase receives the empty Template table, the element and its index,
            ' and fills in the table.
            CaricaESalva.salvaCase(dt3, el, i2)

            Dim i3 As Integer = 0
            For Each ap As Apertura In el.Apertures
                Dim dt4 As New DataTable
                ' The name carries element and aperture index, e.g. "Apertura-2-0" for the first
                ' aperture of the third element.
                dt4.TableName = "Apertura-" & i2 & "-" & i3
                ds.Tables.Add(dt4)
                dt4.Columns.Add("PelID")
                dt4.Columns.Add("GeoDraw")
                dt4.Columns.Add("GeoDrawVideo")
                dt4.Columns.Add("Layer")
                dt4.Columns.Add("CutType")
                dt4.Columns.Add("UtensileCode")
                dt4.Columns.Add("Number")
                dt4.Columns.Add("CuttingGroup")

                dt4.Rows.Add()
                dt4.Rows(0)("PelID") = i2
                dt4.Rows(0)("GeoDraw") = XamlWriter.Save(ap.GeoDraw)
                dt4.Rows(0)("GeoDrawVideo") = XamlWriter.Save(ap.GeoDrawVideo)
                dt4.Rows(0)("Layer") = ap.Layer
                ' The enum is stored as its integer value.
                dt4.Rows(0)("CutType") = CInt(ap.CutType)
                dt4.Rows(0)("UtensileCode") = ap.UtensileCode
                dt4.Rows(0)("Number") = ap.Number
                dt4.Rows(0)("CuttingGroup") = ap.CuttingGroup
                i3 = i3 + 1
            Next

            i2 = i2 + 1
        Next

        ' Writes the tables as XML data without a schema, so column types are not recorded in the
        ' file.
        ds.WriteXml(path)
    End Sub

End Class
