' Shows a modal dialog that previews a hex colour and lets the user pick a cutting type for it,
' returning the choice in TipoLavorazione. The caller uses open, which sets the shared state and
' blocks in ShowDialog until the window closes. OK and Cancel both close the window, so the
' Closing handler decides the outcome from the Confermato flag. On a confirmed choice other than
' the first item, the colour is removed from every pen .ini file beside the executable and then
' appended to the chosen pen's file, so it ends up listed in that one.
Imports System.IO
Imports System.Windows.Media
Imports System.Windows
Imports VStudioClass.EnumClass
Public Class frmPenColor
    ''' <summary>
    ''' Hex colour string passed to open; Closing appends it and RemoveColorFromPens matches against
    ''' it.
    ''' </summary>
    Dim Color As String
    ''' <summary>
    ''' Set True only by cmdOk_Click, so any other way of closing counts as a cancel.
    ''' </summary>
    Dim Confermato As Boolean
    ''' <summary>
    ''' Read by the caller after open returns; -1 means cancelled.
    ''' </summary>
    Public TipoLavorazione As TypeOfCut


    ''' <summary>
    ''' Runs on every close; only a close through OK stores the item selected at that moment, and
    ''' the title-bar button acts as Cancel. Case numbers follow the ComboBoxItem order in the XAML.
    ''' </summary>
    Private Sub frmPenColor_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not Confermato Then
            TipoLavorazione = -1
            Exit Sub
        End If
        ' Index 0 skips both the removal and the append, so the pen files stay as they were.
        If lstTipoLav.SelectedIndex >= 1 Then RemoveColorFromPens()
        Select Case lstTipoLav.SelectedIndex
            Case 0
                TipoLavorazione = TypeOfCut.BlackPen
            Case 1
                TipoLavorazione = TypeOfCut.BlackPen
                ' The colour is first removed from every pen file, then AppendAllText adds it
                ' here, creating the file if absent.
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini", Color & vbCrLf)
            Case 2
                TipoLavorazione = TypeOfCut.Forbici
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed.ini", Color & vbCrLf)
            Case 3
                TipoLavorazione = TypeOfCut.Goffrato
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini", Color & vbCrLf)
            Case 4
                TipoLavorazione = TypeOfCut.Incisione
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini", Color & vbCrLf)
            Case 5
                TipoLavorazione = TypeOfCut.Markeris
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini", Color & vbCrLf)
            Case 6
                TipoLavorazione = TypeOfCut.Pressione
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini", Color & vbCrLf)
            Case 7
                TipoLavorazione = TypeOfCut.Spazzola
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini", Color & vbCrLf)
            Case 8
                TipoLavorazione = TypeOfCut.Velocita
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini", Color & vbCrLf)
            Case 9
                TipoLavorazione = TypeOfCut.Voltaggio
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini", Color & vbCrLf)
            Case 10
                TipoLavorazione = TypeOfCut.Rotella
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenPink.ini", Color & vbCrLf)
            Case 11
                TipoLavorazione = TypeOfCut.Lama
                File.AppendAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini", Color & vbCrLf)
        End Select
    End Sub

    Sub open(ByVal colore As String)
        Rectangle1.Fill = New System.Windows.Media.SolidColorBrush(FunzioniGrafiche.Hex2RGB(colore))
        Color = colore
        ' Cleared here so that an OK from an earlier showing of the same window is not reused.
        Confermato = False
        ' Example: "#FF8800" fills the preview rectangle and the label shows "(FF8800)".
        lblColor.Content = "(" & colore.Replace("#", "") & ")"
        ' The first item is preselected, so OK without changing it returns BlackPen and leaves the
        ' files untouched.
        lstTipoLav.SelectedIndex = 0
        ' Blocks until the window closes, by which time Closing has set TipoLavorazione.
        Me.ShowDialog()
    End Sub

    Private Sub RemoveColorFromPens()
        For Each pen As String In {"PenBlack", "PenRed", "PenGreen", "PenBlue", "PenYellow", "PenBrown", "PenCyan",
                                   "PenMagenta", "PenOrange", "PenPink", "PenIndigo", "PenViolet", "PenGray", "PenRed2"}
            Dim path As String = My.Application.Info.DirectoryPath & "\" & pen & ".ini"
            If File.Exists(path) Then
                Dim lines As String() = File.ReadAllLines(path)
                ' Lines are trimmed and compared ignoring case, so " #ff8800 " matches "#FF8800";
                ' every matching line is dropped, duplicates included.
                Dim kept As String() = lines.Where(Function(l) Not String.Equals(l.Trim(), Color, StringComparison.OrdinalIgnoreCase)).ToArray()
                ' A file is rewritten only when at least one line was removed.
                If kept.Length <> lines.Length Then File.WriteAllLines(path, kept)
            End If
        Next
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        Confermato = True
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Lingua.ImpostaLingua(Me, Title)
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        ' Closing then finds Confermato False and sets TipoLavorazione to -1 again, writing no
        ' file.
        lstTipoLav.SelectedIndex = -1
        TipoLavorazione = -1
        Me.Close()
    End Sub
End Class
