' A modal dialog that assigns a colour code to a type of cut and records the choice in per-pen
' .ini files in the application folder. The caller passes the colour to open, which shows a swatch
' and blocks on ShowDialog; after it returns, the caller reads TipoLavorazione. OK sets a
' confirmation flag and closes, and the Closing handler then maps the list index to a cut type,
' strips the colour from every pen file and appends it to the chosen one. Cancel, or closing the
' window any other way, leaves the files untouched and yields UnknowCut.
Imports System.ComponentModel
Imports System.Linq

Public Class frmPenColor
    ''' <summary>
    ''' Colour string exactly as passed to open; the same value is appended to a pen file and
    ''' matched when removing.
    ''' </summary>
    Dim Color As String
    ''' <summary>
    ''' Set only by the OK button and reset by each open, so an earlier OK never carries over to a
    ''' later dialog.
    ''' </summary>
    Dim Confermato As Boolean
    Public TipoLavorazione As VStudioClass.EnumClass.TypeOfCut

    Private Sub frmPenColor_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Indexes must follow the order of the ComboBox items in the XAML, so reordering items
        ' changes both the stored type and the file written. This runs on every close; only a
        ' close through OK applies the current selection.
        If Not Confermato Then
            TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.UnknowCut
            Exit Sub
        End If
        ' Index 0 skips the removal, so the files keep whatever they held. For index 1 or more, a
        ' colour such as #FF0000 at index 2 is first removed from all fourteen files and then
        ' appended to PenRed.ini, leaving it in that file alone.
        If lstTipoLav.SelectedIndex >= 1 Then RemoveColorFromPens()
        Select Case lstTipoLav.SelectedIndex
            Case 0
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.UnKnown
            Case 1
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.UnKnown
                ' Indexes 0 and 1 both give UnKnown, but only 1 records the colour. Each close
                ' first removes the colour from every pen file, then appends it here, creating
                ' the file if it is absent.
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini", Color + vbCrLf)
            Case 2
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Cut
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed.ini", Color + vbCrLf)
            Case 3
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Slope
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini", Color + vbCrLf)
            Case 4
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Drill
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini", Color + vbCrLf)
            Case 5
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Smooth
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini", Color + vbCrLf)
            Case 6
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Pause
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini", Color + vbCrLf)
            Case 7
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.SetOut
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini", Color + vbCrLf)
            Case 8
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.MoveMentroZ
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini", Color + vbCrLf)
            Case 9
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Engrave
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini", Color + vbCrLf)
            Case 10
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Ink2
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenPink.ini", Color + vbCrLf)
            Case 11
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Ink
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini", Color + vbCrLf)
            Case 12
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Ink3
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini", Color + vbCrLf)
            Case 13
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Ink4
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGray.ini", Color + vbCrLf)
            Case 14
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Ink5
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini", Color + vbCrLf)
        End Select

    End Sub

    Sub open(ByVal colore As String)
        ' The swatch and the label both come from the same string; the label shows it without any
        ' '#'.
        Rectangle1.Fill = New SolidColorBrush(Hex2RGB(colore))
        Color = colore
        Confermato = False
        lblColor.Content = "(" & colore.Replace("#", "") & ")"
        ' Preselecting index 0 means an OK with no other choice writes nothing to the pen files.
        lstTipoLav.SelectedIndex = 0 'TypeOfCut.UnKnown
        ' Blocks until the window closes, so TipoLavorazione is final when open returns.
        ShowDialog()
    End Sub

    Private Sub RemoveColorFromPens()
        ' These names must match the files written in the Closing handler, or a colour could
        ' remain listed under two pens.
        For Each pen As String In {"PenBlack", "PenRed", "PenGreen", "PenBlue", "PenYellow", "PenBrown", "PenCyan",
                                   "PenMagenta", "PenOrange", "PenPink", "PenIndigo", "PenViolet", "PenGray", "PenRed2"}
            Dim path As String = My.Application.Info.DirectoryPath & "\" & pen & ".ini"
            If IO.File.Exists(path) Then
                Dim lines As String() = IO.File.ReadAllLines(path)
                ' Each line is trimmed and compared without regard to case, so a stored " #ff0000"
                ' matches a Color of "#FF0000"; Color itself is not trimmed.
                Dim kept As String() = lines.Where(Function(l) Not String.Equals(l.Trim(), Color, StringComparison.OrdinalIgnoreCase)).ToArray()
                ' A file is rewritten only when a line was actually dropped, and files that do not
                ' exist are skipped.
                If kept.Length <> lines.Length Then IO.File.WriteAllLines(path, kept)
            End If
        Next
    End Sub

    Private Sub cmdOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' The flag must be set before Close, because the Closing handler reads it to decide
        ' whether to apply the selection.
        Confermato = True
        Me.Close()
    End Sub

    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Runs once when the window loads, passing the window and its title to ImpostaLingua.
        ImpostaLingua(Me, Me.Title)
    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        lstTipoLav.SelectedIndex = -1
        ' -1 marks Cancel for the caller.
        TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.UnknowCut
        Me.Close()
    End Sub
End Class
