' Computes end-point corrections and Z offsets for blade cuts, and reports a station's
' passepartout extent and its piece counts. Each correction adds up to three sources: an
' adjustment from the material database (MDBCFinder or listaMatsDet), entries from
' ListaToolsCorrections that match the tool, cut type and face, and a tool term scaled by the
' cardboard thickness. The face is taken from LayerFaceDown for the layer, and a caller may
' override it. The turn direction between the incoming and outgoing angles, together with the
' tool's EntrataLama, decides which corrections apply.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports VStudioClass
Imports VStudioClass.Utility
Imports VStudioClass.EnumClass

Partial Public Class Lavorazione

    ''' <summary>
    ''' Applica correzione al punto di arrivo
    ''' </summary>
    ''' <param name="a0">Angolo da cui arriva il percorso</param>
    ''' <param name="a1">Angolo a cui va il percorso</param>
    ''' <param name="Ute">Utensile</param>
    ''' <param name="Matcode">Matcode</param>
    ''' <param name="L">Layer</param>
    ''' <returns>Angolo corretto</returns>
    Public Function CorrezioneArrivo20(a0 As Double, a1 As Double, Ute As String, Matcode As String, cutType As TypeOfCut, L As Integer, Optional Side As String = "") As Double

        '___________________________PARAMETRI________________________
        Dim Spessore As Double = SpessoreCartone(Matcode)
        ' Side overrides the layer orientation: "FU" forces face up and "FD" forces face down. Any
        ' other value, including the default empty string, keeps the layer value.
        Dim FaceDown As Boolean = LayerFaceDown(L, StazioneInesistente)
        If Side = "FU" Then
            FaceDown = False
        ElseIf Side = "FD" Then
            FaceDown = True
        End If

        '_____________________________CORRECTIONS________________________________________

        Dim cr As Double = MDBCFinder(Matcode, ToolCodeBase(Ute), cutType, IIf(FaceDown, "FaceDOWN", "FaceUP"), GetAccessoryCodeByToolCode(Ute)).EndAdjustment

        ' UteT is used below without a Nothing check, so the base tool code must resolve to a
        ' tool.
        Dim UteT As VStudioClass.Tools = GetToolByCode(ToolCodeBase(Ute))
        ' Each matching entry adds to cr, so duplicate rows accumulate. Matching uses Contains on
        ' upper-cased codes, so a correction whose ToolCode is a substring of the base code also
        ' matches.
        For Each TC As ToolCorrections In ListaToolsCorrections
            If ToolCodeBase(Ute).ToUpper.Contains(TC.ToolCode.ToUpper) And TC.CutTypeCode = cutType And ((FaceDown And TC.CutSide = "FaceDOWN") Or (Not FaceDown And TC.CutSide = "FaceUP")) Then

                ' The opening-angle correction applies when the turn agrees with the blade entry
                ' side: a left turn with entry "I", or a right turn with entry "E".
                If (LeftTurn(a0, a1) And UteT.EntrataLama = "I") Or (RightTurn(a0, a1) And UteT.EntrataLama = "E") Then
                    cr += TC.OpenAngleCorrectionEnd
                End If

                ' The plain end correction covers a straight continuation (a0 = a1), entry "N",
                ' and a turn that opposes the entry side.
                If a0 = a1 Or UteT.EntrataLama = "N" Or (LeftTurn(a0, a1) And UteT.EntrataLama = "E") Or (RightTurn(a0, a1) And UteT.EntrataLama = "I") Then
                    cr += TC.CorrectionEnd
                End If

            End If

        Next

        ' Tool corrections are percentages of the thickness: ToolCorrectionEnd 5 with Spessore 2
        ' adds 5 * 2 / 100 = 0.1. Face down uses ToolCorrectionEnd and face up uses the BevelSide
        ' value.
        Select Case cutType
            Case TypeOfCut.FreeHand, TypeOfCut.Bevel, TypeOfCut.ContinuosCut
                If FaceDown Then
                    cr += UteT.ToolCorrectionEnd * Spessore / 100.0
                Else
                    cr += UteT.ToolCorrectionEndBevelSide * Spessore / 100.0
                End If

            ' The face-dependent choice is made only when the turn opposes the entry side. In
            ' every other case ToolCorrectionEnd is used whatever the face.
            Case TypeOfCut.ReverseBevel
                If (LeftTurn(a0, a1) And UteT.EntrataLama = "E") Or (RightTurn(a0, a1) And UteT.EntrataLama = "I") Then
                    If FaceDown Then
                        cr += UteT.ToolCorrectionEnd * Spessore / 100.0
                    Else
                        cr += UteT.ToolCorrectionEndBevelSide * Spessore / 100.0
                    End If
                Else
                    cr += UteT.ToolCorrectionEnd * Spessore / 100.0
                End If

            Case TypeOfCut.Engraving
                ' A 90 degree cutting angle gets the same percentage correction as straight cuts.
                ' Other angles instead subtract a geometric delta in some cases.
                If UteT.CuttingAngle = 90.0 Then
                    If FaceDown Then
                        cr += UteT.ToolCorrectionEnd * Spessore / 100.0
                    Else
                        cr += UteT.ToolCorrectionEndBevelSide * Spessore / 100.0
                    End If
                Else
                    If FaceDown Then
                        If (LeftTurn(a0, a1) And UteT.EntrataLama = "E") Or (RightTurn(a0, a1) And UteT.EntrataLama = "I") Then
                            ' With h = Spessore - CalibrationThickness, delta =
                            ' sqrt((h*tan(CuttingAngle))^2 + h^2) * tan(90 - BladeAngle). For h =
                            ' 1, CuttingAngle 45 and BladeAngle 45 this gives sqrt(2) * 1 ≈ 1.41.
                            ' Squaring removes the sign of h, so a sheet thinner than the
                            ' calibration thickness still gives a non-negative length.
                            Dim delta = ((Math.Sqrt(((Spessore - UteT.CalibrationThickness) * Math.Tan((UteT.CuttingAngle * Math.PI / 180.0))) ^ 2 + (Spessore - UteT.CalibrationThickness) ^ 2)) * Math.Tan(((90.0 - UteT.BladeAngle) * Math.PI / 180.0)))
                            cr -= delta
                        Else
                            cr += UteT.ToolCorrectionEnd * Spessore / 100.0
                        End If
                    Else
                        If (LeftTurn(a0, a1) And UteT.EntrataLama = "E") Or (RightTurn(a0, a1) And UteT.EntrataLama = "I") Then
                            'NESSUNA CORREZIONE (ARRIVO AL VERTICE DX)
                        Else
                            ' Face up uses the full thickness instead of the thickness above
                            ' calibration. Spessore 2 with both angles at 45 gives sqrt(8) ≈ 2.83
                            ' subtracted.
                            Dim delta = ((Math.Sqrt((Spessore * Math.Tan((UteT.CuttingAngle * Math.PI / 180.0))) ^ 2 + Spessore ^ 2)) * Math.Tan(((90.0 - UteT.BladeAngle) * Math.PI / 180.0)))
                            cr -= delta
                        End If

                    End If
                End If

        End Select

        ' Cut types not listed in the Select, such as VGroove, receive only the database and
        ' ListaToolsCorrections terms.
        Return cr

        '***************************************
    End Function

    ''' <summary>
    ''' Corregge il punto di arrivo del compensatore della lama
    ''' </summary>
    ''' <param name="Ute">Utensile</param>
    ''' <param name="Matcode">Matcode</param>
    ''' <param name="cutType">Tipo di lavorazione</param>
    ''' <param name="VGroveReturn">Flag ritorno VGroove</param>
    ''' <param name="L">Layer</param>
    ''' <returns>Correzione calcolata</returns>
    Public Function CorrezioneArrivo(Ute As VStudioClass.Tools, Matcode As String, cutType As VStudioClass.EnumClass.TypeOfCut, VGroveReturn As Boolean, L As Integer) As Double

        '********************************************
        Dim Spessore As Double = SpessoreCartone(Matcode)
        Dim FaceDown As Boolean = LayerFaceDown(L, StazioneInesistente)
        ' cr stays 0 when no row of listaMatsDet matches.
        Dim cr As Double

        ' Takes the first row whose material and tool codes match case-insensitively and whose Key
        ' suffix matches the face: "_R" for face down, "_N" for face up.
        For Each par As CuttingParameter In listaMatsDet
            If par.MatCode.ToUpper = Matcode.ToUpper And par.ToolCode.ToUpper = Ute.ToolCode.ToUpper Then

                If FaceDown = True Then
                    'Questa è la lavorazione sulla FaceDOWN
                    If Not par.Key.EndsWith("_R") Then Continue For
                    ' Straight cut types take EndAdjustment and Engraving takes
                    ' EndAdjustmentReverse. Any other type leaves cr at 0 but still ends the
                    ' search at this row.
                    Select Case cutType
                        Case TypeOfCut.FreeHand, TypeOfCut.Bevel, TypeOfCut.ContinuosCut
                            cr = par.EndAdjustment
                    End Select
                    Select Case cutType
                        Case TypeOfCut.Engraving
                            cr = par.EndAdjustmentReverse
                    End Select
                    Exit For
                Else
                    'Questa è la lavorazione sulla FaceUP
                    If Not par.Key.EndsWith("_N") Then Continue For
                    Select Case cutType
                        Case TypeOfCut.FreeHand, TypeOfCut.Bevel, TypeOfCut.ContinuosCut
                            cr = par.EndAdjustment
                    End Select
                    Select Case cutType
                        Case TypeOfCut.Engraving
                            cr = par.EndAdjustmentReverse
                    End Select
                    Exit For
                End If

            End If
        Next

        ' Here the tool code must match exactly, unlike the substring match in CorrezioneArrivo20.
        ' VGroveReturn picks the return-cut value for the second pass.
        For Each TC As ToolCorrections In ListaToolsCorrections
            If TC.ToolCode.ToUpper = Ute.ToolCode.ToUpper And TC.CutTypeCode = cutType And ((FaceDown And TC.CutSide = "FaceDOWN") Or (Not FaceDown And TC.CutSide = "FaceUP")) Then
                If VGroveReturn Then
                    cr += TC.CorrectionEndReturnCut
                Else
                    cr += TC.CorrectionEnd
                End If
            End If
        Next

        Select Case cutType
            Case TypeOfCut.FreeHand, TypeOfCut.Bevel, TypeOfCut.ContinuosCut
                If FaceDown Then
                    cr += Ute.ToolCorrectionEnd * Spessore / 100.0
                Else
                    cr += Ute.ToolCorrectionEndBevelSide * Spessore / 100.0
                End If

            ' Engraving uses the opposite pairing to straight cuts: face down takes the BevelSide
            ' value and face up takes ToolCorrectionEnd.
            Case TypeOfCut.Engraving
                If FaceDown Then
                    cr += Ute.ToolCorrectionEndBevelSide * Spessore / 100.0
                Else
                    cr += Ute.ToolCorrectionEnd * Spessore / 100.0
                End If

        End Select

        Return cr

        '***************************************
    End Function

    Private Function RotazioneUscita(Ucode As String, Mc As String, TipoLav As TypeOfCut) As Double

        ' The face comes from LayerToCut, not from a parameter, so LayerToCut must be set before
        ' this is called.
        Return MDBCFinder(Mc, ToolCodeBase(Ucode), TipoLav, IIf(LayerFaceDown(LayerToCut, StazioneInesistente), "FaceDOWN", "FaceUP"), GetAccessoryCodeByToolCode(Ucode)).BladeExitRotation
    End Function

    ''' <summary>
    ''' Calcola l'offset z del cambiamento di quota degli utensili 
    ''' </summary>
    ''' <param name="pf">Passaggio</param>
    ''' <param name="ap">Apertura</param>
    ''' <param name="VGRet">Flag ritorno VGroove</param>
    ''' <returns>Offset z calcolato</returns>
    Public Function OffsetZ(pf As PathFigure, ap As Apertura, VGRet As Boolean) As Double

        ' z is assigned, not summed, so among several matching entries the last one in the list
        ' wins; with none it stays 0.
        Dim z As Double
        For Each TC As ToolCorrections In ListaToolsCorrections
            If ap.UtensileCode.ToUpper.Contains(TC.ToolCode.ToUpper) And TC.CutTypeCode = ap.CutType And ((LayerFaceDown(ap.Layer, StazioneInesistente) And TC.CutSide = "FaceDOWN") Or (Not LayerFaceDown(ap.Layer, StazioneInesistente) And TC.CutSide = "FaceUP")) Then
                z = TC.OffsetZ
            End If

        Next

        Dim MC As String = MatCode(ap.Layer)
        Dim FD As Boolean = LayerFaceDown(ap.Layer, StazioneInesistente)
        Dim Mdbc As MatDBCorrections = MDBCFinder(MC, ToolCodeBase(ap.UtensileCode), ap.CutType, IIf(FD, "FaceDOWN", "FaceUP"), GetAccessoryCodeByToolCode(ap.UtensileCode))
        ' A PrimoAngolo result of -100 selects the NoCorner offsets; any other result selects the
        ' Corner offsets.
        If PrimoAngolo(pf) = -100 Then
            ' Only VGroove separates the return pass (CCW field) from the forward pass (CW field).
            ' All other cut types always use the CW field.
            If ap.CutType = TypeOfCut.VGroove Then
                If VGRet Then
                    z += Mdbc.OffsetZCCWNoCorner
                Else
                    z += Mdbc.OffsetZCWNoCorner
                End If

            Else
                z += Mdbc.OffsetZCWNoCorner
            End If
        Else
            'scostamento del taglio se CW
            If ap.CutType = TypeOfCut.VGroove Then
                If VGRet Then
                    z += Mdbc.OffsetZCCWCorner
                Else
                    z += Mdbc.OffsetZCWCorner
                End If
            Else
                z += Mdbc.OffsetZCWCorner
            End If

        End If

        Return z
    End Function

    Public Function OffsetZEsterna(toolCode As String, cutType As TypeOfCut, matCode As String, faceDown As Boolean) As Double

        Dim z As Double
        For Each TC As ToolCorrections In ListaToolsCorrections
            ' Matches ListaToolsCorrections the same way as OffsetZ, but the face is given
            ' directly instead of being taken from a layer.
            If toolCode.ToUpper.Contains(TC.ToolCode.ToUpper) And TC.CutTypeCode = cutType And ((faceDown And TC.CutSide = "FaceDOWN") Or (Not faceDown And TC.CutSide = "FaceUP")) Then
                z = TC.OffsetZ
            End If
        Next

        ' toolCode is passed as given, not through ToolCodeBase as OffsetZ does. Only the CW
        ' corner offset is added.
        Dim Mdbc As MatDBCorrections = MDBCFinder(matCode, toolCode, cutType, IIf(faceDown, "FaceDOWN", "FaceUP"), GetAccessoryCodeByToolCode(toolCode))
        z += Mdbc.OffsetZCWCorner

        Return z
    End Function

    ''' <summary>
    ''' Restituisce le dimensioni del passepartout della stazione selezionata
    ''' </summary>
    ''' <param name="Stazione">Stazione di lavoro</param>
    ''' <returns>Dimensioni del passepartout</returns>
    Public Function DimensioneComplessivaLavorazione(Stazione As Stazioni) As Size

        ' Both maxima start at 0, so an empty list gives Size(0, 0), and edges at negative
        ' coordinates never lower the result.
        Dim xMax As Double = 0
        Dim yMax As Double = 0
        ' Any value other than Right, including Both, measures ListaPassLeft.
        If Stazione = Stazioni.Right Then
            For Each p As WPassepartout In ListaPassRight

                ' The extent is the farthest right and bottom edge (origin plus size) over all
                ' passepartouts of the station. It is not measured from the smallest origin.
                If p.Origin.X + p.Width > xMax Then
                    xMax = p.Origin.X + p.Width
                End If

                If p.Origin.Y + p.Height > yMax Then
                    yMax = p.Origin.Y + p.Height
                End If
            Next
        Else
            For Each p As WPassepartout In ListaPassLeft

                If p.Origin.X + p.Width > xMax Then
                    xMax = p.Origin.X + p.Width
                End If

                If p.Origin.Y + p.Height > yMax Then
                    yMax = p.Origin.Y + p.Height
                End If
            Next
        End If

        Return New Size(xMax, yMax)

    End Function

    ''' <summary>
    ''' Conta e ritorna il numero di pezzi contati nella macchina
    ''' </summary>
    Public Function ContaPezzi(Optional Stazione As Stazioni = Stazioni.Both) As Integer
        Select Case Stazione
            Case Stazioni.Left
                Return ContaPezziSX
            Case Stazioni.Right
                Return ContaPezziDX
            Case Stazioni.Both
                ' Both adds the two counters. A value outside the three cases matches no branch,
                ' and the function returns the Integer default 0.
                Return ContaPezziSX + ContaPezziDX

        End Select
    End Function

End Class
