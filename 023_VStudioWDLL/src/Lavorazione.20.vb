' Builds the outer cut lines, as WPF LineGeometry segments, for the passepartouts of one nesting
' on a tilted head at the left or right station. Each passepartout gives two segments, grown
' outward by a thickness-based offset and trimmed by start and arrival corrections. For nesting 0,
' the shared squaring cuts for that station are then placed ahead of them.
Imports System.Windows
Imports VStudioClass
Imports System.Data.SqlClient
Imports System.Windows.Media

Partial Public Class Lavorazione

    Public Function DeterminaTagliEsterniTipoK2TestaInclinata(ByVal ActualNesting As Integer, ByVal stazione As VStudioClass.EnumClass.Stazioni) As List(Of System.Windows.Media.LineGeometry)
        ' Only passepartouts whose CodNesting equals ActualNesting are cut; if none match, the
        ' loop adds nothing.
        Dim ListaPassExt As New List(Of WPassepartout)
        For Each p As WPassepartout In LavorazioneShared.ListaPassDaLavorare
            If p.CodNesting = ActualNesting Then
                ListaPassExt.Add(p)
            End If
        Next
        ' These stay 0 unless the external head's EntrataLama is "E", so the cuts then sit exactly
        ' on the passepartout edges.
        Dim PerpWidth As Double
        Dim PerpHeight As Double
        ' Example: thickness 3 and RelativeExternalResize 50 give 3*50/100 = 1.5, which is then
        ' passed through Utility.ConvertUM with "mm". Both offsets always get the same value.
        If LavorazioneShared.GetToolByCode(TestaPerEsterna(stazione)).EntrataLama = ("E") Then
            PerpWidth = Utility.ConvertUM("mm", SpessoreCartone(LavorazioneShared.MatCode(LavorazioneShared.LayerToCut)) * LavorazioneShared.GetToolByCode(TestaPerEsterna(stazione)).RelativeExternalResize / 100)
            PerpHeight = Utility.ConvertUM("mm", SpessoreCartone(LavorazioneShared.MatCode(LavorazioneShared.LayerToCut)) * LavorazioneShared.GetToolByCode(TestaPerEsterna(stazione)).RelativeExternalResize / 100)
        End If
        'Calcolo Lunghezza e altezza dal passappartout
        Dim lstTagli As New List(Of LineGeometry)
        Dim inLine As LineGeometry
        ' Both corrections are computed once, with 0 and 90 and noTaglio, and reused for every
        ' segment below.
        Dim CorrPartenza As Double = Utility.ConvertUM("mm", CorrezionePartenza20(0, 90, TestaPerEsterna(stazione), LavorazioneShared.MatCode(LavorazioneShared.LayerToCut), EnumClass.TypeOfCut.noTaglio, LavorazioneShared.LayerToCut, ""))
        Dim CorrArrivo As Double = Utility.ConvertUM("mm", CorrezioneArrivo20(0, 90, TestaPerEsterna(stazione), LavorazioneShared.MatCode(LavorazioneShared.LayerToCut), EnumClass.TypeOfCut.noTaglio, LavorazioneShared.LayerToCut, ""))
        For i As Integer = 0 To ListaPassExt.Count - 1
            If stazione = EnumClass.Stazioni.TestaSx Then
                ' Left head: top edge first, then the right edge going down. Example: Origin
                ' (100,50), Width 200, Height 300, offsets 2 give (100,352)->(302,352), then
                ' (302,352)->(302,50).
                inLine = New LineGeometry(New System.Windows.Point(ListaPassExt(i).Origin.X, ListaPassExt(i).Origin.Y + ListaPassExt(i).Height + PerpHeight), New System.Windows.Point(ListaPassExt(i).Origin.X + ListaPassExt(i).Width + PerpWidth, ListaPassExt(i).Origin.Y + ListaPassExt(i).Height + PerpHeight))
                CorreggiPartenza(inLine, CorrPartenza)
                CorreggiArrivo(inLine, CorrArrivo)
                lstTagli.Add(inLine)
                inLine = New LineGeometry(New System.Windows.Point(ListaPassExt(i).Origin.X + ListaPassExt(i).Width + PerpWidth, ListaPassExt(i).Origin.Y + ListaPassExt(i).Height + PerpHeight), New System.Windows.Point(ListaPassExt(i).Origin.X + ListaPassExt(i).Width + PerpWidth, ListaPassExt(i).Origin.Y))
                CorreggiPartenza(inLine, CorrPartenza)
                CorreggiArrivo(inLine, CorrArrivo)
                lstTagli.Add(inLine)
            Else
                ' Other head: left edge first, going up from Origin.Y at X minus PerpWidth, then
                ' the top edge to X plus Width. The offsets mirror the left-head case.
                inLine = New LineGeometry(New System.Windows.Point(ListaPassExt(i).Origin.X - PerpWidth, ListaPassExt(i).Origin.Y), New System.Windows.Point(ListaPassExt(i).Origin.X - PerpWidth, ListaPassExt(i).Origin.Y + ListaPassExt(i).Height + PerpHeight))
                CorreggiPartenza(inLine, CorrPartenza)
                CorreggiArrivo(inLine, CorrArrivo)
                lstTagli.Add(inLine)
                inLine = New LineGeometry(New System.Windows.Point(ListaPassExt(i).Origin.X - PerpWidth, ListaPassExt(i).Origin.Y + ListaPassExt(i).Height + PerpHeight), New System.Windows.Point(ListaPassExt(i).Origin.X + ListaPassExt(i).Width, ListaPassExt(i).Origin.Y + ListaPassExt(i).Height + PerpHeight))
                CorreggiPartenza(inLine, CorrPartenza)
                CorreggiArrivo(inLine, CorrArrivo)
                lstTagli.Add(inLine)
            End If
        Next
        ' Squaring cuts are added only for nesting 0, and they get no start or arrival correction.
        If ActualNesting = 0 Then
            If stazione = EnumClass.Stazioni.TestaSx Then
                ' Each Insert(0) puts the squaring cuts before the passepartout cuts, in the
                ' reverse of their order in the shared list.
                For Each il As LineGeometry In LavorazioneShared.lstTagliSquadraSX
                    'controllo per discriminare tagli dritti da inclinati
                    If il.StartPoint.Y = il.EndPoint.Y Then
                        ' A horizontal cut (equal Y) is moved down by PerpHeight and keeps its
                        ' direction on the left head.
                        Dim t As New LineGeometry(New System.Windows.Point(il.StartPoint.X, il.StartPoint.Y - PerpHeight), New System.Windows.Point(il.EndPoint.X, il.EndPoint.Y - PerpHeight))
                        lstTagli.Insert(0, t)
                    Else
                        ' Any other cut is moved left by PerpWidth, and its start and end are
                        ' swapped.
                        Dim inLineP As New LineGeometry(New System.Windows.Point(il.EndPoint.X - PerpWidth, il.EndPoint.Y), New System.Windows.Point(il.StartPoint.X - PerpWidth, il.StartPoint.Y))
                        lstTagli.Insert(0, inLineP)
                    End If
                Next
            Else
                For Each il2 As LineGeometry In LavorazioneShared.lstTagliSquadraDX
                    'controllo per discriminare tagli dritti da inclinati
                    If il2.StartPoint.Y = il2.EndPoint.Y Then
                        ' On the right head, horizontal cuts are moved down by PerpHeight and also
                        ' reversed.
                        Dim t As New LineGeometry(New System.Windows.Point(il2.EndPoint.X, il2.EndPoint.Y - PerpHeight), New System.Windows.Point(il2.StartPoint.X, il2.StartPoint.Y - PerpHeight))
                        lstTagli.Insert(0, t)
                    Else
                        Dim inLineP As New LineGeometry(New System.Windows.Point(il2.EndPoint.X - PerpWidth, il2.EndPoint.Y), New System.Windows.Point(il2.StartPoint.X - PerpWidth, il2.StartPoint.Y))
                        lstTagli.Insert(0, inLineP)
                    End If
                Next
            End If
        End If
        ' The returned order is: squaring cuts (nesting 0 only), then each passepartout's two
        ' segments in list order.
        Return lstTagli
    End Function

End Class
