' A modal dialog that collects an opening size, an external size, a thickness, an angle, an
' oval-opening flag and three tool codes. Callers read the public properties after it closes, and
' should check OK first. Each tool button opens a SceltaTool picker that starts from the current
' code and is limited to one cut type. Window_Loaded draws the icons from the tool codes, so
' callers must set any codes before showing the window.
Imports System.Windows
Imports System.Windows.Media.Imaging

Class frmSFTemplate
    Public Property OK As Boolean

    Public Property OpenW As Double
    Public Property OpenH As Double
    Public Property ExtW As Double
    Public Property ExtH As Double
    Public Property OvalOpening As Boolean
    ''' <summary>
    ''' Each tool code starts from the generic default, and a caller may replace it before the
    ''' window loads.
    ''' </summary>
    Public Property OToolCode As String = FunzioniGeneriche.GetDefautlToolCode()
    Public Property EToolCode As String = FunzioniGeneriche.GetDefautlToolCode()
    Public Property CToolCode As String = FunzioniGeneriche.GetDefautlToolCode()
    Public Property Thickness As Double
    Public Property Angle As Double

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        ' OK is False here, so callers know to ignore the size properties.
        Me.OK = False
        Me.Close()
    End Sub

    Private Sub cmdOutTool_Click(sender As Object, e As RoutedEventArgs) Handles cmdOutTool.Click
        Dim frmTool As New SceltaTool
        frmTool.OldTool = EToolCode
        frmTool.TipoDiTaglio = "ReverseCut"
        frmTool.ShowDialog()
        Dim Newtools As String = frmTool.ChosenCode
        ' An empty ChosenCode, meaning the picker was closed without a choice, leaves EToolCode
        ' and its icon unchanged.
        If Newtools <> "" Then
            Me.EToolCode = Newtools
            ' The icon path is relative: an icon name "X" gives "/immagini/X.ico".
            Me.imgOutTool.Source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Newtools) & ".ico", UriKind.Relative))
        End If
    End Sub

    Private Sub cmdCTool_Click(sender As Object, e As RoutedEventArgs) Handles cmdCTool.Click
        Dim frmTool As New SceltaTool
        frmTool.OldTool = CToolCode
        ' This tool uses "V-Groove", while the inner and outer tools both use "ReverseCut".
        frmTool.TipoDiTaglio = "V-Groove"
        frmTool.ShowDialog()
        Dim Newtools As String = frmTool.ChosenCode
        If Newtools <> "" Then
            Me.CToolCode = Newtools
            Me.imgCTool.Source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Newtools) & ".ico", UriKind.Relative))
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Me.imgOutTool.Source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Me.EToolCode) & ".ico", UriKind.Relative))
        Me.imgInTool.Source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Me.OToolCode) & ".ico", UriKind.Relative))
        Me.imgCTool.Source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Me.CToolCode) & ".ico", UriKind.Relative))
        Lingua.ImpostaLingua(Me, Me.Title)
        Me.updWO.Focus()
        Me.updWO.internalFocus()
    End Sub

    Private Sub cmdInTool_Click(sender As Object, e As RoutedEventArgs) Handles cmdInTool.Click
        Dim frmTool As New SceltaTool
        frmTool.OldTool = OToolCode
        frmTool.TipoDiTaglio = "ReverseCut"
        frmTool.ShowDialog()
        Dim Newtools As String = frmTool.ChosenCode
        If Newtools <> "" Then
            Me.OToolCode = Newtools
            Me.imgInTool.Source = New BitmapImage(New Uri("/immagini/" & FunzioniGeneriche.GetToolIconName(Newtools) & ".ico", UriKind.Relative))
        End If
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As RoutedEventArgs) Handles cmdOk.Click
        If IsNumeric(Me.updWO.Text) And IsNumeric(Me.updHO.Text) And IsNumeric(Me.updWE.Text) And
            IsNumeric(Me.updHE.Text) And IsNumeric(Me.updTick.Text) And IsNumeric(Me.updAlpha.Text) Then
            ' The text is converted to a number for each comparison, which works because every
            ' field passed IsNumeric. If any field is non-numeric or any size is zero or negative,
            ' the click does nothing: the window stays open and OK is unchanged. Thickness and
            ' angle are not range-checked.
            If Me.updWO.Text > 0 And Me.updHO.Text > 0 And Me.updWE.Text > 0 And Me.updHE.Text > 0 Then
                Me.OpenW = Me.updWO.Text
                Me.OpenH = Me.updHO.Text
                Me.ExtW = Me.updWE.Text
                Me.ExtH = Me.updHE.Text
                Me.OvalOpening = Me.rdbCropMarkTypeC.IsChecked.Value
                Me.Angle = Me.updAlpha.Text
                Me.Thickness = Me.updTick.Text
                Me.OK = True
                Me.Close()
            End If
        End If
    End Sub
End Class
