' Collects an order code and the machine stations to use, then hands both back to the caller
' through OrderCode and Stations once the window closes. On load, the station checkboxes are
' hidden when there is only one usable station or the settings lock operation to a single side. A
' locked side is also pre-ticked. Confirming with the button or with Enter appends "L" and/or "R"
' to Stations and stores the typed code. Cancelling clears OrderCode instead.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports VStudioWDLL.LavorazioneShared
Imports VStudioClass.SharedLingua
Imports VStudioClass

Public Class frmLifeSaver

    Public OrderCode As String

    Private _Stations As String
    Public Property Stations As [String]
        Get
            Return _Stations
        End Get
        Set(ByVal value As [String])
            _Stations = value
        End Set
    End Property

    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ImpostaLingua(Me, Me.Title)
        ' With one physical station and no virtual second one, the right side is unticked and both
        ' boxes are hidden so the operator cannot change the choice.
        If Machine.Stations = 1 And VSettings.Virtual2Stations = False Then
            cbxRight.IsChecked = False
            cbxRight.Visibility = Windows.Visibility.Hidden
            cbxLeft.Visibility = Windows.Visibility.Hidden
        Else
            ' When settings restrict work to one side, that side is forced on and the boxes are
            ' hidden.
            If VSettings.UsaSoloStazione <> EnumClass.Stazioni.Entrambe Then
                If VSettings.UsaSoloStazione = EnumClass.Stazioni.Left Then
                    cbxRight.IsChecked = False
                    cbxLeft.IsChecked = True
                Else
                    cbxRight.IsChecked = True
                    cbxLeft.IsChecked = False
                End If
                cbxRight.Visibility = Windows.Visibility.Hidden
                cbxLeft.Visibility = Windows.Visibility.Hidden
            End If
        End If
        txtCode.Focus()
    End Sub

    Private Sub txtCode_KeyDown(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles txtCode.KeyDown
        ' Enter runs the same confirm logic as the Open button.
        If e.Key = Input.Key.Enter Then cmdOpen_Click(Me, Nothing)
    End Sub

    Private Sub cmdOpen_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdOpen.Click
        ' With neither side ticked, a warning is shown and the window stays open.
        If (Not cbxLeft.IsChecked) And (Not cbxRight.IsChecked) Then
            MsgBox(MLingua(21, "Check Left or Right Station"), MsgBoxStyle.Exclamation)
        Else

            ' Letters are appended to the current value, so ticking both sides on an empty
            ' Stations gives "LR".
            If cbxLeft.IsChecked Then Stations = Stations & "L"
            If cbxRight.IsChecked Then Stations = Stations & "R"

            OrderCode = txtCode.Text
            Me.Close()
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles cmdCancel.Click
        ' Clearing OrderCode on cancel stops an earlier value from surviving.
        OrderCode = ""
        Me.Close()
    End Sub
End Class
