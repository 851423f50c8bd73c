' Lets the user confirm that a color code should map to the chosen cut type. The caller sets
' ColorCode and ChosenCutType before showing the window, because Loaded reads both. Confirming
' appends the code to that type's Pen*.ini file in the application folder. Afterwards the caller
' reads Response to learn whether the user accepted.
Imports System.Windows
Imports VStudioClass
Imports VStudioClass.Funzioni
Imports VStudioClass.EnumClass
Imports System.IO

Public Class frmAssociazioneColori
    Public Property ColorCode As String
    Public Property CutType As EnumClass.TypeOfCut
    Public Property Response As Boolean = False
    Public Property ChosenCutType As EnumClass.TypeOfCut
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        ImpostaLingua(Me, Title)
        ' Codes with this suffix are shown as text instead of a swatch. Only the two characters at
        ' indexes 3 and 4 are displayed, so such a code must be at least five characters long or
        ' Substring throws. A Nothing ColorCode fails earlier, at EndsWith.
        If ColorCode.EndsWith("DCAB") Then
            Rectangle1.Visibility = Windows.Visibility.Hidden
            lblColor.Visibility = Windows.Visibility.Hidden
            lblCode.Visibility = Windows.Visibility.Visible
            lblCode.Content = ColorCode.Substring(3, 2)
        Else
            Rectangle1.Visibility = Windows.Visibility.Visible
            lblColor.Visibility = Windows.Visibility.Visible
            lblCode.Visibility = Windows.Visibility.Hidden
            ' Other codes are treated as hex colors: Hex2RGB turns the string into the swatch
            ' fill, and the raw code is shown upper-cased beside it.
            Rectangle1.Fill = New Media.SolidColorBrush(Hex2RGB(ColorCode))
            lblColor.Content = ColorCode.ToUpper
        End If
        lblCutTypeDesc.Content = GetCutTypeName(ChosenCutType).ToUpper
    End Sub

    Private Sub cmdYes_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdYes.Click

        ' Each cut type writes to its own Pen<Name>.ini file. AppendAllText creates the file if it
        ' is missing and adds one line per confirmation, so confirming the same code twice stores
        ' it twice. A type without a Case writes nothing, yet Response is still set to True.
        Select Case ChosenCutType
            Case EnumClass.TypeOfCut.Black
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenBlack.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Red
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenRed.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Green
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenGreen.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Blue
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenBlue.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Yellow
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenYellow.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Brown
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenBrown.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Cyan
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenCyan.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Magenta
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenMagenta.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Orange
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenOrange.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Pink
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenPink.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Indigo
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenIndigo.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Violet
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenViolet.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Gray
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenGray.ini", ColorCode & vbNewLine)
            Case EnumClass.TypeOfCut.Red2
                IO.File.AppendAllText(My.Application.Info.DirectoryPath & "\" & "PenRed2.ini", ColorCode & vbNewLine)
        End Select
        Response = True
        Close()
    End Sub

    ''' <summary>
    ''' Accepts the association for this use only: Response becomes True but no ini file is written,
    ''' unlike cmdYes.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdSolo.Click
        Response = True
        Close()
    End Sub

    ''' <summary>
    ''' Response keeps its default of False, which the caller reads as a refusal.
    ''' </summary>
    Private Sub cmdNo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdNo.Click
        Close()
    End Sub
End Class
