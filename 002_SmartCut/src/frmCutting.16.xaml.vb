' Imports a cutting job described in an XML dataset, checks it, rescales it to the configured unit
' and rewrites it as a passepartout save file. XMLImport reads the header from row 0 of table 0
' and one cut element from row 0 of each later table. It checks every element before building
' anything, so one bad element aborts the whole import and nothing is written. It then builds a
' PassElement per table and passes the result to Salva. Salva flattens it into header, element,
' template and aperture tables in a single XML file. CheckMatCode supplies the material code,
' falling back to the configured one.
Imports VStudioWDLL
Imports VStudioClass
Imports _0_WPFLibrary
Imports Canv = _0_WPFLibrary.CanvasLib
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Xml
Imports System.IO
Imports SharpVectors
Imports System.Windows.Media.Animation


Partial Public Class frmCutting
    Inherits System.Windows.Window

#Region "Draw"

    ''' <summary>
    ''' Reset to False at the start of each XMLImport and set True only after Salva returns, so a
    ''' validation exit or an exception leaves it False.
    ''' </summary>
    Private UltimoImportOk As Boolean

    ''' <summary>
    ''' The file must carry its own schema, since the same path is read first as a schema and then
    ''' as data; only row 0 of each table is read, so extra rows are ignored.
    ''' </summary>
    Private Sub XMLImport(ByVal FileToLoad As String, ByVal PathToSave As String)
        UltimoImportOk = False
        ResetResume()
        Dim myDataSet As New DataSet
        myDataSet.ReadXmlSchema(FileToLoad)
        myDataSet.ReadXml(FileToLoad)
        Dim ratio As Double
        Dim PasseLoc As VStudioWDLL.Passepartout
        Dim n As Integer
        ' Starts at table 1 because table 0 is the header; with only a header table the loop does
        ' nothing and the job is saved with no elements.
        For n = 1 To myDataSet.Tables.Count - 1
            If Not (VStudioClass.Utility.LayerValido(CInt(myDataSet.Tables(n).Rows(0)("Layer")))) Then
                MsgBox(SharedLingua.MLingua(52, "Layer non valido"))
                Exit Sub
            End If
            If Not (VStudioClass.Utility.LavorazioneValida(CInt(myDataSet.Tables(n).Rows(0)("TypeOfCut")))) Then
                MsgBox(SharedLingua.MLingua(53, "Tipo lavorazione non valido"))
                Exit Sub
            End If
            Dim MyTools As New List(Of VStudioClass.Tools)
            ' The tool list is reloaded from tools.xml on every pass of the loop and is used by
            ' both tool checks below.
            MyTools = VStudioClass.Tools.LoadToolsFromFile(VStudioWDLL.LavorazioneShared.PathSettings & "\settings\tools.xml", False)
            If Not (VStudioClass.Utility.ToolValido(CStr(myDataSet.Tables(n).Rows(0)("ToolCode")), MyTools)) Then
                MsgBox(SharedLingua.MLingua(54, "Untesile non valido"))
                Exit Sub
            End If
            ' Besides each value being valid on its own, the tool code and the cut type must also
            ' fit together.
            If Not (VStudioClass.Utility.ToolELavCongrui(CStr(myDataSet.Tables(n).Rows(0)("ToolCode")), CInt(myDataSet.Tables(n).Rows(0)("TypeOfCut")), MyTools)) Then
                MsgBox(SharedLingua.MLingua(55, "Tool e lavorazione non congrui"))
                Exit Sub
            End If
        Next
        ' The ratio converts from the file's unit to the configured unit. The three blocks are
        ' independent, so a UM matching none leaves it at 1. For example, an INCH file with MM
        ' settings gives 25.4, and a width of 10 becomes 254.
        ratio = 1
        If myDataSet.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("MM") Then
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then ratio = 1
            ' For example, 254 in an MM file becomes 10 in INCH settings.
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then ratio = 1 / 25.4
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then ratio = 1 / 10
        End If
        If myDataSet.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("INCH") Then
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then ratio = 25.4
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then ratio = 1
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then ratio = 2.54
        End If
        If myDataSet.Tables(0).Rows(0)("UM").ToString.ToUpper.Contains("CM") Then
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "MM" Then ratio = 10
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "INCH" Then ratio = 1 / 2.54
            If VStudioWDLL.LavorazioneShared.VSettings.UM.ToUpper = "CM" Then ratio = 1
        End If
        PasseLoc = New VStudioWDLL.Passepartout(0, 0)
        ' Val reads the leading number with a dot as decimal separator whatever the culture, and a
        ' non-numeric value gives 0.
        PasseLoc.Width = Val(myDataSet.Tables(0).Rows(0)("Width")) * ratio
        PasseLoc.Height = Val(myDataSet.Tables(0).Rows(0)("Height")) * ratio
        PasseLoc.isBox = CBool(myDataSet.Tables(0).Rows(0)("IsBox"))
        PasseLoc.Notes = CStr(myDataSet.Tables(0).Rows(0)("Notes"))

        ' Keeps the file's material code only if mats.xml lists it; otherwise the configured
        ' default is used.
        MatCodeVXML = CheckMatCode(CStr(myDataSet.Tables(0).Rows(0)("MaterialCode")))
        CalcolaCanvasSize()
        DoEvents(Me.Dispatcher)
        Dim m As Integer
        For m = 1 To myDataSet.Tables.Count - 1
            Dim geoDrawLocList As New List(Of System.Windows.Media.PathGeometry)
            ' The geometry string is scaled by the same ratio as width and height, so shapes stay
            ' in proportion to the rescaled passepartout.
            geoDrawLocList.Add(_0_WPFLibrary.TrasformGeo.FromStringToGeo(CStr(myDataSet.Tables(m).Rows(0)("Geometry")), ratio))
            Dim GeometryHolderLoc As New V000(geoDrawLocList)
            Dim LayerLoc As Integer = CInt(myDataSet.Tables(m).Rows(0)("Layer"))
            Dim LayerListLoc As New List(Of Short)
            LayerListLoc.Add(LayerLoc)
            Dim TypeOfCutListLoc As New List(Of VStudioClass.EnumClass.TypeOfCut)
            ' The stored integer is converted to the TypeOfCut enumeration when added to the list.
            TypeOfCutListLoc.Add(CInt(myDataSet.Tables(m).Rows(0)("TypeOfCut")))
            Dim ToolListLoc As New List(Of String)
            ToolListLoc.Add(CStr(myDataSet.Tables(m).Rows(0)("ToolCode")))
            Dim cuttingGroupLoc As String = ""
            ' CuttingGroup is optional: a missing column or a DBNull value throws, and the group
            ' stays an empty string.
            Try
                cuttingGroupLoc = CStr((myDataSet.Tables(m).Rows(0)("CuttingGroup")))
            Catch ex As Exception
                'resta empty string
            End Try
            Dim PassElementLoc As New VStudioWDLL.PassElement(GeometryHolderLoc, LayerListLoc, TypeOfCutListLoc, ToolListLoc, False, Nothing)
            Dim cutIndexLoc As Object = myDataSet.Tables(m).Rows(0)("CutIndex")
            ' A DBNull or non-numeric CutIndex becomes 0. A missing column is not covered here,
            ' because reading it throws on the line above.
            If IsNumeric(cutIndexLoc) Then
                PassElementLoc.CutIndex = CInt(cutIndexLoc)
            Else
                PassElementLoc.CutIndex = 0
            End If
            ' A value from the file is used without the unit ratio. If the column is missing or
            ' unreadable, the configured OvalOvercutLenght is passed through Utility.ConvertUM
            ' with "mm".
            Try
                PassElementLoc.OvalOvercut = CDbl(myDataSet.Tables(m).Rows(0)("OvalOvercut"))
            Catch ex As Exception
                'resta default
                PassElementLoc.OvalOvercut = Utility.ConvertUM("mm", VStudioWDLL.LavorazioneShared.VSettings.OvalOvercutLenght)
            End Try

            ' Relies on the PassElement constructor having created at least one aperture; only the
            ' first aperture receives the group.
            PassElementLoc.Apertures(0).CuttingGroup = cuttingGroupLoc
            PasseLoc.PassElements.Add(PassElementLoc)
        Next
        ' Info keeps the source file path, and an empty PathToSave makes Salva write to the
        ' default AppPass.VDS.
        PasseLoc.Info = FileToLoad
        Salva(PasseLoc, PathToSave)
        UltimoImportOk = True

    End Sub

    ''' <summary>
    ''' Writes one header table and, for each element kept, an element table, a template table and
    ''' one table per aperture, all to one XML file.
    ''' </summary>
    Private Sub Salva(ByVal MyPassLoc As VStudioWDLL.Passepartout, ByVal PathToSave As String)
        Dim PathPass As String = LavorazioneShared.PathSettings & "\AppPass.VDS"
        If Not (PathToSave = "") Then
            PathPass = PathToSave
        End If

        Dim DataSet1 As New DataSet
        Dim DataTable1 As New DataTable
        DataTable1.TableName = "Passepartout"
        DataSet1.Tables.Add(DataTable1)
        DataTable1.Columns.Add("width")
        DataTable1.Columns.Add("Height")
        DataTable1.Columns.Add("Notes")
        DataTable1.Columns.Add("Path")
        DataTable1.Columns.Add("UM")
        DataTable1.Columns.Add("IsBox")
        DataTable1.Columns.Add("IsFloat")
        DataTable1.Columns.Add("Floats")
        DataTable1.Columns.Add("FaceDownCut")
        DataTable1.Columns.Add("Info")

        DataTable1.Rows.Add()
        ' Str always uses a dot and puts a leading space before non-negative numbers, so a width
        ' of 10 is stored as " 10". The "height" key matches the "Height" column because column
        ' lookup falls back to a case-insensitive match.
        DataTable1.Rows(0)("width") = Str(MyPassLoc.Width)
        DataTable1.Rows(0)("height") = Str(MyPassLoc.Height)
        DataTable1.Rows(0)("Notes") = MyPassLoc.Notes
        ' The header records the destination path it is being written to.
        DataTable1.Rows(0)("Path") = PathPass
        ' UM is the current setting, because XMLImport has already converted every size to it.
        DataTable1.Rows(0)("UM") = LavorazioneShared.VSettings.UM
        DataTable1.Rows(0)("IsBox") = MyPassLoc.isBox
        DataTable1.Rows(0)("IsFloat") = MyPassLoc.isFloat
        Dim FloatsStr As String = ""
        Dim i As Integer
        ' Each float is followed by '#', so two floats give "a#b#" and an empty list gives an
        ' empty string.
        For i = 0 To MyPassLoc.Floats.Count - 1
            FloatsStr = FloatsStr & MyPassLoc.Floats(i).ToStringFormat & "#"
        Next
        DataTable1.Rows(0)("Floats") = FloatsStr
        DataTable1.Rows(0)("FaceDownCut") = MyPassLoc.FaceDownCut
        DataTable1.Rows(0)("Info") = MyPassLoc.Info

        ' p counts only the elements actually written, so PelID and table numbers stay consecutive
        ' even when elements are skipped.
        Dim p As Integer = 0

        For Each Elemento As VStudioWDLL.PassElement In MyPassLoc.PassElements
            ' Bounds are refreshed first so the size test below uses the element's current bounds.
            Elemento.UpdatePositionAndBounds()
            ' An element is skipped only if its bottom bounds are zero in both width and height;
            ' one non-zero side is enough to keep it.
            If (Elemento.bottomBoundsreal.Width <> 0) Or (Elemento.bottomBoundsreal.Height <> 0) Then
                If Not (Elemento.TemplateCode = "S999") And Not (Elemento.TemplateCode = "S998") Then
                    Dim DataTable2 As New DataTable
                    ' With p = 0 this gives "PassElement-0-", later "Template-0-" and
                    ' "Apertura-0-0", "Apertura-0-1" for its apertures.
                    DataTable2.TableName = "PassElement" & "-" & p & "-"
                    DataSet1.Tables.Add(DataTable2)
                    DataTable2.Columns.Add("PelId")
                    DataTable2.Columns.Add("Name")
                    DataTable2.Columns.Add("OriginalTopSize")
                    DataTable2.Columns.Add("OriginalBottomSize")
                    DataTable2.Columns.Add("OriginalPosition")
                    DataTable2.Columns.Add("TemplateCode")
                    DataTable2.Columns.Add("Position")
                    DataTable2.Columns.Add("Acceleration")
                    DataTable2.Columns.Add("Speed")
                    DataTable2.Columns.Add("LiftBlade")
                    DataTable2.Columns.Add("MyType")
                    DataTable2.Columns.Add("TopBoundsReal")
                    DataTable2.Columns.Add("BottomBoundsReal")
                    DataTable2.Columns.Add("Groups")
                    DataTable2.Columns.Add("VMirrored")
                    DataTable2.Columns.Add("OMirrored")
                    DataTable2.Columns.Add("NumeroAperture")
                    DataTable2.Columns.Add("RotationAngle")
                    DataTable2.Columns.Add("CutIndex")
                    DataTable2.Columns.Add("InfoLabel")
                    DataTable2.Columns.Add("VCutAlignment")
                    DataTable2.Columns.Add("OvalOvercut")

                    DataTable2.Rows.Add()

                    ' Written as "PelID" into the "PelId" column, which works through the
                    ' case-insensitive lookup.
                    DataTable2.Rows(0)("PelID") = p
                    DataTable2.Rows(0)("Name") = Elemento.Name
                    ' XamlWriter.Save stores each WPF object as a XAML string inside the cell.
                    DataTable2.Rows(0)("OriginalTopSize") = System.Windows.Markup.XamlWriter.Save(Elemento.OriginalTopSize)
                    DataTable2.Rows(0)("OriginalBottomSize") = System.Windows.Markup.XamlWriter.Save(Elemento.OriginalBottomSize)
                    DataTable2.Rows(0)("OriginalPosition") = System.Windows.Markup.XamlWriter.Save(Elemento.OriginalPosition)
                    DataTable2.Rows(0)("TemplateCode") = Elemento.TemplateCode
                    DataTable2.Rows(0)("Position") = System.Windows.Markup.XamlWriter.Save(Elemento.Position)
                    DataTable2.Rows(0)("Acceleration") = Elemento.Acceleration
                    DataTable2.Rows(0)("Speed") = Elemento.Speed
                    DataTable2.Rows(0)("LiftBlade") = Elemento.LiftBlade
                    DataTable2.Rows(0)("MyType") = Elemento.MyType
                    DataTable2.Rows(0)("TopBoundsReal") = System.Windows.Markup.XamlWriter.Save(Elemento.TopBoundsreal)
                    DataTable2.Rows(0)("BottomBoundsReal") = System.Windows.Markup.XamlWriter.Save(Elemento.bottomBoundsreal)


                    ' Groups become a semicolon list, for example groups 1 and 3 give "1;3".
                    DataTable2.Rows(0)("Groups") = String.Join(";", Elemento.Groups.ConvertAll(Of String)(Function(grp) grp.ToString()).ToArray)

                    DataTable2.Rows(0)("VMirrored") = Elemento.VMirrored
                    DataTable2.Rows(0)("OMirrored") = Elemento.OMirrored
                    ' This count matches the number of Apertura tables written for this element
                    ' below.
                    DataTable2.Rows(0)("NumeroAperture") = Elemento.Apertures.Count
                    DataTable2.Rows(0)("RotationAngle") = Str(Elemento.RotationAngle)

                    DataTable2.Rows(0)("CutIndex") = Elemento.CutIndex
                    ' InfoLabel is always saved empty.
                    DataTable2.Rows(0)("InfoLabel") = ""
                    DataTable2.Rows(0)("VCutAlignment") = Elemento.VCutAlignment

                    DataTable2.Rows(0)("OvalOvercut") = Elemento.OvalOvercut

                    Dim DataTable3 As New DataTable
                    DataTable3.TableName = "Template" & "-" & p & "-"
                    DataSet1.Tables.Add(DataTable3)

                    ' The template table is filled by CaricaESalva.salvaCase, with the same
                    ' element index p.
                    CaricaESalva.salvaCase(DataTable3, Elemento, p)
                    Dim b As Integer = 0
                    For Each Apertura As VStudioWDLL.Apertura In Elemento.Apertures
                        Dim DataTable1Lavo As New DataTable
                        DataTable1Lavo.TableName = "Apertura" & "-" & p & "-" & b
                        DataSet1.Tables.Add(DataTable1Lavo)
                        DataTable1Lavo.Columns.Add("PelID")
                        DataTable1Lavo.Columns.Add("GeoDraw")
                        DataTable1Lavo.Columns.Add("GeoDrawVideo")
                        DataTable1Lavo.Columns.Add("Layer")
                        DataTable1Lavo.Columns.Add("CutType")
                        DataTable1Lavo.Columns.Add("UtensileCode")
                        DataTable1Lavo.Columns.Add("Number")
                        DataTable1Lavo.Columns.Add("CuttingGroup")

                        DataTable1Lavo.Rows.Add()
                        DataTable1Lavo.Rows(0)("PelID") = p
                        DataTable1Lavo.Rows(0)("GeoDraw") = System.Windows.Markup.XamlWriter.Save(Apertura.GeoDraw)
                        DataTable1Lavo.Rows(0)("GeoDrawVideo") = System.Windows.Markup.XamlWriter.Save(Apertura.GeoDrawVideo)
                        DataTable1Lavo.Rows(0)("Layer") = Apertura.Layer
                        ' The cut type is stored as its integer value.
                        DataTable1Lavo.Rows(0)("CutType") = CInt(Apertura.CutType)
                        DataTable1Lavo.Rows(0)("UtensileCode") = Apertura.UtensileCode
                        DataTable1Lavo.Rows(0)("Number") = Apertura.Number
                        DataTable1Lavo.Rows(0)("CuttingGroup") = Apertura.CuttingGroup

                        b += 1
                    Next
                    p += 1
                End If
            End If
        Next
        ' The whole dataset is written in one call, replacing any existing file at that path.
        DataSet1.WriteXml(PathPass)
    End Sub

    ''' <summary>
    ''' mats.xml is reloaded on every call. The match is an exact, case-sensitive comparison, and an
    ''' empty or non-matching list returns the configured MatCode.
    ''' </summary>
    Private Function CheckMatCode(ByVal MatCode As String) As String
        Dim MyMatsLoc As New List(Of Mat)
        MyMatsLoc = Mat.LoadFromFile(VStudioWDLL.LavorazioneShared.PathSettings & "\settings\mats.xml", False)

        For Each Material In MyMatsLoc
            If Material.MatCode = MatCode Then
                Return MatCode
            End If
        Next

        Return VStudioWDLL.LavorazioneShared.VSettings.MatCode

    End Function
#End Region

End Class
