''' <summary>
''' Dialog that collects the size and tooling for a cove box. The caller presets the tool codes,
''' shows the window, and reads the public fields afterwards, but only if OK is True. On load it
''' shows the base preview image and each preset tool's icon. Each tool button opens a SceltaTool
''' picker filtered by cut type and updates both the code and its icon only when a code comes back.
''' Confirming checks the entries and, when the top option is selected, converts the typed outer
''' size to the base size.
''' </summary>
Public Class frmCoveBox

#Region "Public Definition"
Public DimensionX As Double
Public DimensionY As Double
Public InToolCode As String = FunzioniGeneriche.GetDefautlToolCode
Public OutToolCode As String = FunzioniGeneriche.GetDefautlToolCode
Public JoinToolCode As String = FunzioniGeneriche.GetDefautlToolCode
''' <summary>
''' Stays False unless cmdOk accepts the input, so cancelling or closing the window any other way
''' leaves it False for the caller.
''' </summary>
Public OK As Boolean
Public BSize As Double
Public DSize As Double
Public Thickness As Double
#End Region

#Region " Buttons Events "

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        Me.OK = False
        Me.Close()
    End Sub

    Private Sub optbase_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optBase.Checked
        Try
            ' If the image cannot be loaded the exception is swallowed and the preview keeps its
            ' previous picture.
            imgche.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/immagini/coveb.png", UriKind.Relative))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub opttop_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles optTop.Checked
        Try
            imgche.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/immagini/covet.png", UriKind.Relative))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub cmdOutTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOutTool.Click
        ' The outside tool picker accepts any cut type ("*") and also passes T90TRIM through
        ' ShowAlways.
        Dim x As New SceltaTool() With {.OldTool = Me.OutToolCode, _
                                        .TipoDiTaglio = "*", _
                                        .ShowAlways = "T90TRIM" _
                                        }
        x.ShowDialog()
        ' An empty ChosenCode keeps the previous tool code and icon unchanged.
        If x.ChosenCode <> "" Then
            Me.OutToolCode = x.ChosenCode
            imgOutTool.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(x.ChosenCode) & ".ico", UriKind.Relative))
        End If
    End Sub

    Private Sub cmdJoinTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdJoinTool.Click
        ' The join tool picker also accepts any cut type, but sets no ShowAlways value.
        Dim x As New SceltaTool With {.OldTool = Me.JoinToolCode, _
                                      .TipoDiTaglio = "*"
                                     }
        x.ShowDialog()
        If x.ChosenCode <> "" Then
            JoinToolCode = x.ChosenCode
            imgJoinTool.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(x.ChosenCode) & ".ico", UriKind.Relative))
        End If
    End Sub

#End Region

#Region " Wndow Event "


    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'imposto immagine : coveb.png 
        imgche.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/immagini/coveb.png", UriKind.Relative))
        'imposto i bottoni delle rodac
        Me.imgOutTool.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Me.OutToolCode) & ".ico", UriKind.Relative))
        Me.imgInTool.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Me.InToolCode) & ".ico", UriKind.Relative))
        Me.imgJoinTool.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Me.JoinToolCode) & ".ico", UriKind.Relative))
        Lingua.ImpostaLingua(Me, Me.Title)

        ' Focus goes to the X field first so the user can start typing the size straight away.
        updX.Focus()
        updX.internalFocus()

    End Sub

    Private Sub cmdInTool_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdInTool.Click
        Dim x As New SceltaTool
        x.OldTool = Me.InToolCode
        ' The inside tool is limited to the cut types in this semicolon-separated list.
        x.TipoDiTaglio = "V-Groove;VCut"
        x.ShowDialog()

        If x.ChosenCode <> "" Then
            Me.InToolCode = x.ChosenCode
            imgInTool.Source = New Windows.Media.Imaging.BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(x.ChosenCode) & ".ico", UriKind.Relative))
        End If
    End Sub

    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdOk.Click
        ' Only X, Y and D must be positive; B and thickness are read without a check. VB's And is
        ' not short-circuit, so all three texts are converted every time.
        If CDbl(updX.Text) > 0 And CDbl(updY.Text) > 0 And CDbl(updD.Text) > 0 Then
            DSize = CDbl(updD.Text)
            BSize = CDbl(updB.Text)
            If optBase.IsChecked Then
                DimensionX = CDbl(updX.Text)
                DimensionY = CDbl(updY.Text)
            Else
                ' With top selected, X = 500 and B = 20 give DimensionX = 500 - 2*20 = 460, one B
                ' taken off each side.
                DimensionX = CDbl(updX.Text) - (2 * BSize)
                DimensionY = CDbl(updY.Text) - (2 * BSize)
            End If
            Thickness = CDbl(updTick.Text)
            OK = True
            Me.Close()
        End If
    End Sub

    Private Sub Window_KeyDown(ByVal sender As Object, _
                               ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' F1 opens help topic 33.
        If e.Key = System.Windows.Input.Key.F1 Then Lingua.OpenHelp(33)
    End Sub

#End Region

End Class
