' A WPF dialog for editing a MatColors object that the caller assigns to MatColor before the
' window loads. The colour can be set in three ways: the hex box, the R/G/B boxes, or the system
' colour picker. Each way writes the hex code and the channels back into MatColor at once and
' repaints the rectColor swatch. Code and Name are copied only by OK, and Cancel clears the
' MatColor reference.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

Public Class frmEditColor
    ''' <summary>
    ''' Must be set before the window loads, because Loaded reads it straight away.
    ''' </summary>
    Property MatColor As VStudioClass.MatColors

    Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
        ' After the window closes, the caller reads Nothing here as a cancellation.
        Me.MatColor = Nothing
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As RoutedEventArgs) Handles cmdOK.Click
        Me.MatColor.Code = Me.txtCode.Text
        Me.MatColor.Name = Me.txtName.Text

        Me.Close()
    End Sub

    Private Sub frmEditColor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' ColorCode has to be a string that ColorConverter can parse, such as "#FF0AFF00".
        Me.rectColor.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(Me.MatColor.ColorCode))
        Me.txtColorCode.Text = Me.MatColor.ColorCode
        Me.txtR.Text = Me.MatColor.R.ToString
        Me.txtG.Text = Me.MatColor.G.ToString
        Me.txtB.Text = Me.MatColor.B.ToString

        Me.txtCode.Text = Me.MatColor.Code
        Me.txtName.Text = Me.MatColor.Name
    End Sub

    Private Sub RicalcolaDaRGB()
        ' Builds an opaque colour code from the channel boxes. For example, R=10, G=255, B=0 gives
        ' "#FF0AFF00". A fractional entry is rounded by CInt.
        Me.txtColorCode.Text = "#FF" + CInt(Me.txtR.Text).ToString("X2") + CInt(Me.txtG.Text).ToString("X2") + CInt(Me.txtB.Text).ToString("X2")
        Me.MatColor.ColorCode = Me.txtColorCode.Text

        Me.MatColor.R = CInt(Me.txtR.Text)
        Me.MatColor.G = CInt(Me.txtG.Text)
        Me.MatColor.B = CInt(Me.txtB.Text)

        Me.rectColor.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(Me.MatColor.ColorCode))
    End Sub

    Private Sub RicalcolaDaHEX()
        ' Only the form "#FF" followed by six hex digits is parsed, so alpha stays fixed at FF.
        ' Any other text is replaced by a code rebuilt from the channel boxes.
        If Me.txtColorCode.Text.Length <> 9 OrElse Not Me.txtColorCode.Text.StartsWith("#FF") Then

            RicalcolaDaRGB()
            Exit Sub
        End If

        Dim nresR As Integer
        Dim nresG As Integer
        Dim nresB As Integer

        ' Takes character offsets 3, 5 and 7 as the red, green and blue pairs. For "#FF0AFF00"
        ' these give 10, 255 and 0.
        If Me.TryHexByte(Me.txtColorCode.Text.Substring(3, 2), nresR) = False Then

            RicalcolaDaRGB()
            Exit Sub
        End If

        If Me.TryHexByte(Me.txtColorCode.Text.Substring(5, 2), nresG) = False Then

            RicalcolaDaRGB()
            Exit Sub
        End If

        If Me.TryHexByte(Me.txtColorCode.Text.Substring(7, 2), nresB) = False Then

            RicalcolaDaRGB()
            Exit Sub
        End If

        ' The integers are converted to text implicitly.
        Me.txtR.Text = nresR
        Me.txtG.Text = nresG
        Me.txtB.Text = nresB

        Me.MatColor.ColorCode = Me.txtColorCode.Text
        Me.MatColor.R = nresR
        Me.MatColor.G = nresG
        Me.MatColor.B = nresB
        Me.rectColor.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(Me.MatColor.ColorCode))
    End Sub

    Private Function CanaleValido(testo As String) As Boolean
        ' The bounds are inclusive, and fractional values such as 12.5 pass.
        Return IsNumeric(testo) AndAlso CDbl(testo) >= 0 AndAlso CDbl(testo) <= 255
    End Function

    Private Function TryHexByte(hex As String, ByRef value As Integer) As Boolean
        value = 0

        If String.IsNullOrWhiteSpace(hex) Then

            Return False
        End If


        ' HexNumber accepts digits without a prefix. Two hex digits cannot exceed 255, so the
        ' range check only matters for longer input.
        If Int32.TryParse(hex, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, value) = False Then

            Return False
        End If

        Return (value >= 0 AndAlso value <= 255)
    End Function

    Private Sub cmdChooseColor_Click(sender As Object, e As RoutedEventArgs) Handles cmdChooseColor.Click
        ' This is the Windows Forms dialog. Its Color channels are bytes, so they always fall
        ' between 0 and 255.
        Dim frmColorDialog As New System.Windows.Forms.ColorDialog

        If frmColorDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Me.txtColorCode.Text = "#FF" + frmColorDialog.Color.R.ToString("X2") + frmColorDialog.Color.G.ToString("X2") + frmColorDialog.Color.B.ToString("X2")
            Me.txtR.Text = CInt(frmColorDialog.Color.R)
            Me.txtG.Text = CInt(frmColorDialog.Color.G)
            Me.txtB.Text = CInt(frmColorDialog.Color.B)

            ' Uses the same "#FF" plus RGB format that RicalcolaDaRGB produces.
            Me.MatColor.ColorCode = "#FF" + frmColorDialog.Color.R.ToString("X2") + frmColorDialog.Color.G.ToString("X2") + frmColorDialog.Color.B.ToString("X2")
            Me.MatColor.R = frmColorDialog.Color.R
            Me.MatColor.G = frmColorDialog.Color.G
            Me.MatColor.B = frmColorDialog.Color.B

            Me.rectColor.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(Me.MatColor.ColorCode))
        End If
    End Sub

    Private Sub txtColorCode_KeyDown(sender As Object, e As KeyEventArgs) Handles txtColorCode.KeyDown
        ' Edits take effect only when Enter is pressed, not while the user types.
        If e.Key = Key.Enter Then
            RicalcolaDaHEX()
        End If
    End Sub

    Private Sub txtR_KeyDown1(sender As Object, e As KeyEventArgs) Handles txtR.KeyDown, txtG.KeyDown, txtB.KeyDown
        If e.Key = Key.Enter Then
            ' A non-numeric or out-of-range entry in any channel box is not applied. The boxes are
            ' refilled from the current hex code instead.
            If Not (CanaleValido(Me.txtR.Text) AndAlso CanaleValido(Me.txtG.Text) AndAlso CanaleValido(Me.txtB.Text)) Then
                RicalcolaDaHEX()
            Else
                RicalcolaDaRGB()
            End If
        End If
    End Sub
End Class
