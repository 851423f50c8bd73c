Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports VStudioWDLL
Imports VStudioWDLL.Passepartout
Imports VStudioClass
Imports VStudioClass.EnumClass

''' <summary>
''' Works on copies of the cut orders so that Cancel leaves the job untouched; only OK copies them
''' back into LavorazioneShared.
''' </summary>
Public Class frmOrdineTaglio
    ' *** DESCRIPTION *** -------------------------------------------
    '   Finestra con cui definire l'ordine di taglio ottimale dei passe partout
    '   presenti nella lavorazione, ovviamente diverso da quello della macchina
    ' ----------------------------------------------------------------
    ' *** DATA MEMBERS ***

    Private tmpCutOrdListL As New List(Of Integer) ' lista temporanea dei passe partout a SX
    ''' <summary>
    ''' Both lists are indexed like ListaPassLeft and ListaPassRight. A 0 means no order, and the
    ''' assigned values form a run 1..n with no gaps as long as clicks are the only change.
    ''' </summary>
    Private tmpCutOrdListR As New List(Of Integer) ' lista temporanea dei passe partout a DX

    ' *** METHODS ***
    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Lingua.ImpostaLingua(Me, Me.Title)

        ' Runs before drawing because every board's size and position is scaled against canvasPP's
        ' width and height.
        CalcolaCanvasSize()

        'memorizzo l'ordine di taglio presente in LavorazioneShared in una lista locale da cui attingere 
        'quando ricalcolerò
        For i = 0 To LavorazioneShared.ListaPassLeft.Count - 1
            ' The copies must be filled before RedrawAllPass, which reads tmpCutOrdListL(i) and
            ' tmpCutOrdListR(i) for every board.
            tmpCutOrdListL.Add(LavorazioneShared.ListaPassLeft(i).CutOrder)
        Next
        For i = 0 To LavorazioneShared.ListaPassRight.Count - 1
            tmpCutOrdListR.Add(LavorazioneShared.ListaPassRight(i).CutOrder)
        Next

        'ridisegno i passe partout con gli ordini recuperati
        RedrawAllPass(Stazioni.LeftStation)
        RedrawAllPass(Stazioni.RightStation)

    End Sub
    Public Sub CalcolaCanvasSize()
        ' *** DESCRIPTION *** -------------------------------------------
        '   Serve per ottenere le dimensioni della finestra mantenendo le proporzioni della macchina
        ' ----------------------------------------------------------------

        Dim ProportionScreen As Double 'proporzione tra l'altezza e la lahrghezza dello schermo

        'Dimensione DragCanvas
        Dim ProportionMachine As Double ' proporzione tra l'altezza e la larghezza della macchina

        Select Case LavorazioneShared.VSettings.ColorTheme.ToUpper
            Case "RED", "BLUE", "GREEN"
            Case "WHITE"
            Case "YELLOW"
            Case Else
        End Select

        ' Creates a default machine when none is loaded, since its Dimensione is read next.
        If LavorazioneShared.Machine Is Nothing Then
            LavorazioneShared.Machine = New MachineModel(True)
        End If

        ProportionScreen = canvasPP.Width / canvasPP.Height
        ProportionMachine = LavorazioneShared.Machine.Dimensione.Width / LavorazioneShared.Machine.Dimensione.Height
        ' Only one side is shrunk, so the canvas keeps the machine's ratio. Example: a canvas of
        ' 1000 x 500 (2.0) and a machine of 3000 x 2000 (1.5) give width 500 * 1.5 = 750.
        If ProportionScreen > ProportionMachine Then
            canvasPP.Width = canvasPP.Height * ProportionMachine
        Else
            canvasPP.Height = canvasPP.Width / ProportionMachine
        End If

    End Sub
    Private Sub RedrawAllPass(ByVal stazione As Stazioni)
        ' *** DESCRIPTION *** -------------------------------------------
        '   Serve a disegnare l'ordine coicn cui i passe partout saranno tagliati
        ' ----------------------------------------------------------------

        If stazione = Stazioni.LeftStation Then

            'rimuovo i passe partout che ci sono già 
            Dim listaTarget As New List(Of UIElement)
            ' Matches are collected first and removed in a second loop because removing from
            ' Children while enumerating it throws.
            For Each elemento As UIElement In canvasPP.Children
                If TypeOf (elemento) Is Canvas Then
                    If CType(elemento, Canvas).Tag.ToString.Contains("L") Then
                        'trovato un elemento Canvas marcato con L -> è uno dei passe partout a sinistra -> devo cancellarlo e poi ridisegnarlo
                        listaTarget.Add(elemento)
                    End If
                ElseIf TypeOf (elemento) Is Rectangle AndAlso "L".Equals(CType(elemento, Rectangle).Tag) Then
                    listaTarget.Add(elemento)
                End If
            Next

            'una volta ottenuta la lsita giusta, cancello gli elementi dal canvas principale
            For Each elemento As UIElement In listaTarget
                canvasPP.Children.Remove(elemento)
            Next

            'ridisegno i passe partout Sinistri
            For i As Integer = 0 To LavorazioneShared.ListaPassLeft.Count - 1
                Dim mPassLeft As WPassepartout = LavorazioneShared.ListaPassLeft(i)
                Dim cCanvass As New Canvas
                mPassLeft.MyCanvas = cCanvass
                ' CanvassinoClick parses the number after the letter to find the board, so it must
                ' equal the board's position in ListaPassLeft.
                cCanvass.Tag = "L" & i.ToString
                cCanvass.Background = New SolidColorBrush(Colors.DarkGray)
                If mPassLeft.isBox Then
                    cCanvass.Background = New SolidColorBrush(Colors.Transparent)
                End If
                mPassLeft.MyCanvas = cCanvass 'mappo il canvass dentro al passe partout e viceversa

                'Width
                cCanvass.Width = XVideo(ConvertUM(mPassLeft.UM, mPassLeft.Width), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                'RiDefinizione Altezza sul motore Testa
                cCanvass.Height = YVideoTop(ConvertUM(mPassLeft.UM, mPassLeft.Height), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))

                'riInserimento del Canvass
                Canvas.SetZIndex(cCanvass, 1)
                canvasPP.Children.Add(cCanvass)

                'riPosizionamento sul Canvass principale
                Canvas.SetLeft(cCanvass, XVideo(ConvertUM(mPassLeft.UM, mPassLeft.Origin.X), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                ' The top is the scaled origin Y minus the scaled height, so the origin marks the
                ' board's lower edge on screen.
                Canvas.SetTop(cCanvass, YVideo(ConvertUM(mPassLeft.UM, mPassLeft.Origin.Y), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(mPassLeft.UM, mPassLeft.Height), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                AddHandler cCanvass.MouseLeftButtonUp, AddressOf CanvassinoClick
                For Each element As PassElement In mPassLeft.PassElements
                    element.DrawForCut(cCanvass, mPassLeft.Width, mPassLeft.Height, mPassLeft.isBox, False, Stazioni.LeftStation)
                Next

                'ridisegno il bordo di colore gradiente per id8icare che questo elemento può essere selezionato
                Dim bCanvass As New Rectangle
                bCanvass.Tag = "L"
                bCanvass.Width = cCanvass.Width + 1
                bCanvass.Height = cCanvass.Height + 1
                bCanvass.Fill = New SolidColorBrush(Colors.Transparent)
                bCanvass.Stroke = New SolidColorBrush(Utility.Hex2RGB("#89000000"))
                bCanvass.StrokeThickness = LavorazioneShared.PEN_SIZE
                bCanvass.ToolTip = mPassLeft.Path

                If mPassLeft.isBox Then
                    bCanvass.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim dashNoelem As DoubleCollection = New DoubleCollection
                    dashNoelem.Add(4)
                    dashNoelem.Add(4)
                    bCanvass.StrokeDashArray = dashNoelem
                End If
                ' Lets the click reach the board canvas underneath even though the border is drawn
                ' above it.
                bCanvass.IsHitTestVisible = False 'il rettangolo non può essere cliccato

                'riInserimento del bordo
                canvasPP.Children.Add(bCanvass)

                'riPosizionamento sul Canvass principale
                Canvas.SetLeft(bCanvass, XVideo(ConvertUM(mPassLeft.UM, mPassLeft.Origin.X), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(bCanvass, YVideo(ConvertUM(mPassLeft.UM, mPassLeft.Origin.Y), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(mPassLeft.UM, mPassLeft.Height), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                Canvas.SetZIndex(bCanvass, 2) 'mando in primo piano il rettangolo per garantrire la selezione del pp

                'aggiungo la label che rappresenta l'ordine di taglio
                If tmpCutOrdListL(i) <> 0 Then
                    Dim myLabel As New Label
                    myLabel.FontSize = 18
                    myLabel.FontWeight = FontWeights.DemiBold
                    myLabel.Foreground = New SolidColorBrush(Colors.GreenYellow)
                    myLabel.Content = "- " & tmpCutOrdListL(i) & " -"
                    cCanvass.Children.Add(myLabel)
                    Canvas.SetLeft(myLabel, 10)
                    Canvas.SetTop(myLabel, 10)
                    myLabel.Tag = "LabelCutOrder"
                End If

            Next

        End If

        If stazione = Stazioni.RightStation Then

            'rimuovo i passe partout che ci sono già 
            Dim listaTarget As New List(Of UIElement)
            For Each elemento As UIElement In canvasPP.Children
                If TypeOf (elemento) Is Canvas Then
                    If CType(elemento, Canvas).Tag.ToString.Contains("R") Then
                        'trovato un elemento Canvas marcato con R -> è uno dei pp a destra
                        listaTarget.Add(elemento)
                    End If
                ElseIf TypeOf (elemento) Is Rectangle AndAlso "R".Equals(CType(elemento, Rectangle).Tag) Then
                    listaTarget.Add(elemento)
                End If
            Next

            'una volta ottenuta la lsita giusta, cancello gli elementi dal canvas principale
            For Each elemento As UIElement In listaTarget
                canvasPP.Children.Remove(elemento)
            Next

            'ridisegno i passe partout Destri
            For i As Integer = 0 To LavorazioneShared.ListaPassRight.Count - 1
                Dim mPassRight As WPassepartout = LavorazioneShared.ListaPassRight(i)
                Dim cCanvass As New Canvas
                mPassRight.MyCanvas = cCanvass
                ' CanvassinoClick parses the number after the letter to find the board, so it must
                ' equal the board's position in ListaPassRight.
                cCanvass.Tag = "R" & i.ToString
                cCanvass.Background = New SolidColorBrush(Colors.DarkGray)
                If mPassRight.isBox Then
                    cCanvass.Background = New SolidColorBrush(Colors.Transparent)
                End If

                mPassRight.MyCanvas = cCanvass 'mappo il canvass dentro al passe partout e viceversa

                'Width
                cCanvass.Width = XVideo(ConvertUM(mPassRight.UM, mPassRight.Width), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width))
                'RiDefinizione Altezza sul motore Testa
                cCanvass.Height = YVideoTop(ConvertUM(mPassRight.UM, mPassRight.Height), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height))

                'riInserimento del Canvass
                Canvas.SetZIndex(cCanvass, 1)
                canvasPP.Children.Add(cCanvass)
                'riPosizionamento sul Canvass principale
                Canvas.SetLeft(cCanvass, XVideo(ConvertUM(mPassRight.UM, mPassRight.Origin.X), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(cCanvass, YVideo(ConvertUM(mPassRight.UM, mPassRight.Origin.Y), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(mPassRight.UM, mPassRight.Height), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                AddHandler cCanvass.MouseLeftButtonUp, AddressOf CanvassinoClick

                For Each element As PassElement In mPassRight.PassElements
                    element.DrawForCut(cCanvass, mPassRight.Width, mPassRight.Height, mPassRight.isBox, False, Stazioni.RightStation)
                Next

                'ridisegno il bordo di colore gradiente per id8icare che questo elemento può essere selezionato
                Dim bCanvass As New Rectangle
                bCanvass.Tag = "R"
                bCanvass.Width = cCanvass.Width + 1
                bCanvass.Height = cCanvass.Height + 1
                bCanvass.Fill = New SolidColorBrush(Colors.Transparent)
                bCanvass.Stroke = New SolidColorBrush(Utility.Hex2RGB("#89000000"))
                bCanvass.StrokeThickness = LavorazioneShared.PEN_SIZE
                bCanvass.ToolTip = mPassRight.Path

                If mPassRight.isBox Then
                    bCanvass.Stroke = New SolidColorBrush(Colors.Gray)
                    Dim dashNoelem As DoubleCollection = New DoubleCollection
                    dashNoelem.Add(4)
                    dashNoelem.Add(4)
                    bCanvass.StrokeDashArray = dashNoelem
                End If
                bCanvass.IsHitTestVisible = False 'il rettangolo non può essere cliccato

                'riInserimento del bordo
                canvasPP.Children.Add(bCanvass)

                'riPosizionamento sul Canvass principale
                Canvas.SetLeft(bCanvass, XVideo(ConvertUM(mPassRight.UM, mPassRight.Origin.X), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Width)))
                Canvas.SetTop(bCanvass, YVideo(ConvertUM(mPassRight.UM, mPassRight.Origin.Y), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)) - YVideoTop(ConvertUM(mPassRight.UM, mPassRight.Height), Me.canvasPP, ConvertUM("mm", LavorazioneShared.Machine.Dimensione.Height)))

                Canvas.SetZIndex(bCanvass, 2) 'mando in primo piano il rettangolo per garantrire la selezione del pp

                'aggiungo la label che rappresenta l'ordine di taglio
                If tmpCutOrdListR(i) <> 0 Then
                    Dim myLabel As New Label
                    myLabel.FontSize = 18
                    myLabel.FontWeight = FontWeights.DemiBold
                    myLabel.Foreground = New SolidColorBrush(Colors.GreenYellow)
                    myLabel.Content = "- " & tmpCutOrdListR(i) & " -"
                    cCanvass.Children.Add(myLabel)
                    Canvas.SetLeft(myLabel, 10)
                    Canvas.SetTop(myLabel, 10)
                    myLabel.Tag = "LabelCutOrder"
                End If

            Next

        End If

        'porto in primo piano tutti i rettangoli dei bordi
        For Each elem As UIElement In canvasPP.Children
            If TypeOf (elem) Is Rectangle Then
                ' Raised after the station is drawn so every border on canvasPP stays above the
                ' board canvases, whose z-index is 1.
                Canvas.SetZIndex(elem, 1000) 'porto il rettangolo in primo piano
            End If
        Next


    End Sub

    ''' <summary>
    ''' The sender's tag, e.g. "L3", gives the station and index 3. A board with no order gets the
    ''' highest number plus one, so the first click on a station with nothing ordered gives 1. A
    ''' board that already has an order loses it, and every higher number drops by one, so the
    ''' orders stay 1..n.
    ''' </summary>
    Private Sub CanvassinoClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        ' *** DESCRIPTION *** -------------------------------------------
        '   Evento di click su un passe partout: assegna o toglie il suo ordine di taglio
        ' ----------------------------------------------------------------

        Dim selectedIndex As Integer = CType(sender, Canvas).Tag.ToString.Replace("L", "").Replace("R", "")

        If CType(sender, Canvas).Tag.ToString.Contains("L") Then
            'è un elemento sulla sinistra
            'voglio sapere cosa c'era prima in quella posizione per aggiornare il resto
            If tmpCutOrdListL(selectedIndex) = 0 Then
                'se non c'era niente, cerco il più alto tra quelli presenti e aggiungo 1, poi rdisegno e termino
                tmpCutOrdListL(selectedIndex) = tmpCutOrdListL.Max + 1
            Else
                'c'era già qualcosa, vedo chi era, faccio tutti gli elementi nela lista tmpsu cut order -1 per tutti quelli sopra il numero selezionato
                For index = 0 To tmpCutOrdListL.Count - 1
                    ' Example: orders 1,3,2,0 and a click on the board holding 2. The 3 becomes 2
                    ' and the clicked board becomes 0, giving 1,2,0,0.
                    If tmpCutOrdListL(index) > tmpCutOrdListL(selectedIndex) Then
                        tmpCutOrdListL(index) -= 1
                    End If
                Next
                ' Must stay after the loop, which compares against this board's value on every
                ' pass. The clicked board is never greater than itself, so the loop leaves it
                ' unchanged.
                tmpCutOrdListL(selectedIndex) = 0 'elimnio il numero selezionaot perchè ormai che è stato deselezionato quell'ordine non può essere fatto
            End If
            ' Only the clicked station is redrawn, since only its list changed.
            RedrawAllPass(Stazioni.LeftStation)
        Else
            'è un eleemnto sulla destra

            'voglio sapere cosa c'era prima in quella posizione per aggiornare il resto
            If tmpCutOrdListR(selectedIndex) = 0 Then
                'se non c'era niente, cerco il più alto tra quelli presenti e aggiungo 1, poi rdisegno e termino
                tmpCutOrdListR(selectedIndex) = tmpCutOrdListR.Max + 1
            Else
                'c'era già qualcosa, vedo chi era, faccio tutti gli elementi nela lista tmpsu cut order -1 per tutti quelli sopra il numero selezionato
                For index = 0 To tmpCutOrdListR.Count - 1
                    ' Same shift as on the left: 1,3,2,0 with a click on the board holding 2 gives
                    ' 1,2,0,0.
                    If tmpCutOrdListR(index) > tmpCutOrdListR(selectedIndex) Then
                        tmpCutOrdListR(index) -= 1
                    End If
                Next
                ' Must stay after the loop, which compares against this board's value on every
                ' pass.
                tmpCutOrdListR(selectedIndex) = 0 'elimnio il numero selezionaot perchè ormai che è stato deselezionato quell'ordine non può essere fatto
            End If
            RedrawAllPass(Stazioni.RightStation)
        End If


    End Sub
    ''' <summary>
    ''' Closing without copying discards every change made in the temporary lists.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' *** DESCRIPTION *** -------------------------------------------
        '   Chiude la finestra senza salvare i dati inseriti
        ' ----------------------------------------------------------------

        Me.Close()

    End Sub
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOK.Click
        ' *** DESCRIPTION *** -------------------------------------------
        '   Chiude la finestra salvando i dati inseriti
        ' ----------------------------------------------------------------

        'salvo l'ordine di taglio dalla lista temporanea alla lista effettiva
        For i As Integer = 0 To LavorazioneShared.ListaPassLeft.Count - 1
            ' Writes back by index, so both lists must still line up with ListaPassLeft and
            ' ListaPassRight as copied at load.
            LavorazioneShared.ListaPassLeft(i).CutOrder = tmpCutOrdListL(i)
        Next
        For i As Integer = 0 To LavorazioneShared.ListaPassRight.Count - 1
            LavorazioneShared.ListaPassRight(i).CutOrder = tmpCutOrdListR(i)
        Next
        Me.Close()

    End Sub
    Private Sub cmdErase_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdErase.Click
        ' *** DESCRIPTION *** -------------------------------------------
        '   Azzera l'ordine di taglio di tutti i passe partout
        ' ----------------------------------------------------------------

        'azzero entrambe le liste temporae
        For i As Integer = 0 To tmpCutOrdListL.Count - 1
            ' Only the copies are cleared. The job keeps its orders unless OK is pressed
            ' afterwards.
            tmpCutOrdListL(i) = 0
        Next

        For i As Integer = 0 To tmpCutOrdListR.Count - 1
            tmpCutOrdListR(i) = 0
        Next

        'redo
        RedrawAllPass(Stazioni.LeftStation)
        RedrawAllPass(Stazioni.RightStation)

    End Sub

End Class
