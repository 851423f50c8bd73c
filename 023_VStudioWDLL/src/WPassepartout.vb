Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VStudioClass
Public Class WPassepartout
    Inherits Passepartout
    Implements IDisposable
    Public Property Origin As Point
    Public Property OriginalOrigin As New Point(-1000, -1000)
    Public Property Rotate As Boolean
    Public Property CodNesting As Integer
    Public Property ID As String 'Identificativo passepartout
    Public Property RotationAngle As Double
    Public Property JobPool As String
    Public Property QtaPool As Long
    Public Property DonePool As Long
    Public Property Filled As Boolean

    Public CutOrder As Integer

    Public Sub New(WVal As Double, HVal As Double)
        MyBase.New(WVal, HVal)

    End Sub
    ''' <summary>
    ''' Builds a passepartout from a saved XML file. The schema is read before the data so that
    ''' ReadXml fills typed tables. The file must hold a "Passepartout" table with at least one row.
    ''' The width, Height, Notes, path and UM columns are read outside any Try, so if one is missing
    ''' the constructor throws. The optional columns below fall back to defaults.
    ''' </summary>
    Public Sub New(path As String)
        MyBase.New(0, 0)
        Dim OldSaved As New DataSet
        OldSaved.ReadXmlSchema(path)
        OldSaved.ReadXml(path)
        ' Val reads only a period as the decimal separator and stops at the first character it
        ' cannot parse. Replacing commas lets a value such as "12,5" load as 12.5 instead of 12.
        Width = Val(OldSaved.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", "."))
        Height = Val(OldSaved.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", "."))
        Notes = OldSaved.Tables("Passepartout").Rows(0).Item("Notes")
        Me.Path = OldSaved.Tables("Passepartout").Rows(0).Item("path")
        UM = OldSaved.Tables("Passepartout").Rows(0).Item("UM")
        ' If the isBox column is missing or cannot be converted, the passepartout is treated as
        ' not a box.
        Try
            isBox = OldSaved.Tables("Passepartout").Rows(0).Item("isBox")
        Catch ex As Exception
            isBox = False
        End Try
        ' If CodNesting cannot be read, the property keeps the Integer default of 0 on this new
        ' object.
        Try
            CodNesting = OldSaved.Tables("Passepartout").Rows(0).Item("CodNesting")
        Catch ex As Exception

        End Try
        Try
            FaceDownCut = CBool(OldSaved.Tables("Passepartout").Rows(0).Item("FaceDownCut"))
        Catch ex As Exception
            FaceDownCut = False
        End Try

        ' Info falls back to the file path both when the column is missing and when it holds an
        ' empty string.
        Try
            Info = CStr(OldSaved.Tables("Passepartout").Rows(0).Item("Info"))
            If Info = "" Then Info = path
        Catch ex As Exception
            Info = path
        End Try



        '------------------------Assegno passelements--------------------
        Dim ct As Integer = 0
        ' Each table whose name contains "PassElement" becomes one PassElement. ct is incremented
        ' for every table, including tables that are not elements, so ct always equals the index
        ' of the current table in OldSaved.Tables. The aperture loop relies on this.
        For Each item As DataTable In OldSaved.Tables
            If item.TableName.Contains("PassElement") Then
                Dim PP As New PassElement(Nothing)


                ' Sizes, points and rects are stored as XAML text and turned back into objects by
                ' ParseXaml. The cast fails if the text parses to a different type.
                PP.OriginalTopSize = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("OriginalTopSize"))), System.Windows.Size)

                PP.OriginalBottomSize = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("OriginalBottomSize"))), System.Windows.Size)

                PP.OriginalPosition = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("OriginalPosition"))), Point)

                PP.TemplateCode = CStr(item.Rows(0).Item("TemplateCode"))

                PP.Position = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("Position"))), Point)
                PP.Acceleration = CDbl(item.Rows(0).Item("Acceleration"))
                PP.Speed = CDbl(item.Rows(0).Item("Speed"))
                PP.LiftBlade = CBool(item.Rows(0).Item("LiftBlade"))
                PP.MyType = CStr(item.Rows(0).Item("MyType"))
                PP.TopBoundsreal = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("TopBoundsReal"))), Rect)

                PP.bottomBoundsreal = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("BottomBoundsReal"))), Rect)
                PP.RotationAngle = Val(item.Rows(0).Item("RotationAngle").ToString.Replace(",", "."))
                ' If CutIndex is missing or not numeric, it becomes 0.
                Try
                    PP.CutIndex = CInt(item.Rows(0).Item("CutIndex"))
                Catch ex As Exception
                    PP.CutIndex = 0
                End Try


                Try
                    ' Groups is stored as integers separated by ";". For example, "1;4;7" gives
                    ' [1, 4, 7]. A missing column, an empty string (Split yields one "" entry and
                    ' CInt("") throws) or any non-integer item leaves the list empty.
                    PP.Groups = Split(item.Rows(0).Item("Groups"), ";").ToList().ConvertAll(Of Integer)(Function(ByVal i As String) CInt(i))
                Catch ex As Exception
                    PP.Groups = New Generic.List(Of Integer)
                End Try
                Try
                    ' If OvalOvercut is not stored, it falls back to the shared OvalOvercutLenght
                    ' setting passed through ConvertUM with "mm".
                    PP.OvalOvercut = CDbl(item.Rows(0).Item("OvalOvercut"))
                Catch ex As Exception
                    PP.OvalOvercut = _0_WPFLibrary.Varie.ConvertUM("mm", LavorazioneShared.VSettings.OvalOvercutLenght)
                End Try
                PP.VMirrored = CBool(item.Rows(0).Item("VMirrored"))
                PP.OMirrored = CBool(item.Rows(0).Item("OMirrored"))
                Dim NumeroAperture As Integer = CInt(item.Rows(0).Item("NumeroAperture"))
                Dim lstgeo As New Generic.List(Of PathGeometry)
                ' Aperture tables are found by position, not by name: they start two tables after
                ' the element's own table. For example, an element table at index 3 with
                ' NumeroAperture = 2 reads tables 5 and 6. If the file's table order differs, the
                ' wrong tables are read.
                For i = ct + 2 To ct + 2 + NumeroAperture - 1
                    Dim Ape As New Apertura(Nothing)
                    Dim myapertra As DataTable = OldSaved.Tables(i)
                    Ape.GeoDraw = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CType(myapertra.Rows(0).Item("GeoDraw"), String)), System.Windows.Media.GeometryDrawing)
                    Ape.GeoDrawVideo = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CType(myapertra.Rows(0).Item("GeoDrawVideo"), String)), System.Windows.Media.GeometryDrawing)
                    ' Both geometries are converted with ToLineSegment before use. lstgeo collects
                    ' the GeoDraw versions, so CaricaCase receives the converted geometry.
                    Ape.GeoDraw.Geometry = _0_WPFLibrary.TrasformGeo.ToLineSegment(Ape.GeoDraw.Geometry)
                    Ape.GeoDrawVideo.Geometry = _0_WPFLibrary.TrasformGeo.ToLineSegment(Ape.GeoDrawVideo.Geometry)
                    Ape.Layer = CInt(myapertra.Rows(0).Item("Layer"))
                    Ape.CutType = CInt(myapertra.Rows(0).Item("CutType"))
                    Ape.UtensileCode = (myapertra.Rows(0).Item("UtensileCode"))
                    Ape.Number = CInt(myapertra.Rows(0).Item("Number"))
                    PP.Apertures.Add(Ape)
                    lstgeo.Add(Ape.GeoDraw.Geometry)
                Next

                ' CaricaCase fills PP.ObjTemplate from the dataset, the element table and the
                ' collected geometries. ObjTemplate is used immediately below, so this call must
                ' come first.
                _0_WPFLibrary.CaricaESalva.CaricaCase(PP, OldSaved, lstgeo, item)
                ' A distances list holding exactly one 0 is emptied. A list such as [0, 5] is left
                ' unchanged.
                If PP.ObjTemplate.distances.count = 1 AndAlso PP.ObjTemplate.distances(0) = 0 Then
                    PP.ObjTemplate.distances.clear()
                End If
                PassElements.Add(PP)
                Dim lstpn As New List(Of Short)
                Dim Lsttyp As New List(Of EnumClass.TypeOfCut)
                Dim lstuten As New List(Of String)

                ' The three lists were just created, so these Clear calls have no effect.
                lstpn.Clear()
                Lsttyp.Clear()
                lstuten.Clear()
                ' This loop builds the per-path layer, cut type and tool lists, in template path
                ' order, by indexing Apertures with the same j. There must be at least as many
                ' apertures as template path geometries, or Apertures(j) throws.
                For j As Integer = 0 To PP.ObjTemplate.pathgeo.count - 1
                    lstpn.Add(PP.Apertures(j).Layer)
                    Lsttyp.Add(PP.Apertures(j).CutType)
                    lstuten.Add(PP.Apertures(j).UtensileCode)
                Next
                ' ReBuildForCut receives ObjTemplate.clone rather than ObjTemplate itself,
                ' together with the three lists built above.
                PP.ReBuildForCut(PP.ObjTemplate.clone, lstpn, Lsttyp, lstuten)


            End If
            ct = ct + 1

        Next

    End Sub
    ''' <summary>
    ''' LoadFromFile performs the same parsing as the path constructor, but builds the result
    ''' through the width/height constructor and stores it in MyPassP. Unlike the constructor, it
    ''' also copies CutIndex, OvalOvercut and CuttingGroup onto each aperture.
    ''' </summary>
    Public Shared Function LoadFromFile(path As String) As WPassepartout
        Dim OldSaved As New DataSet
        OldSaved.ReadXmlSchema(path)
        OldSaved.ReadXml(path)
        ' The dimensions are parsed for the constructor and then assigned again on the next two
        ' lines, using the same comma-to-period conversion.
        MyPassP = New WPassepartout(Val(OldSaved.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", ".")), Val(OldSaved.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", ".")))
        MyPassP.Width = Val(OldSaved.Tables("Passepartout").Rows(0).Item("width").ToString.Replace(",", "."))
        MyPassP.Height = Val(OldSaved.Tables("Passepartout").Rows(0).Item("Height").ToString.Replace(",", "."))
        MyPassP.Notes = OldSaved.Tables("Passepartout").Rows(0).Item("Notes")
        MyPassP.Path = OldSaved.Tables("Passepartout").Rows(0).Item("path")
        MyPassP.UM = OldSaved.Tables("Passepartout").Rows(0).Item("UM")
        Try
            MyPassP.isBox = OldSaved.Tables("Passepartout").Rows(0).Item("isBox")
        Catch ex As Exception
            MyPassP.isBox = False
        End Try
        ' If CodNesting is missing, it stays at 0 on the newly created object.
        Try
            MyPassP.CodNesting = OldSaved.Tables("Passepartout").Rows(0).Item("CodNesting")
        Catch ex As Exception

        End Try

        Try
            MyPassP.FaceDownCut = CBool(OldSaved.Tables("Passepartout").Rows(0).Item("FaceDownCut"))
        Catch ex As Exception
            MyPassP.FaceDownCut = False
        End Try

        ' As in the constructor, an empty or unreadable Info becomes the file path.
        Try
            MyPassP.Info = CStr(OldSaved.Tables("Passepartout").Rows(0).Item("Info"))
            If MyPassP.Info = "" Then MyPassP.Info = path
        Catch ex As Exception
            MyPassP.Info = path
        End Try
        '------------------------Assegno passelements--------------------
        Dim ct As Integer = 0
        ' ct tracks the position of every table so that aperture tables can be located at ct + 2
        ' onward.
        For Each item As DataTable In OldSaved.Tables
            If item.TableName.Contains("PassElement") Then
                Dim PP As New PassElement(Nothing)


                PP.OriginalTopSize = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("OriginalTopSize"))), System.Windows.Size)

                PP.OriginalBottomSize = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("OriginalBottomSize"))), System.Windows.Size)

                PP.OriginalPosition = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("OriginalPosition"))), Point)

                PP.TemplateCode = CStr(item.Rows(0).Item("TemplateCode"))

                PP.Position = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("Position"))), Point)
                PP.Acceleration = CDbl(item.Rows(0).Item("Acceleration"))
                PP.Speed = CDbl(item.Rows(0).Item("Speed"))
                PP.LiftBlade = CBool(item.Rows(0).Item("LiftBlade"))
                PP.MyType = CStr(item.Rows(0).Item("MyType"))
                PP.TopBoundsreal = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("TopBoundsReal"))), Rect)

                PP.bottomBoundsreal = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CStr(item.Rows(0).Item("BottomBoundsReal"))), Rect)
                PP.RotationAngle = Val(item.Rows(0).Item("RotationAngle").ToString.Replace(",", "."))
                Try
                    PP.CutIndex = CInt(item.Rows(0).Item("CutIndex"))
                Catch ex As Exception
                    PP.CutIndex = 0
                End Try


                ' "2;3" gives [2, 3]. Any unparsable entry or a missing column gives an empty
                ' list.
                Try
                    PP.Groups = Split(item.Rows(0).Item("Groups"), ";").ToList().ConvertAll(Of Integer)(Function(ByVal i As String) CInt(i))
                Catch ex As Exception
                    PP.Groups = New Generic.List(Of Integer)
                End Try
                Try
                    PP.OvalOvercut = CDbl(item.Rows(0).Item("OvalOvercut"))
                Catch ex As Exception
                    PP.OvalOvercut = _0_WPFLibrary.Varie.ConvertUM("mm", LavorazioneShared.VSettings.OvalOvercutLenght)
                End Try
                PP.VMirrored = CBool(item.Rows(0).Item("VMirrored"))
                PP.OMirrored = CBool(item.Rows(0).Item("OMirrored"))
                Dim NumeroAperture As Integer = CInt(item.Rows(0).Item("NumeroAperture"))
                Dim lstgeo As New Generic.List(Of PathGeometry)
                ' Same positional layout as the constructor: NumeroAperture consecutive tables
                ' starting at index ct + 2.
                For i = ct + 2 To ct + 2 + NumeroAperture - 1
                    Dim Ape As New Apertura(Nothing)
                    Dim myapertra As DataTable = OldSaved.Tables(i)
                    Ape.GeoDraw = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CType(myapertra.Rows(0).Item("GeoDraw"), String)), System.Windows.Media.GeometryDrawing)
                    Ape.GeoDrawVideo = CType(_0_WPFLibrary.CaricaESalva.ParseXaml(CType(myapertra.Rows(0).Item("GeoDrawVideo"), String)), System.Windows.Media.GeometryDrawing)
                    Ape.GeoDraw.Geometry = _0_WPFLibrary.TrasformGeo.ToLineSegment(Ape.GeoDraw.Geometry)
                    Ape.GeoDrawVideo.Geometry = _0_WPFLibrary.TrasformGeo.ToLineSegment(Ape.GeoDrawVideo.Geometry)
                    Ape.Layer = CInt(myapertra.Rows(0).Item("Layer"))
                    Ape.CutType = CInt(myapertra.Rows(0).Item("CutType"))
                    Ape.UtensileCode = (myapertra.Rows(0).Item("UtensileCode"))
                    Ape.Number = CInt(myapertra.Rows(0).Item("Number"))
                    ' Each aperture inherits the element's CutIndex and OvalOvercut. These were
                    ' resolved above, including their fallbacks, so those Try blocks must run
                    ' before this loop.
                    Ape.CutIndex = PP.CutIndex
                    Ape.OvalOvercut = PP.OvalOvercut
                    Try
                        ' If CuttingGroup is missing, the aperture gets an empty string.
                        Ape.CuttingGroup = CStr(myapertra.Rows(0).Item("CuttingGroup"))
                    Catch ex As Exception
                        Ape.CuttingGroup = ""
                    End Try

                    PP.Apertures.Add(Ape)
                    lstgeo.Add(Ape.GeoDraw.Geometry)
                Next

                ' CaricaCase builds ObjTemplate from the geometries collected in the loop above.
                ' The distances check and the rebuild that follow depend on it.
                _0_WPFLibrary.CaricaESalva.CaricaCase(PP, OldSaved, lstgeo, item)
                If PP.ObjTemplate.distances.count = 1 AndAlso PP.ObjTemplate.distances(0) = 0 Then
                    PP.ObjTemplate.distances.clear()
                End If
                MyPassP.PassElements.Add(PP)
                Dim lstpn As New List(Of Short)
                Dim Lsttyp As New List(Of EnumClass.TypeOfCut)
                Dim lstuten As New List(Of String)

                lstpn.Clear()
                Lsttyp.Clear()
                lstuten.Clear()
                ' Layer, cut type and tool code are taken from Apertures(j) for each template
                ' path, so the aperture count must not be smaller than the path count.
                For j As Integer = 0 To PP.ObjTemplate.pathgeo.count - 1
                    lstpn.Add(PP.Apertures(j).Layer)
                    Lsttyp.Add(PP.Apertures(j).CutType)
                    lstuten.Add(PP.Apertures(j).UtensileCode)
                Next
                PP.ReBuildForCut(PP.ObjTemplate.clone, lstpn, Lsttyp, lstuten)

            End If
            ct = ct + 1

        Next

        ' The object returned is the one held in MyPassP, which this method assigned.
        Return MyPassP
    End Function
    ''' <summary>
    ''' Ruota rotates every PassElement by Angolo, passing this passepartout to each element, with
    ''' -90 as the default. Width and height are swapped only for exactly 90 or -90. For example, a
    ''' 500 x 700 sheet turned by -90 becomes 700 x 500, while a turn of 180 keeps 500 x 700.
    ''' </summary>
    Public Sub Ruota(Optional Angolo As Double = -90)
        For Each Pass As PassElement In PassElements
            Pass.RotatePassepartout(Angolo, Me)
        Next
        If Angolo = 90 Or Angolo = -90 Then
            Dim wapp As Double = Me.Width
            Me.Width = Me.Height
            Me.Height = wapp
        End If


    End Sub
    ''' <summary>
    ''' clone builds a new passepartout with the same width and height, adds each element's own
    ''' Clone, and then assigns every property and field listed below, including CutOrder.
    ''' </summary>
    Public Function clone() As WPassepartout
        Dim itmNew As New WPassepartout(Me.Width, Me.Height)
        For j = 0 To Me.PassElements.Count - 1
            itmNew.PassElements.Add(Me.PassElements(j).Clone)
        Next
        ' MyCanvas and Floats are assigned as they are, not cloned here.
        itmNew.MyCanvas = MyCanvas
        itmNew.Notes = Notes
        itmNew.Path = Path
        itmNew.UM = UM
        itmNew.isBox = isBox
        itmNew.Floats = Floats
        itmNew.isFloat = isFloat
        itmNew.FaceDownCut = FaceDownCut
        itmNew.Info = Info
        itmNew.Origin = Origin
        itmNew.OriginalOrigin = OriginalOrigin
        itmNew.Rotate = Rotate
        itmNew.CodNesting = CodNesting
        itmNew.ID = ID
        itmNew.RotationAngle = RotationAngle
        itmNew.JobPool = JobPool
        itmNew.QtaPool = QtaPool
        itmNew.DonePool = DonePool
        itmNew.Filled = Filled
        itmNew.CutOrder = CutOrder
        Return itmNew
    End Function
    ''' <summary>
    ''' clonepart is the same as clone, except that the elements come from lstpel instead of
    ''' PassElements. Each one is cloned, while width, height and all other settings come from this
    ''' instance. The list does not have to come from this passepartout.
    ''' </summary>
    Public Function clonepart(lstpel As List(Of PassElement)) As WPassepartout
        Dim itmNew As New WPassepartout(Me.Width, Me.Height)
        For j = 0 To lstpel.Count - 1
            itmNew.PassElements.Add(lstpel(j).Clone)
        Next
        itmNew.MyCanvas = MyCanvas
        itmNew.Notes = Notes
        itmNew.Path = Path
        itmNew.UM = UM
        itmNew.isBox = isBox
        itmNew.Floats = Floats
        itmNew.isFloat = isFloat
        itmNew.FaceDownCut = FaceDownCut
        itmNew.Info = Info
        itmNew.Origin = Origin
        itmNew.OriginalOrigin = OriginalOrigin
        itmNew.Rotate = Rotate
        itmNew.CodNesting = CodNesting
        itmNew.ID = ID
        itmNew.RotationAngle = RotationAngle
        itmNew.JobPool = JobPool
        itmNew.QtaPool = QtaPool
        itmNew.DonePool = DonePool
        itmNew.Filled = Filled
        itmNew.CutOrder = CutOrder
        Return itmNew
    End Function
#Region "IDisposable Support"
    ''' <summary>
    ''' disposedValue records that Dispose(disposing) has run.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The If block is empty, so Dispose(disposing) only sets disposedValue, and repeated calls
        ' just set it again.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' SuppressFinalize keeps the garbage collector from running a finalizer for this object
        ' after an explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
