' Builds the outer cut lines for one nesting on the SX or DX station. Each sheet's rectangle is
' grown slightly, the rectangles are combined by MergePathGeo, and each resulting outline is
' reduced to its corner points and split into one LineGeometry per straight side. The lines are
' then filtered against clamp positions, reoriented and reordered when ExtMode is 3, completed
' with missing sheet edges, cleared of edges on the sheet-size limits, prefixed with the stored
' lstTagliSquadra lines and trimmed at start and end. LineGeometry compares by reference, so every
' removal list must hold the same instances as the result list.
Imports VStudioClass
Imports System.Math
Partial Public Class Lavorazione

    ''' <summary>
    ''' Quali selects the content. "I" marks every merged-outline line for deletion, so only sheet
    ''' edges added later remain. "T" keeps both kinds. "P" skips the sheet-edge step and adds the
    ''' stored lstTagliSquadra lines; "T" adds them too, but only when ActualNesting is 0. distX and
    ''' distY give the clamp lines used when Machine.TipoBloccaggi is not "NONE".
    ''' </summary>
    Public Function DeterminaTagliEsterniTipoK2(ByVal ActualNesting As Integer, ByVal stazione As VStudioClass.EnumClass.Stazioni, ByVal ExtMode As Integer, ByVal distX As Double, ByVal distY As Double, Optional ByVal Quali As String = "T") As List(Of Windows.Media.LineGeometry)
        Dim lstMisureLamiere As New List(Of WPassepartout)
        ' Only sheets whose CodNesting equals ActualNesting take part. This list is reused further
        ' down to add missing edges.
        For Each pass As WPassepartout In ListaPassDaLavorare
            If pass.CodNesting = ActualNesting Then
                lstMisureLamiere.Add(pass)
            End If
        Next

        Dim TagliEsterniOrizzontali As New List(Of Windows.Media.PathGeometry)
        For Each pass As WPassepartout In lstMisureLamiere
            Dim Taglio As New Windows.Media.PathGeometry
            Dim TaglioFigura As New Windows.Media.PathFigure

            ' The rectangle is grown by 0.001 mm on every side, so sheets that abut overlap by
            ' 0.002 mm before merging. For example, Origin (100,50) with Width 200 and Height 300
            ' gives corners (99.999,49.999) and (300.001,350.001). Each value passes through
            ' Format "0.000" and is converted back to Double. The figure starts bottom-left and
            ' runs up, right, down and back to the start.
            TaglioFigura.StartPoint = New Windows.Point(Format(pass.Origin.X - ConvertUM("mm", 0.001), "0.000"), Format(pass.Origin.Y - ConvertUM("mm", 0.001), "0.000"))
            TaglioFigura.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Format(pass.Origin.X - ConvertUM("mm", 0.001), "0.000"), Format(pass.Origin.Y + pass.Height + ConvertUM("mm", 0.001), "0.000")), False))
            TaglioFigura.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Format(pass.Origin.X + pass.Width + ConvertUM("mm", 0.001), "0.000"), Format(pass.Origin.Y + pass.Height + ConvertUM("mm", 0.001), "0.000")), False))
            TaglioFigura.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Format(pass.Origin.X + pass.Width + ConvertUM("mm", 0.001), "0.000"), Format(pass.Origin.Y - ConvertUM("mm", 0.001), "0.000")), False))
            TaglioFigura.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(Format(pass.Origin.X - ConvertUM("mm", 0.001), "0.000"), Format(pass.Origin.Y - ConvertUM("mm", 0.001), "0.000")), False))
            Taglio.Figures.Add(TaglioFigura)
            TagliEsterniOrizzontali.Add(Taglio)
        Next
        ' The per-sheet rectangles are passed to MergePathGeo with mode "U". Each figure of the
        ' returned geometry is processed below as one outline.
        Dim TagliEsterniOrizzontali_Merged As Windows.Media.PathGeometry = MergePathGeo(TagliEsterniOrizzontali, "U")

        Dim TagliEsterniOrizzontali_Corretti As New List(Of Windows.Media.LineGeometry)
        For Each TaglioOrizzontale As Windows.Media.PathFigure In TagliEsterniOrizzontali_Merged.Figures
            Dim TaglioRotazionePositiva As New Windows.Media.PathFigure

            TaglioRotazionePositiva.StartPoint = New Windows.Point(TaglioOrizzontale.StartPoint.X, TaglioOrizzontale.StartPoint.Y)
            Dim TaglioLineGeoRot As New Windows.Media.LineGeometry
            TaglioLineGeoRot.StartPoint = New Windows.Point(Format(TaglioRotazionePositiva.StartPoint.X, "0.00"), Format(TaglioRotazionePositiva.StartPoint.Y, "0.00"))
            ' A segment point that differs from the current start by more than 0.1 mm in both X
            ' and Y means the direction has changed, so the previous segment's point is a corner.
            ' Points that stay within 0.1 mm on one axis are absorbed into the current run.
            ' Corners are rounded to two decimals.
            For x = 0 To TaglioOrizzontale.Segments.Count - 1
                If (Abs(CType(TaglioOrizzontale.Segments(x), Windows.Media.LineSegment).Point.X - TaglioLineGeoRot.StartPoint.X) > ConvertUM("mm", 0.1) And Abs(CType(TaglioOrizzontale.Segments(x), Windows.Media.LineSegment).Point.Y - TaglioLineGeoRot.StartPoint.Y) > ConvertUM("mm", 0.1)) Then
                    TaglioLineGeoRot.EndPoint = New Windows.Point(Format(CType(TaglioOrizzontale.Segments(x - 1), Windows.Media.LineSegment).Point.X, "0.00"), Format(CType(TaglioOrizzontale.Segments(x - 1), Windows.Media.LineSegment).Point.Y, "0.00"))
                    TaglioRotazionePositiva.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(TaglioLineGeoRot.EndPoint.X, TaglioLineGeoRot.EndPoint.Y), True))
                    TaglioLineGeoRot = New Windows.Media.LineGeometry
                    TaglioLineGeoRot.StartPoint = New Windows.Point(Format(CType(TaglioOrizzontale.Segments(x - 1), Windows.Media.LineSegment).Point.X, "0.00"), Format(CType(TaglioOrizzontale.Segments(x - 1), Windows.Media.LineSegment).Point.Y, "0.00"))
                End If
            Next

            ' Closes the reduced outline back at its starting point, so the last side is not lost.
            TaglioRotazionePositiva.Segments.Add(New Windows.Media.LineSegment(New Windows.Point(TaglioOrizzontale.StartPoint.X, TaglioOrizzontale.StartPoint.Y), True))

            ' The figure handed to ConvertiRotazionePositiva is the one split next. Any change it
            ' makes to the figure's point order therefore decides the direction of the output
            ' lines.
            ConvertiRotazionePositiva(TaglioRotazionePositiva)

            TaglioLineGeoRot = New Windows.Media.LineGeometry
            TaglioLineGeoRot.StartPoint = New Windows.Point(Format(TaglioRotazionePositiva.StartPoint.X, "0.00"), Format(TaglioRotazionePositiva.StartPoint.Y, "0.00"))
            ' The same corner test as above, but each finished run becomes a LineGeometry.
            ' Example: start (0,0) with points (0,100), (200,100), (200,0), (0,0). The test first
            ' triggers at (200,100), which closes (0,0)-(0,100). It then closes (0,100)-(200,100)
            ' and (200,100)-(200,0).
            For x = 0 To TaglioRotazionePositiva.Segments.Count - 1

                If (Abs(CType(TaglioRotazionePositiva.Segments(x), Windows.Media.LineSegment).Point.X - TaglioLineGeoRot.StartPoint.X) > ConvertUM("mm", 0.1) And Abs(CType(TaglioRotazionePositiva.Segments(x), Windows.Media.LineSegment).Point.Y - TaglioLineGeoRot.StartPoint.Y) > ConvertUM("mm", 0.1)) Then
                    TaglioLineGeoRot.EndPoint = New Windows.Point(Format(CType(TaglioRotazionePositiva.Segments(x - 1), Windows.Media.LineSegment).Point.X, "0.00"), Format(CType(TaglioRotazionePositiva.Segments(x - 1), Windows.Media.LineSegment).Point.Y, "0.00"))
                    TagliEsterniOrizzontali_Corretti.Add(TaglioLineGeoRot)
                    TaglioLineGeoRot = New Windows.Media.LineGeometry
                    TaglioLineGeoRot.StartPoint = New Windows.Point(Format(CType(TaglioRotazionePositiva.Segments(x - 1), Windows.Media.LineSegment).Point.X, "0.00"), Format(CType(TaglioRotazionePositiva.Segments(x - 1), Windows.Media.LineSegment).Point.Y, "0.00"))
                End If
            Next
            ' The open run after the loop ends at the figure's start. In the example this gives
            ' (200,0)-(0,0), completing four sides.
            TaglioLineGeoRot.EndPoint = New Windows.Point(Format(TaglioRotazionePositiva.StartPoint.X, "0.00"), Format(TaglioRotazionePositiva.StartPoint.Y, "0.00"))

            TagliEsterniOrizzontali_Corretti.Add(TaglioLineGeoRot)
        Next

        Dim TagliDaCancellare As New List(Of Windows.Media.LineGeometry)
        ' With clamps present, lines lying entirely on Y = distY are dropped. So are lines on X =
        ' distX (SX only) and lines on X = X_ZeroPezzoDX in mm minus distX (DX only). Both ends
        ' must match after rounding to two decimals, which matches the "0.00" formatting of the
        ' corners.
        If Machine.TipoBloccaggi <> "NONE" Then
            For i = 0 To TagliEsterniOrizzontali_Corretti.Count - 1
                If (Math.Round(TagliEsterniOrizzontali_Corretti(i).StartPoint.Y, 2) = Math.Round(distY, 2) AndAlso Math.Round(TagliEsterniOrizzontali_Corretti(i).EndPoint.Y, 2) = Math.Round(distY, 2)) Or (Math.Round(TagliEsterniOrizzontali_Corretti(i).StartPoint.X, 2) = Math.Round(distX, 2) AndAlso Math.Round(TagliEsterniOrizzontali_Corretti(i).EndPoint.X, 2) = Math.Round(distX, 2) AndAlso stazione = EnumClass.Stazioni.SX) Or (Math.Round(TagliEsterniOrizzontali_Corretti(i).StartPoint.X, 2) = Math.Round(ConvertUM("mm", Machine.X_ZeroPezzoDX) - distX, 2) AndAlso Math.Round(TagliEsterniOrizzontali_Corretti(i).EndPoint.X, 2) = Math.Round(ConvertUM("mm", Machine.X_ZeroPezzoDX) - distX, 2) AndAlso stazione = EnumClass.Stazioni.DX) Then
                    TagliDaCancellare.Add(TagliEsterniOrizzontali_Corretti(i))
                End If
            Next
            ' Removal is collected first and done afterwards, so the list is not changed while it
            ' is being indexed.
            For j = 0 To TagliDaCancellare.Count - 1
                TagliEsterniOrizzontali_Corretti.Remove(TagliDaCancellare(j))
            Next
        End If

        ' ExtMode 3 enforces cut direction and order: horizontal lines first from top to bottom,
        ' then vertical lines.
        If ExtMode = 3 Then

            Dim TagliEO_H As New List(Of Windows.Media.LineGeometry)
            Dim TagliEO_V As New List(Of Windows.Media.LineGeometry)
            For i = 0 To TagliEsterniOrizzontali_Corretti.Count - 1
                ' Only lines with exactly equal Y values count as horizontal; everything else goes
                ' to the vertical group.
                If (TagliEsterniOrizzontali_Corretti(i).StartPoint.Y = TagliEsterniOrizzontali_Corretti(i).EndPoint.Y) Then
                    ' For horizontal lines, HExtDir 0 makes SX lines run toward increasing X and
                    ' DX lines toward decreasing X. HExtDir 1 reverses both. Ends are swapped in
                    ' place on the instance held by the list.
                    If (HExtDir = 0 AndAlso (TagliEsterniOrizzontali_Corretti(i).StartPoint.X > TagliEsterniOrizzontali_Corretti(i).EndPoint.X And stazione = EnumClass.Stazioni.SX)) OrElse (HExtDir = 0 AndAlso TagliEsterniOrizzontali_Corretti(i).StartPoint.X < TagliEsterniOrizzontali_Corretti(i).EndPoint.X And stazione = EnumClass.Stazioni.DX) OrElse (HExtDir = 1 AndAlso (TagliEsterniOrizzontali_Corretti(i).StartPoint.X < TagliEsterniOrizzontali_Corretti(i).EndPoint.X And stazione = EnumClass.Stazioni.SX)) OrElse (HExtDir = 1 AndAlso TagliEsterniOrizzontali_Corretti(i).StartPoint.X > TagliEsterniOrizzontali_Corretti(i).EndPoint.X And stazione = EnumClass.Stazioni.DX) Then
                        Dim PuntoTV As Windows.Point = New Windows.Point(TagliEsterniOrizzontali_Corretti(i).StartPoint.X, TagliEsterniOrizzontali_Corretti(i).StartPoint.Y)
                        TagliEsterniOrizzontali_Corretti(i).StartPoint = New Windows.Point(TagliEsterniOrizzontali_Corretti(i).EndPoint.X, TagliEsterniOrizzontali_Corretti(i).EndPoint.Y)
                        TagliEsterniOrizzontali_Corretti(i).EndPoint = New Windows.Point(PuntoTV.X, PuntoTV.Y)
                    End If
                    ' A copy is stored because the list is cleared and rebuilt from these groups.
                    TagliEO_H.Add(TagliEsterniOrizzontali_Corretti(i).Clone)
                Else
                    ' For vertical lines, VExtDir 0 makes them run toward increasing Y and VExtDir
                    ' 1 toward decreasing Y. This does not depend on the station.
                    If (VExtDir = 0 AndAlso TagliEsterniOrizzontali_Corretti(i).StartPoint.Y > TagliEsterniOrizzontali_Corretti(i).EndPoint.Y) OrElse VExtDir = 1 AndAlso TagliEsterniOrizzontali_Corretti(i).StartPoint.Y < TagliEsterniOrizzontali_Corretti(i).EndPoint.Y Then
                        Dim PuntoTV As Windows.Point = New Windows.Point(TagliEsterniOrizzontali_Corretti(i).StartPoint.X, TagliEsterniOrizzontali_Corretti(i).StartPoint.Y)
                        TagliEsterniOrizzontali_Corretti(i).StartPoint = New Windows.Point(TagliEsterniOrizzontali_Corretti(i).EndPoint.X, TagliEsterniOrizzontali_Corretti(i).EndPoint.Y)
                        TagliEsterniOrizzontali_Corretti(i).EndPoint = New Windows.Point(PuntoTV.X, PuntoTV.Y)
                    End If
                    TagliEO_V.Add(TagliEsterniOrizzontali_Corretti(i).Clone)
                End If
            Next

            ' The ascending sort on start Y followed by Reverse gives descending Y. For example,
            ' lines at Y 10, 300 and 150 come out as 300, 150, 10.
            TagliEO_H.Sort(Function(ls1 As Windows.Media.LineGeometry, ls2 As Windows.Media.LineGeometry) ls1.StartPoint.Y.CompareTo(ls2.StartPoint.Y))
            TagliEO_H.Reverse()
            ' The comparer is swapped, so vertical lines sort by descending start X on SX. The
            ' Reverse for DX turns this into ascending X.
            TagliEO_V.Sort(Function(ls1 As Windows.Media.LineGeometry, ls2 As Windows.Media.LineGeometry) ls2.StartPoint.X.CompareTo(ls1.StartPoint.X))

            If stazione = EnumClass.Stazioni.DX Then TagliEO_V.Reverse()

            ' Rebuilds the result list as copies: all horizontal lines, then all vertical lines.
            TagliEsterniOrizzontali_Corretti.Clear()
            For i = 0 To TagliEO_H.Count - 1
                TagliEsterniOrizzontali_Corretti.Add(TagliEO_H(i).Clone)
            Next
            For i = 0 To TagliEO_V.Count - 1
                TagliEsterniOrizzontali_Corretti.Add(TagliEO_V(i).Clone)
            Next
        End If

        ' The list is reused. From here it collects lines to drop for the "I"/"T" branch.
        TagliDaCancellare.Clear()
        ' With "I", every line built so far is marked, so only edges added in the next loop
        ' survive the removal.
        If Quali = "I" Then
            For Each tino As Windows.Media.LineGeometry In TagliEsterniOrizzontali_Corretti
                TagliDaCancellare.Add(tino)
            Next
        End If
        '**************inserisci tagli mancanti  unter 20 taglio tino sinistro fisso con ingresso per esterna orizzontale
        If Quali = "I" Or Quali = "T" Then
            ' Sheets are ordered by the distance of their origin from the station zero:
            ' (X_ZeroPezzoDX, 0) for DX, (0, 0) for SX. X_ZeroPezzoDX is used here without
            ' ConvertUM.
            If stazione = EnumClass.Stazioni.DX Then
                lstMisureLamiere.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout) Sqrt((ui1.Origin.X - Machine.X_ZeroPezzoDX) ^ 2 + ui1.Origin.Y ^ 2).CompareTo(Sqrt((ui2.Origin.X - Machine.X_ZeroPezzoDX) ^ 2 + ui2.Origin.Y ^ 2)))
            Else
                lstMisureLamiere.Sort(Function(ui1 As WPassepartout, ui2 As WPassepartout) Sqrt(ui1.Origin.X ^ 2 + ui1.Origin.Y ^ 2).CompareTo(Sqrt(ui2.Origin.X ^ 2 + ui2.Origin.Y ^ 2)))
            End If
            ' The Reverse puts the sheet farthest from the station zero first.
            lstMisureLamiere.Reverse()
            For j = 0 To lstMisureLamiere.Count - 1
                If stazione = EnumClass.Stazioni.DX Then
                    ' On DX, each sheet gets its bottom edge running from right to left and its
                    ' right edge running upward. TaglioDoppione is checked with unrounded points,
                    ' while the added line uses points rounded to two decimals.
                    If Not (TaglioDoppione(TagliEsterniOrizzontali_Corretti, New Windows.Media.LineGeometry(New Windows.Point(lstMisureLamiere(j).Origin.X + lstMisureLamiere(j).Width, lstMisureLamiere(j).Origin.Y), New Windows.Point(lstMisureLamiere(j).Origin.X, lstMisureLamiere(j).Origin.Y)))) Then
                        TagliEsterniOrizzontali_Corretti.Add(New Windows.Media.LineGeometry(New Windows.Point(Math.Round(lstMisureLamiere(j).Origin.X + lstMisureLamiere(j).Width, 2), Math.Round(lstMisureLamiere(j).Origin.Y, 2)), New Windows.Point(Math.Round(lstMisureLamiere(j).Origin.X, 2), Math.Round(lstMisureLamiere(j).Origin.Y, 2))))
                    End If
                    If Not (TaglioDoppione(TagliEsterniOrizzontali_Corretti, New Windows.Media.LineGeometry(New Windows.Point(lstMisureLamiere(j).Origin.X + lstMisureLamiere(j).Width, lstMisureLamiere(j).Origin.Y), New Windows.Point(lstMisureLamiere(j).Origin.X + lstMisureLamiere(j).Width, lstMisureLamiere(j).Origin.Y + lstMisureLamiere(j).Height)))) Then
                        TagliEsterniOrizzontali_Corretti.Add(New Windows.Media.LineGeometry(New Windows.Point(Math.Round(lstMisureLamiere(j).Origin.X + lstMisureLamiere(j).Width, 2), Math.Round(lstMisureLamiere(j).Origin.Y, 2)), New Windows.Point(Math.Round(lstMisureLamiere(j).Origin.X + lstMisureLamiere(j).Width, 2), Math.Round(lstMisureLamiere(j).Origin.Y + lstMisureLamiere(j).Height, 2))))
                    End If
                Else
                    ' On SX, each sheet gets its bottom edge running left to right and its left
                    ' edge running upward. For example, Origin (100,50) with Width 200 and Height
                    ' 300 gives (100,50)-(300,50) and (100,50)-(100,350).
                    If Not (TaglioDoppione(TagliEsterniOrizzontali_Corretti, New Windows.Media.LineGeometry(New Windows.Point(lstMisureLamiere(j).Origin.X, lstMisureLamiere(j).Origin.Y), New Windows.Point(lstMisureLamiere(j).Origin.X + lstMisureLamiere(j).Width, lstMisureLamiere(j).Origin.Y)))) Then
                        TagliEsterniOrizzontali_Corretti.Add(New Windows.Media.LineGeometry(New Windows.Point(Math.Round(lstMisureLamiere(j).Origin.X, 2), Math.Round(lstMisureLamiere(j).Origin.Y, 2)), New Windows.Point(Math.Round(lstMisureLamiere(j).Origin.X + lstMisureLamiere(j).Width, 2), Math.Round(lstMisureLamiere(j).Origin.Y, 2))))
                    End If
                    If Not (TaglioDoppione(TagliEsterniOrizzontali_Corretti, New Windows.Media.LineGeometry(New Windows.Point(lstMisureLamiere(j).Origin.X, lstMisureLamiere(j).Origin.Y), New Windows.Point(lstMisureLamiere(j).Origin.X, lstMisureLamiere(j).Origin.Y + lstMisureLamiere(j).Height)))) Then
                        TagliEsterniOrizzontali_Corretti.Add(New Windows.Media.LineGeometry(New Windows.Point(Math.Round(lstMisureLamiere(j).Origin.X, 2), Math.Round(lstMisureLamiere(j).Origin.Y, 2)), New Windows.Point(Math.Round(lstMisureLamiere(j).Origin.X, 2), Math.Round(lstMisureLamiere(j).Origin.Y + lstMisureLamiere(j).Height, 2))))
                    End If
                End If
            Next
            ' With clamps present, lines lying on X = 0 (SX), on Y = 0, or on X = X_ZeroPezzoDX in
            ' mm (DX) are also dropped.
            If Machine.TipoBloccaggi <> "NONE" Then
                For i = 0 To TagliEsterniOrizzontali_Corretti.Count - 1
                    If (Math.Round(TagliEsterniOrizzontali_Corretti(i).StartPoint.X, 2) = 0.0 AndAlso Math.Round(TagliEsterniOrizzontali_Corretti(i).EndPoint.X, 2) = 0.0 AndAlso stazione = EnumClass.Stazioni.SX) Or (Math.Round(TagliEsterniOrizzontali_Corretti(i).StartPoint.Y, 2) = 0.0 AndAlso Math.Round(TagliEsterniOrizzontali_Corretti(i).EndPoint.Y, 2) = 0.0) Or (Math.Round(TagliEsterniOrizzontali_Corretti(i).StartPoint.X, 2) = Math.Round(ConvertUM("mm", Machine.X_ZeroPezzoDX), 2) AndAlso Math.Round(TagliEsterniOrizzontali_Corretti(i).EndPoint.X, 2) = Math.Round(ConvertUM("mm", Machine.X_ZeroPezzoDX), 2) AndAlso stazione = EnumClass.Stazioni.DX) Then
                        TagliDaCancellare.Add(TagliEsterniOrizzontali_Corretti(i))
                    End If
                Next
            End If
            ' List.Remove returns False for a line that is not present. A line marked twice is
            ' simply skipped the second time.
            For j = 0 To TagliDaCancellare.Count - 1
                Try
                    TagliEsterniOrizzontali_Corretti.Remove(TagliDaCancellare(j))
                Catch ex As Exception

                End Try
            Next
        End If
        ' Edges lying on the sheet-size limits are dropped when the station runs a multiple or
        ' nesting job and its _Rifilo flag is off.
        Dim TagliSquadraDaCancellare As New List(Of Windows.Media.LineGeometry)
        If (isMultipla(EnumClass.Stazioni.SX) Or isNesting(EnumClass.Stazioni.SX)) AndAlso stazione = EnumClass.Stazioni.SX AndAlso Not _RifiloSX Then

            Dim fwsX As Double = _MatSizeSX.Width
            Dim fwsY As Double = _MatSizeSX.Height

            ' The nesting size file holds width and height separated by "-". It overrides the
            ' material size when it exists.
            If isNesting(EnumClass.Stazioni.SX) AndAlso IO.File.Exists(PathSettings & "\DimNesting\LNest.txt") Then
                Dim ListaD = Split(IO.File.ReadAllText(PathSettings & "\DimNesting\LNest.txt"), "-")
                fwsX = ListaD(0)
                fwsY = ListaD(1)
            End If

            For Each Line As Windows.Media.LineGeometry In TagliEsterniOrizzontali_Corretti
                ' Only StartPoint is compared. A non-vertical line whose start lies on Y = fwsY is
                ' dropped, and so is a vertical line whose start lies on X = fwsX, both rounded to
                ' three decimals.
                If Math.Round(Line.StartPoint.Y, 3) = Math.Round(fwsY, 3) And Not (LineaVerticale(Line)) Then
                    TagliSquadraDaCancellare.Add(Line)
                End If
                If Math.Round(Line.StartPoint.X, 3) = Math.Round(fwsX, 3) And LineaVerticale(Line) Then
                    TagliSquadraDaCancellare.Add(Line)
                End If
            Next
        End If

        If (isMultipla(EnumClass.Stazioni.DX) Or isNesting(EnumClass.Stazioni.DX)) AndAlso stazione = EnumClass.Stazioni.DX AndAlso Not _RifiloDX Then

            ' On DX, X runs from X_ZeroPezzoDX, so the size limit sits at X_ZeroPezzoDX minus the
            ' width, formatted to two decimals.
            Dim fwdX As Double = Format(CDbl(Machine.X_ZeroPezzoDX) - _MatSizeDX.Width, "0.00")
            Dim fwdY As Double = _MatSizeDX.Height

            If isNesting(EnumClass.Stazioni.DX) AndAlso IO.File.Exists(PathSettings & "\DimNesting\RNest.txt") Then
                Dim ListaD = Split(IO.File.ReadAllText(PathSettings & "\DimNesting\RNest.txt"), "-")
                fwdX = Format(CDbl(Machine.X_ZeroPezzoDX) - CDbl(ListaD(0)), "0.00")
                fwdY = ListaD(1)
            End If

            For Each Line As Windows.Media.LineGeometry In TagliEsterniOrizzontali_Corretti
                If Math.Round(Line.StartPoint.Y, 3) = Math.Round(fwdY, 3) And Not (LineaVerticale(Line)) Then
                    TagliSquadraDaCancellare.Add(Line)
                End If
                If Math.Round(Line.StartPoint.X, 3) = Math.Round(fwdX, 3) And LineaVerticale(Line) Then
                    TagliSquadraDaCancellare.Add(Line)
                End If
            Next
        End If
        ' A line that matched both tests appears twice in the list. The second Remove finds
        ' nothing and returns False.
        For Each tglDC As Windows.Media.LineGeometry In TagliSquadraDaCancellare
            TagliEsterniOrizzontali_Corretti.Remove(tglDC)
        Next

        ' And binds tighter than Or, so "P" always adds these lines, while "T" adds them only when
        ' ActualNesting is 0.
        If Quali = "P" Or Quali = "T" And ActualNesting = 0 Then
            If stazione = EnumClass.Stazioni.SX Then
                For Each TSQSX As Windows.Media.LineGeometry In lstTagliSquadraSX
                    ' Inserting each line at index 0 places the stored lines at the front in
                    ' reverse of their stored order.
                    TagliEsterniOrizzontali_Corretti.Insert(0, TSQSX.Clone)
                Next
            Else
                For Each TSQDX As Windows.Media.LineGeometry In lstTagliSquadraDX
                    TagliEsterniOrizzontali_Corretti.Insert(0, TSQDX.Clone)
                Next
            End If
        End If


        ' The start and end trims come from CorrezionePartenza20 and CorrezioneArrivo20 for the
        ' station's head and current material. They are computed once and applied to every line.
        Dim AmountInverseOfRotation As Double = ConvertUM("mm", CorrezionePartenza20(0, 90, TestaPerEsterna(stazione), MatCode(LayerToCut), EnumClass.TypeOfCut.Taglio_Esterno, LayerToCut, ""))
        Dim AmountInverseOfRotationArr As Double = ConvertUM("mm", CorrezioneArrivo20(0, 90, TestaPerEsterna(stazione), MatCode(LayerToCut), EnumClass.TypeOfCut.Taglio_Esterno, LayerToCut, ""))
        For Each TaglioOrizzontaleCorretto As Windows.Media.LineGeometry In TagliEsterniOrizzontali_Corretti
            Dim ChangingAmount As Double = 0
            If stazione = EnumClass.Stazioni.SX Then
                ' A line starting on the station zero X gets its start trim reduced by 0.5 mm. For
                ' DX this compares with X_ZeroPezzoDX without ConvertUM.
                If TaglioOrizzontaleCorretto.StartPoint.X = 0.0 Then
                    ChangingAmount = -ConvertUM("mm", 0.5)
                End If
            Else
                If TaglioOrizzontaleCorretto.StartPoint.X = Machine.X_ZeroPezzoDX Then
                    ChangingAmount = -ConvertUM("mm", 0.5)
                End If
            End If
            ' A start on Y = 0 sets the same -0.5 mm. The two conditions do not add up.
            If TaglioOrizzontaleCorretto.StartPoint.Y = 0.0 Then
                ChangingAmount = -ConvertUM("mm", 0.5)
            End If

            ' CorreggiPartenza and CorreggiArrivo receive the line instance from the result list,
            ' so these corrections apply to the lines that are returned.
            CorreggiPartenza(TaglioOrizzontaleCorretto, AmountInverseOfRotation + ChangingAmount)
            CorreggiArrivo(TaglioOrizzontaleCorretto, AmountInverseOfRotationArr)
        Next
        Return TagliEsterniOrizzontali_Corretti
    End Function

End Class
