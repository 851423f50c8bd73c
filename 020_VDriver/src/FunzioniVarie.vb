' Converts a semicolon-separated HPGL command stream into a WPassepartout, prepares and launches a
' cut job, writes a pass to DataSet XML, and provides license, CNC-emergency and logging helpers.
' During import, SummaHPGLImport builds the figure in progress in MyPathFigures and Segments. Each
' time a path closes, it hands that figure to HPGLImportTerminateShape, which stamps the current
' cutting attributes on it and appends it. Each collected figure then becomes one PassElement.
' StartCut works on module-wide state (MyPassP, frmI.Lav, WorkingConfigurations, LastHeadsConfig)
' and must run NewLavorazioneClass, LayerSettingsToList and ResetResume before preanalysis and
' Cut. The MaterialThickness set by the importer is what NewLavorazioneClass later copies into the
' job.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports VStudioWDLL
Imports VStudioWDLL.LavorazioneShared
Imports _0_WPFLibrary

Module FunzioniVarie


    ''' <summary>
    ''' Walks the commands in order, keeping a current point (X1, Y1) and a set of pending cutting
    ''' attributes held as raw strings. PU, ZP, several LW subcommands and any unrecognised command
    ''' close the open path. PD extends the open path. Attributes are converted only when a figure
    ''' closes, so each figure takes the values in force at its end, not at its start.
    ''' </summary>
    Public Function SummaHPGLImport(ByVal HpglContent As String) As WPassepartout
        ' True once at least one PD segment has been added to the figure in progress; only then is
        ' there something to close.
        Dim OpenPath As Boolean
        Dim iX, iY As Double
        Dim X1, Y1 As Double
        Dim tmpSpeed As String = ""
        Dim tmpRotationSpeed As String = ""
        Dim tmpBreakthroughSpeed As String = ""
        Dim tmpBottomOffset As String = ""
        Dim tmpBladeUpAngle As String = ""
        Dim tmpOvercut As String = ""
        Dim tmpOffsetQuotaAria As String = ""
        Dim tmpToolCode As String = ""
        Dim tmpBitcode As String = ""
        ' The figure in progress; its Segments are filled through the separate Segments collection
        ' and attached only in HPGLImportTerminateShape.
        Dim MyPathFigures As ExtendedPathFigure
        Dim Segments As PathSegmentCollection = New PathSegmentCollection
        Dim MyPathFigureCollection As New List(Of ExtendedPathFigure)
        Dim MyWPass As New WPassepartout(Machine.Dimensione.Width, Machine.Dimensione.Height)
        MyPathFigures = New ExtendedPathFigure()
        ' A trailing ";" produces a final empty entry, which is handled below as "emptyrow".
        Dim MyF As String() = HpglContent.Split(";")
        Dim ListaF As List(Of String) = New List(Of String)
        ListaF = MyF.ToList
        Dim comando As String
        Dim params As List(Of String)
        params = New List(Of String)
        ' Overwrites HPGL.TXT in the application folder on every call, with each command on its
        ' own line.
        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath + "\HPGL.TXT", HpglContent.Replace(";", ";" + vbCrLf))
        For index As Integer = 0 To ListaF.Count - 1
            ' An empty entry gets a name that matches no Case, so it reaches Case Else and closes
            ' any open path; params keeps its previous content but is not read there.
            If ListaF(index) = "" Then
                comando = "emptyrow"
            Else
                ' The first two characters are the mnemonic and the rest is a comma-separated
                ' argument list, e.g. "PD1000,2000" gives "PD" and {"1000","2000"}.
                comando = ListaF(index).Substring(0, 2)
                params = ListaF(index).Substring(2).Split(",").ToList
            End If
            Select Case comando
                ' IN, SP, ZT, PB and LW 102 with subcommand 1 or 2 are accepted and ignored, so
                ' unlike unknown commands they do not close an open path.
                Case "IN"
                Case "PU"            'pen up salta le info salva ogni informazione pertinente e genera il oggetto shape
                    If OpenPath Then
                        HPGLImportTerminateShape(MyPathFigures, Segments, tmpSpeed, tmpRotationSpeed, tmpBreakthroughSpeed, tmpBottomOffset, tmpBladeUpAngle, tmpOvercut, tmpOffsetQuotaAria, tmpToolCode, tmpBitcode, MyPathFigureCollection)
                        OpenPath = False
                    End If
                    ' A bare PU only lifts; the current point moves only when coordinates follow.
                    If params.Count > 1 Then
                        ' Raw plotter units are scaled by 0.0001 before the unit conversion, e.g.
                        ' 1000 becomes 0.1 passed to ConvertUM.
                        iX = ConvertUM("mm", Val(params(0)) * (0.0001))
                        iY = ConvertUM("mm", Val(params(1)) * (0.0001))
                        X1 = iX
                        Y1 = iY
                    End If
                    ' A fresh figure always starts at the current point, whether or not the PU
                    ' carried coordinates.
                    MyPathFigures = New ExtendedPathFigure
                    MyPathFigures.Pf.IsClosed = False
                    Segments = New PathSegmentCollection
                    Segments.Clear()
                    'The beginning of the figure is tha actual point in user coordinate
                    MyPathFigures.Pf.StartPoint = New Point(X1, Y1)
                Case "PD"            'pen down  è l'inizio di un tracciato e disegna tutti i movimenti ancora non specificati
                    ' Only the first coordinate pair of a PD is used; each PD adds a single line
                    ' segment.
                    iX = ConvertUM("mm", Val(params(0)) * (0.0001))
                    iY = ConvertUM("mm", Val(params(1)) * (0.0001))
                    If iX = X1 And iY = Y1 Then
                        'AGGIUNTO PER EVITARE LINEE CHE COMINCINO E FINISCANO NELLO STESSO PUNTO
                        Continue For
                    End If
                    ' Set only after the zero-length check, so a PD to the current point neither
                    ' opens a path nor adds a segment.
                    OpenPath = True
                    Dim tmpLine As LineSegment = New LineSegment
                    tmpLine.Point = New Point(iX, iY)
                    Segments.Add(tmpLine)
                    ' The end of this segment becomes the start of the next PD segment.
                    X1 = iX
                    Y1 = iY
                Case "SP"   ' Select Pen serve a salvare colore e profondità
                Case "LW"   ' serve a recuperare informazioni versione del plotter o impostare il foolproof
                    Select Case params(0)
                        Case "101"
                            Select Case params(1)
                                Case "1"
                                    ' Tool code comes from the third argument and the bit code
                                    ' from the optional fourth; a missing fourth argument throws
                                    ' and is caught, leaving the bit code empty.
                                    tmpToolCode = params(2)
                                    If tmpToolCode = "TDUMMY" Then
                                        tmpBitcode = "DUMMY"
                                        ' Continue For only skips the rest of this command; the
                                        ' bit code stays "DUMMY" until the next tool selection.
                                        Continue For
                                    Else
                                        Try
                                            tmpBitcode = params(3)
                                        Catch ex As Exception
                                            tmpBitcode = ""
                                        End Try
                                    End If
                                Case "2"
                                    ' Thickness is given in thousandths, e.g. "3000" becomes 3. It
                                    ' is written to the module-wide MaterialThickness that
                                    ' NewLavorazioneClass reads.
                                    MaterialThickness = CType(params(2), Double) / 1000
                                Case "4"
                                    If OpenPath Then
                                        HPGLImportTerminateShape(MyPathFigures, Segments, tmpSpeed, tmpRotationSpeed, tmpBreakthroughSpeed, tmpBottomOffset, tmpBladeUpAngle, tmpOvercut, tmpOffsetQuotaAria, tmpToolCode, tmpBitcode, MyPathFigureCollection)
                                        OpenPath = False
                                    End If
                                Case "5"    ' lift pen quando ritorna il numero 1 e lower pen quando ritorna 0
                                    If OpenPath Then
                                        HPGLImportTerminateShape(MyPathFigures, Segments, tmpSpeed, tmpRotationSpeed, tmpBreakthroughSpeed, tmpBottomOffset, tmpBladeUpAngle, tmpOvercut, tmpOffsetQuotaAria, tmpToolCode, tmpBitcode, MyPathFigureCollection)
                                        OpenPath = False
                                    End If
                                Case "6"    ' non mi pare venga mai utilizzata
                                    If OpenPath Then
                                        HPGLImportTerminateShape(MyPathFigures, Segments, tmpSpeed, tmpRotationSpeed, tmpBreakthroughSpeed, tmpBottomOffset, tmpBladeUpAngle, tmpOvercut, tmpOffsetQuotaAria, tmpToolCode, tmpBitcode, MyPathFigureCollection)
                                        OpenPath = False
                                    End If
                                Case "7"    ' setta la protezione tessuto, prevede tolleranza, tessuto  e distanza
                                    ' The third argument is divided by 100, e.g. "150" becomes
                                    ' 1.5.
                                    VSettings.ProtectionThickness = CType(params(2), Double) / 100
                            End Select
                        Case "102"
                            Select Case params(1)
                                Case "1", "2"
                                Case "3"
                                    ' Stored raw; HPGLImportTerminateShape scales it by 0.1.
                                    tmpOvercut = params(2)
                                Case "10"
                                    If OpenPath Then
                                        HPGLImportTerminateShape(MyPathFigures, Segments, tmpSpeed, tmpRotationSpeed, tmpBreakthroughSpeed, tmpBottomOffset, tmpBladeUpAngle, tmpOvercut, tmpOffsetQuotaAria, tmpToolCode, tmpBitcode, MyPathFigureCollection)
                                        OpenPath = False
                                    End If
                                    ' Hole centre: arguments are scaled by 0.01 before conversion,
                                    ' a different factor from the 0.0001 used for PU and PD.
                                    Dim CentroX As Single = CSng(ConvertUM("mm", Val(params(2)) * 0.01))
                                    Dim CentroY As Single = CSng(ConvertUM("mm", Val(params(3)) * 0.01))
                                    ' Builds a 36-point polygon with both radii set to the
                                    ' converted 0.4, then offsets every point by the centre.
                                    Dim PuntiCerchio As List(Of Point) = FunzioniESub.EllipsPoint(ConvertUM("mm", 0.4), ConvertUM("mm", 0.4), 36)
                                    MyPathFigures = New ExtendedPathFigure
                                    MyPathFigures.Pf.IsClosed = False
                                    Segments = New PathSegmentCollection
                                    Segments.Clear()
                                    MyPathFigures.Pf.StartPoint = New Point(PuntiCerchio(0).X + CentroX, PuntiCerchio(0).Y + CentroY)
                                    For k As Integer = 1 To PuntiCerchio.Count - 1
                                        Segments.Add(New LineSegment(New Point(PuntiCerchio(k).X + CentroX, PuntiCerchio(k).Y + CentroY), True))
                                    Next
                                    ' Repeating the first point closes the polygon, because the
                                    ' figure itself is left with IsClosed = False.
                                    Segments.Add(New LineSegment(New Point(PuntiCerchio(0).X + CentroX, PuntiCerchio(0).Y + CentroY), True))
                                    ' The hole is emitted at once as a separate figure. OpenPath
                                    ' stays False, and MyPathFigures still refers to this figure
                                    ' until the next PU or ZP replaces it.
                                    HPGLImportTerminateShape(MyPathFigures, Segments, tmpSpeed, tmpRotationSpeed, tmpBreakthroughSpeed, tmpBottomOffset, tmpBladeUpAngle, tmpOvercut, tmpOffsetQuotaAria, tmpToolCode, tmpBitcode, MyPathFigureCollection)
                                Case "15"
                                    ' Stored raw; converted with the same ×600 factor as the
                                    ' cutting speed when the figure closes.
                                    tmpBreakthroughSpeed = params(2)
                            End Select
                        Case Else

                    End Select

                Case "VS"   ' Velocità in cm/sec selezionata da 1 a 72
                    ' Halves the value before storing it as text, e.g. "VS20" stores Str(10) = "
                    ' 10". Val ignores the leading space when the figure closes.
                    tmpSpeed = Str(Val(params(0)) / 2)
                Case "RP"
                    tmpRotationSpeed = params(0)
                Case "AU"
                    tmpBladeUpAngle = params(0)
                Case "ZP"   'inizio order

                    ' ZP closes any open path and starts a new figure at the current point without
                    ' moving it.
                    If OpenPath Then
                        HPGLImportTerminateShape(MyPathFigures, Segments, tmpSpeed, tmpRotationSpeed, tmpBreakthroughSpeed, tmpBottomOffset, tmpBladeUpAngle, tmpOvercut, tmpOffsetQuotaAria, tmpToolCode, tmpBitcode, MyPathFigureCollection)
                        OpenPath = False
                    End If
                    'Begin new Figure
                    MyPathFigures = New ExtendedPathFigure
                    MyPathFigures.Pf.IsClosed = False
                    Segments = New PathSegmentCollection
                    Segments.Clear()
                    'The beginning of the figure is tha actual point in user coordinate
                    MyPathFigures.Pf.StartPoint = New Point(X1, Y1)
                    ' First argument is the air-height offset and second is the bottom offset,
                    ' both scaled by 0.01 later.
                    tmpOffsetQuotaAria = params(0)
                    tmpBottomOffset = params(1)
                Case "ZT"   'chiusura order
                Case "PB"   'bladerndwn

                Case Else
                    If OpenPath Then
                        HPGLImportTerminateShape(MyPathFigures, Segments, tmpSpeed, tmpRotationSpeed, tmpBreakthroughSpeed, tmpBottomOffset, tmpBladeUpAngle, tmpOvercut, tmpOffsetQuotaAria, tmpToolCode, tmpBitcode, MyPathFigureCollection)
                        OpenPath = False
                    End If
            End Select
        Next
        ' Flushes a path that is still open when the stream ends without a closing command.
        If OpenPath Then
            HPGLImportTerminateShape(MyPathFigures, Segments, tmpSpeed, tmpRotationSpeed, tmpBreakthroughSpeed, tmpBottomOffset, tmpBladeUpAngle, tmpOvercut, tmpOffsetQuotaAria, tmpToolCode, tmpBitcode, MyPathFigureCollection)
            OpenPath = False
        End If

        ' Every imported element goes on layer 1 with cut type TagliaNotTemplated.
        Dim L As New List(Of Short)
        L.Add(1)
        Dim N As New List(Of TypeOfCut)
        N.Add(TypeOfCut.TagliaNotTemplated)
        Dim toolcodes As List(Of String) = New List(Of String)
        ' Each figure gets its own PathGeometry and PassElement, so figures are never merged. The
        ' attributes stamped on the figure are copied onto the element's first aperture.
        For i As Integer = 0 To MyPathFigureCollection.Count - 1
            Dim pgg As PathGeometry = New PathGeometry
            pgg.Figures.Add(MyPathFigureCollection(i).Pf)
            Dim pgs As List(Of PathGeometry) = New List(Of PathGeometry)
            pgs.Add(pgg)
            Dim V As New V000(pgs)
            ' The list is cleared and refilled for every element, so each PassElement is built
            ' with exactly one tool code: its own figure's.
            toolcodes.Clear()
            toolcodes.Add(MyPathFigureCollection(i).Toolcode)
            Dim MyPassElement As PassElement = New PassElement(V, L, N, toolcodes, False, VSettings)
            MyPassElement.Apertures(0).Velocità = MyPathFigureCollection(i).Speed
            MyPassElement.Apertures(0).VelocitàSfondamento = MyPathFigureCollection(i).BreakthroughSpeed
            MyPassElement.Apertures(0).VelocitàRotazione = MyPathFigureCollection(i).RotationSpeed
            MyPassElement.Apertures(0).Overcut = MyPathFigureCollection(i).Overcut
            MyPassElement.Apertures(0).BladeUpAngle = MyPathFigureCollection(i).BladeUpAngle
            MyPassElement.Apertures(0).BottomOffset = MyPathFigureCollection(i).BottomOffset
            MyPassElement.Apertures(0).OffsetQuotaAria = MyPathFigureCollection(i).OffsetQuotaAria
            MyWPass.PassElements.Add(MyPassElement)
        Next
        ' A copy of the imported pass is written through Salva only when the flag file exists
        ' beside the application.
        If System.IO.File.Exists(My.Application.Info.DirectoryPath + "\VDSaveVDS.FLG") Then
            Salva("c:\selnovel\vstudio\passepartout\Summa.vds", MyWPass)
        End If
        Return MyWPass
    End Function
    ''' <summary>
    ''' Finalises one figure: attaches the segments, simplifies the figure, drops a single
    ''' zero-length line, converts the string attributes and appends the figure to the collection.
    ''' The figure is added by reference, so the caller must create a new ExtendedPathFigure before
    ''' collecting more segments into a figure it keeps.
    ''' </summary>
    Private Sub HPGLImportTerminateShape(ByRef myPathFigure As ExtendedPathFigure, ByRef myPathSegmentCollection As PathSegmentCollection, ByVal Speed As String, ByVal RotationSpeed As String, ByVal BreakthroughSpeed As String, ByVal BottomOffset As String, ByVal BladeUpAngle As String, ByVal Overcut As String, ByVal OffsetQuotaAria As String, ByVal ToolCode As String, ByVal BitCode As String, ByRef myPathFigureCollection As List(Of ExtendedPathFigure))
        'if the PathFigure contains no line skip the creation of the pass element
        'inserting the corrected segment collection in to figure
        myPathFigure.Pf.Segments = myPathSegmentCollection
        'FIX SHAPES CONTAINING LINES NOT PARALLEL TO CUT DIRECTION of the MACHINE
        myPathFigure.Pf = FunzioniESub.EliminaPuntiIntermediLineeOrtogonali(myPathFigure.Pf)
        'PASSELEMENT CANNOT CONTAIN SHAPE ONE LINE WOTH LENGHT = 0
        If myPathFigure.Pf.Segments.Count = 1 Then
            ' Compares start and end rounded to three decimals, so a line shorter than about
            ' 0.0005 per axis counts as zero length and the figure is discarded without being
            ' added.
            If Format(myPathFigure.Pf.StartPoint.X, "0.000") = Format(CType(myPathFigure.Pf.Segments(0), LineSegment).Point.X, "0.000") Then
                If Format(myPathFigure.Pf.StartPoint.Y, "0.000") = Format(CType(myPathFigure.Pf.Segments(0), LineSegment).Point.Y, "0.000") Then
                    Exit Sub
                End If
            End If
        End If
        ' Multiplies by 600, e.g. " 10" from VS20 gives 6000; the breakthrough speed uses the same
        ' factor.
        myPathFigure.Speed = Val(Speed) * 60000 / 100
        myPathFigure.BreakthroughSpeed = Val(BreakthroughSpeed) * 60000 / 100
        myPathFigure.RotationSpeed = Val(RotationSpeed)
        myPathFigure.BladeUpAngle = Val(BladeUpAngle)
        ' Bottom and air offsets are scaled by 0.01 and overcut by 0.1, e.g. "150" gives 1.5 and
        ' an overcut of "5" gives 0.5.
        myPathFigure.BottomOffset = Val(BottomOffset) * 0.01
        myPathFigure.OffsetQuotaAria = Val(OffsetQuotaAria) * 0.01
        myPathFigure.Overcut = Val(Overcut) * 0.1
        myPathFigure.Toolcode = ToolCode
        ' A non-empty bit code is appended, e.g. tool "T1" with bit "B2" becomes "T1-B2".
        If BitCode <> "" Then
            myPathFigure.Toolcode &= "-" & BitCode
        End If
        myPathFigureCollection.Add(myPathFigure)
    End Sub

    ''' <summary>
    ''' Serialises the pass as a DataSet written to XML. It has one "Passepartout" table, and for
    ''' each element n a "PassElement-n-" table and a "Template-n-" table filled by
    ''' CaricaESalva.salvaCase. For each aperture j of element n there is an "Apertura-n-j" table.
    ''' Each table has a single row.
    ''' </summary>
    Public Sub Salva(ByVal path As String, ByVal Pass As WPassepartout)
        Dim k As Integer
        ' Clears the caller's Notes before saving, so the pass object itself is changed.
        Pass.Notes = ""
        'trasformo il pass in dataset e lo salvo come XML
        Dim PassDs As New DataSet
        Dim PassDt As New DataTable
        PassDt.TableName = "Passepartout"
        PassDs.Tables.Add(PassDt)
        ' Columns are added without a type, so they hold strings and booleans and numbers are
        ' stored as text.
        PassDt.Columns.Add("width")
        PassDt.Columns.Add("Height")
        PassDt.Columns.Add("Notes")
        PassDt.Columns.Add("Path")
        PassDt.Columns.Add("UM")
        PassDt.Columns.Add("IsBox")
        PassDt.Columns.Add("CodNesting")
        PassDt.Columns.Add("IsFloat")
        PassDt.Columns.Add("Floats")
        PassDt.Columns.Add("FaceDownCut")
        PassDt.Columns.Add("Info")
        PassDt.Rows.Add()
        ' Str always writes a dot decimal separator and a leading space for non-negative values;
        ' the lowercase "height" still reaches the "Height" column because DataTable name lookup
        ' falls back to a case-insensitive match.
        PassDt.Rows(0)("width") = Str(Pass.Width)
        PassDt.Rows(0)("height") = Str(Pass.Height)

        PassDt.Rows(0)("Notes") = Pass.Notes
        ' When the target path contains ACTUALWPASS in any letter case, the pass keeps its own
        ' Path; otherwise the file being written is recorded as the path.
        If path.ToUpper.Contains("ACTUALWPASS") Then
            PassDt.Rows(0)("Path") = Pass.Path
        Else
            PassDt.Rows(0)("Path") = path
        End If
        PassDt.Rows(0)("UM") = "mm"
        PassDt.Rows(0)("IsBox") = Pass.isBox
        PassDt.Rows(0)("CodNesting") = Pass.CodNesting
        PassDt.Rows(0)("IsFloat") = Pass.isFloat
        Dim FloatsString As String = ""
        ' Each float is followed by "#", so two floats give "a#b#" with a trailing separator, and
        ' no floats give an empty string.
        For k = 0 To Pass.Floats.Count - 1
            FloatsString &= Pass.Floats(k).ToStringFormat & "#"
        Next
        PassDt.Rows(0)("Floats") = FloatsString
        PassDt.Rows(0)("FaceDownCut") = Pass.FaceDownCut
        PassDt.Rows(0)("Info") = Pass.Info
        Dim count As Integer = 0
        For Each Pel As PassElement In Pass.PassElements
            'Qui Crea il dataset di tipo PassElement
            Dim Peldt As New DataTable
            ' The running count ties together the PassElement, Template and Apertura tables of the
            ' same element, and also fills PelID.
            Peldt.TableName = "PassElement-" & count & "-"
            PassDs.Tables.Add(Peldt)
            Peldt.Columns.Add("PelId")
            Peldt.Columns.Add("OriginalTopSize")
            Peldt.Columns.Add("OriginalBottomSize")
            Peldt.Columns.Add("OriginalPosition")
            Peldt.Columns.Add("TemplateCode")
            Peldt.Columns.Add("Position")
            Peldt.Columns.Add("Acceleration")
            Peldt.Columns.Add("Speed")
            Peldt.Columns.Add("LiftBlade")
            Peldt.Columns.Add("MyType")
            Peldt.Columns.Add("TopBoundsReal")
            Peldt.Columns.Add("BottomBoundsReal")
            Peldt.Columns.Add("Groups")
            Peldt.Columns.Add("VMirrored")
            Peldt.Columns.Add("OMirrored")
            Peldt.Columns.Add("NumeroAperture")
            Peldt.Columns.Add("RotationAngle")
            Peldt.Columns.Add("CutIndex")
            Peldt.Columns.Add("VCutAlignment")
            Peldt.Columns.Add("OvalOvercut")
            Peldt.Rows.Add()
            Peldt.Rows(0)("PelID") = count
            ' Geometry and size values are stored as XAML text produced by XamlWriter.Save.
            Peldt.Rows(0)("OriginalTopSize") = System.Windows.Markup.XamlWriter.Save(Pel.OriginalTopSize)
            Peldt.Rows(0)("OriginalBottomSize") = System.Windows.Markup.XamlWriter.Save(Pel.OriginalBottomSize)
            Peldt.Rows(0)("OriginalPosition") = System.Windows.Markup.XamlWriter.Save(Pel.OriginalPosition)
            Peldt.Rows(0)("TemplateCode") = Pel.TemplateCode
            Peldt.Rows(0)("Position") = System.Windows.Markup.XamlWriter.Save(Pel.Position)
            Peldt.Rows(0)("Acceleration") = Pel.Acceleration
            Peldt.Rows(0)("Speed") = Pel.Speed
            Peldt.Rows(0)("LiftBlade") = Pel.LiftBlade
            Peldt.Rows(0)("MyType") = Pel.MyType
            Peldt.Rows(0)("TopBoundsReal") = System.Windows.Markup.XamlWriter.Save(Pel.TopBoundsreal)
            Peldt.Rows(0)("BottomBoundsReal") = System.Windows.Markup.XamlWriter.Save(Pel.bottomBoundsreal)
            ' Groups are joined with ";", e.g. {1, 3} becomes "1;3".
            Peldt.Rows(0)("Groups") = String.Join(";", Pel.Groups.ConvertAll(Of String)(Function(i) i.ToString()).ToArray())
            Peldt.Rows(0)("VMirrored") = Pel.VMirrored
            Peldt.Rows(0)("OMirrored") = Pel.OMirrored
            Peldt.Rows(0)("NumeroAperture") = Pel.Apertures.Count
            Peldt.Rows(0)("RotationAngle") = Str(Pel.RotationAngle)
            Peldt.Rows(0)("CutIndex") = Pel.CutIndex
            Peldt.Rows(0)("VCutAlignment") = Pel.VCutAlignment
            Peldt.Rows(0)("OvalOvercut") = Pel.OvalOvercut
            Dim NewDt As New DataTable 'New Template
            NewDt.TableName = "Template-" & count & "-"
            PassDs.Tables.Add(NewDt)
            CaricaESalva.salvaCase(NewDt, Pel, count)
            Dim j As Integer = 0
            For Each Ap As Apertura In Pel.Apertures
                'Crea il dataset di tipo Apertura
                Dim ApDt As New DataTable
                ApDt.TableName = "Apertura-" & count & "-" & j
                PassDs.Tables.Add(ApDt)
                ApDt.Columns.Add("PelID")
                ApDt.Columns.Add("GeoDraw")
                ApDt.Columns.Add("GeoDrawVideo")
                ApDt.Columns.Add("Layer")
                ApDt.Columns.Add("CutType")
                ApDt.Columns.Add("UtensileCode")
                ApDt.Columns.Add("Number")
                ApDt.Columns.Add("CuttingGroup")
                ApDt.Rows.Add()
                ApDt.Rows(0)("PelID") = count
                ApDt.Rows(0)("GeoDraw") = System.Windows.Markup.XamlWriter.Save(Ap.GeoDraw)
                ApDt.Rows(0)("GeoDrawVideo") = System.Windows.Markup.XamlWriter.Save(Ap.GeoDrawVideo)
                ApDt.Rows(0)("Layer") = Ap.Layer
                ' The cut type is stored as its integer enum value rather than its name.
                ApDt.Rows(0)("CutType") = CInt(Ap.CutType)
                ApDt.Rows(0)("UtensileCode") = Ap.UtensileCode
                ApDt.Rows(0)("Number") = Ap.Number
                ApDt.Rows(0)("CuttingGroup") = Ap.CuttingGroup
                j += 1
            Next
            count += 1
        Next
        'finally write it to file
        PassDs.WriteXml(path)
    End Sub


    ''' <summary>
    ''' Prepares and runs a cut. It keeps a once-a-day statistics backup, reloads settings, runs
    ''' preanalysis per station, writes ISO files when the controller takes them, reconciles speed
    ''' limits and then calls Cut. A CNCException or other failure before Cut hides the cutting
    ''' indicator and returns without cutting.
    ''' </summary>
    Public Sub StartCut()
        imgCuttinThVisibility = Visibility.Visible
        Try
            ' Used when the date file is missing; the stored text is read as day/month/year split
            ' on "/".
            Dim DataLog As String = "01/01/2000"
            Try
                If File.Exists(My.Application.Info.DirectoryPath + "\_statbkpdate.dat") Then
                    DataLog = File.ReadAllText(My.Application.Info.DirectoryPath + "\_statbkpdate.dat")
                End If
                Dim dateData As DateTime = New DateTime(CInt(DataLog.Split("/")(2)),
                         CInt(DataLog.Split("/")(1)), CInt(DataLog.Split("/")(0)))
                ' When the stored date is not today, logs the firmware version and runs BackupStat
                ' on a background worker; any failure here, including a malformed date, is
                ' swallowed and the cut goes ahead.
                If New DateTime(Now.Year, Now.Month, Now.Day) <> dateData Then
                    File.AppendAllText(VSettings.DataRecordingPath + "\Emergency.log", Now.ToShortDateString + " " + LeggiVersFWEstesa() + vbCrLf)
                    Dim BackupService As New BackgroundWorker
                    AddHandler BackupService.DoWork, Sub() BackupStat()
                    AddHandler BackupService.RunWorkerCompleted, Sub() BackupStatFinished()
                    BackupService.RunWorkerAsync()
                End If
            Catch ex As Exception
            End Try
            Try
                ' The left station always gets MyPassP; the right gets the same pass object only
                ' on a two-station machine, and its list count decides whether the right station
                ' is processed below.
                ListaPassLeft.Clear()
                ListaPassRight.Clear()
                ListaPassLeft.Add(MyPassP)
                If Machine.Stations = 2 Then
                    ListaPassRight.Add(MyPassP)
                End If
                frmI.Lav = NewLavorazioneClass()
                LayerSettingsToList()
                ' Tools, tool details, corrections, accessories, materials and cutting parameters
                ' are reloaded from the settings folder on every start; a failure anywhere in this
                ' block is swallowed and the remaining loads are skipped.
                ListaTools = Tools.LoadToolsFromFile(PathSettings + "\settings\tools.xml", False)
                listaDetTools.Clear()
                listaDetTools = ToolsDetail.LoadToolsDetails(PathSettings + "\settings\toolsdetail.xml")
                ListaToolsCorrections = ToolCorrections.LoadFromFile(PathSettings + "\settings\toolcorrections.xml")
                ListaToolAccessories = ToolAccessories.LoadFromFile(PathSettings + "\settings\toolaccessories.xml", "")
                listaMats = Mat.LoadFromFile(PathSettings + "\settings\mats.xml", False)
                listaMatsDet.Clear()
                listaMatsDet = CuttingParameter.loadMatDet(PathSettings + "\settings\cuttingparameter.xml", "")
                UpdateMachine()
                If SysInfo.Inizialized Then SysInfo.WriteXML(PathSettings + "\settings\SystemInfo.xml")
                SetFixedToolAccessory()
            Catch exc2 As Exception
            End Try
            VacuumNeeded = VacuumRichiesto()
            VacuumOFF = False
            GiaTastato = False
            Stopped = False
            ResetResume()
            ' A previous head configuration is reused only when reduced messages are enabled and
            ' one exists; otherwise it is reset to a clone of the machine preset.
            If Not VSettings.MessaggiRidotti Or LastHeadsConfig Is Nothing Then LastHeadsConfig = MachinePreset.clone
            Dim SavedConfig As HeadsConfig
            Try
                ' Each preanalysis refills WorkingConfigurations, so the result must be copied
                ' into the per-station list before the next station's preanalysis overwrites it.
                frmI.Lav.PreanalisiLavorazione(LastHeadsConfig.clone,
                               Stazioni.SingolaStazione)
                WorkingConfigurationsSX.Clear()
                WorkingConfigurationsSX.AddRange(WorkingConfigurations)
                If ListaPassRight.Count > 0 Then
                    frmI.Lav.PreanalisiLavorazione(LastHeadsConfig.clone,
                                Stazioni.StazioneDX)
                    WorkingConfigurationsDX.Clear()
                    WorkingConfigurationsDX.AddRange(WorkingConfigurations)
                End If
            Catch excCnc As CNCException
                CallEccezioneCNC(excCnc)
                StatoMacchina(MachineStatus.Emergenza)
                Directory.CreateDirectory(VSettings.DataRecordingPath)
                File.AppendAllText(VSettings.DataRecordingPath +
                    "\Emergency.log", Now.ToShortDateString + " " + Now.ToLongTimeString + " - " +
                      excCnc.Description.ToString + " | " + excCnc.Message.ToString + vbCrLf)
                imgCuttinThVisibility = Visibility.Hidden
                Return
            Catch ex As Exception
                imgCuttinThVisibility = Visibility.Hidden
                Return
            End Try
            ' ISO files are generated when the controller uses ISO, or while debugging without a
            ' machine connection; the left, right and single output files from any earlier run are
            ' deleted first.
            If (Machine.PLCBy = PLCBYCODE.ISO) Or (Debugger.IsAttached And Not Machine.Connected) Then
                File.Delete(My.Application.Info.DirectoryPath + "\_SX_" + inFile)
                File.Delete(My.Application.Info.DirectoryPath + "\_DX_" + inFile)
                File.Delete(My.Application.Info.DirectoryPath + "\" + inFile)
                Try
                    If ListaPassLeft.Count > 0 Then
                        ' Restores this station's configurations saved after preanalysis, because
                        ' CreaFileISO reads the shared WorkingConfigurations list.
                        WorkingConfigurations.Clear()
                        WorkingConfigurations.AddRange(WorkingConfigurationsSX)
                        lstMessaggi.Clear()
                        SavedConfig = LastHeadsConfig.clone
                        If WorkingConfigurations.Count > 0 Then
                            ' When the first working configuration is not covered by the last
                            ' configuration, the working configuration becomes the new last one.
                            ' Heads from the old configuration that the preset still has are
                            ' appended to it and marked unused.
                            If Not LastConfigContiene(WorkingConfigurations(0)) Then
                                Dim TestePresentiNuovoStile As New List(Of HeadConfig)
                                For Each teste As HeadConfig In LastHeadsConfig.HeadsConfiguration
                                    If MachinePreset.ContieneTesta(teste.HeadNumber) Then
                                        TestePresentiNuovoStile.Add(teste)
                                    End If
                                Next
                                LastHeadsConfig = WorkingConfigurations(0).clone
                                For Each teste As HeadConfig In TestePresentiNuovoStile
                                    teste.Used = False
                                    LastHeadsConfig.HeadsConfiguration.Add(teste)
                                Next
                            End If
                        End If
                        frmI.Lav.CreaFileISO(Stazioni.SingolaStazione)
                        ' The last configuration is put back after generation, so the temporary
                        ' merge affects only this station's ISO file.
                        LastHeadsConfig = SavedConfig.clone
                        lstMessaggiSX.Clear()
                        ' The messages gathered while generating are kept per station, because
                        ' lstMessaggi is cleared before each station.
                        lstMessaggiSX.InsertRange(0, lstMessaggi)
                    End If
                    If ListaPassRight.Count > 0 Then
                        WorkingConfigurations.Clear()
                        WorkingConfigurations.AddRange(WorkingConfigurationsDX)
                        lstMessaggi.Clear()
                        SavedConfig = LastHeadsConfig.clone
                        If WorkingConfigurations.Count > 0 Then
                            If Not LastConfigContiene(WorkingConfigurations(0)) Then
                                Dim TestePresentiNuovoStile As New List(Of HeadConfig)
                                For Each teste As HeadConfig In LastHeadsConfig.HeadsConfiguration
                                    If MachinePreset.ContieneTesta(teste.HeadNumber) Then
                                        TestePresentiNuovoStile.Add(teste)
                                    End If
                                Next
                                LastHeadsConfig = WorkingConfigurations(0).clone
                                For Each teste As HeadConfig In TestePresentiNuovoStile
                                    teste.Used = False
                                    LastHeadsConfig.HeadsConfiguration.Add(teste)
                                Next

                            End If
                        End If
                        frmI.Lav.CreaFileISO(Stazioni.StazioneDX)
                        LastHeadsConfig = SavedConfig.clone
                        lstMessaggiDX.Clear()
                        lstMessaggiDX.InsertRange(0, lstMessaggi)
                    End If
                    StazioneAttiva = StazioneInesistente
                Catch ex As Exception
                    ' On any generation failure, attempts to close both output streams and
                    ' disables ISO writing; the cut still continues below.
                    Try
                        wfs.Close()
                        fs.Close()
                    Catch exi As Exception
                    End Try
                    WriteFileIso = False
                End Try
            End If
            If Machine.PomelloRegolazione = TipoPomello.Automatico Then VSettings.IgnoreHeadDepthMessage = False
            ' A zero speed setting takes the machine limit for that cut kind, and a setting above
            ' the limit is clamped to it, e.g. 0 or 800 against a limit of 500 both become 500.
            If VSettings.CuttingSpeedStraightLines = 0 Then If Not Machine Is Nothing Then VSettings.CuttingSpeedStraightLines = CInt(Machine.LimiteVelocitàG1_Lineare)
            If VSettings.CuttingSpeedRadialCuts = 0 Then If Not Machine Is Nothing Then VSettings.CuttingSpeedRadialCuts = CInt(Machine.LimiteVelocitàG1_Misto)
            If VSettings.CuttingSpeedDiagonalLines = 0 Then If Not Machine Is Nothing Then VSettings.CuttingSpeedDiagonalLines = CInt(Machine.LimiteVelocitàG1_Obliqui)
            If Not Machine Is Nothing Then
                If VSettings.CuttingSpeedStraightLines > Machine.LimiteVelocitàG1_Lineare Then VSettings.CuttingSpeedStraightLines = Machine.LimiteVelocitàG1_Lineare
            End If
            If Not Machine Is Nothing Then
                If VSettings.CuttingSpeedRadialCuts > Machine.LimiteVelocitàG1_Misto Then VSettings.CuttingSpeedRadialCuts = Machine.LimiteVelocitàG1_Misto
            End If
            If Not Machine Is Nothing Then
                If VSettings.CuttingSpeedDiagonalLines > Machine.LimiteVelocitàG1_Obliqui Then VSettings.CuttingSpeedDiagonalLines = Machine.LimiteVelocitàG1_Obliqui
            End If
            'AGGIUNTO 19/04/2017 
            If Not Machine Is Nothing Then
                ' With full messaging, the last blade and head positions are set to -100, the same
                ' value ResetCNCEmergency uses.
                If Not VSettings.MessaggiRidotti Then
                    Machine.lastBladePosition1 = -100
                    Machine.lastBladePosition2 = -100
                    Machine.lastHeadPosition1 = -100
                    Machine.lastHeadPosition2 = -100
                End If
            End If
        Catch excCnc As CNCException
            StatoMacchina(MachineStatus.Emergenza)
            Directory.CreateDirectory(VSettings.DataRecordingPath)
            File.AppendAllText(VSettings.DataRecordingPath +
                "\Emergency.log", Now.ToShortDateString + " " + Now.ToLongTimeString + " - " +
                  excCnc.Description.ToString + " | " + excCnc.Message.ToString + vbCrLf)
            imgCuttinThVisibility = Visibility.Hidden
            Return
        Catch ex As Exception
            imgCuttinThVisibility = Visibility.Hidden
            Return
        End Try
        ' Pause and virtual right-station flags are cleared just before Cut, after every
        ' preparation step has succeeded.
        PausaFinePezzo = False
        VirtualDXPresente = False
        frmI.Lav.Cut()
        Stopped = False
        imgCuttinThVisibility = Visibility.Hidden
    End Sub

    ''' <summary>
    ''' The new job takes its input file name from inFile and its thickness from the module value
    ''' that LW 101,2 may have set during import.
    ''' </summary>
    Private Function NewLavorazioneClass() As Lavorazione
        Dim MyLav As New Lavorazione
        With MyLav
            .beldenoFile = inFile
            .ServerMode = True
            .MaterialThickness = VariabiliGlobali.MaterialThickness
        End With
        Return MyLav
    End Function

    ''' <summary>
    ''' Rebuilds the 12 per-layer entries for both stations: only layer index 0 is enabled for
    ''' processing, no layer is face-down, and every material code is "NOCODESPECIFIED".
    ''' </summary>
    Private Sub LayerSettingsToList()
        _LayerDaLavorareSX.Clear()
        _LayerDaLavorareDX.Clear()
        _LayerFaceDownSX.Clear()
        _LayerFaceDownDX.Clear()
        _MatCodeSX.Clear()
        _MatCodeDX.Clear()
        For i As Integer = 1 To 12
            _LayerDaLavorareSX.Add(False)
            _LayerDaLavorareDX.Add(False)
            _LayerFaceDownDX.Add(False)
            _LayerFaceDownSX.Add(False)
            _MatCodeSX.Add("NOCODESPECIFIED")
            _MatCodeDX.Add("NOCODESPECIFIED")
        Next
        _LayerDaLavorareSX(0) = True
        _LayerDaLavorareDX(0) = True
    End Sub

    ''' <summary>
    ''' Sends RESETRESUME only to ISO controllers; a failure to send is ignored.
    ''' </summary>
    Private Sub ResetResume()
        If Machine.PLCBy = PLCBYCODE.ISO Then
            Try
                VStudioWDLL.LavorazioneShared.OutCommand("RESETRESUME", False)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Decides whether the pass must be cut face-down. A forced top-side cut, from the tool or the
    ''' aperture, wins over everything. Next come a forced face-down cut from the tool, the aperture
    ''' or the pass's FaceDownCut. Last, any tool whose default side is "FD" also gives True. For
    ''' example, one aperture typed CutTS and another CutFD returns False, because the top-side
    ''' check comes first.
    ''' </summary>
    Private Function IfForcedFDCut()
        Dim ProgrammingError As Boolean = False
        Dim forcedTS As Boolean = False
        Dim forcedFD As Boolean = False
        'check materials default cut pass element by pass element
        For Each PElement As PassElement In MyPassP.PassElements
            For Each Ap As Apertura In PElement.Apertures
                Dim Utensile As Tools = GetToolByCode(Ap.UtensileCode)
                ' A tool forces a side only when exactly one of TopSideCut and ReverseCut is set;
                ' with both or neither, it forces nothing.
                If Utensile.TopSideCut And Not Utensile.ReverseCut Then forcedTS = True
                If Not Utensile.TopSideCut And Utensile.ReverseCut Then forcedFD = True
                If Ap.CutType = TypeOfCut.CutTS Then forcedTS = True
                If Ap.CutType = TypeOfCut.CutFD Then forcedFD = True
                If GetToolByCode(Ap.UtensileCode).DefaultSideCut = "FD" Then ProgrammingError = True
            Next
        Next
        If MyPassP.FaceDownCut Then forcedFD = True

        ' An empty pass cannot trigger the default-side rule, but its FaceDownCut flag can still
        ' force True.
        If MyPassP.PassElements.Count = 0 Then ProgrammingError = False
        'SE Top side cut è forzato NOFDcut
        'Se no nessun cut forzato ma llayer faceDown da lavorare default è FDCUT
        If forcedTS Then
            Return False
        ElseIf forcedFD Then
            Return True
        ElseIf ProgrammingError Then
            'default cut è FD non accettabile senza cuttype forzato
            Return True
        Else
            Return False 'FALSE Indifferente
        End If
    End Function

    ''' <summary>
    ''' Returns an ErroreLicenza value as an Integer. Before checking, a dongle whose serial equals
    ''' the fixed value for the active serial scheme (chosen by VecchiaMatricola) gets the serial
    ''' from LeggiMatricola and is saved. A returned "0" restores the fixed value before saving.
    ''' </summary>
    Public Function LicenzaOK() As Integer
        Sicurezza.Dongle = New Vkey
        If Not Sicurezza.Dongle.NoKeyFound Then
            If Sicurezza.Dongle.Matricola = "99999999" And Sicurezza.VecchiaMatricola Then
                Sicurezza.Dongle.Matricola = LeggiMatricola()
                If Sicurezza.Dongle.Matricola <> "0" Then
                    Sicurezza.Dongle.salva("<ADMIN_PASSWORD>")
                Else
                    Sicurezza.Dongle.Matricola = "99999999"
                    Sicurezza.Dongle.salva("<ADMIN_PASSWORD>")
                End If
            End If
            If Sicurezza.Dongle.Matricola = "77777777" And Not Sicurezza.VecchiaMatricola Then
                Sicurezza.Dongle.Matricola = LeggiMatricola()
                If Sicurezza.Dongle.Matricola <> "0" Then
                    Sicurezza.Dongle.salva("<ADMIN_PASSWORD>")
                Else
                    Sicurezza.Dongle.Matricola = "77777777"
                    Sicurezza.Dongle.salva("<ADMIN_PASSWORD>")
                End If
            End If
        End If
        ' Checks run in order and the first failure is returned: no key, wrong license type,
        ' serial mismatch, expiry, clock set back. FullSviluppo returns Ok before the serial,
        ' expiry and clock checks.
        If Sicurezza.Dongle.NoKeyFound Then
            Return ErroreLicenza.NessunaChiaveTrovata
        ElseIf (Sicurezza.Dongle.TipoLicenza <> VStudioClass.EnumClass.TipoLicenza.LicenzaIntelligente) And (Sicurezza.Dongle.TipoLicenza <> VStudioClass.EnumClass.TipoLicenza.FullSviluppo) Then
            'VOIDLICENSE 
            Return ErroreLicenza.TipoLicenzaErrata
        ElseIf Sicurezza.Dongle.TipoLicenza = VStudioClass.EnumClass.TipoLicenza.FullSviluppo Then
            Return ErroreLicenza.Ok
        ElseIf (Not Sicurezza.VecchiaMatricola And Sicurezza.Dongle.Matricola <> "77777777" And Sicurezza.Dongle.Matricola <> LavorazioneShared.Machine.Matricola) Or (Sicurezza.VecchiaMatricola And Sicurezza.Dongle.Matricola <> "99999999" And Sicurezza.Dongle.Matricola <> LavorazioneShared.Machine.Matricola) Then
            Return ErroreLicenza.MatricolaErrata
        ElseIf Not Sicurezza.VerificaScadenza Then
            Return ErroreLicenza.Scadenza
        ElseIf Not Sicurezza.ControlloRimessaOrologio Then
            Return ErroreLicenza.RimessaOrologio
        Else
            Return ErroreLicenza.Ok
        End If
    End Function

    ''' <summary>
    ''' Clears a CNC emergency by sending two control characters. A response containing "_" is
    ''' raised as a CNCException before any state is reset. After a 500 ms pause, it sends the
    ''' resume and reset commands and resets cached machine state to -100 or empty. The machine is
    ''' left Idle.
    ''' </summary>
    Public Sub ResetCNCEmergency()
        RemoveFixedToolAccessory()
        RoxyInCorso = False
        PlcRetVal = CallTxCnc(Chr(16), PlcResponse)
        PlcRetVal = CallTxCnc(Chr(12), PlcResponse)
        If InStr(PlcResponse.ToString, "_") <> 0 Then
            Throw New CNCException(1, PlcResponse.ToString, "")
        End If
        Thread.Sleep(500)
        OutCommand(vbCrLf, False)
        SaveLog(True)
        ' Two-station machines get T15 before the state reset and T12 and T13 after it, plus "}"
        ' on TAB2012 controllers.
        If Machine.Stations = 2 Then OutCommand("T15", False)
        LavorazioneON = False
        FaseDiTaglio = False
        PausaBarriereOFF()
        OutCommand(Chr(3), False)
        Machine.Pause = False
        PausaFinePezzo = False
        Machine.lastTool = ""
        Machine.lastBladePosition1 = -100
        Machine.lastBladePosition2 = -100
        Machine.lastHeadPosition1 = -100
        Machine.lastHeadPosition2 = -100
        Machine.lastSpeed = -100
        Machine.LastMessageType = LastMesageTypeSent.NonSpecificato
        Machine.lastAcc = ""
        AutoStart = 0
        AutoStartPezzi = 0
        AutoStartDone = 0
        Fucode = ""
        Fpos1 = -100
        Fpos2 = -100
        If Machine.Stations = 2 Then
            OutCommand("T12", False)
            OutCommand("T13", False)
            If Machine.PLCBy = PLCBYCODE.TAB2012 Then
                OutCommand("}", True)
            End If
        End If
        If Machine.PLCBy = PLCBYCODE.TAB2012 Then OutCommand("@202#0", False)
        StatoMacchina(MachineStatus.Idle)
    End Sub

    ''' <summary>
    ''' Sends an empty command and reports an emergency only when that raises a CNCException; any
    ''' other exception propagates to the caller.
    ''' </summary>
    Public Function IsActiveCNCEmergency() As Boolean
        Try
            OutCommand("", False)
        Catch exCnc As CNCException
            Return True
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Appends a time-stamped line to VDriver_Debug.txt, cutting messages longer than 55 characters
    ''' to their first 55 plus "...", e.g. a 60-character message becomes 58 characters; write
    ''' failures are ignored.
    ''' </summary>
    Public Sub DbgF(ByVal message As String)
        Dim msg As String
        If message.Length > 55 Then
            msg = message.Substring(0, 55) + "..."
        Else
            msg = message
        End If
        Try
            File.AppendAllText(My.Application.Info.DirectoryPath + "\VDriver_Debug.txt", Now.ToShortDateString + " " + Now.ToLongTimeString + " : " & msg & vbCrLf)
        Catch ex2 As Exception
        End Try
    End Sub

    Public Sub RecordGenericException(s As String)
        ' Appends to the module-wide Exceptions text. The time parts are not zero-padded, e.g.
        ' 9:05:03.007 appears as 9:5:3.7, and each entry ends with a separator line.
        Exceptions += vbCrLf + Now.ToShortDateString + "    " + Now.Hour.ToString + ":" + Now.Minute.ToString + ":" + Now.Second.ToString + "." + Now.Millisecond.ToString + vbCrLf + vbCrLf + s + vbCrLf + vbCrLf + "=============================================================" + vbCrLf
    End Sub

End Module
