' Loads a saved passepartout design into MyPassP and draws it on CanvasPP, either from a DataSet
' XML file (carica) or from a line-based FU2 text file (LeggiFU2). carica takes the sheet from the
' first row of the Passepartout table, then builds a PassElement from each PassElement table plus
' the aperture tables that follow it. Stored XAML strings become geometry, points and rectangles
' through ParseXamlValue, which admits only primitives, strings, null markup and types from the
' assemblies defining Rect and Geometry. After drawing, carica merges the canvas images of
' elements that share a group number. LeggiFU2 reads numbers phase by phase and turns each phase
' into a one-path PassElement. Both set the sheet size and call CalcolaCanvasSize before any
' element is drawn.
Imports System.IO

Imports System.Windows.Markup

Imports System.Windows
Imports System.Windows.Media
Imports _0_WPFLibrary
Imports System.Xml.Serialization
Imports System.Data.SqlClient
 

Imports System.Windows.Controls
Imports System.Windows.Threading

Imports VStudioClass
Imports VStudioClass.FunzioniGeneriche
Imports VStudioClass.EnumClass
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Drawing

Imports MyTextBox
Imports System.IO.File
Imports System.Printing

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Reads the XAML into an in-memory node list, checking the type of every object node on the
    ''' way. Only when the whole string passes is the node list handed to XamlReader.Load, so no
    ''' object is built from a string that contains a rejected type.
    ''' </summary>
    Private Shared Function ParseXamlValue(ByVal xaml As String) As Object
        Dim context As System.Xaml.XamlSchemaContext = XamlReader.GetWpfSchemaContext()
        Dim nodes As New System.Xaml.XamlNodeList(context)
        Using sr As New StringReader(xaml)
            Using xml As System.Xml.XmlReader = System.Xml.XmlReader.Create(sr)
                Using xr As New System.Xaml.XamlXmlReader(xml, context)
                    While xr.Read()
                        ' Each StartObject node is checked as it is read, so a nested object of a
                        ' disallowed type rejects the whole value even when the outer type is
                        ' allowed.
                        If xr.NodeType = System.Xaml.XamlNodeType.StartObject AndAlso Not IsXamlValueType(xr.Type) Then
                            Throw New XamlParseException("Unexpected type in stored geometry data.")
                        End If
                        nodes.Writer.WriteNode(xr)
                    End While
                End Using
            End Using
        End Using
        ' Closing the writer completes the node list; GetReader is only used after that.
        nodes.Writer.Close()
        Return XamlReader.Load(nodes.GetReader())
    End Function

    ''' <summary>
    ''' Accepts a XAML type only if it maps to a real CLR type that is primitive, String,
    ''' NullExtension, or defined in the same assembly as Rect or Geometry. Unknown types with no
    ''' underlying CLR type are rejected.
    ''' </summary>
    Private Shared Function IsXamlValueType(ByVal xt As System.Xaml.XamlType) As Boolean
        If xt Is Nothing OrElse xt.UnderlyingType Is Nothing Then Return False
        Dim t As Type = xt.UnderlyingType
        If t.IsPrimitive OrElse t Is GetType(String) OrElse t Is GetType(NullExtension) Then Return True
        Return t.Assembly Is GetType(System.Windows.Rect).Assembly OrElse t.Assembly Is GetType(System.Windows.Media.Geometry).Assembly
    End Function

    ''' <summary>
    ''' Rebuilds MyPassP from a DataSet file whose schema and data are both in path. The
    ''' Passepartout table supplies sheet fields, each table named with PassElement becomes one
    ''' element, and the tables right after it hold that element's apertures. Ends by regrouping
    ''' drawn elements and deleting the autosave file.
    ''' </summary>
    Private Sub carica(ByVal path As String)

        RegistraLastLoaded(path)
        'Inizializziamo il percorso il PAssePartout Che stiamo modificando

        MyPassP.Floats.Clear()

        Dim ds As New DataSet()

        ' ReadXlmSchema prima....
        ds.ReadXmlSchema(path)
        ' The schema is read first so the tables and columns exist before the data rows are
        ' loaded.
        ds.ReadXml(path)
        ' Val only understands a dot as decimal separator, so commas are swapped first: "12,5"
        ' becomes "12.5" and gives 12.5 instead of 12.
        MyPassP.Width = Val(ds.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", "."))
        MyPassP.Height = Val(ds.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", "."))
        MyPassP.Notes = ds.Tables("Passepartout").Rows(0).Item("Notes")
        MyPassP.Path = path


        MyPassP.UM = ds.Tables("Passepartout").Rows(0).Item("UM")
        ' These fields may be absent from older files; reading a missing column or converting a
        ' bad value throws, and the catch falls back to a default.
        Try
            MyPassP.isBox = ds.Tables("Passepartout").Rows(0).Item("IsBox")
        Catch ex As Exception
            MyPassP.isBox = False
        End Try

        Try
            MyPassP.isFloat = ds.Tables("Passepartout").Rows(0).Item("IsFloat")
        Catch ex As Exception
            MyPassP.isFloat = False
        End Try

        Try
            ' Each float is stored followed by "#", so the last split piece is empty and skipped:
            ' "a#b#" gives "a", "b", "" and the loop takes indexes 0 and 1 only.
            Dim floatstr() As String = ds.Tables("Passepartout").Rows(0).Item("Floats").ToString.Split("#")
            For mx As Integer = 0 To floatstr.Count - 2
                Dim flo As New FloatMat(floatstr(mx))
                MyPassP.Floats.Add(flo)
            Next

        Catch ex As Exception
            ' If any single float fails to parse, none are kept.
            MyPassP.Floats.Clear()
        End Try


        Try
            MyPassP.FaceDownCut = ds.Tables("Passepartout").Rows(0).Item("FaceDownCut")
        Catch ex As Exception
            MyPassP.FaceDownCut = False
        End Try

        MyPassP.Info = path
        updMatH.Text = MyPassP.Height
        updMatW.Text = MyPassP.Width
        txtNotes.Text = MyPassP.Notes
        ' The canvas is sized from the new width and height before any element is drawn on it.
        CalcolaCanvasSize()
        ' Counts every table, not just PassElement ones, so it always equals the index of dt in
        ' ds.Tables.
        Dim tableIndex As Integer = 0
        For Each dt As DataTable In ds.Tables
            If dt.TableName.Contains("PassElement") Then

                Dim pe As New PassElement

                'Carichiamo l'elemento
                pe.OriginalTopSize = ParseXamlValue(dt.Rows(0).Item("OriginalTopSize"))
                pe.OriginalBottomSize = ParseXamlValue(dt.Rows(0).Item("OriginalBottomSize"))
                pe.OriginalPosition = ParseXamlValue(dt.Rows(0).Item("OriginalPosition"))
                pe.TemplateCode = dt.Rows(0).Item("TemplateCode")
                pe.Position = ParseXamlValue(dt.Rows(0).Item("Position"))
                pe.Acceleration = dt.Rows(0).Item("Acceleration")
                pe.Speed = dt.Rows(0).Item("Speed")
                pe.LiftBlade = dt.Rows(0).Item("LiftBlade")
                pe.MyType = dt.Rows(0).Item("MyType")
                pe.TopBoundsreal = ParseXamlValue(dt.Rows(0).Item("TopBoundsReal"))
                pe.bottomBoundsreal = ParseXamlValue(dt.Rows(0).Item("BottomBoundsReal"))
                ' Same comma-to-dot conversion as the sheet size, done twice; "45,5" ends as 45.5.
                pe.RotationAngle = Val(Val(dt.Rows(0).Item("RotationAngle").ToString.Replace(",", ".")).ToString.Replace(",", "."))


                Try
                    pe.CutIndex = dt.Rows(0).Item("CutIndex")
                Catch ex As Exception
                    pe.CutIndex = 0
                End Try

                Try
                    pe.VCutAlignment = dt.Rows(0).Item("VCutAlignment")
                Catch ex As Exception
                    pe.VCutAlignment = False
                End Try

                Try
                    ' "1;3" gives the list 1, 3. An empty or non-numeric piece makes CInt throw,
                    ' and the element then gets no groups.
                    pe.Groups = Split(dt.Rows(0).Item("Groups"), ";").ToList.ConvertAll(Function(i)
                                                                                             Return CInt(i)
                                                                                         End Function)
                Catch ex As Exception
                    pe.Groups = New List(Of Integer)
                End Try


                Try
                    pe.InfoLabel = dt.Rows(0).Item("InfoLabel")
                Catch ex As Exception
                    pe.InfoLabel = ""
                End Try

                Try
                    pe.OvalOvercut = dt.Rows(0).Item("OvalOvercut")
                Catch ex As Exception
                    ' When the file has no value, the overcut comes from the settings length
                    ' converted from millimetres.
                    pe.OvalOvercut = ConvertUM("mm", VSettings.OvalOvercutLenght)
                End Try

                Try
                    pe.Name = dt.Rows(0).Item("Name")
                Catch ex As Exception
                    pe.Name = ""
                End Try

                pe.VMirrored = dt.Rows(0).Item("VMirrored")
                pe.OMirrored = dt.Rows(0).Item("OMirrored")

                Dim NumeroAperture As Integer = dt.Rows(0).Item("NumeroAperture")

                'Carichiamo le geometrie salvate 
                Dim pgis As New List(Of PathGeometry)
                ' Aperture tables are taken by position, starting two tables after the element's
                ' own: with dt at index 1 and NumeroAperture 3, tables 3, 4 and 5 are read. Wrong
                ' table order in the file therefore attaches the wrong data.
                For n As Integer = tableIndex + 2 To tableIndex + 2 + NumeroAperture - 1
                    Dim ape As New Apertura

                    Dim ds2 As DataTable = ds.Tables.Item(n)
                    ape.GeoDraw = ParseXamlValue(ds2.Rows(0).Item("GeoDraw"))
                    ape.GeoDrawVideo = ParseXamlValue(ds2.Rows(0).Item("GeoDrawVideo"))


                    ' Both the cutting and the display geometry are passed through
                    ' TrasformGeo.ToLineSegment before being stored and collected.
                    ape.GeoDraw.Geometry = TrasformGeo.ToLineSegment(ape.GeoDraw.Geometry)
                    ape.GeoDrawVideo.Geometry = TrasformGeo.ToLineSegment(ape.GeoDrawVideo.Geometry)

                    ape.Layer = ds2.Rows(0).Item("Layer")
                    ape.CutType = ds2.Rows(0).Item("CutType")
                    ape.UtensileCode = Utility.ConvertiToolCode(ds2.Rows(0).Item("UtensileCode"))
                    ape.Number = ds2.Rows(0).Item("Number")

                    pe.Apertures.Add(ape)

                    pgis.Add(ape.GeoDraw.Geometry)

                Next

                ' CaricaCase receives the element, the whole DataSet, the collected cutting
                ' geometries and the element's table, so it runs only after all apertures are
                ' filled.
                CaricaCase(pe, ds, pgis, dt)

                ' A template whose only distance is 0 is treated as having no distances.
                If pe.ObjTemplate.distances.count = 1 AndAlso pe.ObjTemplate.distances(0) = 0 Then

                    pe.ObjTemplate.distances.clear()

                End If

                ' Redrawn with the sheet size before being added to the design.
                pe.Redraw(CanvasPP, MyPassP.Width, MyPassP.Height)
                MyPassP.PassElements.Add(pe)

                Dim layers As New List(Of Short)
                Dim cuttypes As New List(Of VStudioClass.EnumClass.TypeOfCut)
                Dim utensilecodes As New List(Of String)
                layers.Clear()

                cuttypes.Clear()
                utensilecodes.Clear()

                For n As Integer = 0 To pe.ObjTemplate.pathgeo.count - 1
                    layers.Add(pe.Apertures(n).Layer)
                    cuttypes.Add(pe.Apertures(n).CutType)
                    utensilecodes.Add(pe.Apertures(n).UtensileCode)
                Next

                pe.Draw(CanvasPP, MyPassP.Width, MyPassP.Height, VariabiliGlobali.VSettings.ShowPelLabel, False)
                ' Lets the dispatcher process pending work so each element appears as it is
                ' loaded.
                DoEvents(Me.Dispatcher)
                ' The active corner shown is 1 when the first corner box is visible, otherwise 4.
                If txtC1.Visibility = Windows.Visibility.Visible Then
                    UpdActiveCorner.Text = 1
                Else

                    UpdActiveCorner.Text = 4

                End If

            End If

            tableIndex += 1

        Next
        ' Collects the group numbers used by the loaded elements; the loop below walks from the
        ' smallest to the largest of them.
        FillGroupsToPaste(MyPassP.PassElements)


        'Disattiviamo tutti gli elementi polizzati all'interno di un gruppo
        Dim removables As New List(Of Controls.Image)


        ' Any exception during regrouping ends this pass silently, leaving the remaining images as
        ' they are.
        Try
            ' For each group number, gathers the drawing of every canvas image that contains an
            ' element of that group, merges them with CreateGroup, then removes those separate
            ' images from the canvas.
            For n As Integer = GroupsToPaste.Min To GroupsToPaste.Max
                Dim testdrawginggroup As New List(Of DrawingGroup)
                For Each pelement In MyPassP.PassElements

                    If pelement.Groups.Contains(n) Then

                        For Each el As UIElement In CanvasPP.Children

                            If TypeOf el Is Controls.Image Then
                                Dim uiGroup As DrawingGroup = CType(CType(CType(el, Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup)

                                If UiElementContainsPassElement(pelement, uiGroup) Then
                                    ' An image holding several elements of the same group is
                                    ' collected only once.
                                    If removables.Contains(el) Then
                                        Continue For
                                    Else
                                        testdrawginggroup.Add(CType(CType(CType(el, Windows.Controls.Image).Source, DrawingImage).Drawing, DrawingGroup))
                                        removables.Add(el)

                                    End If

                                End If

                            End If
                        Next

                    End If

                Next
                ' The removals happen after CreateGroup, so the merge reads drawings that are
                ' still on the canvas.
                CreateGroup(testdrawginggroup)
                testdrawginggroup.Clear()

                For Each item In removables
                    If CanvasPP.Children.Contains(item) Then
                        CanvasPP.Children.Remove(item)
                    End If
                Next

                removables.Clear()

            Next
        Catch ex As Exception

        End Try

        ' A successful load discards the autosave kept in the application folder; File.Delete does
        ' nothing when that file is missing.
        Delete(My.Application.Info.DirectoryPath & "\AutoSaved.vds")

    End Sub


    ''' <summary>
    ''' Imports an FU2 text file into MyPassP. An optional ";" notes line, an optional "*" line and
    ''' an optional RIGHE_INDICI line come first, then a unit line, width, height, a phase count,
    ''' and for each phase a block of header numbers followed by eight numbers per aperture. Any
    ''' error closes the file and is shown in a message box.
    ''' </summary>
    Private Sub LeggiFU2(ByVal Nomefile As String)

        Dim FileNum As Integer
        Dim RigaLetta As String
        'Apriamo il file
        Dim PiecesNumber As Integer = 26
        Dim notes As String = ""
        Dim tipoUtensile As Integer
        Dim NumeroAperture As Integer

        Try

            ' A free file number is taken so FileOpen, Input and LineInput all address this file.
            FileNum = FreeFile()
            FileOpen(FileNum, Nomefile, OpenMode.Input)
            'Leggiamo i dati 
            'La prima riga sono del tipo ";  "
            RigaLetta = LineInput(FileNum).Replace("""", "")
            ' A line starting with ";" holds the notes; the ";" is dropped and the next line is
            ' read.
            If RigaLetta.StartsWith(";") Then
                notes = Right(RigaLetta, Len(RigaLetta) - 1)
                RigaLetta = LineInput(FileNum).Replace("""", "")
            End If

            If RigaLetta.StartsWith("*") Then RigaLetta = LineInput(FileNum).Replace("""", "")

            If RigaLetta.StartsWith("RIGHE_INDICI=") Then
                ' The last two characters give the highest header field index: "RIGHE_INDICI=30"
                ' makes each phase header read fields 0 to 30.
                PiecesNumber = Right(RigaLetta, 2)
                RigaLetta = LineInput(FileNum).Replace("""", "")
            End If

            'Leggiamo la dimensione e trasformiamo in um corretta 
            Dim Width As Double
            Dim Height As Double


            ' RigaLetta now holds the unit line; "MILLIMETRI" means values are in millimetres,
            ' anything else means inches, and every size is converted with ConvertUM.
            FileSystem.Input(FileNum, Width)
            Width = ConvertUM(IIf(RigaLetta = "MILLIMETRI", "mm", "inch"), Width)

            FileSystem.Input(FileNum, Height)
            Height = ConvertUM(IIf(RigaLetta = "MILLIMETRI", "mm", "inch"), Height)

            MyPassP.Width = Width
            MyPassP.Height = Height
            MyPassP.Notes = notes
            MyPassP.UM = VariabiliGlobali.VSettings.UM
            updMatH.Text = MyPassP.Height
            updMatW.Text = MyPassP.Width
            txtNotes.Text = MyPassP.Notes

            CalcolaCanvasSize()
            'Da qui in poi assembliamo il passepartout
            For phase As Integer = 1 To LineInput(FileNum)

                'Legge Fase 
                Dim xDisp As Double
                Dim yDisp As Double
                Dim TempLayerC1 As Integer
                Dim JierNumber As Integer
                Dim JeorNumber As Integer

                Dim tmp As Double

                ' Reads PiecesNumber + 1 header values. With the default 26, fields 0 to 26 are
                ' read, so field 29 is never reached and tipoUtensile stays 0, which picks the
                ' default tool below.
                For tmp2 As Integer = 0 To PiecesNumber Step 1
                    FileSystem.Input(FileNum, tmp)

                    Select Case tmp2

                        Case 2
                            xDisp = ConvertUM(IIf(RigaLetta = "MILLIMETRI", "mm", "inch"), tmp)
                        Case 6
                            yDisp = ConvertUM(IIf(RigaLetta = "MILLIMETRI", "mm", "inch"), tmp)
                        Case 8
                            TempLayerC1 = tmp
                        Case 10
                            NumeroAperture = tmp
                        Case 17
                            JierNumber = tmp
                        Case 18
                            JeorNumber = tmp
                        Case 29
                            tipoUtensile = tmp
                    End Select

                Next
                Dim pp As New PathGeometry
                Dim pf As New PathFigure

                Dim x As Double
                Dim y As Double
                Dim xpos As Double
                Dim ypos As Double

                ' Each aperture record has eight numbers, of which only the start point (0, 1) and
                ' end point (5, 6) are used.
                For nApe As Integer = 1 To NumeroAperture
                    Dim kk As Double
                    For n As Integer = 0 To 7

                        FileSystem.Input(FileNum, kk)


                        Select Case n
                            Case 0
                                x = ConvertUM(IIf(RigaLetta = "MILLIMETRI", "mm", "inch"), kk)
                            Case 1
                                y = ConvertUM(IIf(RigaLetta = "MILLIMETRI", "mm", "inch"), kk)
                            Case 5

                                xpos = ConvertUM(IIf(RigaLetta = "MILLIMETRI", "mm", "inch"), kk)
                            Case 6
                                ypos = ConvertUM(IIf(RigaLetta = "MILLIMETRI", "mm", "inch"), kk)
                        End Select
                    Next


                    ' Only the first record sets the start point; every record adds a line to its
                    ' end point, so three records give a start point plus three connected lines.
                    If nApe = 1 Then pf.StartPoint = New Windows.Point(x, y)
                    Dim ps As New LineSegment(New Windows.Point(xpos, ypos), True)
                    pf.Segments.Add(ps)

                Next
                pp.Figures.Add(pf)

                'Creiamo il primo path 

                Dim pgis As New List(Of PathGeometry)


                pgis.Add(pp)

                ' The phase's single path goes into a V000 placed at the header offsets.
                Dim L1 As New V000(pgis)

                L1.Position = New Windows.Point(xDisp, yDisp)
                Dim la As New List(Of Short)
                ' The file's layer number is zero based; one is added.
                la.Add(JierNumber + 1)

                Dim cuts As New List(Of VStudioClass.EnumClass.TypeOfCut)
                ' Layer code 0 means a line cut and 2 a tangential blade; any other code means no
                ' cut. A second None entry is always appended.
                If TempLayerC1 = 0 Then
                    cuts.Add(VStudioClass.EnumClass.TypeOfCut.Line)


                ElseIf TempLayerC1 = 2 Then
                    cuts.Add(VStudioClass.EnumClass.TypeOfCut.TangentialBlade)
                Else
                    cuts.Add(VStudioClass.EnumClass.TypeOfCut.None)
                End If

                cuts.Add(VStudioClass.EnumClass.TypeOfCut.None)
                Dim utensile As String

                ' File tool numbers 1 to 9 map to fixed tool codes; any other number uses the
                ' default tool code.
                Select Case tipoUtensile
                    Case 1
                        utensile = "T90WHITE"
                    Case 2
                        utensile = "T40GREEN"
                    Case 3
                        utensile = "T45RED"
                    Case 4
                        utensile = "T45BLUE"
                    Case 5
                        utensile = "TEMBVIOLET"
                    Case 6
                        utensile = "T90YELLOW"
                    Case 7
                        utensile = "TPENGOLD"
                    Case 8
                        utensile = "T90GREY"
                    Case 9

                        utensile = "TFOLDBROWN"
                    Case Else

                        utensile = FunzioniGeneriche.GetDefautlToolCode
                End Select

                Dim utensili As New List(Of String)
                utensili.Add(utensile)
                Dim pe As New PassElement(L1, la, cuts, utensili)
                pe.CutIndex = JeorNumber
                pe.OvalOvercut = ConvertUM("mm", VariabiliGlobali.VSettings.OvalOvercutLenght)
                ' The element is drawn with the sheet size from the text boxes, which were just
                ' filled from MyPassP.
                pe.Draw(CanvasPP, updMatW.Text, updMatH.Text, VariabiliGlobali.VSettings.ShowPelLabel, True)

                MyPassP.PassElements.Add(pe)

            Next

            FileClose(FileNum)

            ' After import all elements are selected, then the interface, canvas size and drawing
            ' order are refreshed.
            DeselectAll()
            selectAll()

            AggiornaInterfaccia()
            AutoSize(False)
            SetZindex()
        Catch ex As Exception

            ' The file is closed here too, so a failed import does not leave the file number open.
            FileClose(FileNum)
            MsgBox("FU2 import:" & ex.Message)

        End Try


    End Sub

End Class
