' Asks the user whether a color code should be associated with a chosen cut type. On load, it
' shows the code either as a color swatch or as a short text code, along with the cut type's name.
' Yes appends the code to a per-color ini file in the application folder and sets Response. Solo
' sets Response without writing anything, and No leaves Response unchanged. The caller sets
' ColorCode and ChosenCutType before showing the window and reads Response after it closes.
Imports VStudioClass

Imports System.IO
Imports System.Windows

'''<summary>
'''Interaction logic for frmAssociazioneColori.xaml
'''</summary>
Partial Public Class frmAssociazioneColori
  Inherits System.Windows.Window
  Public Property ColorCode As String
  Public Property CutType As EnumClass.TypeOfCut
  Public Property Response As Boolean = False
  Public Property ChosenCutType As EnumClass.TypeOfCut

  Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
    ImpostaLingua(Me, Me.Title)

    ' ColorCode must be set before Loaded fires. Codes ending in "DCAB" are not treated as colors;
    ' instead, the two characters starting at index 3 are shown as text. For example, "xyz07DCAB"
    ' displays "07".
    If ColorCode.EndsWith("DCAB") Then
      Rectangle1.Visibility = Windows.Visibility.Hidden
      lblColor.Visibility = Windows.Visibility.Hidden
      lblCode.Visibility = Windows.Visibility.Visible
      lblCode.Content = ColorCode.Substring(3, 2)
    Else
      Rectangle1.Visibility = Windows.Visibility.Visible
      lblColor.Visibility = Windows.Visibility.Visible
      lblCode.Visibility = Windows.Visibility.Hidden
      ' Any other code is passed to Hex2RGB and drawn as a solid swatch, and its uppercase form is
      ' shown as the label.
      Rectangle1.Fill = New System.Windows.Media.SolidColorBrush(VStudioWDLL.FunzioniESub.Hex2RGB(ColorCode))
      lblColor.Content = ColorCode.ToUpper
    End If

    lblCutTypeDesc.Content = GetCutTypeName(ChosenCutType).ToUpper
  End Sub

  Private Sub cmdYes_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdYes.Click
    ' Each cut type maps to its own ini file. AppendAllText creates the file if it is missing and
    ' adds the code as a new line, so confirming the same code twice writes it twice. A cut type
    ' with no case here writes nothing, but Response is still set to True.
    Select Case ChosenCutType
      Case EnumClass.TypeOfCut.CutNero
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlack.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutRosso
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutVerde
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGreen.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.Cutblu
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBlue.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutGiallo
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenYellow.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutMarrone
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenBrown.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutCiano
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenCyan.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutMagenta
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenMagenta.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutArancio
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenOrange.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutRosa 'Aggiunti!!!
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenPink.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutIndaco
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenIndigo.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutViola
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenViolet.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutGrigio
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenGray.ini", ColorCode & vbCrLf)
      Case EnumClass.TypeOfCut.CutRosso2
        File.AppendAllText(My.Application.Info.DirectoryPath & "\PenRed2.ini", ColorCode & vbCrLf)
    End Select
    Response = True
    Me.Close()
  End Sub

  ''' <summary>
  ''' Accepts the choice the same way Yes does, but without saving the code to any file.
  ''' </summary>
  Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdSolo.Click
    Response = True
    Me.Close()
  End Sub

  ''' <summary>
  ''' Response keeps its current value, which is False unless it was set beforehand.
  ''' </summary>
  Private Sub cmdNo_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdNo.Click
    Me.Close()
  End Sub

End Class
