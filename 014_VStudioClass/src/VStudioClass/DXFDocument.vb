Imports System.Windows

Namespace VStudioClass
''' <summary>
''' Parses an ASCII DXF file into lists of layers, blocks and flattened geometry. All parsing
''' happens in the constructor; after that, the public lists are only read, for example by Bounds.
''' </summary>
Public Class DXFDocument

    ''' <summary>
    ''' Text of the row that follows the $ACADVER header variable; stays Nothing when the variable
    ''' is absent.
    ''' </summary>
    Public Property AcadVer As String
    ''' <summary>
    ''' Unit label chosen from $INSUNITS. Only codes 1, 4 and 5 change it, so any other code, or a
    ''' missing variable, leaves "mm".
    ''' </summary>
    Public Property Um As String = "mm"
    ''' <summary>
    ''' Integer read from the row after $ANGDIR; stays 0 when absent. The arc and ellipse readers
    ''' below do not consult it.
    ''' </summary>
    Public Property AngDir As Integer
    ''' <summary>
    ''' Flattened entities from the ENTITIES section plus the contents of every inserted block. They
    ''' are grouped by type, not kept in file order, because each type is scanned separately.
    ''' </summary>
    Public Property Entities As New List(Of DXFEntitie)
    ''' <summary>
    ''' Every group code/value pair of the file in file order; every reader below finds its data by
    ''' index searches into this list.
    ''' </summary>
    Public Property FileRows As New List(Of DXFFileRow)
    ''' <summary>
    ''' Layers in table order. Entity readers fall back to these colours, so this list must be
    ''' filled before any entity is read.
    ''' </summary>
    Public Property Layers As New List(Of DXFLayer)
    ''' <summary>
    ''' Blocks from the BLOCKS section, except the model and paper space ones; ReadInsert looks them
    ''' up by name.
    ''' </summary>
    Public Property Blocks As New List(Of DXFBlock)
    ''' <summary>
    ''' Palette of 256 hex colour strings, indexes 0 to 255. Colours are picked with the absolute
    ''' value of a group 62 row, so readers test for a value below 256 before indexing.
    ''' </summary>
    Dim lstColor As New System.Collections.Generic.List(Of String) From {"#000000", "#FF0000", "#FFFF00", "#00FF00", "#00FFFF", _
                                                                         "#0000FF", "#FF00FF", "#FFFFFF", "#414141", "#808080", _
                                                                         "#FF0000", "#FFAAAA", "#BD0000", "#BD7E7E", "#810000", _
                                                                         "#815656", "#680000", "#684545", "#4F0000", "#4F3535", _
                                                                         "#FF3F00", "#FFBFAA", "#BD2E00", "#BD8D7E", "#811F00", _
                                                                         "#816056", "#691900", "#684E45", "#4F1300", "#4F3B35", _
                                                                         "#FF7F00", "#FFD4AA", "#BD5E00", "#BD9D7E", "#814000", _
                                                                         "#816B56", "#683400", "#685645", "#4F2700", "#4F4235", _
                                                                         "#FFBF00", "#FFEAAA", "#BD8D00", "#BDAD7E", "#816000", _
                                                                         "#817656", "#684E00", "#685F45", "#4F3B00", "#4F4935", _
                                                                         "#FFFF00", "#FFFFAA", "#BDBD00", "#BDBD7E", "#818100", _
                                                                         "#818156", "#686800", "#686845", "#4F4F00", "#4F4F35", _
                                                                         "#BFFF00", "#EAFFAA", "#8DBD00", "#ADBD7E", "#608100", _
                                                                         "#768156", "#4E6800", "#5F6845", "#3B4F00", "#494F35", _
                                                                         "#7FFF00", "#D4FFAA", "#5EBD00", "#9DBD7E", "#408100", _
                                                                         "#6B8156", "#346800", "#566845", "#274F00", "#424F35", _
                                                                         "#3FFF00", "#BFFFAA", "#2EBD00", "#8DBD7E", "#1F8100", _
                                                                         "#608156", "#196800", "#4E6845", "#134F00", "#3B4F35", _
                                                                         "#00FF00", "#AAFFAA", "#00BD00", "#7EBD7E", "#008100", _
                                                                         "#568156", "#006800", "#456845", "#004F00", "#354F35", _
                                                                         "#00FF3F", "#AAFFBF", "#00BD2E", "#7EBD8D", "#00811F", _
                                                                         "#568160", "#006819", "#45684E", "#004F13", "#354F3B", _
                                                                         "#00FF7F", "#AAFFD4", "#00BD5E", "#7EBD9D", "#008140", _
                                                                         "#56816B", "#006834", "#456856", "#004F27", "#354F42", _
                                                                         "#00FFBF", "#AAFFEA", "#00BD8D", "#7EBDAD", "#008160", _
                                                                         "#568176", "#00684E", "#45685F", "#004F3B", "#354F49", _
                                                                         "#00FFFF", "#AAFFFF", "#00BDBD", "#7EBDBD", "#008181", _
                                                                         "#568181", "#006868", "#456868", "#004F4F", "#354F4F", _
                                                                         "#00BFFF", "#AAEAFF", "#008DBD", "#7EADBD", "#006081", _
                                                                         "#567681", "#004E68", "#455F68", "#003B4F", "#35494F", _
                                                                         "#007FFF", "#AAD4FF", "#005EBD", "#7E9DBD", "#004081", _
                                                                         "#566B81", "#003468", "#455668", "#00274F", "#35424F", _
                                                                         "#003FFF", "#AABFFF", "#002EBD", "#7E8DBD", "#001F81", _
                                                                         "#566081", "#001968", "#454E68", "#00134F", "#353B4F", _
                                                                         "#0000FF", "#AAAAFF", "#0000BD", "#7E7EBD", "#000081", _
                                                                         "#565681", "#000068", "#454568", "#00004F", "#35354F", _
                                                                         "#3F00FF", "#BFAAFF", "#2E00BD", "#8D7EBD", "#1F0081", _
                                                                         "#605681", "#190068", "#4E4568", "#13004F", "#3B354F", _
                                                                         "#7F00FF", "#D4AAFF", "#5E00BD", "#9D7EBD", "#400081", _
                                                                         "#6B5681", "#340068", "#564568", "#27004F", "#42354F", _
                                                                         "#BF00FF", "#EAAAFF", "#8D00BD", "#AD7EBD", "#600081", _
                                                                         "#765681", "#4E0068", "#5F4568", "#3B004F", "#49354F", _
                                                                         "#FF00FF", "#FFAAFF", "#BD00BD", "#BD7EBD", "#810081", _
                                                                         "#815681", "#680068", "#684568", "#4F004F", "#4F354F", _
                                                                         "#FF00BF", "#FFAAEA", "#BD008D", "#BD7EAD", "#810060", _
                                                                         "#815676", "#68004E", "#68455F", "#4F003B", "#4F3549", _
                                                                         "#FF007F", "#FFAAD4", "#BD005E", "#BD7E9D", "#810040", _
                                                                         "#81566B", "#680034", "#684556", "#4F0027", "#4F3542", _
                                                                         "#FF003F", "#FFAABF", "#BD002E", "#BD7E8D", "#81001F", _
                                                                         "#815660", "#600019", "#68454E", "#4F0013", "#4F353B", _
                                                                         "#333333", "#505050", "#696969", "#828282", "#BEBEBE", "#FFFFFF"}
    ''' <summary>
    ''' Reads the whole file and pairs its lines: even lines become the group code through CLng, odd
    ''' lines the value. For example, "0","SECTION","2","HEADER" gives (0,SECTION) and (2,HEADER). A
    ''' code line that is not numeric makes CLng throw.
    ''' </summary>
    Public Sub New(ByVal filename As String)
        Dim rows() As String = System.IO.File.ReadAllLines(filename)
        ' Stepping by 2 up to Count - 2 drops a trailing unpaired line: with 7 lines, i takes 0, 2
        ' and 4, and the seventh line is ignored.
        For i As Integer = 0 To rows.Count - 2 Step 2
            FileRows.Add(New DXFFileRow(CLng(rows(i)), rows(i + 1)))
        Next
        ' The order matters: layers must exist before entity colours fall back to them, and blocks
        ' must be stored before ReadEntities resolves INSERT rows against Blocks.
        ReadHeader()
        ReadLayer()
        ReadBlock()
        ReadEntities()

    End Sub
    ''' <summary>
    ''' Finds header variables as group code 9 rows and takes each value from the very next row,
    ''' which holds the variable's value.
    ''' </summary>
    Private Sub ReadHeader()
        ' FindIndex returns -1 when the variable is missing, so the > 0 test below skips absent
        ' variables.
        Dim pos As Long = FileRows.FindIndex(Function(p) (p.GroupCode = 9 And p.Value = "$ACADVER"))
        If pos > 0 Then
            AcadVer = FileRows(pos + 1).Value
        End If
        pos = FileRows.FindIndex(Function(p) (p.GroupCode = 9 And p.Value = "$INSUNITS"))

        If pos > 0 Then
            ' Trim lets a padded value such as " 4" still match the unit codes.
            Dim tempum As String = FileRows(pos + 1).Value.Trim
            If tempum = "1" Then
                Um = "inch"
            ElseIf tempum = "4" Then
                Um = "mm"
            ElseIf tempum = "5" Then
                Um = "Cm"
            End If
        End If

        pos = FileRows.FindIndex(Function(p) (p.GroupCode = 9 And p.Value = "$ANGDIR"))
        If pos > 0 Then
            ' CInt throws if the value row is not numeric.
            AngDir = CInt(FileRows(pos + 1).Value)
        End If
    End Sub
    ''' <summary>
    ''' Reads the layer table. The first group 70 after the table name gives how many entries to
    ''' visit, and each entry adds its first following group 2 name and group 62 colour.
    ''' </summary>
    Private Sub ReadLayer()
        Dim pos As Long = FileRows.FindIndex(Function(p) (p.GroupCode = 2 And p.Value = "LAYER"))
        If pos = -1 Then Exit Sub
        pos = FileRows.FindIndex(pos, Function(p) (p.GroupCode = 70))
        ' If the count exceeds the LAYER entries actually present, the search below returns -1 and
        ' the loop stops early.
        For i As Integer = 0 To CInt(FileRows(pos).Value) - 1
            pos = FileRows.FindIndex(pos + 1, Function(p) (p.GroupCode = 0 And p.Value = "LAYER"))
            If pos = -1 Then Exit For
            Dim lay As New DXFLayer
            ' A missing name or colour row, or a colour whose absolute value is 256 or more,
            ' throws inside this block. The empty catch drops only that layer, and the loop goes
            ' on with the next entry.
            Try
                lay.LayerName = FileRows(FileRows.FindIndex(pos, Function(p) (p.GroupCode = 2))).Value
                ' The absolute value folds a negative colour onto the palette, so -5 and 5 both
                ' give lstColor(5).
                lay.LayerColor = lstColor(Math.Abs(CInt(FileRows(FileRows.FindIndex(pos, Function(p) (p.GroupCode = 62))).Value)))
                Layers.Add(lay)
            Catch ex As Exception

            End Try

        Next
    End Sub
    ''' <summary>
    ''' Collects drawing blocks. It walks each BLOCK header between the BLOCKS marker and its
    ''' ENDSEC. For every block not named as model or paper space, it gathers the entities by
    ''' scanning the block's rows once per entity type.
    ''' </summary>
    Private Sub ReadBlock()
        Dim posin As Long = FileRows.FindIndex(Function(p) (p.GroupCode = 2 And p.Value = "BLOCKS"))
        If posin = -1 Then Exit Sub

        ' posend is the ENDSEC of the BLOCKS section and bounds every BLOCK search below.
        Dim posend As Long = FileRows.FindIndex(posin, Function(p) (p.GroupCode = 0 And p.Value = "ENDSEC"))
        ' cplg counts kept blocks starting at 1. It is stamped into each entity's GroupCode, so
        ' all entities of one block share a number; for example, the second kept block gives its
        ' entities 2.
        Dim cplg As Integer = 0
        While posin <> -1
            ' The count posend - posin keeps the search inside the section. When no BLOCK remains,
            ' posin becomes -1 and the outer loop ends.
            posin = FileRows.FindIndex(posin + 1, posend - posin, Function(p) (p.GroupCode = 0 And p.Value = "BLOCK"))
            If posin <> -1 Then
                Dim bl As New DXFBlock
                ' Name and layer are read after the AcDbBlockBegin marker. If no marker follows,
                ' posin becomes -1, which also ends the outer loop.
                posin = FileRows.FindIndex(posin, Function(p) (p.GroupCode = 100 And p.Value = "AcDbBlockBegin"))
                If posin <> -1 Then
                    bl.BlockName = FileRows(FileRows.FindIndex(posin, Function(p) (p.GroupCode = 2))).Value
                    bl.LayerName = FileRows(FileRows.FindIndex(posin, Function(p) (p.GroupCode = 8))).Value
                    ' Blocks named *Model_Space, *Paper_Space or *Paper_Space0 are neither scanned
                    ' nor stored.
                    If bl.BlockName <> "*Model_Space" And bl.BlockName <> "*Paper_Space" And bl.BlockName <> "*Paper_Space0" Then
                        cplg += 1
                        ' secend keeps the section end while posend is narrowed to this block's
                        ' ENDBLK, so the type scans stay inside the block. If no ENDBLK is found,
                        ' the section end is used again.
                        Dim blin As Long = posin
                        Dim secend As Long = posend
                        posend = FileRows.FindIndex(posin, posend - posin, Function(p) (p.GroupCode = 0 And p.Value = "ENDBLK"))
                        If posend = -1 Then posend = secend
                        While blin <> -1
                            ' Each scan restarts at the block start and matches one exact type
                            ' name. Exact matching keeps "LINE" from matching "POLYLINE" or
                            ' "LWPOLYLINE", and VERTEX rows are never picked up as entities.
                            blin = FileRows.FindIndex(blin + 1, posend - blin - 1, Function(p) (p.GroupCode = 0 And p.Value = "POLYLINE"))

                            If blin <> -1 Then
                                ' The block end is passed as the limit, so the polyline reader
                                ' looks for its SEQEND only inside this block.
                                Dim plin As DXFPolyLine = ReadPolyLine(blin, posend)
                                Dim ent As New DXFEntitie
                                ent.EntitieType = "POLYLINE"
                                ent.PolyLine = plin
                                ent.Color = plin.Color
                                ent.Layer = plin.Layer
                                ent.GroupCode = cplg
                                bl.Entities.Add(ent)
                            End If

                        End While

                        ' The scan restarts from posin for each type, so the block's entities end
                        ' up ordered by type, then by file position within a type.
                        blin = posin
                        While blin <> -1
                            blin = FileRows.FindIndex(blin + 1, posend - blin - 1, Function(p) (p.GroupCode = 0 And p.Value = "LWPOLYLINE"))

                            If blin <> -1 Then
                                Dim plin As DXFLwPolyLine = ReadLwPolyLine(blin, posend)
                                Dim ent As New DXFEntitie
                                ent.EntitieType = "LWPOLYLINE"
                                ent.LwPolyLine = plin
                                ent.Color = plin.Color
                                ent.Layer = plin.Layer
                                ent.GroupCode = cplg
                                bl.Entities.Add(ent)
                            End If

                        End While

                        blin = posin
                        While blin <> -1
                            blin = FileRows.FindIndex(blin + 1, posend - blin - 1, Function(p) (p.GroupCode = 0 And p.Value = "LINE"))
                            If blin <> -1 Then
                                Dim plin As DXFLine = ReadLine(blin, posend)
                                Dim ent As New DXFEntitie
                                ent.EntitieType = "LINE"
                                ent.Line = plin
                                ent.Color = plin.Color
                                ent.Layer = plin.Layer
                                ent.GroupCode = cplg
                                bl.Entities.Add(ent)
                            End If

                        End While
                        blin = posin
                        While blin <> -1
                            blin = FileRows.FindIndex(blin + 1, posend - blin - 1, Function(p) (p.GroupCode = 0 And p.Value = "ARC"))
                            If blin <> -1 Then
                                Dim plin As DXFArc = ReadArc(blin, posend)
                                Dim ent As New DXFEntitie
                                ent.EntitieType = "ARC"
                                ent.Arc = plin
                                ent.Color = plin.Color
                                ent.Layer = plin.Layer
                                ent.GroupCode = cplg
                                bl.Entities.Add(ent)
                            End If

                        End While

                        blin = posin
                        While blin <> -1
                            blin = FileRows.FindIndex(blin + 1, posend - blin - 1, Function(p) (p.GroupCode = 0 And p.Value = "CIRCLE"))
                            If blin <> -1 Then
                                Dim plin As DXFCircle = ReadCircle(blin, posend)
                                Dim ent As New DXFEntitie
                                ent.EntitieType = "CIRCLE"
                                ent.Circle = plin
                                ent.Color = plin.Color
                                ent.Layer = plin.Layer
                                ent.GroupCode = cplg
                                bl.Entities.Add(ent)
                            End If

                        End While

                        blin = posin
                        While blin <> -1
                            blin = FileRows.FindIndex(blin + 1, posend - blin - 1, Function(p) (p.GroupCode = 0 And p.Value = "ELLIPSE"))
                            If blin <> -1 Then
                                Dim plin As DXFEllipse = ReadEllipse(blin, posend)
                                Dim ent As New DXFEntitie
                                ent.EntitieType = "ELLIPSE"
                                ent.Ellipse = plin
                                ent.Color = plin.Color
                                ent.Layer = plin.Layer
                                ent.GroupCode = cplg
                                bl.Entities.Add(ent)
                            End If

                        End While

                        ' Restoring the section end lets the next BLOCK search cover the rest of
                        ' the BLOCKS section.
                        posend = secend
                        Blocks.Add(bl)
                    End If

                End If


            End If
        End While
    End Sub
    ''' <summary>
    ''' Same pattern as ReadBlock for the ENTITIES section. The section is scanned once per type, so
    ''' Entities holds all POLYLINEs, then LWPOLYLINEs, LINEs, ARCs, CIRCLEs and ELLIPSEs, and
    ''' finally the block contents pulled in by INSERTs.
    ''' </summary>
    Private Sub ReadEntities()
        Dim posin As Long = FileRows.FindIndex(Function(p) (p.GroupCode = 2 And p.Value = "ENTITIES"))
        ' posend is the first ENDSEC after the ENTITIES marker, so entities of later sections are
        ' not read.
        Dim posend As Long = FileRows.FindIndex(posin, Function(p) (p.GroupCode = 0 And p.Value = "ENDSEC"))

        Dim pos As Long = posin
        While pos <> -1
            ' The count posend - pos - 1 keeps each search on rows before ENDSEC; when nothing is
            ' left, pos becomes -1 and the loop ends.
            pos = FileRows.FindIndex(pos + 1, posend - pos - 1, Function(p) (p.GroupCode = 0 And p.Value = "POLYLINE"))

            If pos <> -1 Then
                Dim pline As DXFPolyLine = ReadPolyLine(pos, posend)
                Dim ent As New DXFEntitie
                ent.EntitieType = "POLYLINE"
                ent.PolyLine = pline
                ent.Color = pline.Color
                ent.Layer = pline.Layer
                Entities.Add(ent)
            End If

        End While
        pos = posin

        While pos <> -1
            pos = FileRows.FindIndex(pos + 1, posend - pos - 1, Function(p) (p.GroupCode = 0 And p.Value = "LWPOLYLINE"))

            If pos <> -1 Then
                Dim plin As DXFLwPolyLine = ReadLwPolyLine(pos, posend)
                Dim ent As New DXFEntitie
                ent.EntitieType = "LWPOLYLINE"
                ent.LwPolyLine = plin
                ent.Color = plin.Color
                ent.Layer = plin.Layer
                Entities.Add(ent)
            End If

        End While

        pos = posin
        While pos <> -1
            pos = FileRows.FindIndex(pos + 1, posend - pos - 1, Function(p) (p.GroupCode = 0 And p.Value = "LINE"))
            If pos <> -1 Then
                Dim pline As DXFLine = ReadLine(pos, posend)
                Dim ent As New DXFEntitie
                ent.EntitieType = "LINE"
                ent.Line = pline
                ent.Color = pline.Color
                ent.Layer = pline.Layer
                Entities.Add(ent)
            End If

        End While
        pos = posin

        While pos <> -1
            pos = FileRows.FindIndex(pos + 1, posend - pos - 1, Function(p) (p.GroupCode = 0 And p.Value = "ARC"))
            If pos <> -1 Then
                Dim pline As DXFArc = ReadArc(pos, posend)
                Dim ent As New DXFEntitie
                ent.EntitieType = "ARC"
                ent.Arc = pline
                ent.Color = pline.Color
                ent.Layer = pline.Layer
                Entities.Add(ent)
            End If

        End While
        pos = posin

        While pos <> -1
            pos = FileRows.FindIndex(pos + 1, posend - pos - 1, Function(p) (p.GroupCode = 0 And p.Value = "CIRCLE"))
            If pos <> -1 Then
                Dim pline As DXFCircle = ReadCircle(pos, posend)
                Dim ent As New DXFEntitie
                ent.EntitieType = "CIRCLE"
                ent.Circle = pline
                ent.Color = pline.Color
                ent.Layer = pline.Layer
                Entities.Add(ent)
            End If

        End While
        pos = posin

        While pos <> -1
            pos = FileRows.FindIndex(pos + 1, posend - pos - 1, Function(p) (p.GroupCode = 0 And p.Value = "ELLIPSE"))
            If pos <> -1 Then
                Dim pline As DXFEllipse = ReadEllipse(pos, posend)
                Dim ent As New DXFEntitie
                ent.EntitieType = "ELLIPSE"
                ent.Ellipse = pline
                ent.Color = pline.Color
                ent.Layer = pline.Layer
                Entities.Add(ent)
            End If

        End While
        pos = posin

        While pos <> -1
            ' INSERT rows produce no entity of their own; ReadInsert appends the referenced
            ' block's entities instead.
            pos = FileRows.FindIndex(pos + 1, posend - pos - 1, Function(p) (p.GroupCode = 0 And p.Value = "INSERT"))
            If pos <> -1 Then
                ReadInsert(pos, posend)
            End If

        End While
    End Sub
    ''' <summary>
    ''' Converts an LWPOLYLINE into a point list. Straight segments add their end vertex, and bulged
    ''' segments are replaced by the points from Utility.Arc2PointsAndBulge. A closed flag adds a
    ''' final closing segment.
    ''' </summary>
    Private Function ReadLwPolyLine(ByVal i As Long, ByVal f As Long) As DXFLwPolyLine
        Dim sp As New DXFLwPolyLine
        ' f is narrowed to the next group 0 row, so the layer, colour and flag lookups only see
        ' this entity's own rows.
        f = FileRows.FindIndex(i + 1, f - i, Function(p) (p.GroupCode = 0))
        Dim posint As Long = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 8))
        If posint <> -1 Then
            sp.Layer = FileRows(posint).Value
        End If

        posint = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 62))

        ' This colour rule is shared by every entity reader. A group 62 with absolute value below
        ' 256 picks from the palette; otherwise the colour of the layer with the same name is
        ' used; if no such layer exists, Color is left unset. For example, 62 = -3 gives
        ' lstColor(3), while 62 = 256 takes the layer colour.
        If posint <> -1 AndAlso Math.Abs(Val(FileRows(posint).Value)) < 256 Then
            sp.Color = lstColor(Math.Abs(Val(FileRows(posint).Value)))
        Else
            Dim lay = Layers.Find(Function(p) p.LayerName = sp.Layer)
            If lay IsNot Nothing Then
                sp.Color = lay.LayerColor
            End If
        End If
        Dim posFlag = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 70))
        Dim CloseFlag As Boolean
        If posFlag <> -1 Then
            ' Only the values 1 and 129 mark the polyline as closed; any other flag value leaves
            ' CloseFlag False.
            If FileRows(posFlag).Value = 1 Or FileRows(posFlag).Value = 129 Then
                CloseFlag = True
            End If
        End If
        ' The vertex count comes from the first group 90 row; if there is none, the index is -1
        ' and reading it throws.
        Dim count As Long = CLng(FileRows(FileRows.FindIndex(i, Function(p) (p.GroupCode = 90))).Value)
        Dim jj As Integer = 0
        Dim vert1X As Double = 0
        Dim vert1Y As Double = 0
        Dim vert2X As Double = 0
        Dim vert2Y As Double = 0
        ' bulge carries the pending bulge of the vertex held in vert1 into the next iteration,
        ' where it becomes an arc ending at the newly read vertex.
        Dim bulge As Double = 0
        While jj < count
            ' Each vertex is read as its next group 10 row followed by the next group 20 row.
            i = FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 10))
            jj += 1
            vert2X = Val(FileRows(i).Value)
            i = FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 20))
            vert2Y = Val(FileRows(i).Value)
            Dim arcAdded As Boolean = False
            ' A bulge left from the previous step means the segment from vert1 to vert2 is an arc,
            ' so its points replace the plain vertex.
            If bulge <> 0 Then
                Dim pp = Utility.Arc2PointsAndBulge(New Point(vert1X, vert1Y), New Point(vert2X, vert2Y), bulge)
                sp.Vertex.InsertRange(sp.Vertex.Count, pp)
                arcAdded = True
                bulge = 0
            End If
            ' Only the two rows right after the Y value are checked for group 42; if both match,
            ' the second wins. A bulge further down is not read, and the segment counts as
            ' straight.
            If FileRows(i + 1).GroupCode = 42 Then bulge = Val(FileRows(i + 1).Value)
            If FileRows(i + 2).GroupCode = 42 Then bulge = Val(FileRows(i + 2).Value)
            If bulge = 0 Then
                If arcAdded = False Then
                    ' A straight vertex is skipped when Utility.Distanza to the last stored point
                    ' is not above 0, so repeated coordinates are not stored twice.
                    If sp.Vertex.Count = 0 OrElse Utility.Distanza(sp.Vertex(sp.Vertex.Count - 1), New Point(vert2X, vert2Y)) > 0 Then
                        sp.Vertex.Add(New Point(vert2X, vert2Y))
                    End If
                End If

            Else
                ' With a bulge and vertices left, the next vertex is read ahead into vert1 and jj
                ' advances, so one iteration can use two vertices. Example: A(0,0), B(10,0) with
                ' bulge 1, C(10,10). Iteration 1 stores A. Iteration 2 reads B, reads C ahead (jj
                ' = 3) and appends the arc B to C, which ends the loop.
                If jj <> count Then
                    i = FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 10))
                    vert1X = Val(FileRows(i).Value)
                    jj += 1
                    i = FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 20))
                    vert1Y = Val(FileRows(i).Value)
                    If Utility.Distanza(New Point(vert1X, vert1Y), New Point(vert2X, vert2Y)) > 0 Then
                        Dim pp = Utility.Arc2PointsAndBulge(New Point(vert2X, vert2Y), New Point(vert1X, vert1Y), bulge)
                        If arcAdded Then pp.RemoveAt(0)
                        'qui se non leggio l'ultimo vertice e connetto il primo aggiungo circa un vertice
                        sp.Vertex.InsertRange(sp.Vertex.Count, pp)
                    End If
                    ' This is the bulge of the read-ahead vertex. It stays pending, so the next
                    ' iteration arcs from vert1 to the following vertex.
                    bulge = 0
                    If FileRows(i + 1).GroupCode = 42 Then bulge = Val(FileRows(i + 1).Value)
                    If FileRows(i + 2).GroupCode = 42 Then bulge = Val(FileRows(i + 2).Value)
                End If

            End If

        End While
        ' The closing segment is added only when the first and last stored points differ after
        ' rounding to three decimals; a gap of 0.0004 rounds to 0 and adds nothing. This step
        ' needs at least one stored point, because Vertex(0) is read.
        If CloseFlag Then
            If Math.Round(Utility.Distanza(sp.Vertex(0), sp.Vertex(sp.Vertex.Count - 1)), 3) <> 0 Then
                ' A bulge still pending on the last vertex closes with an arc from vert2 back to
                ' the first point; otherwise the first point is repeated.
                If bulge = 0 Then
                    sp.Vertex.Add(New Point(sp.Vertex(0).X, sp.Vertex(0).Y))
                Else
                    Dim pp = Utility.Arc2PointsAndBulge(New Point(vert2X, vert2Y), New Point(sp.Vertex(0).X, sp.Vertex(0).Y), bulge)
                    sp.Vertex.InsertRange(sp.Vertex.Count, pp) 'inserisco il primo punto preso in 0 sarà aggiunto a 0
                End If
            End If

        End If
        Return sp
    End Function
    ''' <summary>
    ''' Reads a LINE: layer and colour come from the entity's own rows, the start point from groups
    ''' 10/20, and the end point from 11/21.
    ''' </summary>
    Private Function ReadLine(ByVal i As Long, ByVal f As Long) As DXFLine
        Dim sr As New DXFLine
        'modificato 10/09/2012
        f = FileRows.FindIndex(i + 1, f - i, Function(p) (p.GroupCode = 0))
        Dim posint As Long = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 8))
        If posint <> -1 Then
            sr.Layer = FileRows(posint).Value
        End If

        posint = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 62))

        If posint <> -1 AndAlso Math.Abs(Val(FileRows(posint).Value)) < 256 Then
            sr.Color = lstColor(Math.Abs(Val(FileRows(posint).Value)))
        Else
            Dim lay = Layers.Find(Function(p) p.LayerName = sr.Layer)
            If lay IsNot Nothing Then
                sr.Color = lay.LayerColor
            End If
        End If
        ' The coordinate lookups search forward from the entity start without the f bound and take
        ' the first matching rows.
        Dim x As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 10))).Value)
        Dim y As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 20))).Value)
        sr.StartPoint = New Point(x, y)
        x = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 11))).Value)
        y = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 21))).Value)
        sr.EndPoint = New Point(x, y)
        Return sr
    End Function
    ''' <summary>
    ''' Converts a POLYLINE and its VERTEX entities, up to SEQEND, into a point list, using the same
    ''' bulge and closing handling as ReadLwPolyLine.
    ''' </summary>
    Private Function ReadPolyLine(ByVal i As Long, ByVal f As Long) As DXFPolyLine
        Dim sp As New DXFPolyLine
        ' fin is the next group 0 row, so layer, colour and flag are taken only from the POLYLINE
        ' header rows; f is kept for the SEQEND search.
        Dim fin As Long = FileRows.FindIndex(i + 1, f - i, Function(p) (p.GroupCode = 0))
        Dim posint As Long = FileRows.FindIndex(i, fin - i, Function(p) (p.GroupCode = 8))
        If posint <> -1 Then
            sp.Layer = FileRows(posint).Value
        End If

        posint = FileRows.FindIndex(i, fin - i, Function(p) (p.GroupCode = 62))

        If posint <> -1 AndAlso Math.Abs(Val(FileRows(posint).Value)) < 256 Then
            sp.Color = lstColor(Math.Abs(Val(FileRows(posint).Value)))
        Else
            Dim lay = Layers.Find(Function(p) p.LayerName = sp.Layer)
            If lay IsNot Nothing Then
                sp.Color = lay.LayerColor
            End If
        End If
        Dim posFlag = FileRows.FindIndex(i, fin - i, Function(p) (p.GroupCode = 70))
        Dim CloseFlag As Boolean
        If posFlag <> -1 Then
            If FileRows(posFlag).Value = 1 Or FileRows(posFlag).Value = 129 Then
                CloseFlag = True
            End If
        End If
        ' The vertex searches are bounded to rows before this SEQEND. Without a SEQEND before f,
        ' lastPos is -1, the count turns negative and FindIndex throws.
        Dim lastPos = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 0 And p.Value = "SEQEND"))
        Dim vert1X As Double = 0
        Dim vert1Y As Double = 0
        Dim vert2X As Double = 0
        Dim vert2Y As Double = 0
        Dim bulge As Double = 0
        ' noAdd records that the last bulged segment read the next vertex ahead into vert1, so the
        ' closing arc must start from vert1 rather than vert2.
        Dim noAdd As Boolean = False
        While i <> -1
            i = FileRows.FindIndex(i + 1, lastPos - i - 1, Function(p) (p.GroupCode = 0 And p.Value = "VERTEX"))
            If i <> -1 Then
                Dim arcAdded As Boolean = False
                noAdd = False
                i = FileRows.FindIndex(i + 1, lastPos - i - 1, Function(p) (p.GroupCode = 10))
                vert2X = Val(FileRows(i).Value)
                i = FileRows.FindIndex(i + 1, lastPos - i - 1, Function(p) (p.GroupCode = 20))
                vert2Y = Val(FileRows(i).Value)

                If bulge <> 0 Then
                    Dim pp = Utility.Arc2PointsAndBulge(New Point(vert1X, vert1Y), New Point(vert2X, vert2Y), bulge)
                    pp.RemoveAt(0) 'qui non leggo il primo vertice e connetto l'ultimo aggiungendo circa un vertice
                    sp.Vertex.InsertRange(sp.Vertex.Count, pp)
                    arcAdded = True
                    bulge = 0
                End If
                If FileRows(i + 1).GroupCode = 42 Then bulge = Val(FileRows(i + 1).Value)
                If FileRows(i + 2).GroupCode = 42 Then bulge = Val(FileRows(i + 2).Value)
                If bulge = 0 Then
                    If arcAdded = False Then
                        sp.Vertex.Add(New Point(vert2X, vert2Y))
                    End If
                Else
                    ' io saves the position, so that a bulge on the final vertex, with no further
                    ' VERTEX, leaves i on that vertex's Y row.
                    Dim io As Long = i
                    i = FileRows.FindIndex(i + 1, lastPos - i - 1, Function(p) (p.GroupCode = 0 And p.Value = "VERTEX"))
                    If i <> -1 Then
                        i = FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 10))
                        vert1X = Val(FileRows(i).Value)
                        i = FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 20))
                        vert1Y = Val(FileRows(i).Value)
                        Dim pp = Utility.Arc2PointsAndBulge(New Point(vert2X, vert2Y), New Point(vert1X, vert1Y), bulge)
                        If arcAdded Then pp.RemoveAt(0)
                        'qui non leggo l'ultimo vertice e connetto il primo aggiungendo circa un vertice
                        sp.Vertex.InsertRange(sp.Vertex.Count, pp)
                        noAdd = True
                    Else
                        i = io
                    End If

                End If
                ' Rereads the bulge after the current row. After a read-ahead, this is the bulge
                ' of that vertex, pending for the next iteration. On the final vertex, it is the
                ' bulge kept for the closing arc.
                bulge = 0
                If FileRows(i + 1).GroupCode = 42 Then bulge = Val(FileRows(i + 1).Value)
                If FileRows(i + 2).GroupCode = 42 Then bulge = Val(FileRows(i + 2).Value)


            End If

        End While
        If CloseFlag Then
            If Math.Round(Utility.Distanza(sp.Vertex(0), sp.Vertex(sp.Vertex.Count - 1)), 3) <> 0 Then
                If bulge = 0 Then
                    sp.Vertex.Add(New Point(sp.Vertex(0).X, sp.Vertex(0).Y))
                Else
                    ' After a read-ahead, the last vertex consumed is in vert1, so it becomes the
                    ' start of the closing arc.
                    If noAdd Then
                        vert2X = vert1X
                        vert2Y = vert1Y
                    End If
                    Dim pp = Utility.Arc2PointsAndBulge(New Point(vert2X, vert2Y), New Point(sp.Vertex(0).X, sp.Vertex(0).Y), bulge)
                    sp.Vertex.InsertRange(sp.Vertex.Count, pp) 'inserisco il primo punto preso in 0 sarà aggiunto a 0
                End If
            End If


        End If
        Return sp
    End Function
    ''' <summary>
    ''' Samples an ELLIPSE into points. It uses the centre from 10/20, the axis endpoint from 11/21,
    ''' the ratio from 40 and the start and end parameters from 41/42.
    ''' </summary>
    Private Function ReadEllipse(ByVal i As Long, ByVal f As Long) As DXFEllipse
        Dim sp As New DXFEllipse
        f = FileRows.FindIndex(i + 1, f - i, Function(p) (p.GroupCode = 0))
        Dim posint As Long = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 8))
        If posint <> -1 Then
            sp.Layer = FileRows(posint).Value
        End If

        posint = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 62))

        If posint <> -1 AndAlso Math.Abs(Val(FileRows(posint).Value)) < 256 Then
            sp.Color = lstColor(Math.Abs(Val(FileRows(posint).Value)))
        Else
            Dim lay = Layers.Find(Function(p) p.LayerName = sp.Layer)
            If lay IsNot Nothing Then
                sp.Color = lay.LayerColor
            End If
        End If
        Dim x As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 10))).Value)
        Dim y As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 20))).Value)
        'rotazione dell'ellisse di default 0 
        Dim xfin As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 11))).Value)

        Dim yfin As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 21))).Value)
        Dim isCircle As Boolean = False
        Dim majorAxis As Double
        ' Only the x component of the axis endpoint decides orientation. If it is 0 to six
        ' decimals, the major axis is taken as vertical; otherwise it is horizontal. The full axis
        ' is twice the component: 11 = 5 gives majorAxis 10, and with ratio 0.5 minorAxis is 5.
        If Math.Round(xfin, 6) = 0 Then
            'si tratta di una circonferenza
            majorAxis = 2 * Math.Abs(yfin)
            isCircle = True
        Else
            majorAxis = 2 * Math.Abs(xfin)
        End If
        Dim ratio As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 40))).Value)
        Dim minorAxis As Double = ratio * majorAxis
        Dim startPar As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 41))).Value)
        Dim endPar As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 42))).Value)
        'Asse minore dell'ellisse = Asse maggiore * AxisRatio (è la proporzione)
        'n vertici dell'ellisse
        startPar = Math.Atan2(Math.Sin(startPar) * ratio, Math.Cos(startPar))
        ' Each parameter goes through Atan2(sin * ratio, cos), is shifted by π and is turned into
        ' degrees. With start 0 and end 2π, start becomes 180 and end comes out just under 180, so
        ' the end gets 360 added below, giving a full 360° sweep.
        endPar = Math.Atan2(Math.Sin(endPar) * ratio, Math.Cos(endPar))
        startPar = startPar + Math.PI
        endPar = endPar + Math.PI
        endPar = endPar * 180 / Math.PI
        startPar = startPar * 180 / Math.PI
        If endPar < startPar Then endPar += 360
        ' One vertex per whole degree plus one, so a 360° sweep gives 361. Sweeps under 2° would
        ' give 1 or 2 vertices and are raised to 10.
        Dim NumberVertex As Integer = Int(Math.Abs(endPar - startPar) / 1) + 1
        If NumberVertex < 3 Then NumberVertex = 10
        Dim vstep As Double = (endPar - startPar) / NumberVertex
        Dim asseX As Double
        Dim asseY As Double
        If isCircle Then
            asseY = majorAxis
            asseX = minorAxis
        Else
            asseY = minorAxis
            asseX = majorAxis
        End If
        ' The loop adds NumberVertex - 1 points at startPar + vstep * i, reusing the parameter i
        ' as its counter. The exact end point is appended afterwards, giving NumberVertex points
        ' in total.
        For i = 0 To NumberVertex - 2
            Dim p = Utility.EllipsPointAt35(asseX, asseY, startPar + vstep * i)
            sp.Points.Add(New Point(x + p.X, y + p.Y))

        Next
        Dim pfin = Utility.EllipsPointAt35(asseX, asseY, endPar)
        sp.Points.Add(New Point(x + pfin.X, y + pfin.Y))
        Return sp
    End Function
    ''' <summary>
    ''' Samples an ARC into points. It uses the centre from 10/20, the radius from 40, and the start
    ''' and end angles in degrees from 50/51.
    ''' </summary>
    Private Function ReadArc(ByVal i As Long, ByVal f As Long) As DXFArc
        Dim sa As New DXFArc
        f = FileRows.FindIndex(i + 1, f - i, Function(p) (p.GroupCode = 0))
        Dim posint As Long = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 8))
        If posint <> -1 Then
            sa.Layer = FileRows(posint).Value
        End If

        posint = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 62))

        If posint <> -1 AndAlso Math.Abs(Val(FileRows(posint).Value)) < 256 Then
            sa.Color = lstColor(Math.Abs(Val(FileRows(posint).Value)))
        Else
            Dim lay = Layers.Find(Function(p) p.LayerName = sa.Layer)
            If lay IsNot Nothing Then
                sa.Color = lay.LayerColor
            End If
        End If
        Dim x As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 10))).Value)
        Dim y As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 20))).Value)
        Dim r As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 40))).Value)
        Dim startangle As Double = NormalizeAngle(Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 50))).Value))
        Dim endangle As Double = NormalizeAngle(Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 51))).Value))
        ' An arc crossing zero is unwrapped: start 350 and end 10 become end 370, a 20° sweep.
        If endangle < startangle Then
            endangle += 360
        End If
        ' A 20° sweep gives 21 vertices with vstep 20/21. The loop adds 20 points, and the exact
        ' end angle adds the 21st.
        Dim NumberVertex As Integer = Int(Math.Abs(endangle - startangle) / 1) + 1
        If NumberVertex < 3 Then NumberVertex = 10
        Dim espangle As Double = Math.Abs(endangle - startangle)
        Dim vstep As Double = espangle / NumberVertex
        For i = 0 To NumberVertex - 2
            sa.Points.Add(Utility.getPointAtAngle(New Point(x, y), r, startangle + vstep * i, -1))
        Next
        sa.Points.Add(Utility.getPointAtAngle(New Point(x, y), r, endangle, -1))
        Return sa
    End Function
    ''' <summary>
    ''' Folds any angle into the range 0 to below 360, and maps NaN or infinity to 0. Mod keeps the
    ''' sign of its left operand, so -30 becomes -30 and then 330, while 725 becomes 5.
    ''' </summary>
    Private Shared Function NormalizeAngle(ByVal a As Double) As Double
        If Double.IsNaN(a) OrElse Double.IsInfinity(a) Then Return 0
        a = a Mod 360
        If a < 0 Then a += 360
        Return a
    End Function
    ''' <summary>
    ''' Samples a CIRCLE as 361 points, from 360° down to 0° in 1° steps. Both ends are included and
    ''' fall on the same spot, so the outline closes.
    ''' </summary>
    Private Function ReadCircle(ByVal i As Long, ByVal f As Long) As DXFCircle
        Dim sc As New DXFCircle
        f = FileRows.FindIndex(i + 1, f - i, Function(p) (p.GroupCode = 0))
        Dim posint As Long = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 8))
        If posint <> -1 Then
            sc.Layer = FileRows(posint).Value
        End If

        posint = FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 62))

        If posint <> -1 AndAlso Math.Abs(Val(FileRows(posint).Value)) < 256 Then
            sc.Color = lstColor(Math.Abs(Val(FileRows(posint).Value)))
        Else
            Dim lay = Layers.Find(Function(p) p.LayerName = sc.Layer)
            If lay IsNot Nothing Then
                sc.Color = lay.LayerColor
            End If
        End If
        Dim x As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 10))).Value)
        Dim y As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 20))).Value)
        Dim r As Double = Val(FileRows(FileRows.FindIndex(i + 1, Function(p) (p.GroupCode = 40))).Value)
        For angle As Double = 360 To 0 Step -1
            sc.Points.Add(Utility.getPointAtAngle(New Point(x, y), r, angle, -1))
        Next
        Return sc
    End Function
    ''' <summary>
    ''' Resolves an INSERT. The block name is the first group 2 row in the range from i to f - 1.
    ''' </summary>
    Private Sub ReadInsert(ByVal i As Long, ByVal f As Long)
        '        Code Descrizione
        '0 INSERT
        '2 Block name. The casing must match that of the block name in the BLOCKS section of the drawing.
        'varie coordinate definiscono il riposizionamento e il ridimensionamento per ora deludibili
        Dim Name As String = FileRows(FileRows.FindIndex(i, f - i, Function(p) (p.GroupCode = 2))).Value
        'read the block with his name
        Dim bl As DXFBlock = Blocks.Find(Function(p) p.BlockName = Name)
        ' An INSERT whose name matches no stored block adds nothing.
        If bl Is Nothing Then Exit Sub
        ' The block's entities are appended exactly as stored, with no offset or scale applied, so
        ' each INSERT of the same block adds its entities again.
        For Each ent In bl.Entities
            Entities.Add(ent)
        Next

    End Sub
    ''' <summary>
    ''' Returns the rectangle around every stored point: line endpoints, polyline vertices, and the
    ''' sampled arc, circle and ellipse points. Entity types outside this Select are ignored.
    ''' </summary>
    Public Function Bounds() As Windows.Rect
        ' These starting extremes mean an empty Entities list yields a rectangle from -10,000,000
        ' to 10,000,000 on both axes, because Rect orders the two corners.
        Dim minX As Double = 10000000
        Dim minY As Double = 10000000
        Dim maxX As Double = -10000000
        Dim maxY As Double = -10000000
        For Each ent As DXFEntitie In Entities
            Select Case ent.EntitieType
                Case "LINE" : minX = Math.Min(Math.Min(minX, ent.Line.StartPoint.X), ent.Line.EndPoint.X) : minY = Math.Min(Math.Min(minY, ent.Line.StartPoint.Y), ent.Line.EndPoint.Y) : maxX = Math.Max(Math.Max(maxX, ent.Line.StartPoint.X), ent.Line.EndPoint.X) : maxY = Math.Max(Math.Max(maxY, ent.Line.StartPoint.Y), ent.Line.EndPoint.Y)
                Case "POLYLINE"
                    For Each vert In ent.PolyLine.Vertex : minX = Math.Min(minX, vert.X) : minY = Math.Min(minY, vert.Y) : maxX = Math.Max(maxX, vert.X) : maxY = Math.Max(maxY, vert.Y) : Next
                Case "LWPOLYLINE"
                    For Each vert In ent.LwPolyLine.Vertex : minX = Math.Min(minX, vert.X) : minY = Math.Min(minY, vert.Y) : maxX = Math.Max(maxX, vert.X) : maxY = Math.Max(maxY, vert.Y) : Next

                Case "CIRCLE"
                    For Each vert In ent.Circle.Points : minX = Math.Min(minX, vert.X) : minY = Math.Min(minY, vert.Y) : maxX = Math.Max(maxX, vert.X) : maxY = Math.Max(maxY, vert.Y) : Next
                Case "ARC"
                    For Each vert In ent.Arc.Points : minX = Math.Min(minX, vert.X) : minY = Math.Min(minY, vert.Y) : maxX = Math.Max(maxX, vert.X) : maxY = Math.Max(maxY, vert.Y) : Next
                Case "ELLIPSE"
                    For Each vert In ent.Ellipse.Points : minX = Math.Min(minX, vert.X) : minY = Math.Min(minY, vert.Y) : maxX = Math.Max(maxX, vert.X) : maxY = Math.Max(maxY, vert.Y) : Next

            End Select
        Next

        ' Rect(Point, Point) builds the smallest rectangle that contains both points, so the
        ' minimum and maximum corners can be passed in either order.
        Return New Rect(New Point(minX, minY), New Point(maxX, maxY))
    End Function
End Class
End Namespace
