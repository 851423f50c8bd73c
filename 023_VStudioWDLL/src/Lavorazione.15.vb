' Computes per-material cutting speeds, slow-descent flags and the signed length corrections added
' at the start and end of cut segments. Most methods first read a material/tool/cut-type/face
' record through MDBCFinder or listaMatsDet. They then add every matching ToolCorrections row for
' the same face, and finally a thickness-dependent term. The formula for that term depends on the
' cut type, the turn direction and the blade's entry side. LeftTurn and RightTurn classify the
' change between two segment headings, and that classification selects those branches. The face
' comes from LayerFaceDown for the given layer, unless a Side argument overrides it.
Imports VStudioClass
Imports VStudioClass.EnumClass

Partial Public Class Lavorazione
    ''' <summary>
    ''' Returns the feed speed for the segment kind in Modo. It reads the correction record for this
    ''' material, base tool code and cut type on the face of LayerToCut, not of a layer passed in. A
    ''' Modo outside the three handled kinds leaves the result at 0.
    ''' </summary>
    Public Function VelocitàDaMateriale(ByVal Mc As String, ByVal Ucode As String, ByVal TipoLav As TypeOfCut, ByVal Modo As EnumClass.TipoTratto, ByVal ActStep As Integer) As Double
        Dim dbmc As MatDBCorrections = MDBCFinder(Mc, ToolCodeBase(Ucode), TipoLav, IIf(LayerFaceDown(LayerToCut), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(Ucode))
        Select Case Modo
            Case TipoTratto.Rettilineo
                ' VB evaluates this as (Steps = ActStep) = False, so the base speed is used on
                ' every step except the last. On the last step the LASTStep speed wins only when
                ' it is nonzero. Example: Steps 3, ActStep 3 and LASTStepStraightLineSpeed 40 give
                ' 40; ActStep 2 gives StraightLineSpeed.
                If dbmc.Steps = ActStep = False Or dbmc.LASTStepStraightLineSpeed = 0 Then
                    VelocitàDaMateriale = dbmc.StraightLineSpeed
                Else
                    VelocitàDaMateriale = dbmc.LASTStepStraightLineSpeed
                End If
            Case TipoTratto.Diagonale
                ' Same last-step rule as the straight case, applied to the diagonal speeds.
                If dbmc.Steps = ActStep = False Or dbmc.LASTStepDiagonalSpeed = 0 Then
                    VelocitàDaMateriale = dbmc.DiagonalSpeed
                Else
                    VelocitàDaMateriale = dbmc.LASTStepDiagonalSpeed
                End If
            Case TipoTratto.Radiale
                ' Same last-step rule, applied to the radial speeds.
                If dbmc.Steps = ActStep = False Or dbmc.LASTStepRadialSpeed = 0 Then
                    VelocitàDaMateriale = dbmc.RadialSpeed
                Else
                    VelocitàDaMateriale = dbmc.LASTStepRadialSpeed
                End If
        End Select
    End Function
    ''' <summary>
    ''' Returns UseSlowDropDownSquare from the first listaMatsDet row whose material equals the
    ''' layer's and whose tool code is a substring of Ucode, both compared case-insensitively.
    ''' Returns False when no row matches.
    ''' </summary>
    Public Function DiscesaLentaPerAngoli(ByVal Lay As Integer, ByVal Ucode As String) As Boolean
        Dim Fd As Boolean = LayerFaceDown(Lay)
        Dim CodiceMateriale As String = MatCode(Lay)
        For Each ccp As CuttingParameter In listaMatsDet
            ' Contains rather than equality lets a short ToolCode match a longer Ucode, so list
            ' order decides which row wins when several qualify.
            If ccp.MatCode.ToUpper = CodiceMateriale.ToUpper And Ucode.ToUpper.Contains(ccp.ToolCode.ToUpper) Then
                Return ccp.UseSlowDropDownSquare
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Same lookup as DiscesaLentaPerAngoli, but it returns DisableSlowDropDownCircle instead.
    ''' </summary>
    Public Function DisabilitaDiscesaLenta(ByVal Lay As Integer, ByVal Ucode As String) As Boolean
        Dim Fd As Boolean = LayerFaceDown(Lay)
        Dim CodiceMateriale As String = MatCode(Lay)
        For Each ccp As CuttingParameter In listaMatsDet
            If ccp.MatCode.ToUpper = CodiceMateriale.ToUpper And Ucode.ToUpper.Contains(ccp.ToolCode.ToUpper) Then
                Return ccp.DisableSlowDropDownCircle
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Speed reduction for head TestaPerEsterna on normal cuts. When stacked, every layer in
    ''' ListaLayerDaLavorare is checked and the largest reduction is kept; otherwise only LayerToCut
    ''' is used.
    ''' </summary>
    Public Function RiduzioneVelocitàEsterna() As Double
        ' ResultTemp starts at 0, so an empty layer list gives 0 and negative reductions never
        ' lower the result.
        Dim ResultTemp As Double
        If Stacked() Then
            For Each Layer As Integer In ListaLayerDaLavorare
                ResultTemp = Math.Max(ResultTemp, RiduzioneVelocità(MatCode(Layer), TestaPerEsterna, EnumClass.TypeOfCut.Normal))
            Next
            Return ResultTemp
        Else
            Return RiduzioneVelocità(MatCode(LayerToCut), TestaPerEsterna, EnumClass.TypeOfCut.Normal)
        End If
    End Function
    ''' <summary>
    ''' True when the change from a0 to a1, wrapped once into 0..360, lies strictly between 180 and
    ''' 360 degrees. Example: a0 10 and a1 300 give 290, a left turn; a0 300 and a1 10 give -290,
    ''' wrapped to 70, which is not left. An exact 0 or 180 change is neither left nor right.
    ''' </summary>
    Public Function LeftTurn(ByVal a0 As Double, ByVal a1 As Double) As Boolean
        ' Both statements after Then belong to the single-line If, and resetting a0 does not
        ' affect the result. A difference below -360 stays negative after one wrap and counts as
        ' neither turn.
        a1 = a1 - a0 : If a1 < 0 Then a1 = a1 + 360 : a0 = 0
        If a1 > 180 And a1 < 360 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Mirror of LeftTurn: true when the wrapped change lies strictly between 0 and 180 degrees,
    ''' e.g. a0 300 and a1 10 give 70.
    ''' </summary>
    Public Function RightTurn(ByVal a0 As Double, ByVal a1 As Double) As Boolean
        a1 = a1 - a0 : If a1 < 0 Then a1 = a1 + 360 : a0 = 0
        If a1 > 0 And a1 < 180 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Start correction for a segment turning from heading a0 to a1, summed from three parts: the
    ''' database StartAdjustment, the matching tool-correction rows and a thickness term. Side "FU"
    ''' or "FD" forces face up or face down; any other value keeps the layer's own face.
    ''' </summary>
    Public Function CorrezionePartenza20(a0 As Double, a1 As Double, ByVal Ute As String, ByVal Matcode As String, ByVal cutType As EnumClass.TypeOfCut, ByVal L As Integer, Optional ByVal Side As String = "") As Double
        Dim Spessore As Double = SpessoreCartone(Matcode)
        Dim Fd As Boolean = LayerFaceDown(L)
        If Side = "FU" Then
            Fd = False
        ElseIf Side = "FD" Then
            Fd = True
        End If

        ' The Side override above steers the base adjustment, the correction rows and the
        ' thickness terms below.
        CorrezionePartenza20 = MDBCFinder(Matcode, ToolCodeBase(Ute), cutType, IIf(Fd, "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(Ute)).StartAdjustment
        ' The tool is fetched by its base code, and the correction rows below are matched by
        ' substring against that tool's code.
        Dim c As Tools = GetToolByCode(ToolCodeBase(Ute))
        Dim t As ToolCorrections
        ' Every matching row adds to the total, so several rows for the same tool, cut type and
        ' face all count.
        For Each t In ListaToolsCorrections
            If c.ToolCode.ToUpper.Contains(t.ToolCode.ToUpper) And t.CutTypeCode = cutType Then
                If (Fd = True And t.CutSide = "FaceDOWN") Or (Fd = False And t.CutSide = "FaceUP") Then
                    ' Turning toward the entry side (left with "I", right with "E") adds
                    ' OpenAngleCorrectionStart. The opposite turn, equal headings or entry "N"
                    ' adds CorrectionStart. A 180 degree change with entry "I" or "E" passes
                    ' neither test and adds nothing from the row.
                    If (LeftTurn(a0, a1) And c.EntrataLama = "I") Or (RightTurn(a0, a1) And c.EntrataLama = "E") Then
                        CorrezionePartenza20 = CorrezionePartenza20 + t.OpenAngleCorrectionStart
                    End If
                    If a0 = a1 Or c.EntrataLama = "N" Or (LeftTurn(a0, a1) And c.EntrataLama = "E") Or (RightTurn(a0, a1) And c.EntrataLama = "I") Then
                        CorrezionePartenza20 = CorrezionePartenza20 + t.CorrectionStart
                    End If
                End If
            End If
        Next
        ' Percentage terms are scaled by Spessore/100: ToolCorrectionStart 5 on a thickness of 20
        ' adds 1. Cut types not listed here get no thickness term.
        Select Case cutType

            ' Face down takes ToolCorrectionStart; face up takes the bevel-side value.
            Case EnumClass.TypeOfCut.curva, EnumClass.TypeOfCut.Punta, LIMITE_VELOCITA_LINEARE
                If Fd Then
                    CorrezionePartenza20 = CorrezionePartenza20 + c.ToolCorrectionStart * Spessore / 100
                Else
                    CorrezionePartenza20 = CorrezionePartenza20 + c.ToolCorrectionStartBevelSide * Spessore / 100
                End If
            Case EnumClass.TypeOfCut.grove
                ' For grooves ToolCorrectionStart applies on either face, except on the turn away
                ' from entry (left with "E", right with "I"), where the face chooses between the
                ' two values.
                If ((LeftTurn(a0, a1) And c.EntrataLama = "E") Or (RightTurn(a0, a1) And c.EntrataLama = "I")) = False Then
                    CorrezionePartenza20 = CorrezionePartenza20 + c.ToolCorrectionStart * Spessore / 100
                Else
                    If Fd Then
                        CorrezionePartenza20 = CorrezionePartenza20 + c.ToolCorrectionStart * Spessore / 100
                    Else
                        CorrezionePartenza20 = CorrezionePartenza20 + c.ToolCorrectionStartBevelSide * Spessore / 100
                    End If
                End If
            Case EnumClass.TypeOfCut.Rettilineo
                ' At a 90 degree cutting angle only the percentage term is used, chosen by face.
                If c.CuttingAngle = 90 Then
                    If Fd Then
                        CorrezionePartenza20 = CorrezionePartenza20 + c.ToolCorrectionStart * Spessore / 100
                    Else
                        CorrezionePartenza20 = CorrezionePartenza20 + c.ToolCorrectionStartBevelSide * Spessore / 100
                    End If
                Else
                    If Fd Then
                        ' Face down: the percentage term applies except on the turn away from
                        ' entry, where the geometric term below is added instead.
                        If ((LeftTurn(a0, a1) And c.EntrataLama = "E") Or (RightTurn(a0, a1) And c.EntrataLama = "I")) = False Then
                            CorrezionePartenza20 = CorrezionePartenza20 + c.ToolCorrectionStart * Spessore / 100
                        Else
                            ' The term is sqrt((h·tan CuttingAngle)² + h²) with h = Spessore −
                            ' CalibrationThickness, multiplied by tan(90 − BladeAngle). Example:
                            ' Spessore 20, calibration 5, CuttingAngle 45 and BladeAngle 45 give h
                            ' 15. That yields sqrt(225 + 225) ≈ 21.21, times tan 45 = 1, so 21.21
                            ' is added.
                            Dim Cor As Double = System.Math.Sqrt(((Spessore - c.CalibrationThickness) * System.Math.Tan(c.CuttingAngle * Math.PI / 180)) ^ 2 + (Spessore - c.CalibrationThickness) ^ 2) * System.Math.Tan((90 - c.BladeAngle) * Math.PI / 180)
                            CorrezionePartenza20 = CorrezionePartenza20 + Cor
                        End If
                    Else
                        ' Face up uses the full thickness in the same formula, except on the turn
                        ' away from entry, where nothing is added.
                        If ((LeftTurn(a0, a1) And c.EntrataLama = "E") Or (RightTurn(a0, a1) And c.EntrataLama = "I")) = False Then
                            Dim Cor As Double = System.Math.Sqrt(((Spessore) * System.Math.Tan(c.CuttingAngle * Math.PI / 180)) ^ 2 + (Spessore) ^ 2) * System.Math.Tan((90 - c.BladeAngle) * Math.PI / 180)
                            CorrezionePartenza20 = CorrezionePartenza20 + Cor
                        End If
                    End If
                End If
        End Select
    End Function
    ''' <summary>
    ''' Start correction for a Tools object. Material rows and correction rows must match the tool
    ''' code exactly, case-insensitively, with no base-code or substring matching. VGroveReturn
    ''' picks the return-cut value from the correction rows.
    ''' </summary>
    Public Function CorrezionePartenza(ByVal Ute As Tools, ByVal Matcode As String, ByVal cutType As EnumClass.TypeOfCut, ByVal VGroveReturn As Boolean, ByVal L As Integer) As Double
        Dim Spessore As Double = SpessoreCartone(Matcode)
        Dim Fd As Boolean = LayerFaceDown(L)
        For Each ccp As CuttingParameter In listaMatsDet
            If ccp.MatCode.ToUpper = Matcode.ToUpper And ccp.ToolCode.ToUpper = Ute.ToolCode.ToUpper Then
                If Fd = True Then
                    ' Face down accepts only a row whose key ends in "_R", and face up only one
                    ' ending in "_N"; rows with the other suffix are passed over.
                    If ccp.Key.EndsWith("_R") Then
                        If cutType = EnumClass.TypeOfCut.curva Or cutType = EnumClass.TypeOfCut.Punta Or cutType = LIMITE_VELOCITA_LINEARE Then
                            CorrezionePartenza = ccp.StartAdjustment
                        End If
                        If cutType = EnumClass.TypeOfCut.Rettilineo Then
                            CorrezionePartenza = ccp.StartAdjustmentReverse
                        End If
                        ' The loop stops at the first row with the right suffix even when the cut
                        ' type sets neither value. In that case the base stays 0.
                        Exit For
                    End If
                Else
                    If ccp.Key.EndsWith("_N") Then
                        If cutType = EnumClass.TypeOfCut.curva Or cutType = EnumClass.TypeOfCut.Punta Or cutType = LIMITE_VELOCITA_LINEARE Then
                            CorrezionePartenza = ccp.StartAdjustment
                        End If
                        If cutType = EnumClass.TypeOfCut.Rettilineo Then
                            CorrezionePartenza = ccp.StartAdjustmentReverse
                        End If
                        Exit For
                    End If
                End If
            End If
        Next
        Dim t As ToolCorrections
        For Each t In ListaToolsCorrections
            ' There is no turn-direction test here, and every matching row adds.
            If t.ToolCode.ToUpper = Ute.ToolCode.ToUpper And t.CutTypeCode = cutType Then
                If (Fd = True And t.CutSide = "FaceDOWN") Or (Fd = False And t.CutSide = "FaceUP") Then
                    If VGroveReturn Then
                        CorrezionePartenza += t.CorrectionStartReturnCut
                    Else
                        CorrezionePartenza += t.CorrectionStart
                    End If

                End If
            End If
        Next
        Select Case cutType
            Case EnumClass.TypeOfCut.curva, EnumClass.TypeOfCut.Punta, LIMITE_VELOCITA_LINEARE
                If Fd Then
                    CorrezionePartenza = CorrezionePartenza + Ute.ToolCorrectionStart * Spessore / 100
                Else
                    CorrezionePartenza = CorrezionePartenza + Ute.ToolCorrectionStartBevelSide * Spessore / 100
                End If
            ' For straight cuts the face mapping is the reverse of the curve case: face down takes
            ' the bevel-side value and face up takes ToolCorrectionStart. Other cut types add no
            ' thickness term.
            Case EnumClass.TypeOfCut.Rettilineo
                If Fd Then
                    CorrezionePartenza = CorrezionePartenza + Ute.ToolCorrectionStartBevelSide * Spessore / 100
                Else
                    CorrezionePartenza = CorrezionePartenza + Ute.ToolCorrectionStart * Spessore / 100
                End If
        End Select
    End Function

    ''' <summary>
    ''' Tip correction: the database TipCorrection for layer L's face plus TipCorrection from every
    ''' matching tool-correction row. The database lookup uses the base code, while rows are matched
    ''' by substring against the full Ute.
    ''' </summary>
    Public Function TipCorrection(ByVal Ute As String, ByVal Matcode As String, ByVal cutType As EnumClass.TypeOfCut, ByVal L As Integer) As Double
        Dim Spessore As Double = SpessoreCartone(Matcode)
        Dim Fd As Boolean = LayerFaceDown(L)
        'Take tool correction Tip
        TipCorrection = MDBCFinder(Matcode, ToolCodeBase(Ute), cutType, IIf(LayerFaceDown(L), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(Ute)).TipCorrection
        Dim t As ToolCorrections
        ' Inside the function TipCorrection names the return value, so += accumulates onto the
        ' database value.
        For Each t In ListaToolsCorrections
            If Ute.ToUpper.Contains(t.ToolCode.ToUpper) And t.CutTypeCode = cutType Then
                If (Fd = True And t.CutSide = "FaceDOWN") Or (Fd = False And t.CutSide = "FaceUP") Then
                    TipCorrection += t.TipCorrection
                End If
            End If
        Next
        Return TipCorrection

    End Function

    ''' <summary>
    ''' Returns the database TOffset for layer L's face with its sign flipped.
    ''' </summary>
    Public Function VCutOffset(ByVal Ute As String, ByVal Mc As String, ByVal L As Integer, ByVal TipoLav As TypeOfCut) As Double
        Dim Cr As MatDBCorrections
        Cr = MDBCFinder(Mc, ToolCodeBase(Ute), TipoLav, IIf(LayerFaceDown(L), "FaceDOWN", "FaceUP"), Utility.GetAccessoryCodeByToolCode(Ute))
        VCutOffset = -Cr.TOffset
    End Function
    ''' <summary>
    ''' Overcut arrival correction, returned negated; it stays 0 when no branch sets it.
    ''' </summary>
    Public Function CorrezioneArrivoOvercut(ByVal a0 As Double, a1 As Double, ByVal u As Tools, ByVal Layer As Integer, ByVal CutType As EnumClass.TypeOfCut) As Double
        If CutType = EnumClass.TypeOfCut.curva Or CutType = EnumClass.TypeOfCut.Punta Then
            ' Curves and points get it only on face-up layers thicker than
            ' OvercutActivationHeight, and not when turning toward the entry side.
            If SpessoreCartone(MatCode(Layer)) > u.OvercutActivationHeight And LayerFaceDown(Layer) = False Then
                If ((LeftTurn(a0, a1) And u.EntrataLama = "I") Or (RightTurn(a0, a1) And u.EntrataLama = "E")) = False Then
                    Dim Cor As Double
                    ' A 90 degree cutting angle uses the full thickness; otherwise the slanted
                    ' length over the part above the activation height is used.
                    If u.CuttingAngle = 90 Then
                        Cor = SpessoreCartone(MatCode(Layer))
                    Else
                        Cor = System.Math.Sqrt(((SpessoreCartone(MatCode(Layer)) - u.OvercutActivationHeight) * System.Math.Tan(u.CuttingAngle * Math.PI / 180)) ^ 2 + (SpessoreCartone(MatCode(Layer)) - u.OvercutActivationHeight) ^ 2)
                    End If
                    ' Example: thickness 10, CuttingAngle 90, BladeAngle 60 and
                    ' StopAnticipatoOvercut 0.5 give 10 × tan 30 ≈ 5.77, times 0.5 ≈ 2.89,
                    ' returned as -2.89.
                    CorrezioneArrivoOvercut = Cor * System.Math.Tan((90 - u.BladeAngle) * Math.PI / 180) * u.StopAnticipatoOvercut
                End If
            End If
        ElseIf CutType = EnumClass.TypeOfCut.Rettilineo And LayerFaceDown(Layer) = False Then
            ' Straight cuts need only a face-up layer, with no height test, and are skipped on the
            ' turn away from entry. Below the activation height the difference is squared, so the
            ' slanted length stays positive.
            If ((LeftTurn(a0, a1) And u.EntrataLama = "E") Or (RightTurn(a0, a1) And u.EntrataLama = "I")) = False Then
                Dim Cor As Double
                If u.CuttingAngle = 90 Then
                    Cor = SpessoreCartone(MatCode(Layer))
                Else
                    Cor = System.Math.Sqrt(((SpessoreCartone(MatCode(Layer)) - u.OvercutActivationHeight) * System.Math.Tan(u.CuttingAngle * Math.PI / 180)) ^ 2 + (SpessoreCartone(MatCode(Layer)) - u.OvercutActivationHeight) ^ 2)
                End If
                CorrezioneArrivoOvercut = Cor * System.Math.Tan((90 - u.BladeAngle) * Math.PI / 180) * u.StopAnticipatoOvercut
            End If
        End If
        ' The sign flip is applied here once for every path.
        CorrezioneArrivoOvercut = -CorrezioneArrivoOvercut
    End Function
    ''' <summary>
    ''' End correction where Punta(a0, a1) holds; otherwise Exit Function returns 0. The tool is
    ''' fetched with the full ute code.
    ''' </summary>
    Public Function CorrezioneArrivoPunta(a0 As Double, a1 As Double, ByVal ute As String, ByVal Layer As Integer, ByVal CutType As EnumClass.TypeOfCut) As Double
        If Punta(a0, a1) = False Then Exit Function
        Dim AngoloCartone As Double = 0
        ' Half of the inner angle. The factor tan(90 − AngoloInt) grows as the inner angle
        ' shrinks: an inner angle of 60 gives AngoloInt 30 and a factor of about 1.73.
        Dim AngoloInt As Double = AngoloInterno(a0, a1) / 2
        Dim CorrezionePunta1 As Double
        Dim CorrezionePunta2 As Double
        Dim CorrezionePunta3 As Double
        Dim u As Tools = GetToolByCode(ute)
        ' On the turn toward entry, curve, point, limit and groove cuts put a percentage end
        ' correction chosen by face into CorrezionePunta1; straight cuts put nothing there.
        If (LeftTurn(a0, a1) And u.EntrataLama = "I") Or (RightTurn(a0, a1) And u.EntrataLama = "E") Then
            CorrezionePunta1 = 0
            Select Case CutType
                Case EnumClass.TypeOfCut.curva, EnumClass.TypeOfCut.Punta, LIMITE_VELOCITA_LINEARE
                    If LayerFaceDown(Layer) Then
                        CorrezionePunta1 = u.ToolCorrectionEnd * SpessoreCartone(MatCode(Layer)) / 100
                    Else
                        CorrezionePunta1 = u.ToolCorrectionEndBevelSide * SpessoreCartone(MatCode(Layer)) / 100
                    End If
                Case EnumClass.TypeOfCut.grove
                    If LayerFaceDown(Layer) Then
                        CorrezionePunta1 = u.ToolCorrectionEnd * SpessoreCartone(MatCode(Layer)) / 100
                    Else
                        CorrezionePunta1 = u.ToolCorrectionEndBevelSide * SpessoreCartone(MatCode(Layer)) / 100
                    End If
                Case EnumClass.TypeOfCut.Rettilineo
            End Select
            ' CorrezionePunta2 is height × tan CuttingAngle. The height is the calibration
            ' thickness for face-up straight cuts and the thickness above calibration otherwise.
            ' Example: thickness 20, calibration 5 and CuttingAngle 45 give 15; with an inner
            ' angle of 60, CorrezionePunta3 is 15 × 1.73 ≈ 25.98.
            If CutType = EnumClass.TypeOfCut.Rettilineo Then
                If LayerFaceDown(Layer) = False Then
                    ' The face-up straight case is the only one on this turn that takes a negative
                    ' sign.
                    CorrezionePunta2 = u.CalibrationThickness * System.Math.Tan(u.CuttingAngle * Math.PI / 180)
                    CorrezionePunta3 = -CorrezionePunta2 * System.Math.Tan((90 - AngoloInt) * Math.PI / 180)
                Else
                    CorrezionePunta2 = (SpessoreCartone(MatCode(Layer)) - u.CalibrationThickness) * System.Math.Tan(u.CuttingAngle * Math.PI / 180)
                    CorrezionePunta3 = CorrezionePunta2 * System.Math.Tan((90 - AngoloInt) * Math.PI / 180) - CorrezionePunta1
                End If
            Else
                CorrezionePunta2 = (SpessoreCartone(MatCode(Layer)) - u.CalibrationThickness) * System.Math.Tan(u.CuttingAngle * Math.PI / 180)
                CorrezionePunta3 = CorrezionePunta2 * System.Math.Tan((90 - AngoloInt) * Math.PI / 180) - CorrezionePunta1
            End If
        Else
            ' Opposite turn: face-down straight cuts subtract a negated end percentage, and
            ' face-up straight cuts stay at 0. Other cut types use the calibration-thickness
            ' offset with a positive sign.
            CorrezionePunta1 = 0
            If CutType = EnumClass.TypeOfCut.Rettilineo Then
                If LayerFaceDown(Layer) Then
                    CorrezionePunta1 = (-1 * (u.ToolCorrectionEnd * (SpessoreCartone(MatCode(Layer)))) / 100)
                    CorrezionePunta2 = (SpessoreCartone(MatCode(Layer)) - u.CalibrationThickness) * System.Math.Tan(u.CuttingAngle * Math.PI / 180)
                    CorrezionePunta3 = -CorrezionePunta2 * System.Math.Tan((90 - AngoloInt) * Math.PI / 180) - CorrezionePunta1
                End If
            Else
                CorrezionePunta2 = u.CalibrationThickness * System.Math.Tan(u.CuttingAngle * Math.PI / 180)
                CorrezionePunta3 = CorrezionePunta2 * System.Math.Tan((90 - AngoloInt) * Math.PI / 180)
            End If
        End If
        ' AngoloCartone is fixed at 0 here, so this step leaves the value unchanged.
        CorrezionePunta3 = CorrezionePunta3 - AngoloCartone
        ' These cut types and a 90 degree cutting angle drop the geometric part, but the tip
        ' correction below is still added.
        If CutType = EnumClass.TypeOfCut.punto Or CutType = EnumClass.TypeOfCut.ClockCut Or CutType = EnumClass.TypeOfCut.Contour Or CutType = EnumClass.TypeOfCut.RefilePocket Or u.CuttingAngle = 90 Then
            CorrezionePunta3 = 0
        End If
        CorrezionePunta3 = CorrezionePunta3 + TipCorrection(ute, MatCode(Layer), CutType, Layer)
        ' Only the upper end is capped: 25.98 from the example becomes 25, while negative results
        ' pass through unchanged.
        If (CorrezionePunta3) > 25 Then
            CorrezioneArrivoPunta = 25
        Else
            CorrezioneArrivoPunta = CorrezionePunta3
        End If
    End Function
    ''' <summary>
    ''' Start counterpart of CorrezioneArrivoPunta with the same structure. It uses start
    ''' corrections and mostly opposite signs, subtracts the tip correction and caps at -25 from
    ''' below.
    ''' </summary>
    Public Function CorrezionePartenzaPunta(a0 As Double, a1 As Double, ByVal ute As String, ByVal Layer As Integer, ByVal CutType As EnumClass.TypeOfCut) As Double
        If Punta(a0, a1) = False Then Exit Function
        Dim AngoloCartone As Double = 0
        Dim AngoloInt As Double = AngoloInterno(a0, a1) / 2
        Dim CorrezionePunta1 As Double
        Dim CorrezionePunta2 As Double
        Dim CorrezionePunta3 As Double
        ' Here the tool is fetched by its base code.
        Dim u As Tools = GetToolByCode(ToolCodeBase(ute))
        If (LeftTurn(a0, a1) And u.EntrataLama = "I") Or (RightTurn(a0, a1) And u.EntrataLama = "E") Then
            CorrezionePunta1 = 0
            Select Case CutType
                Case EnumClass.TypeOfCut.curva, EnumClass.TypeOfCut.Punta, LIMITE_VELOCITA_LINEARE
                    If LayerFaceDown(Layer) Then
                        CorrezionePunta1 = u.ToolCorrectionStart * SpessoreCartone(MatCode(Layer)) / 100
                    Else
                        CorrezionePunta1 = u.ToolCorrectionStartBevelSide * SpessoreCartone(MatCode(Layer)) / 100
                    End If
                ' Grooves take the same values as the curve case; only the face test is written
                ' the other way round.
                Case EnumClass.TypeOfCut.grove
                    If LayerFaceDown(Layer) = False Then
                        CorrezionePunta1 = u.ToolCorrectionStartBevelSide * SpessoreCartone(MatCode(Layer)) / 100
                    Else
                        CorrezionePunta1 = u.ToolCorrectionStart * SpessoreCartone(MatCode(Layer)) / 100
                    End If
                Case EnumClass.TypeOfCut.Rettilineo

            End Select
            ' Face-up straight cuts take a positive term. Face-down straight cuts and other cut
            ' types take a negative term with CorrezionePunta1 subtracted.
            If CutType = EnumClass.TypeOfCut.Rettilineo Then
                If LayerFaceDown(Layer) = False Then
                    CorrezionePunta2 = u.CalibrationThickness * System.Math.Tan(u.CuttingAngle * Math.PI / 180)
                    CorrezionePunta3 = CorrezionePunta2 * System.Math.Tan((90 - AngoloInt) * Math.PI / 180)
                Else
                    CorrezionePunta2 = (SpessoreCartone(MatCode(Layer)) - u.CalibrationThickness) * System.Math.Tan(u.CuttingAngle * Math.PI / 180)
                    CorrezionePunta3 = -CorrezionePunta2 * System.Math.Tan((90 - AngoloInt) * Math.PI / 180) - CorrezionePunta1
                End If
            Else
                CorrezionePunta2 = (SpessoreCartone(MatCode(Layer)) - u.CalibrationThickness) * System.Math.Tan(u.CuttingAngle * Math.PI / 180)
                CorrezionePunta3 = -CorrezionePunta2 * System.Math.Tan((90 - AngoloInt) * Math.PI / 180) - CorrezionePunta1
            End If
        Else
            ' Opposite turn: face-down straight cuts get a positive term minus a negated start
            ' percentage, and face-up straight cuts stay 0. Other cut types use the calibration
            ' offset, negated.
            CorrezionePunta1 = 0
            If CutType = EnumClass.TypeOfCut.Rettilineo Then
                If LayerFaceDown(Layer) Then
                    CorrezionePunta1 = (-1 * (u.ToolCorrectionStart * (SpessoreCartone(MatCode(Layer)))) / 100)
                    CorrezionePunta2 = (SpessoreCartone(MatCode(Layer)) - u.CalibrationThickness) * System.Math.Tan(u.CuttingAngle * Math.PI / 180)
                    CorrezionePunta3 = CorrezionePunta2 * System.Math.Tan((90 - AngoloInt) * Math.PI / 180) - CorrezionePunta1
                End If
            Else
                CorrezionePunta2 = u.CalibrationThickness * System.Math.Tan(u.CuttingAngle * Math.PI / 180)
                CorrezionePunta3 = -CorrezionePunta2 * System.Math.Tan((90 - AngoloInt) * Math.PI / 180)
            End If
        End If
        ' AngoloCartone is 0 here as well.
        CorrezionePunta3 = CorrezionePunta3 + AngoloCartone
        ' Zeroing removes only the geometric part; the tip correction is still subtracted
        ' afterwards.
        If CutType = EnumClass.TypeOfCut.punto Or CutType = EnumClass.TypeOfCut.ClockCut Or CutType = EnumClass.TypeOfCut.Contour Or CutType = EnumClass.TypeOfCut.RefilePocket Or u.CuttingAngle = 90 Then
            CorrezionePunta3 = 0
        End If
        CorrezionePunta3 = CorrezionePunta3 - TipCorrection(ute, MatCode(Layer), CutType, Layer)
        ' Capped only from below: -25.98 becomes -25, and positive values pass unchanged.
        If (CorrezionePunta3) < -25 Then
            CorrezionePartenzaPunta = -25
        Else
            CorrezionePartenzaPunta = CorrezionePunta3
        End If
    End Function
End Class
