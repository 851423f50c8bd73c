' A dialog window that collects six numeric parameters, A to F, in one of two modes chosen by
' radio buttons, plus a tool code picked through a separate selection dialog. The mode handlers
' enable the inputs each mode uses and disable the one it doesn't: D in mode A, F in mode B. On OK
' the fields used by the selected mode are validated and copied into the public properties, with D
' computed in mode A. OK is then set, and the caller reads OK and the properties once the window
' closes.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Media

Public Class frmPettine
    Public Property OK As Boolean
    Public Property Mode As Integer
    Public Property PA As Double
    Public Property PB As Double
    Public Property PC As Double
    Public Property PD As Double
    Public Property PE As Double
    Public Property PF As Double
    ''' <summary>
    ''' Set from GetDefautlToolCode when the window is constructed, replaced only by a non-empty
    ''' choice in cmdInTool_Click, and used to pick the icon file shown in imgInTool.
    ''' </summary>
    Public Property ToolCode As String = GetDefautlToolCode()

   
    ''' <summary>
    ''' Applies the same layout as rdbModeA_Checked, so the window opens with D greyed out and
    ''' read-only.
    ''' </summary>
    Private Sub Window_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Builds a relative resource URI, so the icon file must exist under /immagini/ with the
        ' name returned by GetToolIconName.
        imgInTool.Source = New Media.Imaging.BitmapImage(New System.Uri("/immagini/" & GetToolIconName(ToolCode) & ".ico", UriKind.Relative))

        Call ImpostaLingua(Me, Me.Title)


        lblA.Foreground = New SolidColorBrush(Colors.Red)
        lblB.Foreground = New SolidColorBrush(Colors.Red)
        lblC.Foreground = New SolidColorBrush(Colors.Red)
        lblE.Foreground = New SolidColorBrush(Colors.Red)
        lblF.Foreground = New SolidColorBrush(Colors.Red)
        lblD.Foreground = New SolidColorBrush(System.Windows.Media.Colors.LightGray)
        updA.IsEnabled = True
        updB.IsEnabled = True
        updC.IsEnabled = True
        updD.IsEnabled = False
        updE.IsEnabled = True
        updF.IsEnabled = True

    End Sub

    ''' <summary>
    ''' In mode A, D is not typed in because cmdOk_Click derives it from A, C and F.
    ''' </summary>
    Private Sub rdbModeA_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdbModeA.Checked  
        Try
            lblA.Foreground = New SolidColorBrush(Colors.Red)
            lblB.Foreground = New SolidColorBrush(Colors.Red)
            lblC.Foreground = New SolidColorBrush(Colors.Red)
            lblE.Foreground = New SolidColorBrush(Colors.Red)
            lblF.Foreground = New SolidColorBrush(Colors.Red)
            lblD.Foreground = New SolidColorBrush(System.Windows.Media.Colors.LightGray)
            updA.IsEnabled = True
            updB.IsEnabled = True
            updC.IsEnabled = True
            updD.IsEnabled = False
            updE.IsEnabled = True
            updF.IsEnabled = True

        Catch ex As Exception

        End Try
       
    End Sub

    ''' <summary>
    ''' In mode B, D is entered directly and F is disabled; F is also left out of the mode B
    ''' validation.
    ''' </summary>
    Private Sub rdbModeB_Checked(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rdbModeB.Checked

        lblA.Foreground = New SolidColorBrush(Colors.Red)
        lblB.Foreground = New SolidColorBrush(Colors.Red)
        lblC.Foreground = New SolidColorBrush(Colors.Red)
        lblE.Foreground = New SolidColorBrush(Colors.Red)
        lblF.Foreground = New SolidColorBrush(System.Windows.Media.Colors.LightGray)
        lblD.Foreground = New SolidColorBrush(Colors.Red)
        updA.IsEnabled = True
        updB.IsEnabled = True
        updC.IsEnabled = True
        updD.IsEnabled = True
        updE.IsEnabled = True
        updF.IsEnabled = False

    End Sub

    Private Sub cmdCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdCancel.Click
        ' Marks the dialog as cancelled for the caller.
        OK = False
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdOk.Click

        Dim ValA, ValB As Boolean

        ' Each flag is true when its mode is not selected, or when all five fields that mode uses
        ' are numeric and greater than zero. AndAlso keeps CDbl from running unless every field is
        ' numeric, for example when A=100 and F="x".
        ValA = Not rdbModeA.IsChecked Or ((IsNumeric(updA.Text) And IsNumeric(updB.Text) And IsNumeric(updC.Text) And IsNumeric(updE.Text) And IsNumeric(updF.Text)) AndAlso (CDbl(updA.Text) > 0 And CDbl(updB.Text) > 0 And CDbl(updC.Text) > 0 And CDbl(updE.Text) > 0 And CDbl(updF.Text) > 0))
        ValB = Not rdbModeB.IsChecked Or ((IsNumeric(updA.Text) And IsNumeric(updB.Text) And IsNumeric(updC.Text) And IsNumeric(updE.Text) And IsNumeric(updD.Text)) AndAlso (CDbl(updA.Text) > 0 And CDbl(updB.Text) > 0 And CDbl(updC.Text) > 0 And CDbl(updE.Text) > 0 And CDbl(updD.Text) > 0))

        ' If validation fails, the dialog stays open with no message.
        If ValA And ValB Then
            PA = updA.Text
            PB = updB.Text
            PC = updC.Text
            ' The field that the selected mode doesn't validate may hold non-numeric text, so a
            ' failed conversion is ignored and the property keeps its earlier value.
            Try
                PD = updD.Text
            Catch ex As Exception
            End Try
            PE = updE.Text
            Try
                PF = updF.Text
            Catch ex As Exception
            End Try

            If rdbModeA.IsChecked = True Then
                ' With A=100, C=10 and F=10, C×F=100 is not less than A, so D would be zero or
                ' negative and the entry is rejected.
                If PF * PC >= PA Then
                    MsgBox(MLingua(168, "#Invalid parameters value  (C x F >= A)"), MsgBoxStyle.Critical)
                    Exit Sub
                End If
                ' Chooses D so that F×C + (F+1)×D equals A. For A=100, C=10 and F=4 this gives
                ' (100−40)/5 = 12.
                PD = (PA - (PF * PC)) / (PF + 1)
            End If


            ' Set only after validation and the mode A check have passed.
            OK = True
           
           
            Me.Close()
        End If
    End Sub

    Private Sub cmdInTool_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles cmdInTool.Click
        Dim mysel As New SceltaTool

        mysel.OldTool = ToolCode
        mysel.TipoDiTaglio = "*"
        mysel.ShowDialog()
        ' An empty ChosenCode, as left when the selection dialog is closed without a choice, keeps
        ' the current tool and icon.
        If mysel.ChosenCode <> "" Then
            ToolCode = mysel.ChosenCode
            imgInTool.Source = New Media.Imaging.BitmapImage(New System.Uri("/immagini/" & GetToolIconName(mysel.ChosenCode) & ".ico", UriKind.Relative))

        End If
    End Sub
End Class
