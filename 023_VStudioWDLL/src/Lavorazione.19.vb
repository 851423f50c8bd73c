' Sets machine wait times, raises the blade at the end of a pass, builds the continuous external
' cut lines for one nesting, and merges path geometries. ImpostaTempi starts from tool and machine
' defaults and lets positive values from matching entries of listaMatsDet override them. It then
' sends each of its four values only when it differs from the value last recorded on Machine.
' InizioLavorazionePass and FineLavorazionePass bracket a pass around the shared DaAlzareLama
' flag. DeterminaTagliEsterniContinui turns piece edges in ListaPassDaLavorare into merged
' horizontal and vertical segments, then orders, trims and corrects them.
Imports System.Windows.Threading
Imports System.IO
Imports VStudioClass
Imports VStudioClass.Utility
Imports VStudioClass.EnumClass
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports _0_WPFLibrary

Partial Public Class Lavorazione

    ''' <summary>
    ''' When Fig is Nothing or PrimoAngolo is not -100, the corner blade-down time is used. Lay = -1
    ''' skips the material overrides entirely.
    ''' </summary>
    Public Sub ImpostaTempi(Lay As Integer, Fig As PathFigure, ucode As String)
        If Lay > 0 Then
            SpessoreCartone(MatCode(Lay))
        End If
        Dim TAL_Bmm As Double
        Dim TAL_Amm As Double
        Dim TAT_B_ As Double
        Dim TAT_A As Double

        Dim TutlSP As VStudioClass.Tools

        ' If no tool matches ucode, both blade times stay 0 and only matching cutting parameters
        ' can set them.
        TutlSP = GetToolByCode(ucode)
        If TutlSP IsNot Nothing Then
            If Fig IsNot Nothing AndAlso PrimoAngolo(Fig) = -100 Then
                TAL_Bmm = TutlSP.Tempo_Attesa_Lama_Bassa
            Else
                TAL_Bmm = TutlSP.Tempo_Attesa_Lama_Bassa_Corners
            End If

            TAL_Amm = TutlSP.Tempo_Attesa_Lama_Alta
        End If

        TAT_B_ = Machine.Tempo_Attesa_Testa_Bassa
        TAT_A = Machine.Tempo_Attesa_Testa_Alta

        Dim Spessore As Double
        Dim cutpar As CuttingParameter

        ' Lay = 0 still enters the loop and uses MatCode(0). Only SpessoreCartone above needs Lay
        ' > 0.
        If Lay <> -1 Then
            Dim Mt = MatCode(Lay)
            For Each cutpar In listaMatsDet
                ' Material codes must match ignoring case, but the tool code only has to appear
                ' somewhere inside ucode. The loop never exits early, so a later matching entry
                ' overrides an earlier one field by field.
                If cutpar.MatCode.ToUpper = Mt.ToUpper And ucode.ToUpper.Contains(cutpar.ToolCode.ToUpper) Then


                    If Fig IsNot Nothing AndAlso PrimoAngolo(Fig) = -100 Then
                        If cutpar.TempoAttesaLamaBASSA > 0 Then TAL_Bmm = cutpar.TempoAttesaLamaBASSA
                    Else
                        If cutpar.TempoAttesaLamaBASSACorner > 0 Then TAL_Bmm = cutpar.TempoAttesaLamaBASSACorner
                    End If
                    If cutpar.TempoAttesaLamaALTA > 0 Then TAL_Amm = cutpar.TempoAttesaLamaALTA

                    If cutpar.TempoAttesaTestaBASSA > 0 Then TAT_B_ = cutpar.TempoAttesaTestaBASSA
                    If cutpar.TempoAttesaTestaALTA > 0 Then TAT_A = cutpar.TempoAttesaTestaALTA
                End If
            Next
        End If

        ' The amount added to both blade times comes from LayerToCut, not from Lay. It stays 0
        ' when LayerToCut is not positive.
        If LayerToCut > 0 Then
            Spessore = TempoLamaCartone(MatCode(LayerToCut))
        End If

        '20
        If (TAL_Bmm + Spessore) * _MoltiplicatoreTempi <> Machine.Tempo_Attesa_Lama_Bassa_Impostato Then
            ' Waits for pending instructions before changing the value. Nothing is sent when the
            ' scaled time equals the recorded one, so repeated calls with the same inputs send no
            ' commands.
            AttendiFineIstruzioni()
            ' The sent number is the scaled time times 100. For example, blade-down 0.5, extra
            ' 0.25 and multiplier 1 gives (0.5 + 0.25) * 1 * 100 = 75.
            OutCommand("&20 Q213=" & (_MoltiplicatoreTempi * (TAL_Bmm + Spessore) * 100).ToString.Trim, False)
            ' The recorded value is kept without the factor 100, in the same units used by the
            ' comparison above.
            Machine.Tempo_Attesa_Lama_Bassa_Impostato = ((TAL_Bmm + Spessore)) * _MoltiplicatoreTempi

        End If

        '20
        If (TAL_Amm + Spessore) * _MoltiplicatoreTempi <> Machine.Tempo_Attesa_Lama_Alta_Impostato Then
            AttendiFineIstruzioni()
            ' Blade-up time follows the same rule: scaled by _MoltiplicatoreTempi, with the same
            ' extra amount added.
            OutCommand("&20 Q212=" & (_MoltiplicatoreTempi * (TAL_Amm + Spessore) * 100).ToString.Trim, False)
            Machine.Tempo_Attesa_Lama_Alta_Impostato = ((TAL_Amm + Spessore)) * _MoltiplicatoreTempi
        End If

        '20
        If TAT_B_ <> Machine.Tempo_Attesa_Testa_Bassa_Impostato Then
            AttendiFineIstruzioni()
            ' Head times are neither scaled by _MoltiplicatoreTempi nor increased by the extra
            ' amount; they are sent as the value times 100.
            OutCommand("&20 Q211=" & (TAT_B_ * 100).ToString.Trim, False)
            Machine.Tempo_Attesa_Testa_Bassa_Impostato = TAT_B_
        End If

        '20
        If TAT_A <> Machine.Tempo_Attesa_Testa_Alta_Impostato Then
            AttendiFineIstruzioni()

            OutCommand("&20 Q209=" & (TAT_A * 100).ToString.Trim, False)
            Machine.Tempo_Attesa_Testa_Alta_Impostato = TAT_A
        End If


    End Sub

    ''' <summary>
    ''' Resets per-pass state so that FineLavorazionePass raises nothing unless the pass sets
    ''' DaAlzareLama again.
    ''' </summary>
    Private Sub InizioLavorazionePass()
        DaAlzareLama = False
        PreviousTool = Nothing
    End Sub

    ''' <summary>
    ''' Acts only when DaAlzareLama was set during the pass, using the blade-up time last recorded
    ''' by ImpostaTempi. Clearing the flag at the end makes a second call do nothing.
    ''' GetToolByCode(ToolToCut) must return a tool here.
    ''' </summary>
    Private Sub FineLavorazionePass()
        If DaAlzareLama Then
            ' Extra tools are raised by the position of their base code in ExtraNoTanToolcodes.
            ' Otherwise head 2 is used when UsoTesta2 says so, and head 1 in every other case.
            If Machine.ExtraNoTanToolcodes.Contains(ToolCodeBase(GetToolByCode(ToolToCut).ToolCode)) Then
                AlzaLamaExtraTool(Machine.ExtraNoTanToolcodes.IndexOf(ToolCodeBase(GetToolByCode(ToolToCut).ToolCode)))
            ElseIf UsoTesta2(GetToolByCode(ToolToCut).ToolCode, Nothing) Then
                AlzaLama(Machine.Tempo_Attesa_Lama_Alta_Impostato, 2)
                AlzaTesta(2)
            Else
                AlzaLama(Machine.Tempo_Attesa_Lama_Alta_Impostato, 1)
                AlzaTesta()
            End If
            DaAlzareLama = False
        End If

    End Sub

    ''' <summary>
    ''' Returns the horizontal segments first, then the vertical ones, each with start and arrival
    ''' corrections applied.
    ''' </summary>
    Public Function DeterminaTagliEsterniContinui(ActualNesting As Integer, stazione As Stazioni) As List(Of LineGeometry)
        Dim i As Integer
        Dim j As Integer
        Dim JFound As Boolean
        Dim xi As Double
        Dim xf As Double
        Dim Passdet As New List(Of WPassepartout)
        Dim y As Integer
        Dim curX As Double
        Dim curY As Double
        Dim lstBase As New List(Of LineGeometry)
        Dim lst2 As New List(Of LineGeometry)

        ' First sweep: for each piece of this nesting, take its top edge and then its bottom edge
        ' as candidate horizontal lines.
        For i = 0 To ListaPassDaLavorare.Count - 1
            Dim pass As WPassepartout = ListaPassDaLavorare.Item(i)
            If pass.CodNesting <> ActualNesting Then Continue For

            For y = 0 To 1
                If y = 0 Then
                    curX = Math.Round(pass.Origin.X, 4)
                    curY = Math.Round(pass.Origin.Y + pass.Height, 4)
                Else
                    curX = Math.Round(pass.Origin.X, 4)
                    curY = Math.Round(pass.Origin.Y, 4)
                End If

                JFound = False
                ' A Y already covered by a produced line is skipped, so each height is processed
                ' once.
                For j = 0 To lst2.Count - 1
                    If Math.Round(lst2.Item(j).StartPoint.Y, 4) = Math.Round(curY, 4) Then
                        JFound = True
                        Exit For
                    End If
                Next

                ' Y = 0 is skipped whenever TipoBloccaggi is not "NONE".
                If Math.Round(curY, 4) = 0 And Machine.TipoBloccaggi <> "NONE" Then
                    JFound = True

                End If

                If JFound = True Then Continue For



                ' Gathers every piece of the nesting whose top or bottom edge lies on this Y,
                ' whichever edge triggered the search.
                Passdet.Clear()
                For Each pd As WPassepartout In ListaPassDaLavorare
                    If pd.CodNesting <> ActualNesting Then Continue For
                    If Math.Round(pd.Origin.Y, 4) = Math.Round(curY, 4) Or Math.Round(pd.Origin.Y + pd.Height, 4) = Math.Round(curY, 4) Then
                        Passdet.Add(pd)
                    End If
                Next

                Passdet.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout) (ui1.Origin.X).CompareTo(ui2.Origin.X))


                ' Left station sweeps left to right, extending the segment while pieces overlap or
                ' touch and starting a new one at a gap. Pieces at X 0–100, 100–200 and 250–300
                ' give 0–200 (100 is not > 100) and 250–300.
                If stazione = Stazioni.Sinistra Then
                    xi = Math.Round(Passdet.Item(0).Origin.X, 4)
                    xf = Math.Round(Passdet.Item(0).Origin.X + Passdet.Item(0).Width, 4)

                    For j = 1 To Passdet.Count - 1
                        If Math.Round(Passdet.Item(j).Origin.X, 4) > Math.Round(xf, 4) Then
                            lst2.Add(New LineGeometry(New Point(xi, curY), New Point(xf, curY)))
                            xi = Math.Round(Passdet.Item(j).Origin.X, 4)
                        End If
                        xf = Math.Max(Math.Round(xf, 4), Math.Round(Passdet.Item(j).Origin.X + Passdet.Item(j).Width, 4))
                    Next

                    lst2.Add(New LineGeometry(New Point(xi, curY), New Point(xf, curY)))
                Else
                    ' Right station sweeps from the rightmost piece leftwards. It merges by right
                    ' edges and emits lines running from right to left.
                    Passdet.Reverse()
                    xi = Math.Round(Passdet.Item(0).Origin.X, 4)
                    xf = Math.Round(Passdet.Item(0).Origin.X + Passdet.Item(0).Width, 4)

                    For j = 1 To Passdet.Count - 1
                        If Math.Round(Passdet.Item(j).Origin.X + Passdet.Item(j).Width, 4) < Math.Round(xi, 4) Then
                            lst2.Add(New LineGeometry(New Point(xf, curY), New Point(xi, curY)))
                            xf = Math.Round(Passdet.Item(j).Origin.X + Passdet.Item(j).Width, 4)
                        End If
                        xi = Math.Min(Math.Round(xi, 4), Math.Round(Passdet.Item(j).Origin.X, 4))
                    Next

                    lst2.Add(New LineGeometry(New Point(xf, curY), New Point(xi, curY)))
                End If

            Next
        Next

        ' Second sweep: right and left edges of each piece become candidate vertical lines, one
        ' per distinct X.
        For i = 0 To ListaPassDaLavorare.Count - 1
            Dim pass As WPassepartout = ListaPassDaLavorare.Item(i)
            If pass.CodNesting <> ActualNesting Then Continue For

            For y = 0 To 1
                If y = 0 Then
                    curX = Math.Round(pass.Origin.X + pass.Width, 4)
                    curY = Math.Round(pass.Origin.Y, 4)
                Else
                    curX = Math.Round(pass.Origin.X, 4)
                    curY = Math.Round(pass.Origin.Y, 4)
                End If

                JFound = False
                For j = 0 To lstBase.Count - 1
                    If Math.Round(lstBase.Item(j).StartPoint.X, 4) = Math.Round(curX, 4) Then
                        JFound = True
                        Exit For
                    End If
                Next

                ' And binds tighter than Or. X is skipped when it equals the right zero with two
                ' real or virtual stations, or when it is 0 and TipoBloccaggi is not "NONE".
                If Math.Round(curX, 4) = Math.Round(ConvertUM("mm", Machine.X_ZeroPezzoDX), 4) And (Machine.Stations = 2 Or VSettings.Virtual2Stations) _
                    Or Math.Round(curX, 4) = 0 And Machine.TipoBloccaggi <> "NONE" Then
                    JFound = True

                End If

                If JFound = True Then Continue For

                Passdet.Clear()
                For Each pd As WPassepartout In ListaPassDaLavorare
                    If pd.CodNesting <> ActualNesting Then Continue For
                    If Math.Round(pd.Origin.X, 4) = Math.Round(curX, 4) Or Math.Round(pd.Origin.X + pd.Width, 4) = Math.Round(curX, 4) Then
                        Passdet.Add(pd)
                    End If

                Next

                Passdet.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout) (ui1.Origin.Y).CompareTo(ui2.Origin.Y))

                ' Merges along Y exactly as the left-station horizontal case, so vertical lines
                ' run bottom to top before any direction flip.
                xi = Math.Round(Passdet.Item(0).Origin.Y, 4)
                xf = Math.Round(Passdet.Item(0).Origin.Y + Passdet.Item(0).Height, 4)


                For j = 1 To Passdet.Count - 1
                    If Math.Round(Passdet.Item(j).Origin.Y, 4) > Math.Round(xf, 4) Then
                        lstBase.Add(New LineGeometry(New Point(curX, xi), New Point(curX, xf)))
                        xi = Math.Round(Passdet.Item(j).Origin.Y, 4)
                    End If
                    xf = Math.Max(Math.Round(xf, 4), Math.Round(Passdet.Item(j).Origin.Y + Passdet.Item(j).Height, 4))
                Next

                lstBase.Add(New LineGeometry(New Point(curX, xi), New Point(curX, xf)))

            Next
        Next

        ' HExtDir = 1 swaps the ends of every horizontal line; VExtDir does the same for vertical
        ' lines below.
        If HExtDir = 1 Then
            For j = 0 To lst2.Count - 1
                Dim p2 As Point
                p2 = New Point(lst2.Item(j).StartPoint.X, lst2.Item(j).StartPoint.Y)

                lst2.Item(j).StartPoint = New Point(lst2.Item(j).EndPoint.X, lst2.Item(j).EndPoint.Y)
                lst2.Item(j).EndPoint = New Point(p2.X, p2.Y)
            Next
        End If

        If VExtDir = 1 Then
            For j = 0 To lstBase.Count - 1
                Dim p2 As Point
                p2 = New Point(lstBase.Item(j).StartPoint.X, lstBase.Item(j).StartPoint.Y)

                lstBase.Item(j).StartPoint = New Point(lstBase.Item(j).EndPoint.X, lstBase.Item(j).EndPoint.Y)
                lstBase.Item(j).EndPoint = New Point(p2.X, p2.Y)
            Next
        End If

        ' Horizontal lines end up ordered from the highest start Y down. Vertical lines are
        ' ordered by X, descending on the left station, and are appended after all horizontals.
        lst2.Sort(Function(ui1 As LineGeometry, ui2 As LineGeometry) (ui1.StartPoint.Y).CompareTo(ui2.StartPoint.Y))
        lst2.Reverse()

        lstBase.Sort(Function(ui1 As LineGeometry, ui2 As LineGeometry) (ui1.StartPoint.X).CompareTo(ui2.StartPoint.X))
        If stazione = Stazioni.Sinistra Then lstBase.Reverse()

        For Each lg As LineGeometry In lstBase
            lst2.Add(lg)
        Next

        Dim listaToRemove As New List(Of LineGeometry)

        ' Without trimming, lines on the far board edge are dropped: horizontals at the board
        ' height and verticals at the board width. LNest.txt (RNest.txt on the right station), as
        ' "width-height", replaces the size when it exists.
        If (isMultipla(Stazioni.Sinistra) Or isNesting(Stazioni.Sinistra)) AndAlso stazione = Stazioni.Sinistra AndAlso _RifiloSX = False Then
            ' The excluded far edges default to the left material size. A LNest.txt value is
            ' converted to Double by implicit conversion.
            Dim xFExc, yFExc As Double

            xFExc = _MatSizeSX.Width
            yFExc = _MatSizeSX.Height

            If isNesting(Stazioni.Sinistra) And File.Exists(PathSettings & "\DimNesting\LNest.txt") Then
                Dim as400cl() As String
                as400cl = Split(File.ReadAllText(PathSettings & "\DimNesting\LNest.txt"), "-")
                xFExc = as400cl(0)
                yFExc = as400cl(1)
            End If


            For Each lg As LineGeometry In lst2
                If Math.Round(lg.StartPoint.Y, 4) = Math.Round(yFExc, 4) And LineaVerticale(lg) = False Then listaToRemove.Add(lg)

                If Math.Round(lg.StartPoint.X, 4) = Math.Round(xFExc, 4) And LineaVerticale(lg) Then listaToRemove.Add(lg)
            Next

        End If

        If (isMultipla(Stazioni.Destra) Or isNesting(Stazioni.Destra)) AndAlso stazione = Stazioni.Destra AndAlso _RifiloDX = False Then

            Dim xFExc, yFExc As Double
            ' On the right station the far X is measured back from X_ZeroPezzoDX. For example,
            ' zero 3000 and width 1200 give 1800.00.
            xFExc = Format(Machine.X_ZeroPezzoDX - _MatSizeDX.Width, "0.00")
            yFExc = _MatSizeDX.Height
            If isNesting(Stazioni.Destra) And File.Exists(PathSettings & "\DimNesting\RNest.txt") Then
                Dim as400cl() As String
                as400cl = Split(File.ReadAllText(PathSettings & "\DimNesting\RNest.txt"), "-")

                xFExc = Format(Machine.X_ZeroPezzoDX - as400cl(0), "0.00")
                yFExc = as400cl(1)
            End If

            For Each lg As LineGeometry In lst2
                If Math.Round(lg.StartPoint.Y, 4) = Math.Round(yFExc, 4) And LineaVerticale(lg) = False Then listaToRemove.Add(lg)

                If Math.Round(lg.StartPoint.X, 4) = Math.Round(xFExc, 4) And LineaVerticale(lg) Then listaToRemove.Add(lg)
            Next
        End If

        ' Removal happens after the scan because a list cannot be changed while For Each is
        ' enumerating it.
        For Each lg As LineGeometry In listaToRemove
            lst2.Remove(lg)
        Next

        ' For nesting 0, clones of the stored squaring cuts go at the front. Each is inserted at
        ' index 0, so they end up in reverse order, and the stored lines stay untouched by later
        ' corrections.
        If ActualNesting = 0 Then
            If stazione = Stazioni.Sinistra Then
                For Each g As LineGeometry In lstTagliSquadraSX
                    lst2.Insert(0, g.Clone)
                Next
            Else
                For Each g As LineGeometry In lstTagliSquadraDX
                    lst2.Insert(0, g.Clone)
                Next
            End If
        End If

        Dim dblPartenza As Double
        Dim dblArrivo As Double

        ' Start and arrival corrections are computed once, for a 90-degree external cut with the
        ' station's external head, and shared by all lines.
        dblPartenza = ConvertUM("mm", CorrezionePartenza20(0, 90, TestaPerEsterna(stazione), MatCode(LayerToCut), TypeOfCut.TipoTaglioEsterno, LayerToCut, ""))
        dblArrivo = ConvertUM("mm", CorrezioneArrivo20(0, 90, TestaPerEsterna(stazione), MatCode(LayerToCut), TypeOfCut.TipoTaglioEsterno, LayerToCut, ""))

        For Each lg As LineGeometry In lst2

            ' Lines starting on the station zero X or on Y = 0 get an extra -0.5 mm in their start
            ' correction. These comparisons are exact and unrounded, unlike the rest of the
            ' method.
            Dim EsclusioneSquadratura As Double = 0

            If stazione = Stazioni.Sinistra Then
                If lg.StartPoint.X = 0 Then
                    EsclusioneSquadratura = -ConvertUM("mm", 0.5)
                End If
            Else
                If lg.StartPoint.X = Machine.X_ZeroPezzoDX Then
                    EsclusioneSquadratura = -ConvertUM("mm", 0.5)
                End If
            End If

            If lg.StartPoint.Y = 0 Then
                EsclusioneSquadratura = -ConvertUM("mm", 0.5)
            End If

            CorreggiPartenza(lg, dblPartenza + EsclusioneSquadratura)
            CorreggiArrivo(lg, dblArrivo)
        Next
        Return lst2

    End Function


    ''' <summary>
    ''' Compares both X coordinates formatted to three decimals, so differences below 0.0005 count
    ''' as vertical.
    ''' </summary>
    Private Function LineaVerticale(ByVal l As LineGeometry) As Boolean
        If Format(l.StartPoint.X, "0.000") = Format(l.EndPoint.X, "0.000") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' "U", "I" and "T" select union, intersect and exclude for the first two geometries. Any other
    ''' code keeps CombinedGeometry's default Union. At least one element is needed, and a single
    ''' element is returned as is.
    ''' </summary>
    Function MergePathGeo(ByVal GeoToMerge As List(Of PathGeometry), ByVal TipoMerge As String) As PathGeometry
        Dim Merge As New PathGeometry
        Dim CG As New CombinedGeometry

        Select Case TipoMerge
            Case "U"
                CG.GeometryCombineMode = GeometryCombineMode.Union
            Case "I"
                CG.GeometryCombineMode = GeometryCombineMode.Intersect
            Case "T"
                CG.GeometryCombineMode = GeometryCombineMode.Exclude
        End Select

        CG.Geometry1 = GeoToMerge(0)

        If GeoToMerge.Count > 1 Then
            CG.Geometry2 = GeoToMerge(1)
        Else
            Return GeoToMerge(0)
        End If

        ' Each combination step is flattened and passed through TrasformGeo.ToLineSegment before
        ' being combined again.
        Merge = CG.GetFlattenedPathGeometry
        Merge = TrasformGeo.ToLineSegment(Merge)

        ' From the third element onwards every geometry is unioned whatever TipoMerge was. A
        ' Nothing element stops the loop and returns the merge so far.
        For i As Integer = 2 To GeoToMerge.Count - 1
            CG.GeometryCombineMode = GeometryCombineMode.Union
            CG.Geometry1 = Merge
            If GeoToMerge(i) IsNot Nothing Then
                CG.Geometry2 = GeoToMerge(i)
            Else
                Return Merge
            End If

            Merge = CG.GetFlattenedPathGeometry
            Merge = TrasformGeo.ToLineSegment(Merge)
        Next

        Return Merge
    End Function

End Class
