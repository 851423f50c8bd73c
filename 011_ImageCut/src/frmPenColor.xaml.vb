' Lets the user assign one pen colour to a machining type and keeps a set of per-pen list files
' beside the executable in step with that choice. The caller passes a colour string to open, which
' shows the dialog modally. The OK and Cancel buttons only set state and close the window; the
' Closing handler then turns the list selection into TipoLavorazione. On a confirmed choice of
' entry 1 or above, RemoveColorFromPens strips the colour from all fourteen .ini lists before it
' is appended to the chosen entry's list.
Option Strict On
Option Explicit On
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Maps one pen colour to a machining type. The choice is applied on close, and only after OK.
''' </summary>
Public Class frmPenColor
    ''' <summary>
    ''' Colour string passed to open, used both as the appended line and as the match key in
    ''' RemoveColorFromPens.
    ''' </summary>
    Dim Color As String
    ''' <summary>
    ''' Set only by the OK button; open resets it, so a reused form starts unconfirmed.
    ''' </summary>
    Dim Confermato As Boolean
    ''' <summary>
    ''' Result that the caller reads after open returns; it is Indefinito whenever the dialog closes
    ''' without OK.
    ''' </summary>
    Public TipoLavorazione As VStudioClass.EnumClass.TypeOfCut

    ''' <summary>
    ''' Runs on every close; only a close through OK records the current selection. The colour is
    ''' first removed from every pen list file, so it ends up in one list only.
    ''' </summary>
    Private Sub frmPenColor_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' A close through Cancel or the window's close box leaves Confermato False, so no list
        ' file is touched.
        If Not Confermato Then
            TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Indefinito
            Exit Sub
        End If
        ' Entry 0 maps to Stop_Cut without writing or clearing any list, so this colour's existing
        ' list entries stay as they are.
        If lstTipoLav.SelectedIndex >= 1 Then RemoveColorFromPens()
        Select Case lstTipoLav.SelectedIndex
            Case 0
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Stop_Cut
            Case 1
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Stop_Cut
                ' AppendAllText creates the file if it is absent. The colour was removed from
                ' every list file above, so it is listed once.
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini", Color & vbCrLf)
            Case 2
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Laser_Cut
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed.ini", Color & vbCrLf)
            Case 3
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Cut
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini", Color & vbCrLf)
            Case 4
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Drill_Engraving
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini", Color & vbCrLf)
            Case 5
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.N_Tool
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini", Color & vbCrLf)
            Case 6
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Dipp
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini", Color & vbCrLf)
            Case 7
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Intagli
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini", Color & vbCrLf)
            ' Entries 7 and 8 give the same type but write to different list files.
            Case 8
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Intagli
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini", Color & vbCrLf)
            Case 9
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Router_Marcatura
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini", Color & vbCrLf)
            Case 10
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Tangenziale
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenPink.ini", Color & vbCrLf)
            Case 11
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.OscillatingTool
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini", Color & vbCrLf)
            Case 12
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.NDrill
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini", Color & vbCrLf)
            Case 13
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.MicroDrill
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGray.ini", Color & vbCrLf)
            Case 14
                TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.CuttingPerforation
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini", Color & vbCrLf)
        End Select
    End Sub

    ''' <summary>
    ''' ShowDialog blocks, so TipoLavorazione is final when this returns. The label shows the colour
    ''' without its '#', and the list starts on entry 0, so pressing OK with no change yields
    ''' Stop_Cut.
    ''' </summary>
    Public Sub open(ByVal colore As String)
        Rectangle1.Fill = New SolidColorBrush(VStudioWDLL.FunzioniESub.Hex2RGB(colore))
        Color = colore
        Confermato = False
        lblColor.Content = "(" & colore.Replace("#", "") & ")"
        lstTipoLav.SelectedIndex = 0
        Me.ShowDialog()
    End Sub

    ''' <summary>
    ''' Drops every line that equals Color after trimming, ignoring case, so ' #a1b2c3 ' is removed
    ''' when Color is '#A1B2C3'. Missing files are skipped, and a file is rewritten only when a line
    ''' was removed.
    ''' </summary>
    Private Sub RemoveColorFromPens()
        For Each pen As String In {"PenBlack", "PenRed", "PenGreen", "PenBlue", "PenYellow", "PenBrown", "PenCyan",
                                   "PenMagenta", "PenOrange", "PenPink", "PenIndigo", "PenViolet", "PenGray", "PenRed2"}
            Dim path As String = My.Application.Info.DirectoryPath & "\" & pen & ".ini"
            If IO.File.Exists(path) Then
                Dim lines As String() = IO.File.ReadAllLines(path)
                Dim kept As String() = lines.Where(Function(l) Not String.Equals(l.Trim(), Color, StringComparison.OrdinalIgnoreCase)).ToArray()
                If kept.Length <> lines.Length Then IO.File.WriteAllLines(path, kept)
            End If
        Next
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        Confermato = True
        Me.Close()
    End Sub


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        lstTipoLav.SelectedIndex = -1
        ' Callers can test for Indefinito (-1) to detect a cancelled choice.
        TipoLavorazione = VStudioClass.EnumClass.TypeOfCut.Indefinito
        ' Close raises Closing, which sees Confermato still False, sets Indefinito again and
        ' writes nothing.
        Me.Close()

    End Sub
End Class
