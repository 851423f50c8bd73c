' Handles the camera edge reading used during machining, corrects the left-station ISO program for
' how the sheet actually lies, and updates the window in response to events raised by the Lav
' machining object. DetectsBorderRealPosition takes and parses a photo and converts the result to
' machine coordinates. It stores that last reading in shared UltimaFotoBordo fields, which
' RigaLogLetturaBordo later formats for ScriviLogLetturaBordi. CalcolaSheetTransform builds a
' rotation plus translation from four edge points. RototraslaFileISO applies it line by line
' through RototraslaRigaISO, always starting from a saved copy of the unmodified program. The
' event handlers enable controls, switch message tabs, update counters and pump the dispatcher so
' the UI repaints while work runs.
#Region " Imports "

Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Threading
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VStudioWDLL.LavorazioneShared

#End Region

Partial Class frmCutting
    Inherits Window

#Region " Variabili"

    'Variabili lavorazione per foto

#End Region

#Region " Funzioni A Lavorazione "


    ''' <summary>
    ''' Va a prendere le coordinate gia' ricavate al lancio
    ''' del programma relative a Bordo ( da Allinea Bordo )
    ''' </summary>
    ''' <param name="Quale">Stringa che indica se il bordo sia allineato con Macchina Bordo o se questa sia allineata con il Bordo Macchina</param>
    ''' <returns>Coordinate del bordo lavorazione rispetto a quelle della macchina</returns>
    ''' <remarks></remarks>
    Public Function DetectsBorderRealPosition(ByVal Quale As String, ByRef angolofoglio As Double, ByRef kangolo As Double) As Point
        ' Crop mark settings are reloaded from CropMark.xml under PathSettings on every reading,
        ' so changes to that file take effect at the next photo.
        Dim CMS As New VStudioClass.CropMarkSettings(PathSettings & "\settings\CropMark.xml")
        Dim obp As New OC_Library.OCBitmapParser(CMS.CropMarkDimensionMM, CMS.CropMarkType, _
                   New Size(CMS.BMPResXpixel, CMS.BMPResYpixel), CMS.FastDetection, _
                   CMS.ReversedColor, CMS.BlackTreshold, CMS.BlackTolerance, _
                   CMS.SquareTolerancePixel, CMS.CircleTolerancePixel, _
                   New Size(CMS.MMShotX, CMS.MMShotY), VSettings.UM, Machine.OffsetCamera)
        ' The sheet angle comes in by reference and goes out updated after parsing, together with
        ' kangolo, so successive readings pass the angle along.
        obp.AngoloFoglio = angolofoglio
        ' Order matters: wait, stamp the request time, request and wait for the photo, then stamp
        ' the ready time. RigaLogLetturaBordo turns the two stamps into milliseconds after the end
        ' of the movement.
        Delay(CMS.Delay)
        UltimaFotoBordoOraRichiesta = DateTime.Now
        Utility.RichiediFotoAWebCam(CMS.BMPResXpixel, CMS.BMPResYpixel)
        Utility.AspettaFoto()
        UltimaFotoBordoOraPronta = DateTime.Now
        ' If machining was switched off while waiting for the photo, the point (0,0) is returned
        ' without parsing, not the (-100,-100) used for an edge that was not found.
        If LavorazioneON = False Then Return New Point(0, 0)
        Delay(CMS.DelayFoto)

        ' Position of the edge inside the photo, in pixels; X and Y both negative is treated below
        ' as edge not found.
        Dim RelativePosition As Point = obp.ParseBitmapBordo(Quale, False, "")
        kangolo = obp.KAngolo
        angolofoglio = obp.AngoloFoglio

        ' The machine position is read after the photo, and RealPositionBorders combines it with
        ' the pixel result to give machine coordinates.
        Dim PosizioneMacchina As Point = PositioneMacchina()
        Dim RealPosition As Point = obp.RealPositionBorders(PosizioneMacchina, RelativePosition)
        ' These fields are written even when the edge is not found, so the log line still shows
        ' the machine position and the negative pixel values of a failed attempt.
        UltimaFotoBordoMacchina = PosizioneMacchina
        UltimaFotoBordoPixel = RelativePosition
        UltimaFotoBordoReale = RealPosition

        'Rimozione foto leggibordi:
        If RelativePosition.X < 0 And RelativePosition.Y < 0 Then
            ' On a failed reading the photo file is deleted and the sentinel (-100,-100) is
            ' returned; only both coordinates negative counts as failure.
            File.Delete(My.Application.Info.DirectoryPath & _
                        "\cam\click.bmp")
            Return New Point(-100, -100)
        Else
            Return RealPosition
        End If

    End Function

#Region " Funzioni di correzione drift "

    ''' <summary>
    ''' Builds the sheet transform from four edge points: P2 to P1 lies on the left side and P3 to
    ''' P4 on the bottom side. The origin is where the two lines cross, and the angle is the average
    ''' of the bottom side angle and the left side angle minus 90°.
    ''' </summary>
    Private Function CalcolaSheetTransform(P1 As Point, P2 As Point, P3 As Point, P4 As Point) As Media.MatrixTransform
        Dim R1 As Double() = _0_WPFLibrary.Varie.RettaPerDuePunti(P2, P1)
        Dim R2 As Double() = _0_WPFLibrary.Varie.RettaPerDuePunti(P3, P4)
        ' Elements 3 and 4 of each result from RettaPerDuePunti are passed to
        ' IntersezioneTraDueRette to find the corner point o.
        Dim o As Point = _0_WPFLibrary.Varie.IntersezioneTraDueRette(R2(3), R2(4), R1(3), R1(4))
        Dim a4low As Double = Math.Atan2(P4.Y - P3.Y, P4.X - P3.X)
        ' Subtracting 90° makes the left side comparable with the bottom side, so on a perfectly
        ' square sheet the two angles are equal and their difference is the squareness error that
        ' gets logged.
        Dim a1left As Double = Math.Atan2(P1.Y - P2.Y, P1.X - P2.X) - Math.PI / 2
        ' Brings the difference into the range -π to π before averaging. Example: a4low 3.13 and
        ' a1left -3.13 differ by -6.26, so 2π is added to get 3.153, and the average is about
        ' 3.1416 instead of a wrong 0.
        Do While a1left - a4low > Math.PI
            a1left -= Math.PI * 2
        Loop
        Do While a1left - a4low < -Math.PI
            a1left += Math.PI * 2
        Loop
        Dim a As Double = (a4low + a1left) / 2
        Dim co As Double = Math.Cos(a)
        Dim si As Double = Math.Sin(a)
        ' With WPF row-vector matrices this maps (x,y) to (x·cos a − y·sin a + o.X, x·sin a +
        ' y·cos a + o.Y): rotate by a, then move the origin to the sheet corner.
        Dim m As New Media.Matrix
        m.M11 = co
        m.M12 = si
        m.M21 = -si
        m.M22 = co
        m.OffsetX = o.X
        m.OffsetY = o.Y
        ScriviLogLetturaBordi("  Trasformazione: origine " & o.X.ToString("0.000") & "; " & o.Y.ToString("0.000") & "  lato basso " & (a4low * 180 / Math.PI).ToString("0.0000") & "°  lato sinistro meno 90° " & (a1left * 180 / Math.PI).ToString("0.0000") & "°  differenza (squadratura) " & ((a1left - a4low) * 180 / Math.PI).ToString("0.0000") & "°  angolo usato " & (a * 180 / Math.PI).ToString("0.0000") & "°")
        Return New Media.MatrixTransform(m)
    End Function

    ''' <summary>
    ''' Appends a line to LetturaBordi.log only if that file already exists, so logging is switched
    ''' on by creating the file.
    ''' </summary>
    Private Sub ScriviLogLetturaBordi(Testo As String)
        Dim fspec As String = My.Application.Info.DirectoryPath & "\cam\LetturaBordi.log"
        Try
            If File.Exists(fspec) = False Then Exit Sub
            ' Above 1048576 bytes the log is copied over LetturaBordi_precedente.log and emptied,
            ' so at most one older log is kept.
            If New FileInfo(fspec).Length > 1048576 Then
                File.Copy(fspec, My.Application.Info.DirectoryPath & "\cam\LetturaBordi_precedente.log", True)
                File.WriteAllText(fspec, "")
            End If
            ' A file of at most 3 bytes is empty or holds only a byte order mark, so it is
            ' rewritten with a UTF-8 BOM; otherwise the text is appended.
            If New FileInfo(fspec).Length <= 3 Then
                File.WriteAllText(fspec, Testo & vbCrLf, New UTF8Encoding(True))
            Else
                File.AppendAllText(fspec, Testo & vbCrLf)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds one log line from the values stored by the last DetectsBorderRealPosition call, so it
    ''' must be called after that reading. Lettura and Tentativo are zero-based and shown plus one.
    ''' </summary>
    Private Function RigaLogLetturaBordo(Lettura As Integer, Quale As String, Tentativo As Integer, PosizioneTelecamera As Point, FineMovimento As DateTime) As String
        Dim riga As String = "  " & DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture) & "  Lettura " & (Lettura + 1).ToString & " " & Quale & "  tentativo " & (Tentativo + 1).ToString & "  telecamera " & PosizioneTelecamera.X.ToString("0.000") & "; " & PosizioneTelecamera.Y.ToString("0.000") & "  macchina " & UltimaFotoBordoMacchina.X.ToString("0.000") & "; " & UltimaFotoBordoMacchina.Y.ToString("0.000") & "  foto " & UltimaFotoBordoPixel.X.ToString("0.000") & "; " & UltimaFotoBordoPixel.Y.ToString("0.000") & " pixel"
        ' The same both-negative test as DetectsBorderRealPosition decides whether the line
        ' reports a missing edge or the real coordinates.
        If UltimaFotoBordoPixel.X < 0 And UltimaFotoBordoPixel.Y < 0 Then
            riga &= "  bordo non trovato"
        Else
            riga &= "  reale " & UltimaFotoBordoReale.X.ToString("0.000") & "; " & UltimaFotoBordoReale.Y.ToString("0.000")
        End If
        riga &= "  foto chiesta dopo " & (UltimaFotoBordoOraRichiesta - FineMovimento).TotalMilliseconds.ToString("0") & " ms e pronta dopo " & (UltimaFotoBordoOraPronta - FineMovimento).TotalMilliseconds.ToString("0") & " ms dalla fine del movimento"
        Return riga
    End Function

    ''' <summary>
    ''' Rewrites the _SX_ program file from its _SX_ORIG_ copy. The copy is made only the first
    ''' time, so repeated corrections never stack, and passing Nothing restores the original program
    ''' unchanged.
    ''' </summary>
    Private Sub RototraslaFileISO(Trasformazione As Media.MatrixTransform)
        Dim fspecSX As String = My.Application.Info.DirectoryPath & "\_SX_" & inFile
        Dim fspecSXband As String = My.Application.Info.DirectoryPath & "\_SX_ORIG_" & inFile
        If File.Exists(fspecSX) = False Then Exit Sub
        If File.Exists(fspecSXband) = False Then File.Copy(fspecSX, fspecSXband)
        ' Split on CR alone: the LF of each CR LF stays at the start of the next element, where
        ' RototraslaRigaISO keeps it in its control-character prefix, and the join with CR
        ' rebuilds the original line endings.
        Dim righeIn As String() = File.ReadAllText(fspecSXband, Text.Encoding.UTF8).Split(vbCr)
        If Trasformazione IsNot Nothing Then
            ' Last position, known-position flag and fixed offset start empty and are carried from
            ' line to line by reference.
            Dim ux As Double = 0
            Dim uy As Double = 0
            Dim pn As Boolean = False
            Dim fg As Point = New Point(0, 0)
            For i As Integer = 0 To righeIn.Length - 1
                righeIn(i) = RototraslaRigaISO(righeIn(i), Trasformazione, ux, uy, pn, fg)
            Next
        End If
        File.WriteAllText(fspecSX, String.Join(vbCr, righeIn), New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Transforms the coordinates of one G0 or G1 line and leaves every other line unchanged. An
    ''' OFFSET line sets the fixed offset that moves are rotated around, and a coordinate missing
    ''' from a move is taken from the last position seen.
    ''' </summary>
    Private Function RototraslaRigaISO(Riga As String, Trasformazione As Media.MatrixTransform, ByRef UltimaX As Double, ByRef UltimaY As Double, ByRef PosizioneNota As Boolean, ByRef OffsetFisso As Point) As String

        ' Individua e separa il numero di riga ISO e la parte restante
        Dim i As Integer = 0
        ' Only characters below space, such as the LF left by the split on CR, are kept apart as
        ' the prefix and put back unchanged.
        Do While i < Riga.Length AndAlso Riga(i) < " "c
            i += 1
        Loop
        Dim numRiga As String = Riga.Substring(0, i)
        Dim parteRestante As String = Riga.Substring(i)

        ' Controlla se la riga contiene il comando di offset
        If parteRestante.StartsWith("*(OFFSET ") Then
            Dim fixX As Double = 0
            Dim fixY As Double = 0
            ' The closing parenthesis is stripped before splitting, so "*(OFFSET X100 Y50)" gives
            ' X 100 and Y 50; an axis that is not written stays 0.
            Dim parola As String() = parteRestante.Trim.TrimEnd(")"c).Split(" "c)
            For i = 1 To parola.Length - 1
                If parola(i).StartsWith("X") And parola(i).Length > 1 Then
                    fixX = Val(parola(i).Substring(1))
                ElseIf parola(i).StartsWith("Y") And parola(i).Length > 1 Then
                    fixY = Val(parola(i).Substring(1))
                End If
            Next
            ' Memorizza l'offset fisso e restituisce la riga inalterata
            OffsetFisso = New Point(fixX, fixY)
            ' After a new offset the position is unknown again, so a following move that gives
            ' only one coordinate is left as written.
            PosizioneNota = False
            Return Riga
        End If

        ' La riga riguarda movimenti?
        If Not parteRestante.StartsWith("G0 ") And Not parteRestante.StartsWith("G1 ") Then Return Riga

        ' Sepera i parametri del movimento
        Dim parole As String() = parteRestante.Split(" "c)
        Dim xpres As Boolean = False
        Dim ypres As Boolean = False
        ' The previous position fills any axis the move leaves out, so the rewritten line always
        ' carries both X and Y.
        Dim nuovaX As Double = UltimaX
        Dim nuovaY As Double = UltimaY
        ' Other words keep their order after the coordinates, while empty words from repeated
        ' spaces are dropped.
        Dim altriParametri As String = ""
        ' Scorre i parametri
        For i = 1 To parole.Length - 1
            Dim s As String = parole(i)
            If s.StartsWith("X") And s.Length > 1 Then
                ' Nuova X
                nuovaX = Val(s.Substring(1))
                xpres = True
            ElseIf s.StartsWith("Y") And s.Length > 1 Then
                ' Nuova Y
                nuovaY = Val(s.Substring(1))
                ypres = True
            ElseIf s = "X" Or s = "Y" Then
                ' Formato errato, ossia senza valore numerico, mantiene la riga originale
                Return Riga
            ElseIf s <> "" Then
                ' Imposta o aggiunge il parametro alla stringa altriParametri
                altriParametri &= " " & s
            End If
        Next
        ' A line is transformed only when both coordinates can be known: both are written, or one
        ' is written and a complete position was already seen.
        If Not xpres And Not ypres Then
            ' Movimenti senza nuove coordinate, restituisce la riga inalterata
            Return Riga
        ElseIf (Not xpres Or Not ypres) And PosizioneNota = False Then
            ' Subito dopo l'offset (o l'inizio del file) ci sono movimenti con una sola coordinata,
            ' restituisce la riga inalterata per non invertire a sinistra le x
            Return Riga
        End If

        ' Memorizza l'ultima posizione valida
        UltimaX = nuovaX
        UltimaY = nuovaY
        PosizioneNota = True

        ' Scrive la posizione trasformata
        Dim PT As Point = Trasformazione.Transform(New Point(nuovaX - OffsetFisso.X, nuovaY - OffsetFisso.Y))
        PT = New Point(PT.X + OffsetFisso.X, PT.Y + OffsetFisso.Y)
        Return numRiga & parole(0) & " X" & QuotaISO(PT.X) & " Y" & QuotaISO(PT.Y) & altriParametri

    End Function

    ''' <summary>
    ''' Rounds to three decimals and formats with invariant culture, so the separator is always a
    ''' dot and trailing zeros are dropped: 12.3456 gives "12.346" and 5 gives "5".
    ''' </summary>
    Private Function QuotaISO(Valore As Double) As String
        Return Math.Round(Valore, 3).ToString("0.###", CultureInfo.InvariantCulture)
    End Function

#End Region

    ''' <summary>
    ''' Visualizza messaggio condizionale ogni che Break è verificato.
    ''' Aspetta che l'utente prema OK per proseguire.
    ''' </summary>
    ''' <param name="l"></param>
    ''' <remarks></remarks>
    Private Sub VerifyBrk(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.VerifyBreak

        ' The head change position is requested before the dialog and cleared after it. A return
        ' value of -1 from the dialog ends the job through cmdEndSub(True).
        Torretta(11, True)               'Posiziona cambiotesta
        Dim myform As New frmMessaggiCaricatore
        myform.Mess = VStudioClass.SharedLingua.MLingua(118, "*Verify Break")
        myform.PosizionaCambioTesta = True
        myform.ApriPerWarning(True)
        Torretta(11, False)

        If myform.ReturnValue = -1 Then
            cmdEndSub(True)
        End If

    End Sub

    ''' <summary>
    ''' Marks the clamps that must be lowered. This is done only for button-type clamps with bar
    ''' clamps off, so in every other case BloccaggiDaAbbassare stays False after the reset.
    ''' </summary>
    Private Sub ColoraBloccaggi(ByVal l As VStudioWDLL.Lavorazione, ByVal DaAbbassare As List(Of Integer), ByVal stazione As VStudioClass.EnumClass.Stazioni) Handles Lav.GraficaBloccaggi

        BloccaggiDaAbbassare = False

        'Inserisce immagini dei bloccaggi nella finestra grafica
        If Machine.TipoBloccaggi.ToUpper = "BOTTONI" And BarClampsON = False Then
            Dim coloreB As String = ""
            Select Case VSettings.ColorTheme.ToUpper
                Case "RED"
                    coloreB = "#FFFF5E00"
                Case "BLUE"
                    coloreB = "#FF00ADFF"
                Case "GREEN"
                    coloreB = "#FFB0C81D"
                Case "WHITE"
                    coloreB = "#FFFFFFFF"
                Case "YELLOW"
                    coloreB = "#FFE0B509"
            End Select

            ' Listed ellipses turn red. On the left station the unlisted ones get the theme
            ' colour, and on the right station they keep their current fill.
            For Each objj As UIElement In frmC.canvasPP.Children

                If objj.GetType.Name.ToUpper = "ELLIPSE" Then
                    If DaAbbassare.Contains(CType(objj, Ellipse).Tag) Then
                        CType(objj, Ellipse).Fill = New SolidColorBrush(Colors.Red)
                    Else
                        If stazione = VStudioClass.EnumClass.Stazioni.Sinistra Then
                            CType(objj, Ellipse).Fill = New SolidColorBrush(Utility.Hex2RGB(coloreB))
                        End If
                    End If
                End If

                If objj.GetType.Name.ToUpper = "IMAGE" Then
                    ' Image tags are compared with any "N" removed, and the outline lives in the
                    ' first GeometryDrawing of the first nested DrawingGroup. A black pen shows a
                    ' listed clamp, and a transparent one hides it on the left station.
                    If DaAbbassare.Contains(CType(objj, Image).Tag.ToString.Replace("N", "")) Then
                        Dim immagine As Image = CType(objj, Image)
                        Dim dg As DrawingGroup = CType(immagine.Source, DrawingImage).Drawing
                        Dim dg2 As DrawingGroup = dg.Children.Item(0)
                        Dim gd As GeometryDrawing = dg2.Children.Item(0)
                        gd.Pen = New Pen(New SolidColorBrush(Colors.Black), 1)
                    Else
                        If stazione = VStudioClass.EnumClass.Stazioni.Sinistra Then
                            Dim immagine As Image = CType(objj, Image)
                            Dim dg As DrawingGroup = CType(immagine.Source, DrawingImage).Drawing
                            Dim dg2 As DrawingGroup = dg.Children.Item(0)
                            Dim gd As GeometryDrawing = dg2.Children.Item(0)
                            gd.Pen = New Pen(New SolidColorBrush(Colors.Transparent), 1)
                        End If
                    End If
                End If

            Next

            ' The flag is set when at least one clamp must be lowered.
            If DaAbbassare.Count > 0 Then
                BloccaggiDaAbbassare = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Hides the outline of every canvas image whose tag starts with "N", using the same drawing
    ''' path as ColoraBloccaggi.
    ''' </summary>
    Private Sub RimuoviNumeroBloccaggi()
        For Each objj As UIElement In frmC.canvasPP.Children
            If objj.GetType.Name.ToUpper = "IMAGE" Then
                If CType(objj, Image).Tag.ToString.StartsWith("N") Then
                    Dim immagine As Image = CType(objj, Image)
                    Dim dg As DrawingGroup = CType(immagine.Source, DrawingImage).Drawing
                    Dim dg2 As DrawingGroup = dg.Children.Item(0)
                    Dim gd As GeometryDrawing = dg2.Children.Item(0)
                    gd.Pen = New Pen(New SolidColorBrush(Colors.Transparent), 1)
                End If
            End If
        Next
    End Sub

    Private Sub lstMessSource(ByVal l As VStudioWDLL.Lavorazione, ByVal hconf As VStudioWDLL.HeadsConfig) Handles Lav.SetlstMessSource
        frmC.lstvMess.ItemsSource = hconf.HeadsConfiguration
    End Sub

    Private Sub AggiornaPezzi(ByVal l As VStudioWDLL.Lavorazione, ByVal n As Integer) Handles Lav.AggiornaContaPezzi

        If StazioneAttiva = VStudioClass.EnumClass.Stazioni.Sinistra Then
            ' The count n is added to the counter label of whichever station is active at the time
            ' of the event.
            lblCounterPezziL.Content = CInt(lblCounterPezziL.Content) + n
        Else
            lblCounterPezziR.Content = CInt(lblCounterPezziR.Content) + n
        End If

    End Sub

    Private Sub RefreshProgBar(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.RefreshProgBar

        ' The dot string grows by two per refresh and restarts at ".." once it reaches 80
        ' characters, i.e. after 40 refreshes.
        If lblBar.Content.ToString.Length >= 80 Then
            lblBar.Content = ".."
        Else
            lblBar.Content &= ".."
        End If
        DoEvents(Me.Dispatcher)

    End Sub

    Private Sub PausaFP(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.PausaFinePezzoEvent

        ' A pause at end of piece reuses the Stop button click handler.
        frmC.cmdStop_Click(cmdStop, Nothing)

    End Sub

    Private Sub VisualizzaMessaggioAspiratore(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.MessaggioAspiratore

        SetActiveMessageGrid(TabItemAspiratore)
        DoEvents(Me.Dispatcher)

    End Sub

    Private Sub VisualizzaTabitemMessaggi(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.SelectTabItemMessLav

        SetActiveMessageGrid(TabItemMessLav)
        DoEvents(Me.Dispatcher)

    End Sub

    ''' <summary>
    ''' Shows a CNC error with its description and message on the error tab and enables the window
    ''' again so the operator can react.
    ''' </summary>
    Private Sub GestisciEccezioneCNC(ByVal myex As VStudioWDLL.CNCException)

        SetActiveMessageGrid(TabItemError)
        lblErr1.Content = myex.Description
        lblErr2.Content = myex.Message
        lblErr2.Visibility = Windows.Visibility.Visible
        Me.IsEnabled = True

    End Sub

    Private Sub GestisciEccezione(ByVal l As VStudioWDLL.Lavorazione, ByVal myex As Exception) Handles Lav.EccezioneGenerica

        SetActiveMessageGrid(TabItemError)
        ' Mid is 1-based and LastIndexOf is 0-based, so the +2 starts the text right after the
        ' last backslash of the stack trace. Example: a backslash at index 10 gives Mid start 12,
        ' which is index 11.
        lblErr1.Content = myex.Message & " " & Mid(myex.StackTrace, myex.StackTrace.LastIndexOf("\") + 2)
        lblErr1.FontSize = 12
        lblErr2.Visibility = Windows.Visibility.Hidden
        Me.IsEnabled = True

    End Sub

    ''' <summary>
    ''' The three InizioLavorazione handlers run as stages: controls are disabled, a wait message is
    ''' shown, then Start and End are enabled again.
    ''' </summary>
    Private Sub IniLav1(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.InizioLavorazione1
        grdAlertProf.Visibility = Windows.Visibility.Collapsed
        lblMessVarie.Visibility = Windows.Visibility.Visible
        cmdStart.IsEnabled = False
        cmdEnd.IsEnabled = False
    End Sub

    Private Sub IniLav2(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.InizioLavorazione2
        lblMessVarie.Content = VStudioClass.SharedLingua.MLingua(75, "wait...")
    End Sub

    Private Sub setLayerlbl(ByVal l As VStudioWDLL.Lavorazione, ByVal sxval As Integer, ByVal dxval As Integer) Handles Lav.SetLayerLable

        ' A negative value leaves that side's layer label unchanged, so one side can be updated
        ' alone.
        If sxval >= 0 Then lblLaySx.Content = sxval
        If dxval >= 0 Then lblLayDx.Content = dxval
        CallDoEvents()
    End Sub

    Private Sub setLayerLblVis(ByVal l As VStudioWDLL.Lavorazione, ByVal value As Windows.Visibility) Handles Lav.SetLayerLableVisibility
        lblLayDx.Visibility = value
        lblLaySx.Visibility = value
        CallDoEvents()
    End Sub

    Private Sub SetsldSpeed(ByVal l As VStudioWDLL.Lavorazione, ByVal value As Integer) Handles Lav.SetsldSpeedValue
        frmC.sldSpeedControl.Value = value
        CallDoEvents()
    End Sub

    Private Sub IniLav3(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.InizioLavorazione3
        cmdStart.IsEnabled = True
        cmdEnd.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Disables the manual head and axis commands while the job runs; FineLav1 enables the same six
    ''' buttons again.
    ''' </summary>
    Private Sub StartP(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.PremutoStart
        grdAlertCaricatore.Visibility = Windows.Visibility.Collapsed
        cmdCambioTesta.IsEnabled = False
        cmdChangeBlade.IsEnabled = False
        cmdToLeft.IsEnabled = False
        cmdToRight.IsEnabled = False
        cmdTo0Y.IsEnabled = False
        cmdUpY.IsEnabled = False
    End Sub

    Private Sub StopEnab(ByVal l As VStudioWDLL.Lavorazione, ByVal v As Boolean) Handles Lav.EnableStop
        If v Then
            cmdStop.IsEnabled = True
            cmdStopFP.IsEnabled = True
            ' When Stop is enabled it also gets keyboard focus.
            cmdStop.Focus()
            Keyboard.Focus(cmdStop)
        Else
            cmdStop.IsEnabled = False
            cmdStopFP.IsEnabled = False
        End If
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub Start(ByVal l As VStudioWDLL.Lavorazione, ByVal v As Boolean) Handles Lav.EnableStart
        If v Then
            cmdStart.IsEnabled = True
            ' The dispatcher is pumped between the logical and the keyboard focus so the enabled
            ' state is rendered before Start receives keyboard focus.
            cmdStart.Focus()
            DoEvents(Me.Dispatcher)
            Keyboard.Focus(cmdStart)
        Else
            cmdStart.IsEnabled = False
        End If
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub MainFormEnable(ByVal l As VStudioWDLL.Lavorazione, ByVal v As Boolean) Handles Lav.EnableMainForm
        Me.IsEnabled = v
    End Sub

    Private Sub FineLav1(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.FineLavorazione1
        cmdCambioTesta.IsEnabled = True
        cmdChangeBlade.IsEnabled = True
        cmdToLeft.IsEnabled = True
        cmdToRight.IsEnabled = True
        cmdTo0Y.IsEnabled = True
        cmdUpY.IsEnabled = True
    End Sub

    Private Sub ShowMessVarie(ByVal l As VStudioWDLL.Lavorazione, ByVal m As String) Handles Lav.MessVarie
        lblMessVarie.Content = m
    End Sub

    Private Sub EndSub(ByVal l As VStudioWDLL.Lavorazione, ByVal v As Boolean) Handles Lav.CallEndSub
        cmdEndSub(v)
    End Sub

    Private Sub setMeState(ByVal l As VStudioWDLL.Lavorazione, ByVal value As Integer) Handles Lav.MainWindowsState

        ' The integer from the event is converted implicitly to a WindowState value.
        Me.WindowState = value

        DoEvents(Me.Dispatcher)

    End Sub

    Private Sub setRoxyInCorso(ByVal l As VStudioWDLL.Lavorazione, ByVal value As Integer) Handles Lav.RoxyInCorso
        RoxyInCorso = value
    End Sub

    Private Sub showMessageLav(ByVal l As VStudioWDLL.Lavorazione, ByVal m As VStudioWDLL.MessaggioLavorazione) Handles Lav.VisualizzaMessaggioLavorazione

        Dim mess As New WMessaggioLavorazione(m)
        mess.Show(Me)

    End Sub

    Private Sub EnableObj(ByVal l As VStudioWDLL.Lavorazione, ByVal objNames As String, ByVal v As Boolean) Handles Lav.EnableObj
        ' Names are split on commas without trimming, so each must match an x:Name exactly. Names
        ' that are not found are skipped, and IsEnabled is set by late binding.
        Dim CtrlArray = objNames.Split(",")
        Dim ctrl As Object
        For i As Integer = 0 To (CtrlArray.Count - 1)
            ctrl = Me.FindName(CtrlArray(i))
            If Not ctrl Is Nothing Then
                ctrl.IsEnabled = v
                DoEvents(Me.Dispatcher)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Selects a tab by the names of the TabControl and the TabItem; it has no Handles clause and
    ''' does not check that either name is found.
    ''' </summary>
    Private Sub TabItemSelection(ByVal l As VStudioWDLL.Lavorazione, ByVal tc As String, ByVal ti As String)
        Dim tabCont As TabControl = Me.FindName(tc)
        Dim tabItem As TabItem = Me.FindName(ti)
        tabCont.SelectedItem = tabItem
    End Sub

    Private Sub ObjVisibility(ByVal l As VStudioWDLL.Lavorazione, ByVal objNames As String, ByVal v As Windows.Visibility) Handles Lav.SetObjVisibility
        ' Same comma-separated lookup as EnableObj, setting Visibility instead of IsEnabled.
        Dim CtrlArray = objNames.Split(",")
        Dim ctrl As Object
        For i As Integer = 0 To (CtrlArray.Count - 1)
            ctrl = Me.FindName(CtrlArray(i))
            If Not ctrl Is Nothing Then
                ctrl.Visibility = v
                DoEvents(Me.Dispatcher)
            End If
        Next
    End Sub

    Private Sub cmdStart_IsEnabledChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles cmdStart.IsEnabledChanged
        ' Mirrors the enabled state of Start into Lav, so the machining object can read it without
        ' touching the window.
        If Not Lav Is Nothing Then
            Lav._cmdStartEnabled = cmdStart.IsEnabled
        End If
    End Sub

    Private Sub MessBloccaggi(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.MessaggioBloccaggi
        ' The dispatcher is pumped before and after switching the message grid so the change shows
        ' while the machining code keeps running.
        DoEvents(Me.Dispatcher)
        SetActiveMessageGrid(TabItemAbbassa)
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub VisualizzaPressione(ByVal l As VStudioWDLL.Lavorazione, ByVal v As String) Handles Lav.Pressione
        frmC.lblPressione.Content = v
    End Sub

    Private Sub MessAttesaVuoto(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.MessaggioAttesaVuoto
        DoEvents(Me.Dispatcher)
        SetActiveMessageGrid(TabItemAttesaVuoto)
        DoEvents(Me.Dispatcher)
    End Sub

    Private Sub MessVuoto(ByVal l As VStudioWDLL.Lavorazione) Handles Lav.MessaggioVuoto

        DoEvents(Me.Dispatcher)
        SetActiveMessageGrid(TabItemVuoto)
        DoEvents(Me.Dispatcher)

    End Sub

    ''' <summary>
    ''' Parameterless wrapper that pumps this window's dispatcher.
    ''' </summary>
    Private Sub DoEv()
        DoEvents(Me.Dispatcher)
    End Sub

#End Region

End Class
