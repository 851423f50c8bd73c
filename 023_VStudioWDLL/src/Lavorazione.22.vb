' Builds the outer cutting lines for the passepartouts in ListaPassDaLavorare, and gathers the
' tools, cut indices and cutting groups their apertures use. CalcolaTagliEsterni takes the passes
' of one nesting code and ranks each by how many others of that code enclose it. It then rewrites
' CodNesting for a while so that each rank has its own code, and asks TagliEsterniLivello for
' every rank from innermost to outermost. TagliEsterniLivello picks a strategy from ModoEst; the
' traditional one draws four corrected sides per pass and puts the stored lstTagliSquadra lines in
' front. CodNesting on the shared list is the state these methods pass between them, so it is put
' back in a Finally block.
Imports VStudioClass
Imports VStudioClass.EnumClass
Imports System.Collections.Generic
Imports System.Math
Imports System.Windows.Threading
Imports System.Runtime.InteropServices
Imports System.Windows.Media
Imports System.Windows
Imports System.Xml.Serialization
Imports System.IO.IsolatedStorage
Imports System.Net
Imports System.Net.Sockets
Imports WPFLibrary
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Controls


Partial Public Class Lavorazione
#Region "Membri"


#End Region

    ''' <summary>
    ''' Returns True when lg is horizontal or vertical and lies wholly inside a line of ls on the
    ''' same row or column, with all coordinates rounded to two decimals. For example, an existing
    ''' horizontal line at Y 10 from X 0 to 100 covers lg at Y 10 from 20 to 50. It does not cover
    ''' one from 90 to 120, because that max of 120 exceeds 100. Lines that are neither horizontal
    ''' nor vertical never match, and an empty ls gives False.
    ''' </summary>
    Private Function TaglioDoppione(ls As List(Of LineGeometry), lg As LineGeometry) As Boolean

        'Tagli Orizzontali
            For Each lgPresente In ls

                ' Both lines must be horizontal; Min and Max normalise the X extents, so the
                ' direction each line was drawn in does not matter.
                If Round(lgPresente.StartPoint.Y, 2) = Round(lgPresente.EndPoint.Y, 2) And Round(lg.StartPoint.Y, 2) = Round(lg.EndPoint.Y, 2) Then
                    Dim min1 = Round(Min(lgPresente.StartPoint.X, lgPresente.EndPoint.X), 2)
                    Dim max1 = Round(Max(lgPresente.StartPoint.X, lgPresente.EndPoint.X), 2)

                    Dim min2 = Round(Min(lg.StartPoint.X, lg.EndPoint.X), 2)
                    Dim max2 = Round(Max(lg.StartPoint.X, lg.EndPoint.X), 2)


                    ' Same row within 0.01, and both ends of lg inside the existing range with
                    ' endpoints included, so an identical line also counts as a duplicate.
                    If Abs(Round(lgPresente.StartPoint.Y, 2) - Round(lg.StartPoint.Y, 2)) < 0.01 And _
                        min2 >= min1 And min2 <= max1 And _
                        max2 >= min1 And max2 <= max1 Then

                        Return True

                    End If

                ElseIf Round(lgPresente.StartPoint.X, 2) = Round(lgPresente.EndPoint.X, 2) And Round(lg.StartPoint.X, 2) = Round(lg.EndPoint.X, 2) Then

                    ' Vertical case: the same test on the Y extents, with both lines required to
                    ' share X.
                    Dim min1 = Round(Min(lgPresente.StartPoint.Y, lgPresente.EndPoint.Y), 2)
                    Dim max1 = Round(Max(lgPresente.StartPoint.Y, lgPresente.EndPoint.Y), 2)

                    Dim min2 = Round(Min(lg.StartPoint.Y, lg.EndPoint.Y), 2)
                    Dim max2 = Round(Max(lg.StartPoint.Y, lg.EndPoint.Y), 2)


                    If Abs(Round(lgPresente.StartPoint.X, 2) - Round(lg.StartPoint.X, 2)) < 0.01 And _
                        (min2 >= min1 And min2 <= max1 And _
                        max2 >= min1 And max2 <= max1) Then

                        Return True

                    End If

                End If

            Next


        'per ogni linea orizzontale che trovo nel secondo
        '  O1-----------------------------O2
        '         OtA ------ OtB

        Return False


    End Function


    ''' <summary>
    ''' restituisce una lista di linegeometry che rappresentano i tagli esterni dei passepartout 
    ''' </summary>
    ''' <param name="ActualNesting"></param>
    ''' <param name="stazione"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalcolaTagliEsterni(ActualNesting As Integer, stazione As VStudioClass.EnumClass.Stazioni, ModoEst As Integer, distX As Double, distY As Double, Quali As String) As List(Of LineGeometry)
        '-------------------------------------------------------
        'PREPARO LE STRUTTURE PER LA RICORSIONE DEL NESTING
        Dim PassConLivello As New List(Of WPassepartout)
        'recupero la lista dei pass che fanno parte dell'esterno attuale
        For Each pass In ListaPassDaLavorare
            ' Only passes carrying the requested nesting code take part in the ranking and in the
            ' cut generation.
            If pass.CodNesting = ActualNesting Then
                PassConLivello.Add(pass)
            End If
        Next
        'ora mi accerto di esaminare solo i padri: devo determinare pass padri e pass figli
        'un pass padre ha tanti figli quanti pass contiene. se contiene almeno 1 pass vuol dire che ha
        'generato almeno un figlio. se 0 significa che non contiene nessun pass quindi è una foglia
        'oppure significa che il suo figlio è un nipote
        'quindi determino i figli contenuti per ciascun pass dell'attuale elenco
        Dim FigliContenuti As New List(Of Integer)
        ' Holds the deepest rank found, that is, the largest number of passes that enclose any
        ' single pass.
        Dim CodNestingMax As Integer = 0 'salva qual'è il figlio contenuto più grande
        'determino il numero di figli contenuti
        For Each pass In PassConLivello
            ' Counts how many other passes of this level contain pass, through
            ' PassContiene(passConfronto, pass), so the count is the pass's depth: an outermost
            ' pass gets 0, and a pass inside one other gets 1. FigliContenuti keeps these counts
            ' in the same order as PassConLivello, which the renumbering below relies on.
            Dim intCount = 0 'conteggio temporaneo dei figli pass trovati
            For Each passConfronto In PassConLivello
                If passConfronto IsNot pass Then
                    If PassContiene(passConfronto, pass) Then intCount += 1
                End If
            Next
            'assegno al pass il valore di intCount altrimenti non saprei a chi associarlo in seguito
            FigliContenuti.Add(intCount)
            If intCount > CodNestingMax Then CodNestingMax = intCount
        Next

        'se non ci sono figli siamo a livello grafo e calcolo i tagli
        If CodNestingMax = 0 Then Return TagliEsterniLivello(ActualNesting, stazione, ModoEst, distX, distY, Quali)

        'se arrivo qui significa che devo scendere a seconda livello
        '1) salvo il codice nesting originale dei pass coinvolti
        '2) inserisco il codice del padre
        Dim NestingOriginale As New List(Of Integer)
        ' Every pass in the shared list is first parked at -1, so passes of other nesting codes
        ' cannot collide with the new codes ActualNesting + depth. The original values are saved
        ' by index for the restore.
        For Each pass In ListaPassDaLavorare
            NestingOriginale.Add(pass.CodNesting)
            pass.CodNesting = -1
        Next
        For i = 0 To PassConLivello.Count - 1
            ' Example: A contains B, which contains C, all with code 5. The counts are A 0, B 1
            ' and C 2, so they become 5, 6 and 7, and CodNestingMax is 2.
            PassConLivello(i).CodNesting = ActualNesting + FigliContenuti(i)
        Next

        Dim ListaTagli As New List(Of LineGeometry)
        Try
            ' Ranks run from deepest to 0, so the cuts of inner passes come before those of the
            ' passes around them in the returned list. Inner ranks are requested with Quali "T"
            ' and are skipped entirely when Quali is "P"; rank 0 uses the caller's Quali.
            For livello = CodNestingMax To 0 Step -1
                If livello > 0 Then
                    If Quali <> "P" Then ListaTagli.AddRange(TagliEsterniLivello(ActualNesting + livello, stazione, ModoEst, distX, distY, "T"))
                Else 'sono al pass più interno
                    ListaTagli.AddRange(TagliEsterniLivello(ActualNesting, stazione, ModoEst, distX, distY, Quali))
                End If

            Next
        Finally
            'ripristino nesting originale
            For i = 0 To ListaPassDaLavorare.Count - 1
                ' Restores by position, so the list must keep the same passes in the same order
                ' during the calls above. It runs even if one of those calls throws.
                ListaPassDaLavorare(i).CodNesting = NestingOriginale(i)
            Next
        End Try

        Return ListaTagli
    End Function

    ''' <summary>
    ''' Chooses the cut strategy from ModoEst: 0 and 4 go to the traditional method, which receives
    ''' ModoEst as its Mode, and 1 goes to the continuous one. 2 and 3 go to the K2 variants, with
    ''' the inclined-head variant used when the outer head's cutting angle is not 90. Only the K2
    ''' path at 90 degrees receives distX, distY and Quali, and any other ModoEst yields an empty
    ''' list.
    ''' </summary>
    Private Function TagliEsterniLivello(livello As Integer, stazione As VStudioClass.EnumClass.Stazioni, ModoEst As Integer, distX As Double, distY As Double, Quali As String) As List(Of LineGeometry)

        Select Case ModoEst
            Case 0, 4
                Return DeterminaTagliEsterniTradizionali(livello, stazione, ModoEst)
            Case 1
                Return DeterminaTagliEsterniContinui(livello, stazione)
            Case 2, 3

                If GetToolByCode(TestaPerEsterna(stazione)).CuttingAngle <> 90 Then
                    Return DeterminaTagliEsterniTipoK2TestaInclinata(livello, stazione)
                End If

                Return DeterminaTagliEsterniTipoK2(livello, stazione, ModoEst, distX, distY, Quali)
        End Select

        Return New List(Of LineGeometry)

    End Function

    ''' <summary>
    ''' Tests containment with edges compared after rounding to two decimals, and touching edges are
    ''' allowed. The extra size check means two identical rectangles do not contain each other, so
    ''' equal passes never raise each other's depth. Example: an outer pass at (0,0) sized 100 by 80
    ''' contains an inner one at (10,10) sized 50 by 40.
    ''' </summary>
    Private Function PassContiene(esterno As WPassepartout, interno As WPassepartout) As Boolean

        'verifica se il pass esterno contiene interamente quello interno
        If Round(esterno.Origin.X, 2) <= Round(interno.Origin.X, 2) And _
            Round(esterno.Origin.Y, 2) <= Round(interno.Origin.Y, 2) And _
            Round(interno.Origin.X + interno.Width, 2) <= Round(esterno.Origin.X + esterno.Width, 2) And _
            Round(interno.Origin.Y + interno.Height, 2) <= Round(esterno.Origin.Y + esterno.Height, 2) Then

            If (Round(esterno.Width, 2) > Round(interno.Width, 2) Or Round(esterno.Height, 2) > Round(interno.Height, 2)) Then Return True

        End If
        Return False
    End Function

    ''' <summary>
    ''' For each pass with the given nesting code, in the order set by OrdinaPassDaTagliare, adds
    ''' four sides of the pass rectangle grown by X1 on left and right and by Y1 at both Y ends,
    ''' each corrected at start and end. Mode picks which of the two traversal directions is the
    ''' default. The tool's InvertCutFaceDown and InvertCutFaceUp flags, together with the layer
    ''' face at this station, switch to the other direction.
    ''' </summary>
    Public Function DeterminaTagliEsterniTradizionali(ActualNesting As Integer, stazione As VStudioClass.EnumClass.Stazioni, Mode As Integer) As List(Of LineGeometry)
        Dim ListaPass As New List(Of WPassepartout)
        For Each pass In ListaPassDaLavorare
            If pass.CodNesting = ActualNesting Then ListaPass.Add(pass)
        Next


        Dim tTool As Tools = GetToolByCode(TestaPerEsterna(stazione))

        'ordino la lista in senso crescente per posizione X
        OrdinaPassDaTagliare(ListaPass, stazione)

        'DeterminaTagli
        Dim ListaTagli As New List(Of LineGeometry)
        ' Takes half of the external size correction on each axis, converted from millimetres,
        ' since the offset is applied on both sides of the pass; UIExternalResize is then added to
        ' each side.
        Dim X1 As Double = Utility.ConvertUM("mm", CorrezioneSizeEsterna(LavorazioneShared.MatCode(LavorazioneShared.LayerToCut), TestaPerEsterna(stazione)).X / 2)
        Dim Y1 As Double = Utility.ConvertUM("mm", CorrezioneSizeEsterna(LavorazioneShared.MatCode(LavorazioneShared.LayerToCut), TestaPerEsterna(stazione)).Y / 2)

        X1 += Utility.ConvertUM("mm", tTool.UIExternalResize)
        Y1 += Utility.ConvertUM("mm", tTool.UIExternalResize)

        If Mode = 0 Then

            ' With an inclined blade, the offset shrinks by thickness times KResizingDiritto/10
            ' times the tangent of the cutting angle. The thickness is either board thickness
            ' minus CalibrationThickness or CalibrationThickness alone, chosen by the face state.
            ' For example, board 2, calibration 0.5, K 10 and 45 degrees remove 1.5 before unit
            ' conversion.
            If tTool.CuttingAngle <> 90 Then
                If LayerFaceDown(LavorazioneShared.LayerToCut, StazioneInesistente) Then
                    X1 -= Utility.ConvertUM("mm", (SpessoreCartone(MatCode(LayerToCut)) - tTool.CalibrationThickness) * (tTool.KResizingDiritto / 10) * Tan(tTool.CuttingAngle * PI / 180))
                    Y1 -= Utility.ConvertUM("mm", (SpessoreCartone(MatCode(LayerToCut)) - tTool.CalibrationThickness) * (tTool.KResizingDiritto / 10) * Tan(tTool.CuttingAngle * PI / 180))
                Else
                    X1 -= Utility.ConvertUM("mm", tTool.CalibrationThickness * (tTool.KResizingDiritto / 10) * Tan(tTool.CuttingAngle * PI / 180))
                    Y1 -= Utility.ConvertUM("mm", tTool.CalibrationThickness * (tTool.KResizingDiritto / 10) * Tan(tTool.CuttingAngle * PI / 180))
                End If
            End If

            For pPass = 0 To ListaPass.Count - 1

                ' Inverted path: sides are emitted as right, greatest Y, left, smallest Y, forming
                ' a closed chain that runs the opposite way from the branch below, with the
                ' ExternalContinue corrections at 270. The load code comes from the face state
                ' read with StazioneInesistente, not with the station.
                If (tTool.InvertCutFaceDown And LayerFaceDown(LayerToCut, stazione)) Or (tTool.InvertCutFaceUp And Not LayerFaceDown(LayerToCut, stazione)) Then
                    'questo vuol dire che devo invertire il verso del taglio
                    Dim SpecificaLoad As String
                    If LayerFaceDown(LayerToCut, StazioneInesistente) Then
                        SpecificaLoad = "FU"
                    Else
                        SpecificaLoad = "FD"
                    End If
                    Dim CPartenza As Double = Utility.ConvertUM("mm", CorrezionePartenza20(0, 270, TestaPerEsterna(stazione), MatCode(LayerToCut), TypeOfCut.ExternalContinue, LayerToCut, SpecificaLoad))
                    Dim CArrivo As Double = Utility.ConvertUM("mm", CorrezioneArrivo20(0, 270, TestaPerEsterna(stazione), MatCode(LayerToCut), TypeOfCut.ExternalContinue, LayerToCut, SpecificaLoad))

                    Dim lgDX As New LineGeometry(New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y - Y1), _
                                              New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1))
                    CorreggiPartenza(lgDX, CPartenza)
                    CorreggiArrivo(lgDX, CArrivo)
                    ListaTagli.Add(lgDX)


                    Dim lgSU As New LineGeometry(New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1), _
                                                 New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1))
                    CorreggiPartenza(lgSU, CPartenza)
                    CorreggiArrivo(lgSU, CArrivo)
                    ListaTagli.Add(lgSU)


                    Dim lgSX As New LineGeometry(New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1), _
                                                 New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y - Y1))
                    CorreggiPartenza(lgSX, CPartenza)
                    CorreggiArrivo(lgSX, CArrivo)
                    ListaTagli.Add(lgSX)

                    Dim lgJU As New LineGeometry(New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y - Y1), _
                                                 New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y - Y1))
                    CorreggiPartenza(lgJU, CPartenza)
                    CorreggiArrivo(lgJU, CArrivo)
                    ListaTagli.Add(lgJU)

                Else
                    ' Default path for Mode 0: greatest-Y side, right, smallest-Y side, left, with
                    ' the ExternalHead corrections at 90 and no load code. The end of each side is
                    ' the start of the next.
                    Dim CPartenza As Double = Utility.ConvertUM("mm", CorrezionePartenza20(0, 90, TestaPerEsterna(stazione), MatCode(LayerToCut), TypeOfCut.ExternalHead, LayerToCut, ""))
                    Dim CArrivo As Double = Utility.ConvertUM("mm", CorrezioneArrivo20(0, 90, TestaPerEsterna(stazione), MatCode(LayerToCut), TypeOfCut.ExternalHead, LayerToCut, ""))
                    Dim lgSU As New LineGeometry(New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1), _
                                                 New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1))

                    CorreggiPartenza(lgSU, CPartenza)
                    CorreggiArrivo(lgSU, CArrivo)
                    ListaTagli.Add(lgSU)

                    Dim lgDX As New LineGeometry(New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1), _
                                                 New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y - Y1))
                    CorreggiPartenza(lgDX, CPartenza)
                    CorreggiArrivo(lgDX, CArrivo)
                    ListaTagli.Add(lgDX)

                    Dim lgJU As New LineGeometry(New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y - Y1), _
                                                 New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y - Y1))
                    CorreggiPartenza(lgJU, CPartenza)
                    CorreggiArrivo(lgJU, CArrivo)
                    ListaTagli.Add(lgJU)

                    Dim lgSX As New LineGeometry(New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y - Y1), _
                                                 New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1))
                    CorreggiPartenza(lgSX, CPartenza)
                    CorreggiArrivo(lgSX, CArrivo)
                    ListaTagli.Add(lgSX)

                End If

            Next

        Else 'determino utensile dx

            ' For any Mode other than 0, the face test for the inclined-blade offset is reversed
            ' compared with Mode 0, and so is the choice between the two traversal directions
            ' below.
            If tTool.CuttingAngle <> 90 Then
                If Not LayerFaceDown(LayerToCut, StazioneInesistente) Then
                    X1 -= Utility.ConvertUM("mm", (SpessoreCartone(MatCode(LayerToCut)) - tTool.CalibrationThickness) * (tTool.KResizingDiritto / 10) * Tan(tTool.CuttingAngle * PI / 180))
                    Y1 -= Utility.ConvertUM("mm", (SpessoreCartone(MatCode(LayerToCut)) - tTool.CalibrationThickness) * (tTool.KResizingDiritto / 10) * Tan(tTool.CuttingAngle * PI / 180))
                Else
                    X1 -= Utility.ConvertUM("mm", tTool.CalibrationThickness * (tTool.KResizingDiritto / 10) * Tan(tTool.CuttingAngle * PI / 180))
                    Y1 -= Utility.ConvertUM("mm", tTool.CalibrationThickness * (tTool.KResizingDiritto / 10) * Tan(tTool.CuttingAngle * PI / 180))
                End If
            End If

            For pPass = 0 To ListaPass.Count - 1

                ' Here the inverted path uses the greatest-Y, right, smallest-Y, left chain with
                ' the ExternalHead corrections, and also passes the load code.
                If (tTool.InvertCutFaceDown And LayerFaceDown(LayerToCut, stazione)) Or (tTool.InvertCutFaceUp And Not LayerFaceDown(LayerToCut, stazione)) Then
                    'questo vuol dire che devo invertire il verso del taglio
                    Dim SpecificaLoad As String
                    If LayerFaceDown(LayerToCut, StazioneInesistente) Then
                        SpecificaLoad = "FU"
                    Else
                        SpecificaLoad = "FD"
                    End If
                    Dim CPartenza As Double = Utility.ConvertUM("mm", CorrezionePartenza20(0, 90, TestaPerEsterna(stazione), MatCode(LayerToCut), TypeOfCut.ExternalHead, LayerToCut, SpecificaLoad))
                    Dim CArrivo As Double = Utility.ConvertUM("mm", CorrezioneArrivo20(0, 90, TestaPerEsterna(stazione), MatCode(LayerToCut), TypeOfCut.ExternalHead, LayerToCut, SpecificaLoad))

                    Dim lgSU As New LineGeometry(New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1), _
                                                 New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1))
                    CorreggiPartenza(lgSU, CPartenza)
                    CorreggiArrivo(lgSU, CArrivo)
                    ListaTagli.Add(lgSU)

                    Dim lgDX As New LineGeometry(New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1), _
                                                 New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y - Y1))
                    CorreggiPartenza(lgDX, CPartenza)
                    CorreggiArrivo(lgDX, CArrivo)
                    ListaTagli.Add(lgDX)

                    Dim lgJU As New LineGeometry(New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y - Y1), _
                                                 New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y - Y1))
                    CorreggiPartenza(lgJU, CPartenza)
                    CorreggiArrivo(lgJU, CArrivo)
                    ListaTagli.Add(lgJU)

                    Dim lgSX As New LineGeometry(New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y - Y1), _
                                                 New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1))
                    CorreggiPartenza(lgSX, CPartenza)
                    CorreggiArrivo(lgSX, CArrivo)
                    ListaTagli.Add(lgSX)


                Else
                    'caso contrario
                    Dim CPartenza As Double = Utility.ConvertUM("mm", CorrezionePartenza20(0, 270, TestaPerEsterna(stazione), MatCode(LayerToCut), TypeOfCut.ExternalContinue, LayerToCut, ""))
                    ' Default path for the other modes: the right, greatest-Y, left, smallest-Y
                    ' chain with the ExternalContinue corrections and no load code.
                    Dim CArrivo As Double = Utility.ConvertUM("mm", CorrezioneArrivo20(0, 270, TestaPerEsterna(stazione), MatCode(LayerToCut), TypeOfCut.ExternalContinue, LayerToCut, ""))
                    Dim lgDX As New LineGeometry(New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y - Y1), _
                                                   New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1))
                    CorreggiPartenza(lgDX, CPartenza)
                    CorreggiArrivo(lgDX, CArrivo)
                    ListaTagli.Add(lgDX)


                    Dim lgSU As New LineGeometry(New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1), _
                                                 New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1))
                    CorreggiPartenza(lgSU, CPartenza)
                    CorreggiArrivo(lgSU, CArrivo)
                    ListaTagli.Add(lgSU)

                    Dim lgSX As New LineGeometry(New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y + ListaPass(pPass).Height + Y1), _
                                                 New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y - Y1))
                    CorreggiPartenza(lgSX, CPartenza)
                    CorreggiArrivo(lgSX, CArrivo)
                    ListaTagli.Add(lgSX)


                    Dim lgJU As New LineGeometry(New Point(ListaPass(pPass).Origin.X - X1, ListaPass(pPass).Origin.Y - Y1), _
                                                 New Point(ListaPass(pPass).Origin.X + ListaPass(pPass).Width + X1, ListaPass(pPass).Origin.Y - Y1))
                    CorreggiPartenza(lgJU, CPartenza)
                    CorreggiArrivo(lgJU, CArrivo)
                    ListaTagli.Add(lgJU)

                End If

            Next

        End If
        'aggiungo tagli squadra
        If stazione = VStudioClass.EnumClass.Stazioni.Sinistra Then
            ' Each clone is inserted at index 0, so these lines come first in the result, in
            ' reverse order of the stored list. Cloning keeps later edits to the returned lines
            ' away from lstTagliSquadraSX and lstTagliSquadraDX. Station Sinistra uses the SX
            ' list, and every other station uses the DX list.
            For Each lgSX In lstTagliSquadraSX
                ListaTagli.Insert(0, lgSX.Clone)
            Next
        Else
            For Each lgDX In lstTagliSquadraDX
                ListaTagli.Insert(0, lgDX.Clone)
            Next
        End If


        Return ListaTagli

    End Function

    ''' <summary>
    ''' Lets the dispatcher process pending work. Dispatcher.Invoke is synchronous, so queuing an
    ''' empty handler at Background priority returns only after the queued operations of higher
    ''' priority, such as rendering and input, have run.
    ''' </summary>
    Public Sub DoEvents(dispatch As Dispatcher)
        dispatch.Invoke(New Action(AddressOf DoEventsHandler), System.Windows.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Has no body; it is only the operation that DoEvents queues and waits for.
    ''' </summary>
    Private Sub DoEventsHandler()

    End Sub


#Region "METODI PER WPASSEPARTOUT DI DEVELOPING"

    ''' <summary>
    ''' raccoglie tutti i tool Useo sulla ListaPassDaLavorare e ne identifica solo gli univoci
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UtensiliUsati() As List(Of String)
        ' Collects each distinct UtensileCode, in the order first seen across passes, elements and
        ' apertures.
        Dim RtVal As New List(Of String)

        For Each pass In ListaPassDaLavorare
            For Each passelem In pass.PassElements
                For Each ap In passelem.Apertures
                    If Not RtVal.Contains(ap.UtensileCode) Then RtVal.Add(ap.UtensileCode)
                Next
            Next
        Next
        ' In ServerMode the list is returned unsorted. Otherwise it is sorted by each tool's
        ' CutOrder from GetToolByCode; because List.Sort is not stable, tools with equal CutOrder
        ' have no guaranteed order.
        If ServerMode Then Return RtVal
        RtVal.Sort(Function(t1, t2) GetToolByCode(t1).CutOrder.CompareTo(GetToolByCode(t2).CutOrder))
        Return RtVal
    End Function

    ''' <summary>
    ''' Raccoglie tutti gli indici di taglio utilizzati
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CutIndexUsati() As List(Of Integer)
        Dim RtVal As New List(Of Integer)

        For Each pass In ListaPassDaLavorare
            For Each passelem In pass.PassElements
                For Each ap In passelem.Apertures
                    ' Indices 0 and 10000 are left out here, and 0 is appended after sorting, so
                    ' it is always last. Example: apertures with indices 3, 0, 1, 3 and 10000 give
                    ' 1, 3, 0, and a list with no apertures gives just 0.
                    If Not RtVal.Contains(ap.CutIndex) And ap.CutIndex <> 0 And ap.CutIndex <> 10000 Then RtVal.Add(ap.CutIndex)
                Next
            Next
        Next

        RtVal.Sort(Function(t1, t2) t1.CompareTo(t2))
        'aggiungo 0 per filtri
        RtVal.Add(0)
        Return RtVal

    End Function

    ''' <summary>
    ''' Raccoglie tutti gli indici di taglio utilizzati in uno specifico pass
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CutIndexUsatiPass(wp As WPassepartout) As List(Of Integer)
        Dim RtVal As New List(Of Integer)

        For Each passelem In wp.PassElements
            For Each ap In passelem.Apertures
                ' Applies the same rule as CutIndexUsati to wp's apertures only, so a pass without
                ' apertures returns just 0.
                If Not RtVal.Contains(ap.CutIndex) And ap.CutIndex <> 0 And ap.CutIndex <> 10000 Then RtVal.Add(ap.CutIndex)
            Next
        Next

        RtVal.Sort(Function(t1, t2) t1.CompareTo(t2))
        'aggiungo 0 per filtri
        RtVal.Add(0)
        Return RtVal

    End Function
    ''' <summary>
    ''' raccoglie tutti i cuttingGroup Useo sulla ListaPassDaLavorare e ne identifica solo gli univoci
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CuttingGroupUsati() As List(Of String)
        Dim RtVal As New List(Of String)

        For Each pass In ListaPassDaLavorare
            For Each passelem In pass.PassElements
                For Each ap In passelem.Apertures
                    ' With IgnoraCuttingGroup set, every aperture's CuttingGroup is overwritten on
                    ' the shared data rather than just skipped. Later readers therefore see the
                    ' cleared value, and the result holds that single entry whenever any aperture
                    ' exists.
                    If VSettings.IgnoraCuttingGroup Then ap.CuttingGroup = ""
                    If Not RtVal.Contains(ap.CuttingGroup) Then RtVal.Add(ap.CuttingGroup)
                Next
            Next
        Next
        ' Sorted with String.CompareTo, which compares using the current culture.
        RtVal.Sort(Function(t1, t2) t1.CompareTo(t2))
        Return RtVal
    End Function

#End Region


End Class
