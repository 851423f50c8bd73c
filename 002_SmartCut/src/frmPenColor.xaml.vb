' A modal dialog shows a colour swatch and asks which cut type that colour stands for. The caller
' must use open, which stores the colour, resets the confirmation flag and blocks until the window
' closes. The Closing handler then reads the flag, which only OK sets. On a confirmed close it
' picks the cut type from the list index. For indexes 1 to 14 it also moves the colour's line into
' the matching pen .ini file in the application folder.
Imports ZenviTroClass
Public Class frmPenColor
''' <summary>
''' Colour string exactly as passed to open, "#" included; it is the text appended to a pen file and
''' matched when stripping old lines.
''' </summary>
Dim Color As String
''' <summary>
''' False from open onward; only cmdOk sets it true, and Closing treats anything else as a cancel.
''' </summary>
Dim Confermato As Boolean
''' <summary>
''' Result read by the caller after open returns; NONE means nothing was confirmed.
''' </summary>
Public TipoLavorazione As EnumClass.TypeOfCut


''' <summary>
''' Runs on every close; only a close through OK applies the list index. Item order
''' must match the XAML list.
''' </summary>
Private Sub frmPenColor_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    ' Closing with the window's close box or Cancel lands here, so no pen file is touched.
    If Not Confermato Then
        TipoLavorazione = EnumClass.TypeOfCut.NONE
        Exit Sub
    End If
    ' Index 0 leaves every pen file as it was. Higher indexes strip first, so the colour ends up
    ' listed only in the one file appended below.
    If lstTipoLav.SelectedIndex >= 1 Then RemoveColorFromPens()
    Select Case lstTipoLav.SelectedIndex
        Case 0
            TipoLavorazione = EnumClass.TypeOfCut.Taglio
        ' Each choice first removes the colour from every pen file, then appends one line.
        Case 1
            TipoLavorazione = EnumClass.TypeOfCut.Taglio
            ' AppendAllText creates the file when it does not exist yet.
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini", Color & vbCrLf)
        Case 2
            TipoLavorazione = EnumClass.TypeOfCut.Incisione
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed.ini", Color & vbCrLf)
        Case 3
            TipoLavorazione = EnumClass.TypeOfCut.Taglio1
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini", Color & vbCrLf)
        Case 4
            TipoLavorazione = EnumClass.TypeOfCut.Taglio_Source
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini", Color & vbCrLf)
        Case 5
            TipoLavorazione = EnumClass.TypeOfCut.Taglio2
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini", Color & vbCrLf)
        Case 6
            TipoLavorazione = EnumClass.TypeOfCut.Bordatura
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini", Color & vbCrLf)
        Case 7
            TipoLavorazione = EnumClass.TypeOfCut.TaglioSfrido
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini", Color & vbCrLf)
        ' Indexes 7 and 8 give the same cut type and differ only in the pen file written.
        Case 8
            TipoLavorazione = EnumClass.TypeOfCut.TaglioSfrido
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini", Color & vbCrLf)
        Case 9
            TipoLavorazione = EnumClass.TypeOfCut.CutOut_Origine
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini", Color & vbCrLf)
        Case 10
            TipoLavorazione = EnumClass.TypeOfCut.LavClienteInterno
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenPink.ini", Color & vbCrLf)
        Case 11
            TipoLavorazione = EnumClass.TypeOfCut.TaglioAuto
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini", Color & vbCrLf)
        Case 12
            TipoLavorazione = EnumClass.TypeOfCut.TaglioSource
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini", Color & vbCrLf)
        Case 13
            TipoLavorazione = EnumClass.TypeOfCut.TaglioSfridoSource
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGray.ini", Color & vbCrLf)
        Case 14
            TipoLavorazione = EnumClass.TypeOfCut.Farfalla
            System.IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini", Color & vbCrLf)
    End Select
End Sub

Public Sub open(ByVal colore As String)
    Rectangle1.Fill = New SolidColorBrush(Utility.Hex2RGB(colore))
    Color = colore
    Confermato = False
    ' For example "#FF0000" is shown as "(FF0000)".
    lblColor.Content = "(" & colore.Replace("#", "") & ")"
    ' Preselecting 0 means pressing OK without choosing gives Taglio and no file change.
    lstTipoLav.SelectedIndex = 0
    Me.ShowDialog()
End Sub

Private Sub RemoveColorFromPens()
    For Each pen As String In {"PenBlack", "PenRed", "PenGreen", "PenBlue", "PenYellow", "PenBrown", "PenCyan",
                               "PenMagenta", "PenOrange", "PenPink", "PenIndigo", "PenViolet", "PenGray", "PenRed2"}
        ' These names must stay the same as the files Closing appends to, or a stale line would
        ' survive a reassignment.
        Dim path As String = My.Application.Info.DirectoryPath & "\" & pen & ".ini"
        If System.IO.File.Exists(path) Then
            Dim lines As String() = System.IO.File.ReadAllLines(path)
            ' Comparison trims each line and ignores case, so with Color "#ff0000" a line "
            ' #FF0000 " is dropped.
            Dim kept As String() = lines.Where(Function(l) Not String.Equals(l.Trim(), Color, StringComparison.OrdinalIgnoreCase)).ToArray()
            ' A file is rewritten only when a line was actually removed.
            If kept.Length <> lines.Length Then System.IO.File.WriteAllLines(path, kept)
        End If
    Next
End Sub

Private Sub cmdOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
    ' The flag must be set before Close, because Closing runs during the Close call.
    Confermato = True
    Me.Close()
End Sub

Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    Lingua.ImpostaLingua(Me, Me.Title)
End Sub

Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
    ' Closing still finds Confermato false, so the result stays NONE and no file is written.
    lstTipoLav.SelectedIndex = -1
    TipoLavorazione = EnumClass.TypeOfCut.NONE
    Me.Close()
End Sub
End Class
