Imports System.Windows
Imports System.Windows.Media
<Serializable()> _
Public Class F000
    'Contiene la parte Geometrica del pannello di tipo F000.

    Public Shared Property ConvertFact As Double 'reale 

    'Dimensioni Esterne del Pannello
    Public Property Width As Double
    Public Property Height As Double
    Public Property Position As Point

    'In tale lista vengono inserite 
    'dalla più esterna alla più interna
    Public Property PathGeo As New List(Of PathGeometry)
    'Nella prima la più esterna e nell'ultima la più interna
    Public Property Distances As New List(Of Double)

    Public Property WithParameters As Boolean = True

    Public Property Cuttable As Boolean = True

    Public Property LargeVG As Boolean = False

    Public Property UseSeXSeY As Boolean = True

    '--- SEZIONE dedicata per la gestione della Corner ---
    '---  impostarla con il percorso del corner         ---
    '---  in caso di angolo lageo inserire il secondo   ---

    '  corner originale 
    Private Property _OriginalCornerPath As PathGeometry

    '  corner originale
    Property P1 As Double
    Property P2 As Double

    '  corner originale
    Public Property OriginalCornerPath() As PathGeometry
        Get
            Return _OriginalCornerPath
        End Get
        Set(ByVal value As PathGeometry)
            Try
                _OriginalCornerPath = value.Clone
                OriginalCornerSize = New Size(_OriginalCornerPath.Bounds.Width, _OriginalCornerPath.Bounds.Height)
            Catch ex As Exception
            End Try
        End Set
    End Property

    'corner originale con dimensioni originali
    Private OriginalCornerSize As Size

    'corner dimensionato e corrispondente al primo layer      
    Public ActualCornerPath As PathGeometry

    '--- fine sezione dedicata gestione corner ---

    'CONSTRUCTORE - Inizializzazione della classe
    Public Sub New()
        'Empty
    End Sub

    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal CornerW As Double,
                   ByVal CornerH As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double))

        Me.Width = W
        Me.Height = H

        ' No corner is loaded here, so the panel is drawn only by a later Redraw that gets one.
        If Me.OriginalCornerPath IsNot Nothing Then Call Redraw(W, H, CornerW, CornerH, Me.OriginalCornerPath, NLayer, Distances)
    End Sub

    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal CornerW As Double,
                   ByVal CornerH As Double,
                   ByVal NLayer As Integer,
                   ByVal FileName As String,
                   ByVal Distances As List(Of Double))

        Me.Width = W
        Me.Height = H

        Call LoadCornerPathFromFile(FileName)

        Call Redraw(W, H, CornerW, CornerH, Me.OriginalCornerPath, NLayer, Distances)
    End Sub

    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal CornerW As Double,
                   ByVal CornerH As Double,
                   ByVal NLayer As Integer,
                   ByVal Distances As List(Of Double),
                   ByVal ox As Double, ByVal oy As Double)

        Me.Width = W
        Me.Height = H

        If Me.OriginalCornerPath IsNot Nothing Then Call Redraw(W, H, CornerW, CornerH, Me.OriginalCornerPath, NLayer, Distances, ox, oy)
    End Sub

    Public Sub New(ByVal W As Double,
                   ByVal H As Double,
                   ByVal CornerW As Double,
                   ByVal CornerH As Double,
                   ByVal NLayer As Integer,
                   ByVal FileName As String,
                   ByVal Distances As List(Of Double),
                   ByVal ox As Double, ByVal oy As Double)

        Me.Width = W
        Me.Height = H

        Call LoadCornerPathFromFile(FileName)

        Call Redraw(W, H, CornerW, CornerH, Me.OriginalCornerPath, NLayer, Distances, ox, oy)
    End Sub

    'REDRAW - Ridisegna il tutto utilizzando anche la trasformazione per la Corner
    Public Sub Redraw(ByVal W As Double,
                      ByVal H As Double,
                      ByVal CornerW As Double,
                      ByVal CornerH As Double,
                      ByVal OriginalCorner As PathGeometry,
                      ByVal NLayer As Integer,
                      ByVal DistancesVal As List(Of Double),
                      Optional ByVal Ox As Double = 0,
                      Optional ByVal Oy As Double = 0)

        'assegnazione delle PRORIETA' per le Dimensioni Esterne
        Me.Width = W
        Me.Height = H

        'assegnazione delle PRORIETA' per le Corner
        Me.OriginalCornerPath = OriginalCorner
        Me.OriginalCornerSize = New Size(Me._OriginalCornerPath.Bounds.Width, Me._OriginalCornerPath.Bounds.Height)

        ' The corner keeps its file size only when both values are -1. The size is rounded to two
        ' decimals, e.g. 12.3456 becomes 12.35.
        If CornerW = -1 And CornerH = -1 Then
            CornerW = Format(Me.OriginalCornerSize.Width, "0.00")
            CornerH = Format(Me.OriginalCornerSize.Height, "0.00")
        End If

        Me.P1 = CornerW
        Me.P2 = CornerH

        'SVUOTO la Lista
        Me.PathGeo.Clear()

        'LIST dei vertici del pannello ridimensionato
        Dim VertexList As New List(Of Point)
        Dim VertexListM02 As New List(Of Point)

        '         SEZIONE ridimensionamento dello ANGOLO       
        'trasformazione di ripsacimazione sull'angolo trasla del valore offsetter       
        '     geometrico il punto iniziale anch' esso tradotto di offsetter rispetot all'origine
        Dim T1 As New ScaleTransform(CornerW / Me.OriginalCornerSize.Width,
                                         CornerH / Me.OriginalCornerSize.Height)

        ' ActualCornerPath must be set before the outline is built, because Sporgenza and Offset
        ' read it on every call.
        Me.ActualCornerPath = TrasformGeo.TrasformPathGeometry(Me.OriginalCornerPath, T1)

        '         SEZIONE costruzione del perimetrale            
        'crea il layer 0 compiendolo intorno a partire dall'angolo in alto a sinistra
        'su cui verrà poi in seguito inserita la figura geometrica ripsacimata con le corner

        ' Inizo a costruire il perimetro del LAYER 0
        Dim F01 As New PathFigure
        F01.StartPoint = New Point(Sporgenza.Width, Sporgenza.Height + Offset.Height)
        F01.Segments.Add(New LineSegment(New Point(Sporgenza.Width, Sporgenza.Height + H - Offset.Height), True))

        Dim V0 As New Point(Sporgenza.Width, Sporgenza.Height + H - Offset.Height)
        ' Only the first figure of the corner is used, and every segment in it must be a
        ' LineSegment, otherwise DirectCast throws. Both file loaders add only LineSegments.
        For i = 0 To Me.ActualCornerPath.Figures(0).Segments.Count - 1
            F01.Segments.Add(New LineSegment(New Point(DirectCast(Me.ActualCornerPath.Figures(0).Segments(i), LineSegment).Point.X + V0.X,
                                                       DirectCast(Me.ActualCornerPath.Figures(0).Segments(i), LineSegment).Point.Y + V0.Y), True))
        Next
        F01.Segments.Add(New LineSegment(New Point(Sporgenza.Width + W - Offset.Width, Sporgenza.Height + H), True))

        Dim P1 As PathGeometry = TrasformGeo.MirrorOnXAxisGeometry(Me.ActualCornerPath.Clone, 0)
        V0 = New Point(Sporgenza.Width + W, Sporgenza.Height + H - Offset.Height)
        ' Runs the X-mirrored corner backwards so it follows the perimeter direction. Its last
        ' point (index Count-1) is left out, and its start point is appended instead by the next
        ' statement.
        For i = P1.Figures(0).Segments.Count - 2 To 0 Step -1
            F01.Segments.Add(New LineSegment(New Point(DirectCast(P1.Figures(0).Segments(i), LineSegment).Point.X + V0.X,
                                                       DirectCast(P1.Figures(0).Segments(i), LineSegment).Point.Y + V0.Y), True))
        Next
        F01.Segments.Add(New LineSegment(New Point(P1.Figures(0).StartPoint.X + V0.X,
                                                   P1.Figures(0).StartPoint.Y + V0.Y), True))

        F01.Segments.Add(New LineSegment(New Point(Sporgenza.Width + W, Sporgenza.Height + Offset.Height), True))

        P1 = TrasformGeo.MirrorOnYAxisGeometry(P1.Clone, 0)
        V0 = New Point(Sporgenza.Width + W, Sporgenza.Height + Offset.Height)
        For i = 0 To P1.Figures(0).Segments.Count - 1
            F01.Segments.Add(New LineSegment(New Point(DirectCast(P1.Figures(0).Segments(i), LineSegment).Point.X + V0.X,
                                                       DirectCast(P1.Figures(0).Segments(i), LineSegment).Point.Y + V0.Y), True))
        Next
        F01.Segments.Add(New LineSegment(New Point(Sporgenza.Width + Offset.Width, Sporgenza.Height), True))

        P1 = TrasformGeo.MirrorOnYAxisGeometry(Me.ActualCornerPath.Clone, 0)
        V0 = New Point(Sporgenza.Width, Sporgenza.Height + Offset.Height)
        ' Same reverse walk as on the right side, for the Y-mirrored copy of the corner on the
        ' top-left. The appended start point ends the outline.
        For i = P1.Figures(0).Segments.Count - 2 To 0 Step -1
            F01.Segments.Add(New LineSegment(New Point(DirectCast(P1.Figures(0).Segments(i), LineSegment).Point.X + V0.X,
                                                       DirectCast(P1.Figures(0).Segments(i), LineSegment).Point.Y + V0.Y), True))
        Next
        F01.Segments.Add(New LineSegment(New Point(P1.Figures(0).StartPoint.X + V0.X,
                                                   P1.Figures(0).StartPoint.Y + V0.Y), True))

        Dim PathG01 As New PathGeometry
        PathG01.Figures.Add(F01)

        'Aggiungo il LAYER 0 nella Lista
        Me.PathGeo.Add(PathG01)

        'Inizializzazione della LISTa coi punti del Layer 1
        VertexList.Clear()
        VertexList.Add(PathG01.Figures(0).StartPoint)
        For i = 0 To PathG01.Figures(0).Segments.Count - 2
            VertexList.Add(DirectCast(PathG01.Figures(0).Segments(i), LineSegment).Point)
        Next

        Dim Di As Double
        ' Layer 1 lies DistancesVal(0) inside layer 0. With more than one layer the list needs at
        ' least one item.
        If NLayer > 1 Then
            Di = DistancesVal(0)
        End If
        'SEZIONE Costruzione dei Layer Successivi
        'aggiunzione dei restanti layer offsettando di una certa distanza quello interno           
        ' fino ad arrivare al numeor di layer richiesti dall'utente e calcolando le relative
        '     distanze se specificate che possani sovrapporre le corner solo in caso che l'utente
        '     voglia piegare il pannello 
        For i = 1 To NLayer - 1
            'Costruzione del nuovo LAYER a ritroso partendo dal terzultimo
            'assegnamento di tale LAYER ALLA LISTA
            Me.PathGeo.Add(Varie.OutLine(PathG01, Di))
            ' On the last pass the index can exceed the list. The catch then keeps Di, so a short
            ' list repeats the last total.
            Try
                Di = Di + DistancesVal(i)
            Catch ex As Exception
            End Try
        Next

        ' The move by (Ox, Oy) comes only after every layer has been derived from the unmoved
        ' layer 0.
        If (Not Ox = 0) Or (Not Oy = 0) Then
            For i = 0 To Me.PathGeo.Count - 1
                Call TrasformGeo.AddValToPoint(Me.PathGeo(i), Ox, Oy)
            Next
        End If

        'READD VALUES
        Me.Distances = DistancesVal
        ' Position is set to the top-left of the innermost layer, written straight to the backing
        ' field.
        Me._Position = New Point(Me.PathGeo(Me.PathGeo.Count - 1).Bounds.Left,
                                 Me.PathGeo(Me.PathGeo.Count - 1).Bounds.Top)
    End Sub

    ' metodo per il calcolo dell' Sporgenza del filo interno dell'angolo rispetto
    '     al punto geometrico iniziale dell'angolo 
    Private Function Sporgenza() As Size

        Dim SW1 As Double
        If Me.ActualCornerPath.Figures(0).StartPoint.X > Me.ActualCornerPath.Bounds.Left Then
            SW1 = Me.ActualCornerPath.Figures(0).StartPoint.X - Me.ActualCornerPath.Bounds.Left
        End If

        Dim SH1 As Double
        If DirectCast(Me.ActualCornerPath.Figures(0).Segments(Me.ActualCornerPath.Figures(0).Segments.Count - 1), LineSegment).Point.Y < Me.ActualCornerPath.Bounds.Bottom Then
            SH1 = Me.ActualCornerPath.Bounds.Bottom - DirectCast(Me.ActualCornerPath.Figures(0).Segments(Me.ActualCornerPath.Figures(0).Segments.Count - 1), LineSegment).Point.Y
        End If

        Return New Size(SW1, SH1)
    End Function

    ' metodo per il calcolo dello scostamento del filo interno dell'angolo rispetto
    '     al punto geometrico iniziale dell'angolo 
    Private Function Offset() As Size
        Dim SW2 As Double
        If DirectCast(Me.ActualCornerPath.Figures(0).Segments(Me.ActualCornerPath.Figures(0).Segments.Count - 1), LineSegment).Point.X > Me.ActualCornerPath.Figures(0).StartPoint.X Then
            SW2 = DirectCast(Me.ActualCornerPath.Figures(0).Segments(Me.ActualCornerPath.Figures(0).Segments.Count - 1), LineSegment).Point.X - Me.ActualCornerPath.Figures(0).StartPoint.X
        End If

        Dim SH2 As Double
        If DirectCast(Me.ActualCornerPath.Figures(0).Segments(Me.ActualCornerPath.Figures(0).Segments.Count - 1), LineSegment).Point.Y > Me.ActualCornerPath.Figures(0).StartPoint.Y Then
            SH2 = DirectCast(Me.ActualCornerPath.Figures(0).Segments(Me.ActualCornerPath.Figures(0).Segments.Count - 1), LineSegment).Point.Y - Me.ActualCornerPath.Figures(0).StartPoint.Y
        End If
        Return New Size(SW2, SH2)
    End Function

    ''' <summary>
    ''' Requires Redraw to have filled PathGeo. Example: outer width 500, inner width 480 and
    ''' Sporgenza width 2 give 24.
    ''' </summary>
    Public Function OffsetGlobalInternalSize() As System.Windows.Size
        Return New System.Windows.Size(Math.Abs(Me.PathGeo(0).Bounds.Width - Me.PathGeo(Me.PathGeo.Count - 1).Bounds.Width) + Me.Sporgenza.Width * 2,
                                       Math.Abs(Me.PathGeo(0).Bounds.Height - Me.PathGeo(Me.PathGeo.Count - 1).Bounds.Height) + Me.Sporgenza.Height * 2)
    End Function

    ''' <summary>
    ''' Gives the distance between the top-left corners of the outer and inner layers, e.g. 100 and
    ''' 110 give 10.
    ''' </summary>
    Public Function OffsetOriginPosition() As System.Windows.Size
        Return New System.Windows.Size(Math.Abs(Me.PathGeo(0).Bounds.TopLeft.X - Me.PathGeo(Me.PathGeo.Count - 1).Bounds.TopLeft.X),
                                       Math.Abs(Me.PathGeo(0).Bounds.TopLeft.Y - Me.PathGeo(Me.PathGeo.Count - 1).Bounds.TopLeft.Y))
    End Function

    'CLONE - Clona una sua istanza
    Public Function clone() As F000
        Dim MyClone As New F000

        MyClone.Width = Me.Width
        MyClone.Height = Me.Height
        MyClone.Position = Me.Position

        MyClone.PathGeo.Clear()
        For i = 0 To Me.PathGeo.Count - 1
            MyClone.PathGeo.Add(Me.PathGeo(i).Clone)
        Next

        MyClone.Distances.Clear()
        For Each l In Me.Distances
            MyClone.Distances.Add(l)
        Next

        ' The setter clones once more, so the clone shares no geometry with this instance.
        MyClone.OriginalCornerPath = Me.OriginalCornerPath.Clone
        MyClone.OriginalCornerSize = Me.OriginalCornerSize

        MyClone.ActualCornerPath = Me.ActualCornerPath.Clone
        MyClone.P1 = Me.P1
        MyClone.P2 = Me.P2

        MyClone.WithParameters = Me.WithParameters
        MyClone.Cuttable = Me.Cuttable
        MyClone.LargeVG = Me.LargeVG
        MyClone.UseSeXSeY = Me.UseSeXSeY

        Return MyClone
    End Function

    'LOAD CORNER FROM FILE - Carica l'angolo da file (PLT e ICA supported)
    Private Sub LoadCornerPathFromFile(ByVal Path As String)

        '  _____________________________________
        ' ----- PLT ---------PLT ----------PLT-
        If Path.ToUpper.EndsWith("PLT") Then
            Dim s0 As String
            Dim MyAdded As Boolean

            Dim nf0 As Integer = FreeFile()

            Dim BufFigur0 As New System.Windows.Media.PathFigure

            FileOpen(nf0, Path, OpenMode.Input)

            Dim X2 As Single
            Dim Y2 As Single

            Try
            Do Until EOF(nf0)

                s0 = LineInput(nf0)
                s0 = s0.Trim

                ' The first line that is not PD, seen after any drawn point, ends parsing. The
                ' figure is kept unless it is a single segment ending on its start point, compared
                ' at three decimals.
                If Not s0.StartsWith("PD") And MyAdded Then
                    If Not BufFigur0.Segments.Count = 1 OrElse
                       (Not Format(BufFigur0.StartPoint.X, "0.000") = Format(DirectCast(BufFigur0.Segments(0), LineSegment).Point.X, "0.000") OrElse
                        Not Format(BufFigur0.StartPoint.Y, "0.000") = Format(DirectCast(BufFigur0.Segments(0), LineSegment).Point.Y, "0.000")) Then

                        'ok
                        Me.OriginalCornerPath = New PathGeometry
                        Me.OriginalCornerPath.Figures.Add(BufFigur0)

                        Me.OriginalCornerSize = New Size(Me._OriginalCornerPath.Bounds.Width,
                                                         Me._OriginalCornerPath.Bounds.Height)

                        ' Moves the corner so it starts at the origin. The size taken above is
                        ' unchanged by the move.
                        Call TrasformGeo.AddValToPoint(Me.OriginalCornerPath, -BufFigur0.StartPoint.X, -BufFigur0.StartPoint.Y)
                        FileClose(nf0)
                        Exit Sub
                    End If
                End If


                If s0.StartsWith("PU") Then
                    ' Splits "PDx y;" at the first space and drops the last character. Example:
                    ' "PD100 200;" gives X 100 and Y 200.
                    Dim I1 As Integer = InStr(s0, " ")
                    Dim NewX As Single = Val(Mid(s0, 3, I1 - 2))
                    Dim NewY As Single = Val(Mid(s0, I1 + 1, s0.Length - I1 - 1))
                    ' NewX * 25.4 / 1016 turns 1016 file units into 25.4 before the unit
                    ' conversion.
                    Dim NewX1 As Single = Varie.ConvertUM("mm", NewX * 25.4 / 1016)
                    Dim NewY1 As Single = Varie.ConvertUM("mm", NewY * 25.4 / 1016)
                    X2 = NewX1
                    Y2 = NewY1
                    BufFigur0 = New System.Windows.Media.PathFigure
                    BufFigur0.IsClosed = False
                    BufFigur0.StartPoint = New Point(X2, Y2)
                End If

                If s0.StartsWith("PD") Then
                    Dim I1 As Integer = InStr(s0, " ")
                    Dim NewX As Single = Val(Mid(s0, 3, I1 - 2))
                    Dim NewY As Single = Val(Mid(s0, I1 + 1, s0.Length - I1 - 1))

                    Dim NewX1 As Single = Varie.ConvertUM("mm", NewX * 25.4 / 1016)
                    Dim NewY1 As Single = Varie.ConvertUM("mm", NewY * 25.4 / 1016)
                    ' Repeated points are skipped, so a figure never gets a zero-length segment.
                    If Not NewX1 = X2 Or Not NewY1 = Y2 Then
                        MyAdded = True
                        Dim oLineSegment As New System.Windows.Media.LineSegment()
                        oLineSegment.Point = New Point(NewX1, NewY1)
                        BufFigur0.Segments.Add(oLineSegment)
                        X2 = NewX1
                        Y2 = NewY1
                    End If
                End If
            Loop
            Catch ex As Exception
                FileClose(nf0)
                Throw
            End Try
            ' Reaching the end of the file without a closing non-PD line sets no corner.
            FileClose(nf0)

            '  _____________________________________
            ' ----- ICA ---------ICA ----------ICA-
        ElseIf Path.ToUpper.EndsWith("ICA") Then
            Dim s0 As String
            Dim CA(400, 8) As Double
            Dim MM As Single
            Dim Nicaf As Integer
            Dim Nica As Integer

            Nicaf = FreeFile()

            FileOpen(Nicaf, Path, OpenMode.Input)
            Try
            ' The first line names the unit in quotes, the next four are skipped, and the sixth
            ' holds the entry count. CA has rows up to 400.
            s0 = LineInput(Nicaf)
            LineInput(Nicaf)
            LineInput(Nicaf)
            LineInput(Nicaf)
            LineInput(Nicaf)
            Nica = LineInput(Nicaf)
            CA(0, 5) = 0
            CA(0, 6) = 0
            ' An unknown unit leaves MM at 0, so every coordinate reads as 0. ConvertFact must be
            ' set before loading.
            If s0 = Chr(34) + "MILLIMETRI" + Chr(34) Then
                MM = 1 / ConvertFact
            End If
            If s0 = Chr(34) + "POLLICI" + Chr(34) Then
                MM = 25.4 / ConvertFact
            End If

            Dim ii As Integer
            Dim i1 As Integer

            ' Each entry takes eight lines. Column 4 is the type and is not scaled; the others are
            ' multiplied by MM.
            For ii = 1 To Nica
                For i1 = 0 To 7
                    Select Case i1
                        Case 0, 2, 5
                            CA(ii, i1) = Val(LineInput(Nicaf)) * MM
                        Case 1, 3, 6
                            CA(ii, i1) = Val(LineInput(Nicaf)) * MM
                        Case 7
                            CA(ii, i1) = Val(LineInput(Nicaf)) * MM
                        Case Else
                            CA(ii, i1) = Val(LineInput(Nicaf))
                    End Select
                Next
            Next
            Catch ex As Exception
                FileClose(Nicaf)
                Throw
            End Try
            FileClose(Nicaf)

            ' Carico inizialmente in figura generatrice di punti 
            ' che farà da traiettoria 
            ' cioè un percorso che contornerà tutto il pannello 
            ' ai cui vertici verrà poi trasformata l' immagine geometrica 
            ' da istanziare nella ContentGeometry secondo i
            ' punti indicati dalla path.
            Dim Bufflm As New PathFigure
            ' Each entry adds its end point (columns 5 and 6). The start columns 0 and 1 are used
            ' only to shape arcs. Types other than 0, 1 and 2 add nothing.
            Bufflm.StartPoint = New Point(0, 0)


            Dim StartAngle As Double
            Dim EndAngle As Double
            Dim PointCentre As Vector


            For i = 1 To Nica
                Dim ca4 As Double = CA(i, 4)
                If ca4 = 0 Then
                    ' Arco di retta
                    Bufflm.Segments.Add(New LineSegment(New Point(CA(i, 5), CA(i, 6)), True))
                ElseIf ca4 = 1 OrElse ca4 = 2 Then
                    ' Arco di cerchio
                    ' per spostare il centro dell' elisse e far partire i segmenti 
                    ' della path di traiettoria dagli estremi dell'elisse 
                    'devo cambiare il segno dell ' angolo rispetto al senso orario.
                    ' Però quando senso orario e rappresentato in avanzo non 
                    ' ottengo l'arco rappresentato in avanzo nello stesso verso psh
                    ' in senso orario.
                    'Cioè  in senso orario sarà antiorario e in senso antiorario sarà orario
                    Dim WidthQuarter As Double = Math.Abs(CA(i, 5) - CA(i, 0))
                    ' An arc is a quarter ellipse whose semi-axes are the X and Y distance between
                    ' the entry's start and end.
                    Dim HeightQuarter As Double = Math.Abs(CA(i, 6) - CA(i, 1))

                    ' The quadrant comes from where the end lies relative to the start. Type 2 and
                    ' type 1 pick opposite centres and sweep directions.
                    If CA(i, 5) > CA(i, 0) And CA(i, 6) < CA(i, 1) Then

                        ' se siamo nel primo quadrante e nella ca.oriepsilon = 2 allora siamo in
                        ' senso orario altrimneti l' arco è tracciato in senso antiorario
                        If ca4 = 2 Then

                            ' traccia in senso orario
                            StartAngle = 180
                            EndAngle = 270
                            PointCentre = New Vector(CA(i, 5), CA(i, 1))

                        Else


                            ' traccia in senso antiorario

                            StartAngle = 90
                            EndAngle = 0
                            PointCentre = New Vector(CA(i, 0), CA(i, 6))
                        End If


                    End If

                    If CA(i, 5) > CA(i, 0) And CA(i, 6) > CA(i, 1) Then
                        If ca4 = 2 Then
                            StartAngle = 270
                            EndAngle = 360
                            PointCentre = New Vector(CA(i, 0), CA(i, 6))
                        Else
                            StartAngle = 180
                            EndAngle = 90
                            PointCentre = New Vector(CA(i, 5), CA(i, 1))
                        End If

                    End If
                    If CA(i, 5) < CA(i, 0) And CA(i, 6) > CA(i, 1) Then
                        If ca4 = 2 Then
                            StartAngle = 0
                            EndAngle = 90
                            PointCentre = New Vector(CA(i, 5), CA(i, 1))
                        Else
                            StartAngle = 270
                            EndAngle = 180
                            PointCentre = New Vector(CA(i, 0), CA(i, 6))
                        End If
                    End If
                    If CA(i, 5) < CA(i, 0) And CA(i, 6) < CA(i, 1) Then
                        If ca4 = 2 Then
                            StartAngle = 90
                            EndAngle = 180
                            PointCentre = New Vector(CA(i, 0), CA(i, 6))
                        Else
                            StartAngle = 360
                            EndAngle = 270
                            PointCentre = New Vector(CA(i, 5), CA(i, 1))
                        End If

                    End If

                    Dim DA As Integer = 3

                    If StartAngle > EndAngle Then
                        DA = -3
                    End If

                    Dim F1 As Integer
                    ' Every sweep spans 90 degrees in steps of 3, giving 31 points, both ends
                    ' included.
                    For F1 = StartAngle To EndAngle Step DA
                        Dim MyP2 As New Point(0, 0)

                        'Ora calcolo i punti dell' ellisse in senso antiorario 
                        MyP2 = Varie.EllipsPointAt(WidthQuarter * 2, HeightQuarter * 2, F1)

                        'Ora devo rimetterci nei punti veri.
                        'ma quello calcolato è rispetto ad un centro dell' elisse
                        'di coordinate 0.0 quindi  me lo trasporto nelle coordinate vere sottraendo
                        MyP2 = Point.Add(MyP2, PointCentre)

                        ''ora aggiungo il punto appena calcolato al tracciato
                        Bufflm.Segments.Add(New LineSegment(MyP2, True))
                    Next
                End If
            Next

            OriginalCornerPath = New PathGeometry
            OriginalCornerPath.Figures.Add(Bufflm)
            OriginalCornerSize = New Size(Me._OriginalCornerPath.Bounds.Width,
                                          Me._OriginalCornerPath.Bounds.Height)


        End If

    End Sub

End Class
