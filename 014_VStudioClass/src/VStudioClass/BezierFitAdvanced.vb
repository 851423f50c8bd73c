Imports System.Windows

Namespace VStudioClass
''' <summary>
''' Splits a point sequence into Bezier segments, returned in order from the first point to the
''' last.
''' </summary>
Public Module BezierFitAdvanced

    ''' <summary>
    ''' tolleranza is the maximum allowed root-mean-square distance, in point units, between samples
    ''' and curve.
    ''' </summary>
    Public Function FitBezierSegmentsAdvanced(points As List(Of Point),
                                              Optional tolleranza As Double = 1,
                                              Optional maxIter As Integer = 20) As List(Of Bezier)
        Dim result As New List(Of Bezier)
        FitRecursive(points, tolleranza, maxIter, result)
        Return result
    End Function

    Private Sub FitRecursive(points As List(Of Point),
                             tolleranza As Double,
                             maxIter As Integer,
                             result As List(Of Bezier))

        ' Se meno di 2 punti, ritorno
        If points.Count < 2 Then Return

        ' Caso base di 2..4 punti => provo a fittare un singolo Bezier
        ' Bezier di ordine max 3 => 4 punti di controllo.
        If points.Count <= 4 Then
            ' Fit lineare o cubico
            result.Add(New Bezier(New List(Of Point)(points)))
            ' Two to four points become the control points directly, giving a degree 1 to 3 curve.
            Return
        End If

        ' Qua: punti > 4 => procedo con il caso cubico (4 punti di controllo)
        Dim p0 = points.First
        Dim p3 = points.Last

        ' Genero stime iniziali p1, p2
        ' (Es. prendo un punto a 1/3 e un punto a 2/3).
        Dim p1 = points(points.Count \ 3)
        ' With 9 points p1 is points(3) and p2 is points(6).
        Dim p2 = points((2 * points.Count) \ 3)

        ' Lista di controllo
        Dim ctrlPts As New List(Of Point) From {p0, p1, p2, p3}

        ' Creo bezier
        Dim b As New Bezier(ctrlPts)

        ' Iterazione semplificata (non c'è un vero fits dei minimi quadrati)
        ' Calcolo errore e avvicino p1 e p2 ai punti a 1/3 e 2/3
        Dim iter = 0
        Dim errTot As Double = Double.MaxValue
        While iter < maxIter
            ' Calcolo errore
            Dim ssd = 0.0
            Dim N = points.Count
            For i = 0 To N - 1
                ' Samples are matched to t by index, assuming roughly even spacing; N is at least
                ' 5 here, so N - 1 is never zero.
                Dim t = i / (N - 1)
                Dim evalPt = b.Evaluate(t)
                Dim dx = evalPt.X - points(i).X
                Dim dy = evalPt.Y - points(i).Y
                ssd += dx * dx + dy * dy
            Next
            ' Root-mean-square error: ssd = 18 over N = 9 gives sqrt(2), about 1.41.
            errTot = Math.Sqrt(ssd / N)

            If errTot <= tolleranza Then
                Exit While
            End If

            ' Se sforo la tolleranza, simulo un micro avvicinamento
            ' (in un caso reale, si aggiornano p1 e p2 con minimi quadrati)
            ctrlPts(1) = New Point((ctrlPts(1).X + points(points.Count \ 3).X) / 2,
                                   (ctrlPts(1).Y + points(points.Count \ 3).Y) / 2)
            ctrlPts(2) = New Point((ctrlPts(2).X + points((2 * points.Count) \ 3).X) / 2,
                                   (ctrlPts(2).Y + points((2 * points.Count) \ 3).Y) / 2)

            b = New Bezier(ctrlPts)
            iter += 1
        End While

        ' Se alla fine errTot > tolleranza => suddivido in due e ricorro
        If errTot > tolleranza AndAlso points.Count > 4 Then
            ' Suddivido i punti in due gruppi
            Dim mid = points.Count \ 2
            ' With 9 points mid = 4: left takes indices 0..4 and right 4..8, sharing one point;
            ' each half is shorter, so recursion ends.
            Dim leftPts = points.GetRange(0, mid + 1)
            Dim rightPts = points.GetRange(mid, points.Count - mid)

            ' Collego G1: faccio in modo che P_end di left = P_start di right
            Dim lastLeft = leftPts(leftPts.Count - 2) ' escluso l'ultimo
            Dim firstRight = rightPts(1)             ' escluso il primo
            ' Così li faccio coincidere
            Dim common = New Point((lastLeft.X + firstRight.X) / 2,
                                   (lastLeft.Y + firstRight.Y) / 2)

            ' Reimposto
            leftPts.RemoveAt(leftPts.Count - 1)
            leftPts.Add(New Point(common.X, common.Y))

            rightPts.Remove(rightPts.First)
            rightPts.Insert(0, New Point(common.X, common.Y))

            ' Ricorro
            FitRecursive(leftPts, tolleranza, maxIter, result)
            ' Left before right keeps the result in path order.
            FitRecursive(rightPts, tolleranza, maxIter, result)
        Else
            ' Tolleranza raggiunta: chiudo col bezier aggiornato
            result.Add(b)
        End If
    End Sub

    ' Esempio di funzione per valutare il Bezier e restituire una polilinea
    Public Function BezierToPolyline(curve As Bezier,
                                     NPUNTI As Integer,
                                     MINDIST As Double) As List(Of Point)
        Dim result As New List(Of Point)
        For i As Integer = 0 To NPUNTI - 1
            Dim u As Double = i / (NPUNTI - 1)
            Dim pt As Point = curve.Evaluate(u)
            If result.Count = 0 Then
                result.Add(pt)
            Else
                ' Test minima distanza
                Dim dx As Double = pt.X - result.Last.X
                Dim dy As Double = pt.Y - result.Last.Y
                Dim dist As Double = Math.Sqrt(dx * dx + dy * dy)
                ' The last sample is always kept, so the final gap can be shorter than MINDIST.
                If dist >= MINDIST Or i = (NPUNTI - 1) Then
                    result.Add(pt)
                End If
            End If
        Next
        Return result
    End Function

End Module
End Namespace
